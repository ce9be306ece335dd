namespace evlalio
{
  using System;

  static class Program
  {
    /// <summary>
    /// Listens for chits and watches for postbacks until Enter or the end of input.
    /// </summary>
    static void Main()
    {
      SocketListener listener = new SocketListener();
      Postback postback = new Postback();
      listener.start();
      postback.initPostback();
      Console.ReadLine();
      postback.stopPostback();
      listener.endListen();
      Environment.Exit(0);
    }
  }
}
