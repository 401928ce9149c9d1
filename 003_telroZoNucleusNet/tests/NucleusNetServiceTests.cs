using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using telroZo.Nucleus;
using Xunit;

namespace NucleusNetService.Tests
{
  /// <summary>
  /// NET job 1 and 2: the service started from a console with its folder and configuration,
  /// listening over HTTP until Enter stops it.
  /// </summary>
  public class NucleusNetServiceTests
  {
    [Fact]
    public void ConsoleStartListensAndEnterStops()
    {
      string name = "test" + Guid.NewGuid().ToString("N").Substring(0, 8);
      string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "telroZo", "Nucleus", name);
      string server = Path.Combine(Path.GetTempPath(), name);
      Directory.CreateDirectory(folder);
      Directory.CreateDirectory(server);
      int port = FreePort();

      // The practice database with the listener switched on for the service.
      NucleusApplication app = NucleusApplication.NucleusApp;
      Assert.True(app.DBConnect(server, "praxis", "NucleusUser", ""), app.DBConnectError);
      Assert.True(app.DBConn.RunSqlCmd($"INSERT INTO Config (ConfigPar,ConfigString,ResourceName,Version) VALUES ('NucleusNETEnabled','true','LocalService',{port})"));
      app.DBConn.Dispose();
      File.WriteAllText(Path.Combine(folder, "main.config"), $"<NucleusConfig><DBInst>{server}|praxis</DBInst></NucleusConfig>");

      var psi = new ProcessStartInfo("mono", $"\"{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NucleusNetService.exe")}\" {name} main")
      {
        UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true
      };
      psi.EnvironmentVariables["MONO_IOMAP"] = "all";
      using (Process service = Process.Start(psi))
      {
        string line;
        do { line = service.StandardOutput.ReadLine(); } while (line != null && !line.Contains("portfigyelés"));
        Assert.Equal("Az HTTP(S) portfigyelés sikeresen elindult.", line);

        using (var client = new WebClient())
          Assert.Contains("Nucleus NET", client.DownloadString($"http://127.0.0.1:{port}/status"));

        service.StandardInput.WriteLine();
        Assert.True(service.WaitForExit(20000));
      }
      string log = File.ReadAllText(Path.Combine(folder, "NucleusNetmain.log"));
      Assert.Contains("Az adatbázis csatlakozás rendben...", log);
      Assert.Contains("GET /status", log);
      Assert.Contains("A Nucleus Net szolgáltatás leállítva.", log);
      Directory.Delete(folder, true);
    }

    private static int FreePort()
    {
      var l = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 0);
      l.Start();
      int port = ((IPEndPoint)l.LocalEndpoint).Port;
      l.Stop();
      return port;
    }
  }
}
