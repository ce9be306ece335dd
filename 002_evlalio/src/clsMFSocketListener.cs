/*
 * Accepts TCP connections on the port in settings and collects each connection's ASCII text until
 * the client stops sending. It then passes that text to processTeeTimesInput, echoes it back and
 * closes the socket. processTeeTimesInput writes the text to the Application event log and cuts it
 * after the first "</xml>". It then parses it with DorveZaPOS and checks for a closing
 * "</dorvezapos>" tag. Without the tag it emails an alert and logs a failure; with it, it saves
 * xmlData.xml and starts clsLauncher. Callers run start, which runs initListen on a new thread,
 * and later endListen; the server socket, client list and events are static and shared.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Net;
using System.Net.Sockets;
using System.Diagnostics;
using System.IO;
using System.Xml;

namespace evlalio
{
/// <summary>
/// Per-connection state: the socket, a 65536-byte buffer reused for every read, and all text
/// received so far.
/// </summary>
public class StateObject
{
// Client socket.
public Socket workSocket = null;
// Size of receive buffer.
public const int BufferSize = 65536;
// Receive buffer.
public byte[] buffer = new byte[BufferSize];
// Received data string.
public StringBuilder sb = new StringBuilder();
}

internal class SocketListener
{
private static byte[] _buffer = new byte[StateObject.BufferSize];
/// <summary>
/// Changed under a lock because the accept and send callbacks run on thread-pool threads.
/// </summary>
private static List<Socket> _clientSockets = new List<Socket>();
/// <summary>
/// Static, so every SocketListener instance shares this one listening socket.
/// </summary>
private static Socket _serverSocket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
/// <summary>
/// AcceptCallback never sets this and issues the next BeginAccept itself, so the loop in initListen
/// blocks after its first BeginAccept until endListen sets it.
/// </summary>
private static ManualResetEvent allDone = new ManualResetEvent(false);
private static ManualResetEvent connectDone = new ManualResetEvent(false);
private static ManualResetEvent sendDone = new ManualResetEvent(false);
private static ManualResetEvent receiveDone = new ManualResetEvent(false);
public bool isListening;
private int listenPort;
/// <summary>
/// The catch only covers creating the thread; initListen logs its own errors.
/// </summary>
public void start()
{
try {
new Thread(() => {
initListen();
}).Start();
}
catch (Exception ee) {
EventLog.WriteEntry("Application", "MF Tee Times: Failed to Start Socket Listening (SocketListener)", EventLogEntryType.Error);
EventLog.WriteEntry("Application", ee.Message, EventLogEntryType.Error);
EventLog.WriteEntry("Application", ee.StackTrace, EventLogEntryType.Error);
}
}
public void initListen()
{
isListening = true;
listenPort = Properties.Settings.Default.jcmPort;
try {
// Binds on all IPv4 interfaces at jcmPort (default 5001) with a backlog of 5; if binding fails,
// execution still goes on to the accept loop.
_serverSocket.Bind(new IPEndPoint(IPAddress.Any, listenPort));
_serverSocket.Listen(5);
}
catch (Exception ee) {
EventLog.WriteEntry("Application", "MF Tee Times: Unable to Bind Listening Port", EventLogEntryType.Error);
EventLog.WriteEntry("Application", ee.Message, EventLogEntryType.Error);
}
try {
while (isListening) {
// Set the event to nonsignaled state.
allDone.Reset();
// Start an asynchronous socket to listen for connections.
_serverSocket.BeginAccept(new AsyncCallback(AcceptCallback), null);
// Wait until a connection is made before continuing.
allDone.WaitOne();
}
}
catch (Exception ee) {
EventLog.WriteEntry("Application", "MF Tee Times: Unable to Do Listening", EventLogEntryType.Error);
EventLog.WriteEntry("Application", ee.Message, EventLogEntryType.Error);
EventLog.WriteEntry("Application", ee.StackTrace, EventLogEntryType.Error);
}
}
/// <summary>
/// Clears the flag before closing, so the pending accept that Close completes makes AcceptCallback
/// return at once.
/// </summary>
public void endListen()
{
isListening = false;
allDone.Set();
_serverSocket.Close();
}

public void AcceptCallback(IAsyncResult AR)
{
try {
if (!isListening) {
return;
}
Socket socket = _serverSocket.EndAccept(AR);
lock (_clientSockets) _clientSockets.Add(socket);
Console.WriteLine("Client Connected");
StateObject state = new StateObject();
state.workSocket = socket;
// Starts the read chain for this client; ReceiveCallbackNew keeps reading until the peer stops
// sending.
socket.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, new AsyncCallback(ReceiveCallbackNew), state);
// Each accepted connection sets up the next accept.
_serverSocket.BeginAccept(new AsyncCallback(AcceptCallback), null);
}
catch (Exception ee) {
// No new BeginAccept is issued after a failure, so the listener stops taking clients.
isListening = false;
EventLog.WriteEntry("Application", "Unable to Accept CallBack", EventLogEntryType.Error);
EventLog.WriteEntry("Application", ee.Message, EventLogEntryType.Error);
EventLog.WriteEntry("Application", ee.StackTrace, EventLogEntryType.Error);
}
}



// client to server
public static void ReceiveCallback(IAsyncResult AR)
{
// Expects the Socket itself as AsyncState, unlike ReceiveCallbackNew, which expects a StateObject.
Socket current = (Socket)AR.AsyncState;
int received = current.EndReceive(AR);
byte[] recBuf = new byte[received];
Array.Copy(_buffer, recBuf, received);
string text = Encoding.ASCII.GetString(recBuf);
string responseText = string.Empty;
processTeeTimesInput(text);
byte[] data = Encoding.ASCII.GetBytes(responseText);
// send back the transaction is complete
current.BeginSend(data, 0, data.Length, SocketFlags.None, new AsyncCallback(SendCallback), current);
}




// client to server
private static void ReceiveCallbackNew(IAsyncResult ar)
{
try {
// Retrieve the state object and the handler socket
// from the asynchronous state object.
StateObject state = (StateObject)ar.AsyncState;
Socket client = state.workSocket;
// Read data from the remote device.
int bytesRead = client.EndReceive(ar);
// Zero bytes means the peer has shut down its sending side; only then is the text processed, so a
// client gets no reply until it closes or half-closes.
if (bytesRead > 0) {
// There might be more data, so store the data received so far.
state.sb.Append(Encoding.ASCII.GetString(state.buffer, 0, bytesRead));
// Get the rest of the data.
client.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, new AsyncCallback(ReceiveCallbackNew), state);
}
else {
string response = String.Empty;
// A single accumulated character counts as empty; e.g. one byte gives "" and processTeeTimesInput
// returns at once.
if (state.sb.Length > 1) {
response = state.sb.ToString();
}
processTeeTimesInput(response);

// The reply is the received text itself; SendCallback then closes the connection.
byte[] data = Encoding.ASCII.GetBytes(response);
// send back the transaction is complete
client.BeginSend(data, 0, data.Length, SocketFlags.None, new AsyncCallback(SendCallback), client);
// All the data has arrived; put it in response.
receiveDone.Set();
}
} catch (Exception ee) {
EventLog.WriteEntry("Application", "Error During Receive Call Back New", EventLogEntryType.Error);
EventLog.WriteEntry("Application", ee.Message, EventLogEntryType.Error);
EventLog.WriteEntry("Application", ee.StackTrace, EventLogEntryType.Error);
}
}


public static void processTeeTimesInput(string inputStr)
{
// Trimming before the second check makes whitespace-only input count as empty.
if (!string.IsNullOrEmpty(inputStr)) {
inputStr = inputStr.Trim();
}
if (string.IsNullOrEmpty(inputStr)) {
// if there is an empty inputStr string quit
return;
}


string xmlFilePath = Properties.Settings.Default.localSavePath + @"\xmlData.xml";
EventLog.WriteEntry("Application", "Processing Transaction", EventLogEntryType.Information);
string originalInputStr = inputStr;

// Event log entries are capped at 30000 characters; e.g. 65000 characters are logged as 30000,
// 30000 and 5000.
if (inputStr.Length > 30000) {
bool myContinue = true;
string logStr = inputStr;
while (myContinue) {
int i = logStr.Length;
if (i > 30000) {
i = 30000;
}
string tmpStr = logStr.Substring(0, i);
EventLog.WriteEntry("Application", tmpStr, EventLogEntryType.Information);
if (i < 30000) {
myContinue = false;
}
else {
logStr = logStr.Substring(i);
}
}
}
else {
EventLog.WriteEntry("Application", inputStr, EventLogEntryType.Information);
}
bool isFileValid = true;
if (!string.IsNullOrEmpty(inputStr)) {
try {
// there is the possibility that with tee sheet downloads they will come back concatenated
// we need to remove any content after the first close tag </Xml> if it exists
if (inputStr.IndexOf("</xml>", 0) > 0) {
inputStr = inputStr.Substring(0, inputStr.IndexOf("</xml>", 0) + "</xml>".Length);
}
// A parse failure is only logged; whether the file is saved depends only on the closing-tag check
// below.
DorveZaPOS jcmPOSApi = new DorveZaPOS();
jcmPOSApi.ReadXml(inputStr);
jcmPOSApi.LogProcessOutput();
}
catch (Exception ee) {
EventLog.WriteEntry("Application", "Tee Times Failed to Render XML Objects", EventLogEntryType.Error);
EventLog.WriteEntry("Application", ee.Message, EventLogEntryType.Error);
EventLog.WriteEntry("Application", ee.StackTrace, EventLogEntryType.Error);
}
}
// need some basic validation of the received xml
// if the file comes back totally blank, Or does not end with </DORVEZAPOS>
// we will abandon the process
if (!string.IsNullOrEmpty(inputStr) && inputStr.ToLower().IndexOf("</dorvezapos>", 0) < 0) {
// invalid XML
try {
EventLog.WriteEntry("Application", "MF TeeTimes: Incomplete XML", EventLogEntryType.Error);
EventLog.WriteEntry("Application", inputStr, EventLogEntryType.Error);
isFileValid = false;
EmailPelnoNo(originalInputStr);
DorveZaPOS jcmPOSApi = new DorveZaPOS();
jcmPOSApi.LogChitDataFailure();
}
catch (Exception) {
}
}
if (isFileValid) {
// Overwrites any earlier xmlData.xml with the trimmed text before the launcher is set up.
System.IO.File.WriteAllText(xmlFilePath, inputStr);
// time to launch the application
DorveZa.clsLauncher appLauncher = new DorveZa.clsLauncher();
// Every launcher value comes from the user-scoped settings.
appLauncher.FennotraPvxPath = Properties.Settings.Default.jcmPvxPath;
appLauncher.FennotraINIPath = Properties.Settings.Default.jcmIniFile;
appLauncher.WorkingDirectory = Properties.Settings.Default.jcmWorkingPath;
appLauncher.FennotraAppName = Properties.Settings.Default.jcmAppName;
appLauncher.FennotraUser = Properties.Settings.Default.jcmUser;
appLauncher.UserPwd = Properties.Settings.Default.jcmPwd;
appLauncher.Argument = Properties.Settings.Default.jcmArg;
appLauncher.Launch();
}
}


// send an alert email when we get a bad XML
private static void EmailPelnoNo(string inBadXML)
{
string addressTo = "chit-alerts@support.example";
string subj = @"MFTeeTimesListener " + Environment.MachineName + @" - Dropped Chit " + DateTime.Now.ToString();
StringBuilder msg = new StringBuilder();
msg.AppendLine(subj);
msg.AppendLine(@"Time: " + DateTime.Now.ToString());
msg.AppendLine(@"MachineName: " + Environment.MachineName);
msg.AppendLine(@"Is64BitOperatingSystem: " + Environment.Is64BitOperatingSystem);
msg.AppendLine(@"OSVersion: " + Environment.OSVersion);
msg.AppendLine(@"UserDomainName: " + Environment.UserDomainName);
msg.AppendLine(@"UserName: " + Environment.UserName);
msg.AppendLine(@"CommandLine: " + Environment.CommandLine);

msg.AppendLine(@"CurrentDirectory: " + Environment.CurrentDirectory);
msg.AppendLine(@"Incomplete XML: " + inBadXML);


// The body is built first so it can be replaced below if the attachment cannot be written.
System.Net.Mail.MailMessage mm = new System.Net.Mail.MailMessage(@"alert-sender@mail.example", addressTo, subj, msg.ToString());
try {
// Written to the current directory and overwritten on each call, then attached.
string bXML = Environment.CurrentDirectory + @"\badXML.txt";
using (StreamWriter writer = new StreamWriter(bXML, false)) {
writer.WriteLine(inBadXML);
}
mm.Attachments.Add(new System.Net.Mail.Attachment(bXML));
} catch (Exception) {
// Falls back to the original body plus a note, without an attachment.
mm.Body = msg.AppendLine("Could Not Create XML Attachment").ToString();
}

try {
// Send failures are swallowed, so a dropped alert leaves no trace.
var smtpClient1 = new System.Net.Mail.SmtpClient();
smtpClient1.Host = "smtp.gmail.com";
smtpClient1.Port = 587;
smtpClient1.Credentials = new NetworkCredential("alert-sender@mail.example", "<SMTP_PASSWORD>");
smtpClient1.EnableSsl = true;
smtpClient1.Send(mm);
} catch (Exception) {
}
mm.Dispose();
}
/// <summary>
/// Ends the send, shuts down both directions, closes the socket and removes it from the list, so
/// each connection serves exactly one request.
/// </summary>
private static void SendCallback(IAsyncResult AR)
{
Socket current = (Socket)AR.AsyncState;
current.EndSend(AR);
current.Shutdown(SocketShutdown.Both);
current.Close();
lock (_clientSockets) _clientSockets.Remove(current);
}
}
}
