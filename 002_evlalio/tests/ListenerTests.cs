/*
 * Runs the built listener as a separate Mono process and drives it over TCP from xunit tests.
 * RunningListener builds a private folder and rewrites every setting in a copy of
 * evlalio.exe.config. It then starts the PostbackServer process and the listener. IClassFixture
 * gives one RunningListener to all ListenerTests, so the tests share one listener and its files.
 * Most tests first delete the saved chit and the client argument file, then send raw chit XML and
 * check the echoed reply, Output.log, the save, work and ev folders, or post.txt.
 */
namespace evlalio.Tests
{
  using System;
  using System.Collections.Generic;
  using System.Diagnostics;
  using System.IO;
  using System.Net;
  using System.Net.Sockets;
  using System.Text;
  using System.Threading;
  using System.Xml.Linq;
  using Xunit;

  /// <summary>
  /// Runs evlalio.exe under Mono in a folder of its own, with its settings in evlalio.exe.config,
  /// beside the postback stand-in; Enter stops it at the end.
  /// </summary>
  public sealed class RunningListener : IDisposable
  {
    /// <summary>
    /// The folder is new under the temp path and named by a GUID without dashes, so no log, save or
    /// work file from an earlier run is present.
    /// </summary>
    public readonly string Dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
    /// <summary>
    /// The listener is told to use this port through jcmPort, and Send connects to it.
    /// </summary>
    public readonly int Port = FreePort();
    private readonly Process listener;
    private readonly Process postbackServer;

    public RunningListener()
    {
      string bin = AppDomain.CurrentDomain.BaseDirectory;
      // Walks up from the test output folder, one parent at a time, to the first folder that holds
      // stubs; jcmPvxPath points there. TrimEnd('/') makes GetDirectoryName drop the last folder
      // name rather than only a trailing slash.
      string top = bin;
      while (!Directory.Exists(Path.Combine(top, "stubs"))) top = Path.GetDirectoryName(top.TrimEnd('/'));
      // These are the folders the settings and environment below point at: log for jcmLogPath,
      // save for localSavePath, work for jcmWorkingPath, and ev for the event log store.
      foreach (string folder in new[] { "log", "save", "work", "ev" }) Directory.CreateDirectory(Path.Combine(Dir, folder));
      foreach (string file in new[] { "evlalio.exe", "DorveZa.dll" }) File.Copy(Path.Combine(bin, file), Path.Combine(Dir, file));
      int postbackPort = FreePort();
      // Every setting element in the config is looked up here by name, so a setting missing from
      // this table throws KeyNotFoundException and stops the fixture. postbackUrl points at the
      // PostbackServer's port.
      Dictionary<string, string> values = new Dictionary<string, string>
      {
        { "jcmPort", Port.ToString() }, { "jcmPvxPath", Path.Combine(top, "stubs") }, { "jcmIniFile", "/tmp/app.ini" },
        { "jcmWorkingPath", Path.Combine(Dir, "work") }, { "jcmAppName", "App" }, { "jcmUser", "usr" }, { "jcmPwd", "pw" },
        { "jcmArg", "opt" }, { "localSavePath", Path.Combine(Dir, "save") }, { "postbackEnabled", "True" },
        { "jcmLogPath", Path.Combine(Dir, "log") }, { "postbackUrl", "http://127.0.0.1:" + postbackPort },
        { "postbackClubId", "club7" }, { "postbackPwd", "pw7" }
      };
      // Reads the built config beside the test binaries, replaces the value text of each setting
      // and saves it beside the copied evlalio.exe.
      XDocument config = XDocument.Load(Path.Combine(bin, "evlalio.exe.config"));
      foreach (XElement setting in config.Descendants("setting"))
      {
        setting.Element("value").Value = values[(string)setting.Attribute("name")];
      }
      config.Save(Path.Combine(Dir, "evlalio.exe.config"));

      // PostbackServer gets its port and the record file post.txt as arguments;
      // PostsEachRenamedLogFileBack compares that file.
      postbackServer = Process.Start("mono", Path.Combine(bin, "PostbackServer.exe") + " " + postbackPort + " " + Path.Combine(Dir, "post.txt"));
      // Standard input is redirected so that Dispose can send the line that Main waits for with
      // Console.ReadLine.
      ProcessStartInfo start = new ProcessStartInfo("mono", "evlalio.exe") { WorkingDirectory = Dir, UseShellExecute = false, RedirectStandardInput = true };
      // Lets Mono map Windows-style paths, such as backslashes and differing case, onto this file
      // system.
      start.EnvironmentVariables["MONO_IOMAP"] = "all";
      // Mono's local event log writes each entry as a file under ev, in one folder per log; the
      // first test reads ev/Application.
      start.EnvironmentVariables["MONO_EVENTLOG_TYPE"] = "local:" + Path.Combine(Dir, "ev");
      listener = Process.Start(start);
      // An empty send is answered once the listener is up; the watcher starts with it.
      Send("");
    }

    public static int FreePort()
    {
      // Binding to port 0 lets the system pick an unused loopback port. The socket is then
      // released so that the listener or PostbackServer can bind that port.
      TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
      probe.Start();
      int port = ((IPEndPoint)probe.LocalEndpoint).Port;
      probe.Stop();
      return port;
    }

    public string PathOf(string name) { return Path.Combine(Dir, name); }

    /// <summary>Sends a chit as a client does, ending its sending side, and returns the reply up to the close.</summary>
    public string Send(string chit)
    {
      TcpClient client = new TcpClient();
      // A refused connect raises SocketException, which counts as not ready. The connect is
      // retried every 100 ms for up to ten seconds, which covers Mono's start-up time.
      WaitUntil(() => { try { client.Connect(IPAddress.Loopback, Port); return true; } catch (SocketException) { return false; } });
      using (client)
      {
        byte[] data = Encoding.ASCII.GetBytes(chit);
        NetworkStream stream = client.GetStream();
        stream.Write(data, 0, data.Length);
        // Closing the sending side marks the end of the chit. The reply is then read until the
        // listener closes the connection, with a ten second limit on each read.
        client.Client.Shutdown(SocketShutdown.Send);
        stream.ReadTimeout = 10000;
        return new StreamReader(stream, Encoding.ASCII).ReadToEnd();
      }
    }

    public static void WaitUntil(Func<bool> condition)
    {
      // A condition true on the first call returns at once. Otherwise it is polled every 100 ms
      // and a TimeoutException is thrown once it is still false after ten seconds.
      DateTime deadline = DateTime.Now.AddSeconds(10);
      while (!condition())
      {
        if (DateTime.Now > deadline) throw new TimeoutException();
        Thread.Sleep(100);
      }
    }

    public void Dispose()
    {
      // An empty line ends Console.ReadLine in Main, which then stops the postback watcher and the
      // socket listener and exits.
      listener.StandardInput.WriteLine();
      bool stopped = listener.WaitForExit(10000);
      // PostbackServer loops forever, so it is always killed. The listener is killed only if it
      // outlives the ten second wait, and the fixture then fails.
      postbackServer.Kill();
      if (!stopped)
      {
        listener.Kill();
        throw new Exception("Enter did not stop the listener.");
      }
    }
  }

  public class ListenerTests : IClassFixture<RunningListener>
  {
    private readonly RunningListener run;
    public ListenerTests(RunningListener run) { this.run = run; }

    /// <summary>
    /// Every field of the chit carries n, so log lines can be matched to their chit. For n = 3:
    /// reference R3, member M3, covers 3, chit number C3, item Item3, quantity 3, price 3.50 and
    /// transaction T3.
    /// </summary>
    private static string Chit(int n)
    {
      return "<Chit><ChitHeader><ReferenceNumber>R" + n + "</ReferenceNumber><MemberNumber>M" + n + "</MemberNumber>" +
             "<MemberName>Ann</MemberName><Covers>" + n + "</Covers><ChitNumber>C" + n + "</ChitNumber>" +
             "<EventDate>2026-12-0" + n + "</EventDate><EventName>Golf</EventName></ChitHeader><ChitDetails><ChitDetail>" +
             "<SalesItem>Item" + n + "</SalesItem><Qty>" + n + "</Qty><Price>" + n + ".50</Price><ItemID>7</ItemID>" +
             "<TransactionCode>T" + n + "</TransactionCode></ChitDetail></ChitDetails></Chit>";
    }

    private void Clear()
    {
      // File.Delete does nothing when the file is absent, so this works whether or not the last
      // send saved or launched anything.
      File.Delete(run.PathOf("save/xmlData.xml"));
      File.Delete(run.PathOf("work/SbbWin.args"));
    }

    [Fact]
    public void TakesAChitLogsItSavesItAndLaunchesTheClient()
    {
      Clear();
      string xml = "<DorveZaPOS><Chits>" + Chit(1) + Chit(2) + "</Chits></DorveZaPOS>";
      // The listener echoes the received text back as its reply.
      Assert.Equal(xml, run.Send(xml));

      string log = File.ReadAllText(run.PathOf("Output.log"));
      // Header fields are logged tab-separated in this order: reference, member number, chit
      // number, covers, name, event date and event; detail fields follow as item, quantity, price
      // and transaction code.
      Assert.Contains("\tR1\tM1\tC1\t1\tAnn\t2026-12-01\tGolf", log);
      Assert.Contains("\tItem1\t1\t1.50\tT1", log);
      Assert.Contains("\tR2\tM2\tC2\t2\tAnn\t2026-12-02\tGolf", log);
      Assert.Contains("\tItem2\t2\t2.50\tT2", log);
      Assert.Equal(xml, File.ReadAllText(run.PathOf("save/xmlData.xml")));
      Assert.Contains(Directory.GetFiles(run.PathOf("ev/Application")), entry => File.ReadAllText(entry).Contains(xml));
      // The client is launched after the reply, so the test waits for all seven lines. The lines
      // hold jcmIniFile, jcmAppName, jcmUser, jcmPwd and jcmArg around the fixed -MN and -arg.
      RunningListener.WaitUntil(() => File.Exists(run.PathOf("work/SbbWin.args")) && File.ReadAllLines(run.PathOf("work/SbbWin.args")).Length == 7);
      Assert.Equal(new[] { "-MN", "/tmp/app.ini", "App", "-arg", "usr", "pw", "opt" }, File.ReadAllLines(run.PathOf("work/SbbWin.args")));

      Clear();
      // An empty send gets an empty reply, and half a second later there is still no save and no
      // launch.
      Assert.Equal("", run.Send(""));
      Thread.Sleep(500);
      Assert.False(File.Exists(run.PathOf("save/xmlData.xml")));
      Assert.False(File.Exists(run.PathOf("work/SbbWin.args")));
    }

    [Fact]
    public void RefusesAnIncompleteChit()
    {
      Clear();
      // Chits and DorveZaPOS are left unclosed, so the text is not well-formed. The listener still
      // echoes it, logs Incomplete Chit Data and writes the text to badXML.txt instead of saving
      // or launching.
      string xml = "<DorveZaPOS><Chits>" + Chit(3);
      Assert.Equal(xml, run.Send(xml));
      Thread.Sleep(500);

      Assert.Contains("Incomplete Chit Data", File.ReadAllText(run.PathOf("Output.log")));
      Assert.Equal(xml, File.ReadAllText(run.PathOf("badXML.txt")).Trim());
      Assert.False(File.Exists(run.PathOf("save/xmlData.xml")));
      Assert.False(File.Exists(run.PathOf("work/SbbWin.args")));
    }

    [Fact]
    public void KeepsOnlyWhatComesBeforeTheFirstXmlCloseTag()
    {
      Clear();
      // Two xml-wrapped documents arrive in one send. Only the text through the first closing xml
      // tag is saved, and chit 5 never reaches the log.
      string first = "<xml><DorveZaPOS><Chits>" + Chit(4) + "</Chits></DorveZaPOS></xml>";
      run.Send(first + "<xml><DorveZaPOS><Chits>" + Chit(5) + "</Chits></DorveZaPOS></xml>");
      // The launch comes after the save, so once the argument file exists the first document has
      // been fully handled.
      RunningListener.WaitUntil(() => File.Exists(run.PathOf("work/SbbWin.args")));

      Assert.Equal(first, File.ReadAllText(run.PathOf("save/xmlData.xml")));
      Assert.DoesNotContain("\tR5\t", File.ReadAllText(run.PathOf("Output.log")));
    }

    [Fact]
    public void PostsEachRenamedLogFileBack()
    {
      string expected = "";
      // Each round adds one renamed file and waits until post.txt holds exactly the blocks for the
      // files so far. A file posted twice or out of order therefore fails the comparison.
      for (int n = 1; n <= 3; n++)
      {
        File.WriteAllText(run.PathOf("log/chit.tmp"), "<x>posted " + n + "</x>");
        // mv renames; Mono's File.Move links and unlinks, which the watcher sees as no rename.
        Process.Start("mv", run.PathOf("log/chit.tmp") + " " + run.PathOf("log/chit" + n + ".xml")).WaitForExit();
        // The Basic authorization user and password come first, then the club id and password
        // split from the body. Both pairs come from postbackClubId and postbackPwd.
        expected += "user: club7\npassword: pw7\nclubId: club7\npwd: pw7\nxml: <x>posted " + n + "</x>\n";
        RunningListener.WaitUntil(() => File.Exists(run.PathOf("post.txt")) && File.ReadAllText(run.PathOf("post.txt")) == expected);
      }
    }
  }
}
