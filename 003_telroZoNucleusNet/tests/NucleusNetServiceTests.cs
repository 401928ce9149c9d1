using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using telroZo.Nucleus;
using Xunit;

namespace NucleusNetService.Tests
{
  /// <summary>
  /// The service started from a console with its folder and configuration, as the README says:
  /// NET job 1 (start, Enter stops), 2 (HTTP listener), 4 (remote TAJ check) and 5 (EESZT technical user).
  /// </summary>
  public class NucleusNetServiceTests
  {
    [Fact]
    public void ConsoleStartListensAndEnterStops()
    {
      int port = FreePort();
      using (var run = new ServiceRun($"('NucleusNETEnabled','true','LocalService',{port})"))
      {
        run.Start();
        Assert.Equal("Az HTTP(S) portfigyelés sikeresen elindult.", run.WaitFor("portfigyelés"));
        using (var client = new WebClient())
          Assert.Contains("Nucleus NET", client.DownloadString($"http://127.0.0.1:{port}/status"));
        string log = run.Stop();
        Assert.Contains("Az adatbázis csatlakozás rendben...", log);
        Assert.Contains("GET /status", log);
        Assert.Contains("A Nucleus Net szolgáltatás leállítva.", log);
      }
    }

    [Fact]
    public void RemoteTAJCheckAsksNEAKAndRecordsTheEntitlement()
    {
      using (var neak = new NEAKService.NEAKService(0, "OBVN-12345USER", "titok", new[] { "111 111 110;Z" }))
      using (var run = new ServiceRun($"('NucleusNETEnabled','true','LocalService',{FreePort()})", "('RemoteTAJCheck','true',NULL,NULL)",
        "('OjoteUSR','OBVN-12345USER',NULL,NULL)", "('OjotePWD','titok',NULL,NULL)", $"('OjoteURL','{neak.Url}',NULL,NULL)"))
      {
        run.Sql("INSERT INTO TAJ (Root,TAJ) VALUES (1,'111111110')");
        run.Sql("INSERT INTO TAJCheck (TAJ,Prx,Created) VALUES ('111111110',0,GETDATE())");
        run.Start();
        Assert.Contains("Válasz:", run.WaitFor("[Távoli TAJ ell.] V"));
        // The answer is logged before it is written back; wait (at most 10 s) for the write.
        object valid = DBNull.Value;
        for (int i = 0; i < 50 && valid is DBNull; i++, System.Threading.Thread.Sleep(200))
          valid = run.Scalar("SELECT Valid FROM TAJ WHERE Root=1");
        run.Stop();
        Assert.Equal(1L, Convert.ToInt64(valid));
        Assert.Equal("Z", run.Scalar("SELECT Jogviszony FROM TAJCheck WHERE HibaKod='0'"));
      }
    }

    [Fact]
    public void EESZTTechnicalUserLogsInAtStart()
    {
      using (var eeszt = new EESZTStandIn.EESZTServer(0, "TECHUSER", "Technikai felhasználó"))
      using (var run = new ServiceRun($"('NucleusNETEnabled','true','LocalService',{FreePort()})", "('EESZTTechUser','active',NULL,NULL)",
        "('TechUser','TECHUSER',NULL,NULL)", $"('EESZTURL','http://127.0.0.1:{eeszt.Port}/',NULL,NULL)"))
      {
        run.Start();
        Assert.StartsWith("Technikai user bejelentkezve: ", run.WaitFor("Technikai user"));
        Assert.Equal("EESZT technikai user funkciók inicializálva.", run.WaitFor("EESZT technikai"));
        run.Stop();
      }
    }

    private static int FreePort()
    {
      var l = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 0);
      l.Start();
      int port = ((IPEndPoint)l.LocalEndpoint).Port;
      l.Stop();
      return port;
    }

    /// <summary>A service folder with its configuration and database, and the service process.</summary>
    private sealed class ServiceRun : IDisposable
    {
      readonly string name = "test" + Guid.NewGuid().ToString("N").Substring(0, 8);
      readonly string folder, server;
      Process service;

      public ServiceRun(params string[] configRows)
      {
        folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "telroZo", "Nucleus", name);
        server = Path.Combine(Path.GetTempPath(), name);
        Directory.CreateDirectory(folder);
        Directory.CreateDirectory(server);
        File.WriteAllText(Path.Combine(folder, "main.config"), $"<NucleusConfig><DBInst>{server}|praxis</DBInst></NucleusConfig>");
        foreach (string row in configRows)
          Sql("INSERT INTO Config (ConfigPar,ConfigString,ResourceName,Version) VALUES " + row);
      }

      public void Sql(string sql) => Db(db => Assert.True(db.RunSqlCmd(sql), db.LastError));
      public object Scalar(string sql) { object v = null; Db(db => v = db.RunScalarQry(sql)); return v; }

      void Db(Action<telroZo.Nucleus.Common.DBConnection.NucleusDBConn> work)
      {
        NucleusApplication app = NucleusApplication.NucleusApp;
        Assert.True(app.DBConnect(server, "praxis", "NucleusUser", ""), app.DBConnectError);
        work(app.DBConn);
        app.DBConn.Dispose();
        app.DBConn = null;
      }

      public void Start()
      {
        var psi = new ProcessStartInfo("mono", $"\"{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NucleusNetService.exe")}\" {name} main")
        {
          UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true
        };
        psi.EnvironmentVariables["MONO_IOMAP"] = "all";
        service = Process.Start(psi);
      }

      /// <summary>The first line of the console output that holds the text (Nothing at its end).</summary>
      public string WaitFor(string text)
      {
        string line;
        do { line = service.StandardOutput.ReadLine(); } while (line != null && !line.Contains(text));
        return line;
      }

      /// <summary>Presses Enter and gives back the log.</summary>
      public string Stop()
      {
        service.StandardInput.WriteLine();
        Assert.True(service.WaitForExit(20000));
        return File.ReadAllText(Path.Combine(folder, "NucleusNetmain.log"));
      }

      public void Dispose()
      {
        if (service != null && !service.HasExited) service.Kill();
        service?.Dispose();
        Directory.Delete(folder, true);
      }
    }
  }
}
