/*
 * Watches the folder named in settings and, when a file there is renamed, reads it, records it in
 * the Application event log and posts it to the configured server. initPostback reads the settings
 * and subscribes once, guarded by isWatching. stopPostback only turns off event raising and leaves
 * isWatching set, so a later initPostback does not re-enable the watcher. Created and Changed
 * events reach an empty handler, so only renames lead to a post.
 */
namespace evlalio
{
  using System.IO;
  using System.Text;
  using System.Net;
  using System.Diagnostics;

  class Postback
  {
    public string watchPath;
    public bool isWatching;
    public bool postbackEnabled;
    private FileSystemWatcher pbWatch = new FileSystemWatcher();

    public void initPostback()
    {
      this.postbackEnabled = Properties.Settings.Default.postbackEnabled;
      if (this.postbackEnabled == true)
      {
        this.watchPath = Properties.Settings.Default.jcmLogPath;
        // The isWatching check stops double subscription.
        if ((this.watchPath != "") && (!isWatching))
        {
          pbWatch.Path = this.watchPath;
          pbWatch.NotifyFilter = NotifyFilters.FileName | NotifyFilters.LastWrite |
                            NotifyFilters.LastAccess;
          pbWatch.Filter = "*.*";
          pbWatch.Changed += new
            FileSystemEventHandler(onChanged);
          pbWatch.Created += new
            FileSystemEventHandler(onChanged);
          pbWatch.Renamed += new
            RenamedEventHandler(this.onRenamed);
          pbWatch.EnableRaisingEvents = true;
          isWatching = true;
        }
      }
    }

    public void stopPostback() 
    {
      if (this.isWatching) 
      {
        this.pbWatch.EnableRaisingEvents = false;
      }
    }

    /// <summary>
    /// Runs on a watcher thread; a failed read or post is logged here, as it would otherwise end the
    /// process.
    /// </summary>
    public void onRenamed(object source, RenamedEventArgs e)
    {
      string xmlStr = "";
      // A file that has been renamed away again before this runs is skipped without any log entry.
      if (File.Exists(e.FullPath))
      {
        try
        {
          xmlStr = System.IO.File.ReadAllText(e.FullPath);
          EventLog.WriteEntry("Application", "Transaction Sent", EventLogEntryType.Information);
          EventLog.WriteEntry("Application", xmlStr, EventLogEntryType.Information);
          postXMLData(xmlStr);
        }
        catch (System.Exception ee)
        {
          EventLog.WriteEntry("Application", "Postback Failed", EventLogEntryType.Error);
          EventLog.WriteEntry("Application", ee.Message, EventLogEntryType.Error);
        }
      }
    }

    private static void onChanged(object source, FileSystemEventArgs e) { }

    /// <summary>
    /// Builds the body as club id, password and XML joined by the literal six-character separator
    /// {{{}}}, and sends it as UTF-8 with the same club id and password as credentials. Returns the
    /// response text on 200 OK. Returns null when postbackUrl is empty or when a status other than
    /// 200 comes back without an error; GetResponse throws for error statuses, and onRenamed
    /// catches that.
    /// </summary>
    public string postXMLData(string xmlStr)
    {
      string URI = Properties.Settings.Default.postbackUrl;
      string postData = "";
      postData += Properties.Settings.Default.postbackClubId;
      postData += "{{{}}}" + Properties.Settings.Default.postbackPwd;
      postData += "{{{}}}" + xmlStr;

      if (URI != "")
      {
        URI += "/jcm/postback";
        HttpWebRequest req = (HttpWebRequest)WebRequest.Create(URI);
        byte[] bytes = Encoding.UTF8.GetBytes(postData);
        req.Credentials = new NetworkCredential(Properties.Settings.Default.postbackClubId,
                                                Properties.Settings.Default.postbackPwd);
        req.ContentType = "text/xml; encoding='utf-8'";
        // ContentLength counts UTF-8 bytes rather than characters, so XML with non-ASCII text
        // still matches the body that is written.
        req.ContentLength = bytes.Length;
        req.Method = "POST";
        Stream reqStream = req.GetRequestStream();
        reqStream.Write(bytes, 0, bytes.Length);
        reqStream.Close();
        using (HttpWebResponse rsp = (HttpWebResponse)req.GetResponse())
        {
          if (rsp.StatusCode == HttpStatusCode.OK)
          {
            Stream rspStream = rsp.GetResponseStream();
            StreamReader reader = new StreamReader(rspStream);
            string data = reader.ReadToEnd();
            return data;
          }
        }
      }
      return null;
    }
  }
}
