using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.InteropServices;

namespace SYDAZA.SMGR
{
  public enum SMGRClientState {
  RUNNING,
  STOPPED
  }
 
  public enum SMGRCommand {
    NONE,
    STOP,
    DEBUG
    }
// SMGR-Client class
// Singleton; all methods static
// read .i.txt for INI values
// write .s.txt for RUNNING, STOPPED
// read .c.txt for STOP, DEBUG
// write .l.txt for log entries with time
// write .n.txt for NoCheck-time 
  public class SMGRClient
  {
    private static SMGRClient singleton = new SMGRClient();
    // cLastError contains last error text
    private string cLastError = "";
    private string cDebug = "";
    // log- and status-file handling
    private string cVersion = "";
    private string cMachineName = "";
    private string cServicesDirectory = "";
    private string cSmgrId = "";
    private SMGRClientState eState = SMGRClientState.STOPPED;
    private DateTime tStateTime = DateTime.MinValue;
    // INI values
    private DateTime tIniFileLastChange = DateTime.MinValue;
    private TimeSpan tsStateWriteInterval = new TimeSpan(0,0,5);
    private TimeSpan tsLogWriteInterval = new TimeSpan(0,0,5);
    private int nLogMaxLines = 1000;
    private int nLogMaxFiles = 15;
    // intern log handling
    FileStream fsIntLog;
    StreamWriter swIntLog;
    // Software data
    bool lInit = false;
    bool lActive = false;
    FileInfo fiAssembly;
    int nProcessId = -1;
    // File handling
    FileInfo fiIniFile = null;
    FileInfo fiStateFile = null;
    FileInfo fiCommandFile = null;
    FileInfo fiNoCheckFile = null;
    FileInfo fiLogFile = null;
    // state and log file write/check time
    private DateTime tStateLastWrite = DateTime.MinValue;
    private DateTime tLogLastWrite = DateTime.MinValue;
    int nLogWrittenLines = 0;    
    // log file in memory
    private List<string> aLogCache = new List<string>();
    // Singleton
    private SMGRClient() {}      

    private void IntLog(string cLogText)
    {
      try {
        if (swIntLog != null) {
          string cTime = DateTime.Now.ToString("dd.MM.yyyy - HH:mm:ss");
          cLogText = cTime + ": " + cLogText;
          swIntLog.WriteLine(cLogText);
          swIntLog.Flush();
        }
      }
      catch (Exception E)
      {      
        // The prefix names InitPrv for errors from any caller of IntLog; failures here only set
        // cLastError.
        string cError = "InitPrv() exception - " + E.GetType().Name + " - " + E.Message;
        cLastError = cError;
      }
    }

    // == 'reflective' methods ==
    // Read files from SERVICES according to assembly filename without extension. Base/Multiclub and machine name are used also
    // - cNetdmain              : e.g. 'C\NETDMAIN\'
    // - cMultiClub             : empty or club name
    private bool InitPrv(string cNetdMain, string cMultiClub)
    {
      try {
        if (!lInit) {
         // get Assembly
         fiAssembly = new FileInfo(Assembly.GetEntryAssembly().Location);
         // start internal log
         string cIntLogFilename = fiAssembly.Directory.FullName + "\\fennonex.txt";
         // FileMode.Create truncates the internal log on every start of the process.
         fsIntLog = new FileStream(cIntLogFilename, FileMode.Create, FileAccess.Write);
         swIntLog = new StreamWriter(fsIntLog);
                  
         IntLog("Init");
         // The log is not active yet, so this and the following LogPrv lines only go to the cache
         // and reach the log file at the end of Init.
         LogPrv("SMGRClient Init");
          
         // write start values
         IntLog("NetdMain: " + cNetdMain);
         IntLog("MultiClub: " + cMultiClub);
         // write assembly file values
         IntLog("Assembly: " + fiAssembly.FullName);
         LogPrv("- Assembly: " + fiAssembly.FullName);
         nProcessId = Process.GetCurrentProcess().Id;
         IntLog("ProcId: " + nProcessId.ToString());
         LogPrv("- ProcId: " + nProcessId.ToString());
         cVersion  = fiAssembly.LastWriteTime.ToString("dd-MM-yyyy HH:mm:ss");
         IntLog("Version: " + cVersion);
         LogPrv("- Version: " + cVersion);
         
         // get machine name
         cMachineName = System.Environment.MachineName.ToLower();
         IntLog("MachineName: " + cMachineName);
         LogPrv("- MachineName: " + cMachineName);
         
         // ID of SMGR for files
         cSmgrId = fiAssembly.Directory.Name.ToLower();
         IntLog("SMGR ID: " + cSmgrId); 
         
         // SERVICES path
         cServicesDirectory = cNetdMain + "SERVICES\\";
         if (cMultiClub.Length > 0) {
           cServicesDirectory = cServicesDirectory + cMultiClub + "\\";
         }
         cServicesDirectory = cServicesDirectory + cMachineName + "\\";
         IntLog("Services Directory: " + cServicesDirectory);

         // check INI file
         string cFile;
         cFile = cServicesDirectory + cSmgrId + ".i.txt";
         IntLog("INI filepath: " + cFile);
         fiIniFile = new FileInfo(cFile);
         // Without the INI file the client stays inactive, but lInit is still set, so a later Init
         // call does not retry before Stop.
         if (fiIniFile.Exists) {
           IntLog("INI found");
                     
           // file names
           cFile = cServicesDirectory + cSmgrId + ".s.txt";
           IntLog("State filepath: " + cFile);
           fiStateFile = new FileInfo(cFile);
           cFile = cServicesDirectory + cSmgrId + ".l.txt";
           IntLog("Log filepath: " + cFile);
           fiLogFile = new FileInfo(cFile);
           cFile = cServicesDirectory + cSmgrId + ".c.txt";
           IntLog("Command filepath: " + cFile);
           fiCommandFile = new FileInfo(cFile);
           cFile = cServicesDirectory + cSmgrId + ".n.txt";
           IntLog("NoCheck filepath: " + cFile);
           fiNoCheckFile = new FileInfo(cFile);
           
           // read INI file if exists
           IntLog("Read ini file");
           ReadINIFile();
           
           // remove old command file if exists
           if (fiCommandFile.Exists) {
             IntLog("Delete old command file");
             fiCommandFile.Delete();
           }
           
           // move old log file to archive, will be reopend with next write
           IntLog("Move old log to archive");
           // Archiving runs before the first write so each run starts a fresh .l.txt, and its
           // line count starts at zero.
           LogFileToArchiv();
           nLogWrittenLines = 0;
           
           // create/write first values
           IntLog("SMGR client active");
           eState = SMGRClientState.RUNNING;
           tStateTime = DateTime.Now;
           lActive = true;
           IntLog("Write first state file");
           // Sets the first state write time; the WriteLogFile call below then flushes the cached
           // start lines.
           CheckPrv();
           IntLog("Write log file");
           WriteLogFile();
         }
         else {
           IntLog("- INI not found");
         }      
         lInit = true;
        }
      } 
      catch (Exception E)
      {
        string cError = "InitPrv() exception - " + E.GetType().Name + " - " + E.Message;
        cLastError = cError;
        IntLog(cError);
      }
      return (lActive);            
    }

    // Check for state of SMGR, SMGR could write debug etc. Reload ini if changed, write state file if necessary, write logfile if needed, return command 
    private SMGRCommand CheckPrv()
    {
      // Every check is a no-op until Init has found the INI file.
      if (!lActive)
        return SMGRCommand.NONE;
        
      // return value
      SMGRCommand eCommand = SMGRCommand.NONE;      
      try {
        // read INI-file, if changed
        fiIniFile.Refresh();
        // Only a newer write time triggers a reload; ReadINIFile stores the time it read.
        if (tIniFileLastChange < fiIniFile.LastWriteTime) {
          IntLog("New INI found");
          ReadINIFile();
        }

        // check for writing state file
        if (DateTime.Now > (tStateLastWrite + tsStateWriteInterval)) {
          WriteStatusFile();
          tStateLastWrite = DateTime.Now;
        }
      
        // check for writing log file
        if (DateTime.Now >= (tLogLastWrite + tsLogWriteInterval)) {
          WriteLogFile();
          tLogLastWrite = DateTime.Now;
        }
        
        // check for command file
        fiCommandFile.Refresh();
        if (fiCommandFile.Exists) {
          IntLog("Command file found");
          string cCommand = "";
          using (FileStream fsCommand = fiCommandFile.Open(FileMode.Open, FileAccess.Read))
          {
            using (StreamReader srCommand = new StreamReader(fsCommand))
            {
              // Only the first line counts; anything other than exactly "STOP" or "DEBUG"
              // (including null for an empty file) yields NONE, and the file is deleted either
              // way.
              cCommand = srCommand.ReadLine();
            }
          }
          IntLog("- Command text: " + cCommand);
          fiCommandFile.Delete();
          // read command file and process STOP DEBUG
          switch(cCommand) {
            case "STOP":
              IntLog("- Command: STOP");
              eCommand = SMGRCommand.STOP;
              break;
            case "DEBUG":
              IntLog("- Command: DEBUG");
              eCommand = SMGRCommand.DEBUG;
              break;
            default:
              break;
          }
        }
        
        // check for NoCheck-File
        fiNoCheckFile.Refresh();
        // Any NoCheck file is removed on the next Check, so a pause written by NoCheck lasts only
        // until this process checks again.
        if (fiNoCheckFile.Exists) {
            // remove file, as lCheckUntil would prohibit notifier checking 
            fiNoCheckFile.Delete();
        }
      }
      catch (Exception E)
      {
        string cError = "CheckPrv() exception - " + E.GetType().Name + " - " + E.Message;
        cLastError = cError;
        IntLog(cError);
      }
      
      return eCommand;
    }

    // Write NoCheck file with default time
    private void NoCheckPrv()
    {
      if (!lActive)
        return;
        
      // 5 minute default no check
      NoCheckPrv(new TimeSpan(0, 5, 0));
    }

    // Write NoCheck file
    private void NoCheckPrv(TimeSpan tsNoCheck)
    {
      if (!lActive)
        return;
 
      try {
        IntLog("NoCheck");
        // The seconds are truncated for the log only; the file holds the full end time.
        IntLog("- " + ((long)tsNoCheck.TotalSeconds).ToString() + " seconds");
        DateTime tTime = DateTime.Now + tsNoCheck;
        string cTime = tTime.ToString("dd-MM-yyyy HH:mm:ss");
        IntLog("- Till: " + cTime);

        using (FileStream fsCheckUntil = fiNoCheckFile.Open(FileMode.Create, FileAccess.Write))
        {
          using (StreamWriter swCheckUntil = new StreamWriter(fsCheckUntil))
          {
            swCheckUntil.WriteLine(cTime);
          }
        }
      }
      catch (Exception E)
      {
        string cError = "NoCheckPrv() exception - " + E.GetType().Name + " - " + E.Message;
        cLastError = cError;
        IntLog(cError);
      }
    }

    // Log text with timestamp, write logfile if lActive and needed, clear logcache if more than 100 exist (if e.g. not initiated)
    private void LogPrv(string cLogText)
    {
      LogPrv(cLogText, true);
    }

    private void LogPrv(string cLogText, bool lAddTime)
    {
      try {
        // add time and add text to log cache, even if not active
        if (cLogText.Length > 0) {
          // Caps the cache while inactive: past 100 entries everything cached so far is dropped
          // and replaced by a marker line. While active, the next write takes every cached line.
          if (!lActive && aLogCache.Count > 100) {
            aLogCache.Clear();
            aLogCache.Add("=== log cache clear ===");
          }
          string cLogTime = cLogText;
          if(lAddTime) {
            cLogTime = DateTime.Now.ToString("dd.MM.yyyy - HH:mm:ss") + ": " + cLogTime;
          }
          aLogCache.Add(cLogTime);
        }

        // log not active, log text is cached 
        if (!lActive)
          return;
        
        // check for writing log file
        if (DateTime.Now >= (tLogLastWrite + tsLogWriteInterval)) {
          WriteLogFile();
          tLogLastWrite = DateTime.Now;
        }
      }
      catch (Exception E)
      {
        string cError = "LogPrv() exception - " + E.GetType().Name + " - " + E.Message;
        cLastError = cError;
        IntLog(cError);
      }
    }
 
    // Stop log system
    private void StopPrv()
    {
      if (!lInit)
        return;

      // Both flags are cleared first, so Stop runs once and a later Init reopens everything.
      bool lWasActive = lActive;
      lInit = false;
      lActive = false;
      try {
        IntLog("Stop");
        // The final STOPPED state and pending log lines are written before the internal log is
        // closed; without the INI file there are none, and only the internal log is closed.
        if (lWasActive) {
          eState = SMGRClientState.STOPPED;
          tStateTime = DateTime.Now;
          WriteStatusFile();
          WriteLogFile();
        }
      }
      catch (Exception E)
      {
        IntLog("StopPrv() exception - " + E.GetType().Name + " - " + E.Message);
      }
      // The internal log is closed even if writing the state or log file failed above.
      try {
        swIntLog.Flush();
        fsIntLog.Flush();
        swIntLog.Close();
        fsIntLog.Close();
      }
      finally {
        swIntLog = null;
        fsIntLog = null;
      }
    }

    // read INI file and use parameters
    private void ReadINIFile () {
      // save last change to not read many times same file
      tIniFileLastChange = fiIniFile.LastWriteTime;
    
      int n = 0;
  
      // use values in INI
      // [Service]
      // StatusWriteInterval=1
      // LogWriteInterval=1
      // LogMaxLines=1000
      // LogMaxFiles=15
      n=0;
      StringBuilder sbValue1 = new StringBuilder(100);
      // The default "0" means a missing key is rejected by the n > 0 test and the current value is
      // kept; values are seconds, e.g. 10 gives a 10 second interval.
      GetPrivateProfileString("Service", "StatusWriteInterval", "0", sbValue1, 100, fiIniFile.FullName);
      if (Int32.TryParse(sbValue1.ToString(), out n)) {
        if (n > 0) {
          tsStateWriteInterval = new TimeSpan(0,0,n);
          IntLog("- Status write interval: " + (long)tsStateWriteInterval.TotalSeconds +  " seconds");
        }
        else {
          IntLog("- Error: Status write interval");
        }
      }

      n=0;
      StringBuilder sbValue2 = new StringBuilder(100);
      GetPrivateProfileString("Service", "LogWriteInterval", "0", sbValue2, 100, fiIniFile.FullName);
      if (Int32.TryParse(sbValue2.ToString(), out n)) {
        if (n > 0) {
          tsLogWriteInterval = new TimeSpan(0,0,n);
          IntLog("- Log write interval: " + (long)tsLogWriteInterval.TotalSeconds +  " seconds");
        }
        else {
          IntLog("- Error: Log write interval");
        }
      }

      n=0;
      StringBuilder sbValue3 = new StringBuilder(100);
      GetPrivateProfileString("Service", "LogMaxLines", "0", sbValue3, 100, fiIniFile.FullName);
      if (Int32.TryParse(sbValue3.ToString(), out n)) {
        if (n > 0) {
          nLogMaxLines = n;
          IntLog("- Log max lines: " + nLogMaxLines.ToString());
        }
        else {
          IntLog("- Error: Log max lines");
        }
      }

      n=0;
      StringBuilder sbValue4 = new StringBuilder(100);
      GetPrivateProfileString("Service", "LogMaxFiles", "0", sbValue4, 100, fiIniFile.FullName);
      if (Int32.TryParse(sbValue4.ToString(), out n)) {
        if (n > 0) {
          nLogMaxFiles = n;
          IntLog("- Log max files: " + nLogMaxFiles.ToString());
        }
        else {
          IntLog("- Error: Log max files");
        }
      }
    }
				
    // write status file
    public void WriteStatusFile()
    {
      // Create truncates, so the state file always holds exactly the seven lines written below.
      using (FileStream fsStatus = fiStateFile.Open(FileMode.Create, FileAccess.Write))
      {
        using (StreamWriter swStatus = new StreamWriter(fsStatus))
        {
          // write version date from assembly DLL
          swStatus.WriteLine(cVersion);
          // write running/stopped
          if (eState == SMGRClientState.RUNNING) { 
            swStatus.WriteLine("RUNNING");
          }
          else {
            swStatus.WriteLine("STOPPED");
          }
          // write state-change time
          string cLogTime = tStateTime.ToString("dd-MM-yyyy HH:mm:ss");
          swStatus.WriteLine(cLogTime);
          // write machine name
          swStatus.WriteLine(cMachineName);
          // write process id
          swStatus.WriteLine(nProcessId.ToString());
          // write for compatibility
          swStatus.WriteLine("0");
          // write assembly name
          swStatus.WriteLine(fiAssembly.FullName);
        }
      }
    }

    // Write log file
    private void WriteLogFile()
    {
      if (aLogCache.Count > 0) {
        // Rotation is checked before appending, so a file can exceed nLogMaxLines by up to one
        // cache flush before it is archived.
        if (nLogWrittenLines >= nLogMaxLines) {
          // log archive
          LogFileToArchiv();
          nLogWrittenLines = 0;
        }
        // append log
        using (FileStream fsLog = fiLogFile.Open(FileMode.OpenOrCreate, FileAccess.Write))
        {
          // OpenOrCreate does not truncate, so seeking to the end turns the open into an append.
          fsLog.Seek(0, SeekOrigin.End);
          using (StreamWriter swLog = new StreamWriter(fsLog))
          {
            foreach(string s in aLogCache)
            {
              swLog.WriteLine(s);
              nLogWrittenLines++;
            }
            aLogCache.Clear();
          }
        }
        // Also set here so callers that flush outside the interval check (Init, Stop) restart the
        // write interval.
        tLogLastWrite = DateTime.Now;
      }
    }
    
    // Rename older log-file according to clock
    private void LogFileToArchiv()
    {
      // move log 
      fiLogFile.Refresh();
      if (fiLogFile.Exists) {
        // rename log
        string cLogfile = cServicesDirectory + cSmgrId + "." + DateTime.Now.ToString("yyyyMMdd.HHmmss") + ".l.txt";
        // The archive name has second resolution, so two rotations within the same second make
        // File.Move throw because the target exists; the exception is caught by the calling
        // Check/Log/Init wrapper and the current log keeps growing.
        File.Move(fiLogFile.FullName, cLogfile);
                            
        // delete oldest log files
        string[] aFiles = Directory.GetFiles(cServicesDirectory, cSmgrId + ".*.l.txt", SearchOption.TopDirectoryOnly);
        // load in list
        List<string> aFileList = new List<string>(aFiles);
        // sort: oldest first
        aFileList.Sort();

        // delete oldest
        while (aFileList.Count > nLogMaxFiles) {
          string cOldestFile = aFileList[0];
          File.Delete(cOldestFile);
          aFileList.RemoveAt(0);
        }
      }
    }

    // == static methods ==
    // Static methods to call singleton instance
    [DllImport("kernel32")]
    private static extern int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath);

    public static bool Init(string cNetdmain, string cMultiClub)
    {
      return singleton.InitPrv(cNetdmain, cMultiClub);
    }

    public static SMGRCommand Check()
    {
      return singleton.CheckPrv();
    }
    
    public static void NoCheck()
    {
      singleton.NoCheckPrv();
    }
    
    public static void NoCheck(TimeSpan tsNoCheck)
    {
      singleton.NoCheckPrv(tsNoCheck);
    }

    public static void Stop()
    {
      singleton.StopPrv();
    }
  
    public static void Log(string cLogText)
    {
      singleton.LogPrv(cLogText);
    }
    
    public static void Log(string cLogText, bool lAddTime)
    {
      singleton.LogPrv(cLogText, lAddTime);
    }
    
    // Static properties to access internal values
    public static string LastError
    {
      get { return singleton.LastErrorPrv; }
    }
    
    public static string Debug
    {
      get { return singleton.DebugPrv; }
    }

    string LastErrorPrv
    {
      get { return cLastError; }
    }
    
    string DebugPrv
    {
      get { return cDebug; }
    }
  }
}
