using System;
using System.ServiceProcess;

namespace telroZo.Nucleus.Net
{
  static class Program
  {
    static void Main(string[] args)
    {
      // When run from a console, the service starts in interactive mode and stops on Enter.
      // Otherwise it is handed to the Service Control Manager. Mono has none: its mono-service
      // host runs the service without Main, so under Mono Main always runs from a console.
      if (Environment.UserInteractive || Type.GetType("Mono.Runtime") != null)
      {
        NucleusNetService service1 = new NucleusNetService();
        service1.TestStartupAndStop(args);
      }
      else
      {
        ServiceBase[] ServicesToRun = new ServiceBase[] { new NucleusNetService() };
        ServiceBase.Run(ServicesToRun);
      }
    }

    static void HandleExceptions(object sender, UnhandledExceptionEventArgs e)
    {
      Exception ex = (Exception)e.ExceptionObject;
    }
  }
}
