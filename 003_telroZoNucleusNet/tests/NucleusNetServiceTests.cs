using System;
using System.Collections;
using System.Configuration.Install;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.ServiceProcess;
using telroZo.Nucleus;
using telroZo.Nucleus.Net;
using Xunit;

namespace NucleusNetService.Tests
{
  /// <summary>
  /// The service started from a console with its folder and configuration, as the README says:
  /// NET job 1 (start, Enter stops), 2 (HTTP listener), 3 (scheduled SQL job), 4 (remote TAJ check), 5 (EESZT technical
  /// user), 6 (Medio connection); and job 7, the installer.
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
        // A client that closes before reading the answer is logged with its request line.
        using (var early = new System.Net.Sockets.TcpClient("127.0.0.1", port))
        {
          byte[] ask = System.Text.Encoding.ASCII.GetBytes("GET /status?korai HTTP/1.1\r\nHost: 127.0.0.1\r\n\r\n");
          early.GetStream().Write(ask, 0, ask.Length);
        }
        Assert.Contains("GET /status (127.0.0.1)", run.WaitFor("HTTP(S):"));
        Assert.Contains("GET /status?korai (127.0.0.1)", run.WaitFor("HTTP(S):"));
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
    public void EESZTTechnicalUserLogsInAgainAndSendsTheInterfaceRows()
    {
      // EESZT is down at the start (nothing answers at its address yet), so the first login fails.
      int port = FreePort();
      using (var run = new ServiceRun($"('NucleusNETEnabled','true','LocalService',{FreePort()})", "('EESZTTechUser','active',NULL,NULL)",
        "('TechUser','TECHUSER',NULL,NULL)", $"('EESZTURL','http://127.0.0.1:{port}/',NULL,NULL)", "('Jaroka','true',NULL,NULL)"))
      {
        // The outpatient system writes a care event and a document into the interface database EESZT on the practice's server.
        run.Interface("CREATE TABLE Esemenyek (ID INT IDENTITY(1,1) PRIMARY KEY, RefID BIGINT NOT NULL, Praxis INT NULL, Szinkronizalva DATETIME NULL)");
        run.Interface("CREATE TABLE Dokumentumok (ID INT IDENTITY(1,1) PRIMARY KEY, RefID BIGINT NOT NULL, Praxis INT NULL, ImgID BIGINT NOT NULL, Szinkronizalva DATETIME NULL)");
        run.Interface("INSERT INTO Esemenyek (RefID, Praxis) VALUES (4711, 1)");
        run.Interface("INSERT INTO Dokumentumok (RefID, Praxis, ImgID) VALUES (4712, 1, 88)");
        run.Start();
        Assert.StartsWith("Sikertelen technikai user (TECHUSER) bejelentkezés", run.WaitFor("technikai user ("));
        Assert.Equal("EESZT technikai user funkciók inicializálva.", run.WaitFor("EESZT technikai"));
        using (var eeszt = new EESZTStandIn.EESZTServer(port, "TECHUSER", "Technikai felhasználó"))
        {
          // The 3-minute tick queues the new rows, logs the technical user in again and sends the queue.
          Assert.NotNull(run.WaitFor("Új interfész események"));
          Assert.Equal("Technikai user bejelentkezve: TECHUSER - Technikai felhasználó", run.WaitFor("Technikai user bejelentkezve"));
          Assert.NotNull(run.WaitFor("EESZT kommunikációs feldolgozó indítása"));
          for (int i = 0; i < 100 && eeszt.Submissions.Count < 2; i++) System.Threading.Thread.Sleep(200);
          run.Stop();
          Assert.Equal(new[] { "KS 4711 0", "ES 4712 88" }, eeszt.Submissions.Select(t => $"{t.Attribute("Type").Value} {t.Attribute("RefID").Value} {t.Attribute("ImgID").Value}"));
          Assert.Equal(0L, Convert.ToInt64(run.Scalar("SELECT COUNT(*) FROM EESZT.dbo.Esemenyek WHERE Szinkronizalva IS NULL")));
          Assert.Equal(2L, Convert.ToInt64(run.Scalar("SELECT COUNT(*) FROM EESZTTasks WHERE Status=1")));
        }
      }
    }

    [Fact]
    public void NET03_NetSchedulerRunsTheNamedProcedureOnItsTimer()
    {
      using (var run = new ServiceRun($"('NucleusNETEnabled','true','LocalService',{FreePort()})", "('NetScheduler','true','spNapiFeladat',300)",
        "('Futasok',NULL,NULL,0)"))
      {
        run.Sql("CREATE PROCEDURE spNapiFeladat AS UPDATE Config SET Version = Version + 1 WHERE ConfigPar = 'Futasok'");
        run.Start();
        Assert.Equal("Ütemezett feladatok végrehajtva.", run.WaitFor("Ütemezett"));
        Assert.Equal("Ütemezett feladatok végrehajtva.", run.WaitFor("Ütemezett"));
        run.Stop();
        Assert.True(Convert.ToInt32(run.Scalar("SELECT Version FROM Config WHERE ConfigPar = 'Futasok'")) >= 2);
      }
    }

    [Fact]
    public void NET06_MedioConnectsToItsStandIn()
    {
      using (var medio = new Medio.MedioServer(0))
      using (var run = new ServiceRun($"('NucleusNETEnabled','true','LocalService',{FreePort()})", $"('Medio','','{medio.Url}',3)"))
      {
        run.Start();
        Assert.Equal("Medio GlobalAPI csatlakozva.", run.WaitFor("Medio"));
        run.Stop();
        Assert.Equal(new[] { "GET /globalapi/" }, medio.Requests());
      }
    }

    [Fact]
    public void NET07_InstallerNamesTheServiceAfterServicename()
    {
      // installutil /servicename=… hands the switch to the installer as the context's "servicename" (Mono's
      // InstallContext keeps switches unparsed, so the context is given as parsed). Mono has no service manager:
      // the base installers register nothing here.
      var installer = new ProjectInstaller { Context = new InstallContext() };
      installer.Context.Parameters["servicename"] = "Nucleus Net Rendelo2";
      installer.Install(new Hashtable());
      ServiceInstaller service = installer.Installers.OfType<ServiceInstaller>().Single();
      Assert.Equal(new[] { "Nucleus Net Rendelo2", "Nucleus Net Rendelo2" }, new[] { service.ServiceName, service.DisplayName });

      // Without the switch the service keeps its own name.
      var plain = new ProjectInstaller { Context = new InstallContext() };
      plain.Install(new Hashtable());
      Assert.Equal("Nucleus Net Service", plain.Installers.OfType<ServiceInstaller>().Single().ServiceName);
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
      System.Threading.Tasks.Task<string> reading;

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

      /// <summary>Runs SQL in the database EESZT of the practice's server, as the outpatient system writes its interface.</summary>
      public void Interface(string sql)
      {
        using (var db = new telroZo.DBConn.DBClient(telroZo.Nucleus.Common.DBTypes.SqlServer, "System.Data.SqlClient", $"Data Source={server};Initial Catalog=EESZT"))
          Assert.True(db.Open() && db.RunSqlCmd(sql), db.LastError);
      }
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

      /// <summary>
      /// The first line of the console output that holds the text (null at its end, or when none came in 4 minutes:
      /// a tick of the EESZT timer comes every 3).
      /// </summary>
      public string WaitFor(string text)
      {
        DateTime until = DateTime.Now.AddMinutes(4);
        string line;
        do
        {
          reading = reading ?? service.StandardOutput.ReadLineAsync();
          if (!reading.Wait(until > DateTime.Now ? until - DateTime.Now : TimeSpan.Zero)) return null;
          line = reading.Result;
          reading = null;
        } while (line != null && !line.Contains(text));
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
