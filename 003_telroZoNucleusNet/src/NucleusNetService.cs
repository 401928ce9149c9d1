/*
 * Runs as a Windows service (or in a console for testing) that reads its data folder and config
 * name from the command line, opens an append-mode log, connects to the database and starts the
 * Nucleus HTTP(S) listener. Once the listener is running, database settings can switch on three
 * timer-driven jobs: a stored-procedure scheduler, a remote TAJ check loop and EESZT
 * technical-user processing on a 3-minute timer. The TAJ loop has at most one check in flight: a
 * tick stops its timer and starts the BackgroundWorker, and the completion handler stores the
 * result and restarts the timer. Timers, worker progress and listener events all write through
 * Log, which serialises file access on WriterLock. OnStop closes the log, then disconnects the
 * database and stops the listener.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Configuration.Install;
using System.IO;
using System.ServiceProcess;
using System.Timers;
using telroZo.Nucleus.Common;
using telroZo.Nucleus.Common.Net;
using telroZo.Nucleus.Common.OEP;
using telroZo.Nucleus.Common.DataModel;

using telroZo.Nucleus.EESZT;
using telroZo.Nucleus.Common.IF;

namespace telroZo.Nucleus.Net
{
  public class NucleusNetService : ServiceBase
  {
    private NucleusApplication NucleusApp;
    StreamWriter LogWriter;
    telroZo.Nucleus.Common.Net.NucleusNet NetService;
    System.Timers.Timer NetTimer;
    System.Timers.Timer EESZTTimer;
    EESZTService EESZT;

    System.Timers.Timer TajCheckTimer;
    BackgroundWorker TajCheckBGWorker;
    TAJInfo TAJEllenorzes;
    bool InteractiveMode;

    string OjoteUsr = "";
    string OjotePwd = "";
    string Scheduler = "";
    bool Continuous = true;
    bool RecoveryMode;
    internal object WriterLock = new object();
    private System.ComponentModel.IContainer components = null;

    public NucleusNetService()
    {
      this.InitializeComponent();
    }

    internal void TestStartupAndStop(string[] args)
    {
      // Makes Log echo to the console as well as the file, so the service can be watched when run
      // outside the Service Control Manager.
      this.InteractiveMode = true;
      this.OnStart(args);
      Console.WriteLine("\r\nA processz leállításához üssön <Enter>-t...");
      Console.ReadLine();
      this.OnStop();
    }

    protected override void OnStart(string[] args)
    {
      // The arguments passed in are replaced by the process command line, where index 0 is the
      // executable, so args[1] and args[2] are the first two user arguments.
      args = Environment.GetCommandLineArgs();
      // With fewer than two user arguments nothing is initialised, so OnStop finds LogWriter and
      // NucleusApp null and does nothing.
      if (args.Length < 3)
      {
        this.Stop();
        return;
      }

      NucleusApp = NucleusApplication.NucleusApp;
      NucleusApp.AppConfig.KeepEESZTFiles = true;
      // For example, started with "CO Main", the data lives in
      // CommonApplicationData\telroZo\Nucleus\CO, the config file is Main.config and the log is
      // NucleusNetMain.log.
      NucleusApp.AppDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\telroZo\Nucleus\" + args[1];
      NucleusApp.AppConfigFile = args[2] + ".config";

      // File.AppendText keeps earlier log content and needs the data folder to exist already.
      LogWriter = File.AppendText(NucleusApp.AppDataFolder + @"\NucleusNet" + args[2] + ".log");

      Log("--------------------------------------------------");
      Log("A Nucleus Net szolgáltatás indítása folyamatban...");

      NucleusApp.ReadConfig();
      if (NucleusApp.AppConfig.DBInst != "")
      {
        bool halt = false;
        // DBInst must split on '|' into exactly two parts, which become DBConnect's first two
        // arguments; any other count leaves halt false and the service stops.
        string[] DBInfo = NucleusApp.AppConfig.DBInst.Split('|');
        if (DBInfo.Length == 2)
        {
          if (args[1] == "CO")
            halt = NucleusApp.DBConnect(DBInfo[0], DBInfo[1], "NucleusCOUser", "<DB_CO_PASSWORD>");
          else
            halt = NucleusApp.DBConnect(DBInfo[0], DBInfo[1], "NucleusUser", "<DB_PASSWORD>");
        }
        if (halt)
        {
          Log("Az adatbázis csatlakozás rendben...");
          NucleusApplication.ConfigPar configPar_NNET = new NucleusApplication.ConfigPar("NucleusNETEnabled");
          // The listener starts only when the config string is "true", the resource is
          // "LocalService" and the version is positive; that version is passed to the NucleusNet
          // constructor.
          if (configPar_NNET.ConfigString == "true" && configPar_NNET.Resource == "LocalService" && configPar_NNET.Version > 0)
          {
            // Nucleus NET  ... 
            try
            {
              NetService = new telroZo.Nucleus.Common.Net.NucleusNet(
              configPar_NNET.Version,
              NucleusApp.DBConn.GetConfigTrue("NucleusNETUseSSL"),
              NucleusApp.DBConn.GetConfigTrue("NucleusNETFallbackPort"));
              NetService.Logging += NetService_Logging;
              NetService.StartListening();
              // A listener that failed without throwing is detected here, and its ErrorMsg is
              // logged in the else branch.
              if (NetService.ListenerIsRunning)
              {
                Log("Az HTTP(S) portfigyelés sikeresen elindult.");

                NucleusApplication.ConfigPar schedulerTimerConf = new NucleusApplication.ConfigPar("NetScheduler");
                if (schedulerTimerConf.Version > 0)
                {
                  Scheduler = schedulerTimerConf.Resource;
                  // The NetScheduler Version is the interval in milliseconds and its Resource is
                  // the procedure that NetTimerTick executes; for example, Version 60000 runs
                  // "EXEC " plus the resource once a minute.
                  NetTimer = new System.Timers.Timer(schedulerTimerConf.Version);
                  NetTimer.Elapsed += new ElapsedEventHandler(NetTimerTick);
                  NetTimer.Start();
                }

                if (NucleusApp.DBConn.GetConfigTrue("RemoteTAJCheck"))
                {
                  // távoli TAJ ellenörzés inicializálása  ...  

                  OjoteUsr = NucleusApp.DBConn.GetConfig("OjoteUSR");
                  OjotePwd = NucleusApp.DBConn.GetConfig("OjotePWD");
                  TAJEllenorzes = new TAJInfo(false);


                  // The first TAJ check is attempted one second after start; later intervals are
                  // set in TAJCheckFinished.
                  TajCheckTimer = new System.Timers.Timer(1000);
                  TajCheckTimer.Elapsed += new ElapsedEventHandler(TajCheckTimerTick);
                  TajCheckBGWorker = new BackgroundWorker();
                  TajCheckBGWorker.DoWork += new DoWorkEventHandler(TAJCheckThread);
                  TajCheckBGWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(TAJCheckFinished);
                  TajCheckBGWorker.WorkerReportsProgress = true;
                  TajCheckBGWorker.ProgressChanged += new ProgressChangedEventHandler(TAJCheckThreadLog);
                  Log("Távoli TAJ ellenőrzés inicializálva.");
                  TajCheckTimer.Start();
                }

                if (NucleusApp.DBConn.GetConfig("EESZTTechUser") == "active")
                {
                  // EESZT technikai user inicializálása ...
                  string EESZTClientCert = NucleusApp.DBConn.GetConfig("EESZTClientCert");
                  string RSAClientCert = NucleusApp.DBConn.GetConfig("RSAClientCert");
                  string SigningCert = NucleusApp.DBConn.GetConfig("SigningCert");

                  string TechUser = NucleusApp.DBConn.GetConfig("TechUser");
                  string EESZTOth = NucleusApp.DBConn.GetConfig("EESZTOth");
                  string UnitID = NucleusApp.DBConn.GetConfig("EESZTUnitID");

                  string Perm = NucleusApp.DBConn.GetConfig("EESZTTUPerm", 1);

                  NucleusApp.MainUnitID = NucleusApp.DBConn.GetConfig("SzuroUnitID"); // jogosultságokhoz ...

                  UserInfo TechUserInfo = new UserInfo(TechUser);
                  NucleusApp.SzolgaltatoAdatok = new Szolgaltato(0, NucleusApp.DBConn.GetSzolgXml(0));
                  // When SigningCert is set, it is passed along with a true flag; otherwise
                  // RSAClientCert is passed with false.
                  EESZT = new telroZo.Nucleus.EESZT.EESZTService(EESZTClientCert, TechUserInfo, false, "MD", "E" + EESZTOth, UnitID, 0,
                        SigningCert.Length > 0 ? SigningCert : RSAClientCert, SigningCert.Length > 0);
                  if (Perm.Length > 0)
                  {
                    Log("Technikai user beküldés limitálva a " + Perm + " szolgáltatókra.");
                    EESZT.SetSzolgPermissions(Perm);
                  }

                  // A failed login is only logged here; EESZTTimer_Elapsed logs in again whenever
                  // it runs its body and finds no valid SAML ticket.
                  DoTechnicalLogin(TechUser, EESZT);

                  Log("EESZT technikai user funkciók inicializálva.");
                  // With an empty "Jaroka" setting, both flags are true and every timer tick
                  // processes EESZT tasks; otherwise a tick proceeds only when a Jaroka sync
                  // reports something.
                  RecoveryMode = Continuous = NucleusApp.DBConn.GetConfig("Jaroka") == "";
                  EESZTTimer = new System.Timers.Timer(3 * 60 * 1000); // 3 perces időzítéssel ...
                  EESZTTimer.Elapsed += new ElapsedEventHandler(EESZTTimer_Elapsed);
                  EESZTTimer.Start();
                  // Runs the first batch at once instead of waiting for the first 3-minute tick.
                  EESZT.ProcessTasks();
                }
              }
              else
              {
                Log(NetService.ErrorMsg);
                Log("Az HTTP(S) portfigyelés elindítása sikertelen, a szolgáltatás leáll...");
                Stop();
              }
            }
            catch (Exception ex)
            {
              Log(ex.Message);
              Log("Az HTTP(S) portfigyelés elindítása sikertelen, a szolgáltatás leáll...");
              Stop();
            }
          }
          else
          {
            Log("Az HTTP(S) portfigyelés adatai hiányoznak, a szolgáltatás leáll...");
            Stop();
          }

          // This runs whenever the database connection succeeded, whatever happened in the
          // listener branch above.
          NucleusApplication.ConfigPar configPar_Medio = new NucleusApplication.ConfigPar("Medio");
          if (configPar_Medio.Name != null)
          {
            NucleusApp.InitializeMedio(configPar_Medio.Resource, configPar_Medio.ConfigString);
            if (NucleusApp.MedioAPI != null)
            {
              Log("Medio GlobalAPI csatlakozva.");
              // Version 2 enables personal-data updates only, and version 3 or higher also enables
              // creation.
              NucleusApp.MedioAPI.PersDataUpdateEnabled = configPar_Medio.Version > 1;
              NucleusApp.MedioAPI.PersDataCreateEnabled = configPar_Medio.Version > 2;
            }
          }
        }
        else
        {
          Log("Az adatbázis csatlakozás nem jött össsze, a szolgáltatás leáll...");
          Stop();
        }
      }
      else
      {
        Log("Az adatbázis konfiguráció hiányos, a szolgáltatás leáll...");
        Stop();
      }
    }
    protected override void OnStop()
    {
      // The stop message is written before the writer is cleared, because Log silently drops
      // messages once LogWriter is null.
      if (LogWriter != null)
      {
        Log("A Nucleus Net szolgáltatás leállítva.");
        LogWriter.Flush();
        LogWriter.Close();
        LogWriter.Dispose();
        LogWriter = null;
      }

      if (NucleusApp != null)
      {
        NucleusApp.DBConn?.Disconnect();
        NucleusApp.DBConn?.Dispose();
        NucleusApp = null;

        // The listener is shut down only inside the NucleusApp branch, after the database has been
        // disconnected.
        if (NetService != null)
        {
          NetService.StopListening();
          NetService.Logging -= NetService_Logging;
          NetService.Dispose();
          NetService = null;
        }
      }
    }
    private void NetTimerTick(object sender, EventArgs e)
    {
      // A zero return from RunSqlCmdID counts as success.
      if (NucleusApp.DBConn.RunSqlCmdID("EXEC " + Scheduler) == 0)
        Log("Ütemezett feladatok végrehajtva.");
      else
        Log("Az ütemezett feladatok végrehajtása közben hiba lépett fel.");
    }
    private void NetService_Logging(object sender, NetEventArgs e)
    {
      Log($"HTTP(S): {e.Message}\t{e.HTTPResponse}");
    }
    /// <summary>
    /// Console output is independent of the file, and it still appears after the file writer has
    /// been closed.
    /// </summary>
    private void Log(string logStr)
    {
      if (InteractiveMode)
        Console.WriteLine(logStr);
      if (LogWriter != null)
        lock (WriterLock)
        {
          try
          {
            LogWriter.WriteLine($"{DateTime.Now.ToString("yyyy.MM.dd HH:mm:ss")}: {logStr}");
            LogWriter.Flush();
          }
          catch
          { }
        }
    }
    protected override void Dispose(bool disposing)
    {
      if (disposing)
      {
        NetTimer?.Dispose();
        EESZTTimer?.Dispose();
        TajCheckTimer?.Dispose();
        TajCheckBGWorker?.Dispose();
        NetService?.Dispose();
        LogWriter?.Dispose();
        components?.Dispose();
      }
      base.Dispose(disposing);
    }

    // EESZT technikai user műveletei...
    private bool DoTechnicalLogin(string user, EESZTService eeszt)
    {
      string Error;
      if (eeszt.Login(user, out Error))
      {
        Log("Technikai user bejelentkezve: " + eeszt.SAMLUserID + " - " + eeszt.SAMLUserName);
        return true;
      }
      else
      {
        Log("Sikertelen technikai user (" + user + ") bejelentkezés: " + Error);
        return false;
      }
    }

    private void EESZTTimer_Elapsed(object sender, ElapsedEventArgs e)
    {
      // The non-short-circuit | makes both the event and document syncs run on every tick, even
      // when the first returns true, while || skips both syncs when RecoveryMode is already set.
      if (RecoveryMode || Jaroka.SyncEsemenyek("EESZT.dbo.") | Jaroka.SyncDokumentumok("EESZT.dbo."))
      {
        // In non-continuous mode, this clears the flag so the next tick depends on the syncs
        // again.
        RecoveryMode = Continuous;
        if (!Continuous)
          Log("Új interfész események feldogozása...");

        // The renewal logs in again as the user on the current ticket.
        if (!EESZT.HasValidSAML || EESZT.SAMLExpirationWarrning)
        {
          Log("SAML jegy megújítása szükséges.");
          if (!DoTechnicalLogin(EESZT.SAMLUserID, EESZT))
          {
            // A failed renewal forces the next tick straight into this block, bypassing the syncs,
            // so the login is retried.
            RecoveryMode = true;
            return;
          }
        }
        // Skipping while the worker is busy keeps batches from overlapping.
        if (!EESZT.WorkerIsBusy)
        {
          Log("EESZT kommunikációs feldolgozó indítása...");
          EESZT.ProcessTasks();
        }
      }
    }
    #region Távoli TAJ ellenörzés

    /// <summary>
    /// Doubles single quotes for SQL string literals and turns null into an empty string; for
    /// example, O'Neil becomes O''Neil.
    /// </summary>
    private static string SqlEscape(object value)
    {
      return value?.ToString()?.Replace("'", "''") ?? "";
    }

    private void TajCheckTimerTick(object sender, EventArgs e)
    {
      if (!TajCheckBGWorker.IsBusy)
      {
        // A null row means nothing is waiting, and the timer keeps ticking.
        object[] TAJRow = NucleusApp.DBConn.RunSqlToRow("SELECT TOP(1) TAJ,USR,PWD FROM vwTAJsToCheck");
        if (TAJRow != null)
        {
          // A non-null value skips the remote request and records TranKod "X" with the stored
          // value.
          object Jogviszony = NucleusApp.DBConn.RunScalarQry($"EXEC spGetJogviszony '{SqlEscape(TAJRow[0])}'");
          string TAJ11 = telroZo.Nucleus.Common.DataModel.Base.TAJ.ToTaj11((string)TAJRow[0]);

          if (Jogviszony == null)
          {
            // Stopping the timer before starting the worker prevents further ticks;
            // TAJCheckFinished restarts it.
            TajCheckTimer.Stop();
            // DBNull user or password columns fall back to the configured defaults.
            TajCheckBGWorker.RunWorkerAsync(new TAJCheckTask(TAJ11, 0,
              TAJRow[1] is DBNull ? OjoteUsr : (string)TAJRow[1],
              TAJRow[2] is DBNull ? OjotePwd : (string)TAJRow[2]));
          }
          else
            NucleusApp.DBConn.RunSqlCmdID($"EXEC spTAJCheck '{SqlEscape(TAJ11)}','X','{SqlEscape(Jogviszony)}','0','Már volt az adott napon ellenőrizve.'");
        }
      }
    }

    private void TAJCheckThread(object sender, DoWorkEventArgs e)
    {
      // a szállal történő tevékenység, meghívó fv ...
      BackgroundWorker worker = sender as BackgroundWorker;
      TAJCheckTask request = (TAJCheckTask)e.Argument;
      TAJInfoRes infoResult;

      // Only TAJ numbers that pass Person.TAJCheckCDV are sent; the rest are recorded with HibaKod
      // "-2" and no request is made.
      if (Person.TAJCheckCDV(request.TAJ, false))
      {
        worker.ReportProgress(0, "Kérés küldése: getTajInfo(" + request.TAJ + ")");
        try
        {
          infoResult = TAJEllenorzes.getTajInfo(request);
        }
        catch (Exception ex)
        {
          // An exception becomes a result with HibaKod "-1", which makes TAJCheckFinished wait 45
          // seconds before the next row.
          infoResult = new TAJInfoRes(request.TAJ, request.Prx)
          {
            TranKod = "Hiba",
            HibaKod = "-1",
            Kozlemeny = ex.Message
          };
        }
        // Progress value 0 marks a normal reply and 1 an error; TAJCheckThreadLog logs both the
        // same way.
        if (infoResult.HibaKod == "0")
          worker.ReportProgress(0, $"Válasz: {infoResult.TranKod}, {infoResult.TAJ}, {infoResult.Jogviszony}");
        else
          worker.ReportProgress(1, $"A kérés során hiba lépett fel: {infoResult.HibaKod}, {infoResult.Kozlemeny}");
        
        e.Result = infoResult;
      }
      else
      {
        infoResult = new TAJInfoRes(request.TAJ, request.Prx)
        {
          Jogviszony = "0",
          HibaKod = "-2",
          TranKod = "X",
          Kozlemeny = "Nem valós TAJ, ellenőrzés kihagyva."
        };
        worker.ReportProgress(1, $"{infoResult.TAJ} - {infoResult.Kozlemeny}");
      }
      e.Result = infoResult;
    }

    private void TAJCheckThreadLog(object sender, ProgressChangedEventArgs e)
    {
      // Progress events run outside DoWork, so worker messages reach the shared log through here.
      Log($"[Távoli TAJ ell.] {e.UserState}");
    }

    private void TAJCheckFinished(object sender, RunWorkerCompletedEventArgs e)
    {
      TAJInfoRes infoResult = (TAJInfoRes)e.Result;

      if (e.Error == null)
      {
        // Every result, including skipped or failed ones, is written back, presumably so the row
        // leaves vwTAJsToCheck.
        NucleusApp.DBConn.RunSqlCmdID("EXEC spTAJCheck '" + SqlEscape(infoResult.TAJ) + "','" + SqlEscape(infoResult.TranKod) + "','" + SqlEscape(infoResult.Jogviszony) + "','" + SqlEscape(infoResult.HibaKod) + "','" + SqlEscape(infoResult.Kozlemeny) + "'");

        // ha a TAJInfo válaszban hiba jött vissza, akkor időzítsünk hosszabbra a visszazárás előtt.
        TajCheckTimer.Interval = infoResult.HibaKod == "-1" ? 45000 : 5000;
        // Re-arms the loop; for example, HibaKod "-2" or "0" waits 5000 ms and "-1" waits 45000
        // ms.
        TajCheckTimer.Start();
      }
    }
    #endregion

    #region Component Designer generated code
    /// <summary>
    /// Sets ServiceName to "NucleusNetService" before the base class uses it.
    /// </summary>
    private void InitializeComponent()
    {
      this.components = new System.ComponentModel.Container();
      this.ServiceName = "NucleusNetService";
    }
    #endregion
  }
}
