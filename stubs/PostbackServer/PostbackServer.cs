// Stand-in for the postback server that Postback posts to. Usage: PostbackServer.exe <port> <record file>
// It listens on http://127.0.0.1:<port>/, asks for Basic credentials, and for each POST to
// /jcm/postback appends the credentials sent and the three parts of the body (club id, password and
// XML, split at {{{}}}) to the record file, then answers 200.
using System;
using System.IO;
using System.Net;
using System.Text;

static class PostbackServer
{
  static void Main(string[] args)
  {
    HttpListener listener = new HttpListener();
    listener.Prefixes.Add("http://127.0.0.1:" + args[0] + "/");
    listener.Start();
    while (true)
    {
      HttpListenerContext context = listener.GetContext();
      string body = new StreamReader(context.Request.InputStream).ReadToEnd();
      string authorization = context.Request.Headers["Authorization"];
      if (authorization == null || !authorization.StartsWith("Basic "))
      {
        // The challenge is made here: Mono's own Basic scheme now and then drops the request after it.
        context.Response.StatusCode = 401;
        context.Response.AddHeader("WWW-Authenticate", "Basic realm=\"postback\"");
      }
      else if (context.Request.HttpMethod == "POST" && context.Request.Url.AbsolutePath == "/jcm/postback")
      {
        string[] identity = Encoding.UTF8.GetString(Convert.FromBase64String(authorization.Substring(6))).Split(new[] { ':' }, 2);
        string[] parts = body.Split(new[] { "{{{}}}" }, 3, StringSplitOptions.None);
        File.AppendAllText(args[1], "user: " + identity[0] + "\npassword: " + identity[1] + "\n" +
                                    "clubId: " + parts[0] + "\npwd: " + parts[1] + "\nxml: " + parts[2] + "\n");
        context.Response.StatusCode = 200;
      }
      else
      {
        context.Response.StatusCode = 404;
      }
      context.Response.Close();
    }
  }
}
