/*
 * Installer that installutil discovers through RunInstaller(true), registering the service under
 * LocalSystem with delayed auto-start.
 */
using System.Collections;
using System.ComponentModel;
using System.Configuration.Install;
using System.ServiceProcess;

namespace telroZo.Nucleus.Net
{
  [RunInstaller(true)]
  public partial class ProjectInstaller : Installer
  {
    public ProjectInstaller()
    {
      InitializeComponent();
    }

    public override void Install(IDictionary stateSaver)
    {
      // An optional "servicename" parameter renames the service before base installation runs.
      RetrieveServiceName();
      base.Install(stateSaver);
    }

    public override void Uninstall(IDictionary savedState)
    {
      // Uninstall needs the same name that was given at install, or it targets the designer
      // default.
      RetrieveServiceName();
      base.Uninstall(savedState);
    }

    private void RetrieveServiceName()
    {
      // A missing or empty parameter keeps the designer's names.
      string serviceName = Context.Parameters["servicename"];
      if (!string.IsNullOrEmpty(serviceName))
      {
        serviceInstaller_NucleusNet.ServiceName = serviceName;
        serviceInstaller_NucleusNet.DisplayName = serviceName;
      }
    }

    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }
  }
}
