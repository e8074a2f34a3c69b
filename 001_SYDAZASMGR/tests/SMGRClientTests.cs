/*
 * Drives SMGRClient through the files it shares with its manager. NewServicesDirectory makes a
 * fresh temporary SERVICES folder, optionally writes the INI file there, and calls Init. The tests
 * then read or write the status (s), log (l), command (c) and no-check (n) files. The client's
 * state is static, so every test that starts it calls Stop in a finally block, and all tests run
 * in declaration order, which DeclarationOrderer supplies.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using SYDAZA.SMGR;
using Xunit;
using Xunit.Abstractions;
using Xunit.Sdk;

// SMGRClient is one static instance: its tests run one after another, in the order written.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SYDAZA.SMGR.Tests
{
  public class DeclarationOrderer : ITestCaseOrderer
  {
    public IEnumerable<TTestCase> OrderTestCases<TTestCase>(IEnumerable<TTestCase> testCases) where TTestCase : ITestCase
    {
      // The C# compiler numbers method definitions in the order they are declared, so sorting by
      // metadata token gives source order.
      return testCases.OrderBy(t => t.TestMethod.Method.ToRuntimeMethod().MetadataToken);
    }
  }

  /// <summary>
  /// The two strings name the orderer's full type and this test assembly, and both must match for
  /// xUnit to find the orderer.
  /// </summary>
  [TestCaseOrderer("SYDAZA.SMGR.Tests.DeclarationOrderer", "SYDAZASMGR.Tests")]
  public class SMGRClientTests
  {
    // The files live in <NET DOMAIN>SERVICES\<machine name>\<id>.*.txt, <id> being the lower-cased
    // name of the folder that holds the entry assembly.
    private static readonly string SmgrId = new FileInfo(Assembly.GetEntryAssembly().Location).Directory.Name.ToLower();

    private static string NewServicesDirectory(string iniText)
    {
      // A new GUID folder on each call keeps tests apart. The trailing slash matters because, in
      // the path pattern above, SERVICES comes straight after the NET DOMAIN part.
      string netDomain = Path.Combine(Path.GetTempPath(), "smgr-" + Guid.NewGuid().ToString("N")) + "/";
      string services = Path.Combine(netDomain, "SERVICES", Environment.MachineName.ToLower());
      Directory.CreateDirectory(services);
      if (iniText != null)
        File.WriteAllText(Path.Combine(services, SmgrId + ".i.txt"), iniText);
      // Init succeeds exactly when the INI file exists, so the helper asserts both outcomes.
      Assert.Equal(iniText != null, SMGRClient.Init(netDomain, ""));
      return services;
    }

    private static string FileOf(string services, string kind)
    {
      return Path.Combine(services, SmgrId + "." + kind + ".txt");
    }

    [Fact]
    public void InitWritesRunningStateAndStopWritesStopped()
    {
      string services = NewServicesDirectory("[Service]\nStatusWriteInterval=1\n");
      try {
        Assert.Equal("RUNNING", File.ReadAllLines(FileOf(services, "s"))[1]);
        Assert.Contains(File.ReadAllLines(FileOf(services, "l")), l => l.EndsWith("SMGRClient Init"));
      }
      finally {
        SMGRClient.Stop();
      }
      Assert.Equal("STOPPED", File.ReadAllLines(FileOf(services, "s"))[1]);
    }

    [Fact]
    public void CommandFileIsReadOnceAndRemoved()
    {
      string services = NewServicesDirectory("[Service]\n");
      try {
        File.WriteAllText(FileOf(services, "c"), "STOP\n");
        // Check returns the command and deletes the file, so each command is seen only once.
        Assert.Equal(SMGRCommand.STOP, SMGRClient.Check());
        Assert.False(File.Exists(FileOf(services, "c")));

        File.WriteAllText(FileOf(services, "c"), "DEBUG\n");
        Assert.Equal(SMGRCommand.DEBUG, SMGRClient.Check());

        File.WriteAllText(FileOf(services, "c"), "RESTART\n");
        // An unknown command gives NONE, but its file is still removed.
        Assert.Equal(SMGRCommand.NONE, SMGRClient.Check());
        Assert.False(File.Exists(FileOf(services, "c")));
      }
      finally {
        SMGRClient.Stop();
      }
    }

    [Fact]
    public void IniLogLimitsRotateAndPruneTheLog()
    {
      // The lower-case section and key names and the spaces around a key check that the INI is
      // read regardless of case and padding.
      string services = NewServicesDirectory("[service]\n logwriteinterval = 1 \nLogMaxLines=2\nLogMaxFiles=1\n");
      try {
        // Init wrote its start lines; each later write past two lines archives the log first.
        foreach (string text in new[] { "first", "second", "third" }) {
          Thread.Sleep(1100);
          SMGRClient.Log(text);
        }
        // With LogMaxFiles=1, exactly one archive is left after three rotations, and the live log
        // holds only the last message.
        Assert.Single(Directory.GetFiles(services, SmgrId + ".*.l.txt"));
        Assert.EndsWith("third", File.ReadAllLines(FileOf(services, "l")).Single());
      }
      finally {
        SMGRClient.Stop();
      }
    }

    [Fact]
    public void NoCheckWritesItsEndTime()
    {
      string services = NewServicesDirectory("[Service]\n");
      try {
        SMGRClient.NoCheck(TimeSpan.FromMinutes(10));
        DateTime until = DateTime.ParseExact(File.ReadAllLines(FileOf(services, "n"))[0], "dd-MM-yyyy HH:mm:ss", null);
        // The lower bound of nine minutes allows for the seconds dropped by the format and for
        // slow runs.
        Assert.InRange(until, DateTime.Now.AddMinutes(9), DateTime.Now.AddMinutes(10));
      }
      finally {
        SMGRClient.Stop();
      }
    }

    // Last: without the INI file the client stays inactive for the rest of the process.
    [Fact]
    public void WithoutIniTheClientStaysInactive()
    {
      string services = NewServicesDirectory(null);
      File.WriteAllText(FileOf(services, "c"), "STOP\n");
      // Without an INI, Check ignores a waiting command file, and no status file is written.
      Assert.Equal(SMGRCommand.NONE, SMGRClient.Check());
      Assert.False(File.Exists(FileOf(services, "s")));
    }
  }
}
