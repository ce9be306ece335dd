' Holds one connected client of clsTCPServerM: its ID, its TcpClient and the thread watching it,
' which the constructor starts at once with this object as its argument.
Imports System.Net.Sockets
Imports System.Threading

Public Class clsTheClient
    Public ClientID As Integer
    Public TcpClientInfo As TcpClient
    Public NotifyThread As Thread

    Public Sub New(ByVal _ClientID As Integer, ByVal _TcpClientInfo As TcpClient, ByVal _NotifyThread As Thread)
        ClientID = _ClientID
        TcpClientInfo = _TcpClientInfo
        NotifyThread = _NotifyThread

        With NotifyThread
            .Priority = ThreadPriority.Normal
            .Start(Me)
        End With
    End Sub
End Class
