// Stand-in for Windows Message Queuing (System.Messaging), which this machine lacks: only the members
// that clsMSMQ calls. A queue path (Computer\Queue or Computer\Folder\Queue) is a folder under the
// temp folder's MessageQueues; Send writes one file a message, a receive takes the oldest one.
namespace System.Messaging
{
  using System.IO;
  using System.Linq;
  using System.Threading;
  using System.Xml;
  using System.Xml.Linq;
  using System.Xml.Serialization;

  public delegate void ReceiveCompletedEventHandler(object sender, ReceiveCompletedEventArgs e);

  public class ReceiveCompletedEventArgs : EventArgs
  {
    internal ReceiveCompletedEventArgs(IAsyncResult asyncResult) { AsyncResult = asyncResult; }
    public IAsyncResult AsyncResult { get; }
  }

  public class MessageQueueException : Runtime.InteropServices.ExternalException
  {
    internal MessageQueueException(string message) : base(message) { }
  }

  public class MessagePropertyFilter
  {
    /// <summary>
    /// Every message this stub receives has SentTime set, whatever this flag says. System.Messaging
    /// instead throws InvalidOperationException when a property left out of
    /// MessageReadPropertyFilter is read.
    /// </summary>
    public bool SentTime { get; set; }
  }

  public class XmlMessageFormatter
  {
    private readonly Type[] targetTypes;
    public XmlMessageFormatter() : this(new Type[0]) { }
    public XmlMessageFormatter(Type[] targetTypes) { this.targetTypes = targetTypes; }

    internal string Write(object body)
    {
      StringWriter writer = new StringWriter();
      new XmlSerializer(body.GetType()).Serialize(writer, body);
      return writer.ToString();
    }

    internal object Read(string xml)
    {
      foreach (Type type in targetTypes)
      {
        XmlSerializer serializer = new XmlSerializer(type);
        using (XmlReader reader = XmlReader.Create(new StringReader(xml)))
        {
          if (serializer.CanDeserialize(reader)) return serializer.Deserialize(reader);
        }
      }
      throw new InvalidOperationException("No target type of the formatter reads this message body.");
    }
  }

  public class Message
  {
    public Message(object body, XmlMessageFormatter formatter) { Body = body; Formatter = formatter; }
    public object Body { get; set; }
    public XmlMessageFormatter Formatter { get; set; }
    public string Label { get; set; }
    public DateTime SentTime { get; set; }
  }

  public class MessageQueue
  {
    private readonly string folder;
    private volatile int generation;

    public MessageQueue(string path)
    {
      folder = FolderOf(path);
      MessageReadPropertyFilter = new MessagePropertyFilter();
    }

    public MessagePropertyFilter MessageReadPropertyFilter { get; set; }
    public XmlMessageFormatter Formatter { get; set; }
    public event ReceiveCompletedEventHandler ReceiveCompleted;

    public static bool Exists(string path) { return Directory.Exists(FolderOf(path)); }

    public static MessageQueue Create(string path)
    {
      Directory.CreateDirectory(FolderOf(path));
      return new MessageQueue(path);
    }

    /// <summary>
    /// The body is empty here, whereas System.Messaging clears its cache of format names and open
    /// handles.
    /// </summary>
    public static void ClearConnectionCache() { }

    private static string FolderOf(string path)
    {
      return Path.Combine(Path.GetTempPath(), "MessageQueues", path.Replace('\\', Path.DirectorySeparatorChar));
    }

    private void CheckExists()
    {
      if (!Directory.Exists(folder)) throw new MessageQueueException("The queue does not exist: " + folder);
    }

    public void Send(object obj, string label)
    {
      CheckExists();
      Message message = (Message)obj;
      string name = Path.Combine(folder, DateTime.UtcNow.Ticks.ToString("D19") + "-" + Guid.NewGuid().ToString("N"));
      new XElement("Message", new XAttribute("Label", label), new XAttribute("SentTime", DateTime.Now),
                   message.Formatter.Write(message.Body)).Save(name + ".tmp");
      File.Move(name + ".tmp", name + ".msg");
    }

    /// <summary>
    /// Waits on its own thread for the oldest message, takes it and raises ReceiveCompleted once.
    /// Close ends the wait.
    /// </summary>
    public IAsyncResult BeginReceive()
    {
      CheckExists();
      ReceiveResult result = new ReceiveResult();
      int started = generation;
      Thread waiter = new Thread(() =>
      {
        while (started == generation)
        {
          Message message = TakeOldest();
          if (message == null)
          {
            Thread.Sleep(50);
            continue;
          }
          result.Complete(message);
          ReceiveCompleted?.Invoke(this, new ReceiveCompletedEventArgs(result));
          return;
        }
      });
      waiter.IsBackground = true;
      waiter.Start();
      return result;
    }

    public Message EndReceive(IAsyncResult asyncResult)
    {
      ReceiveResult result = (ReceiveResult)asyncResult;
      result.AsyncWaitHandle.WaitOne();
      return result.Message;
    }

    public void Close() { generation++; }

    private Message TakeOldest()
    {
      foreach (string file in Directory.GetFiles(folder, "*.msg").OrderBy(f => f, StringComparer.Ordinal))
      {
        string taken = file + ".taken";
        try { File.Move(file, taken); }
        catch (IOException) { continue; }
        XElement stored = XElement.Load(taken);
        File.Delete(taken);
        return new Message(Formatter.Read(stored.Value), Formatter)
        {
          Label = (string)stored.Attribute("Label"),
          SentTime = (DateTime)stored.Attribute("SentTime")
        };
      }
      return null;
    }

    private class ReceiveResult : IAsyncResult
    {
      private readonly ManualResetEvent done = new ManualResetEvent(false);
      internal Message Message;
      internal void Complete(Message message) { Message = message; done.Set(); }
      public object AsyncState { get { return null; } }
      public WaitHandle AsyncWaitHandle { get { return done; } }
      public bool CompletedSynchronously { get { return false; } }
      public bool IsCompleted { get { return done.WaitOne(0); } }
    }
  }
}
