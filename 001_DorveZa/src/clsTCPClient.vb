' Connects to a TCP server, writes UTF-8 strings to it, and reads whatever bytes are waiting as
' one UTF-8 string. When IsNotify is set before Connect, a background thread polls the stream and
' raises Notify whenever data is available, so the client can then call ReceiveMsg. The thread and
' callers share the same stream. Connect must succeed before Disconnect; until then SendMsg does
' nothing and ReceiveMsg returns Nothing.
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.ComponentModel

<ComClass(clsTCPClient.ClassId, clsTCPClient.InterfaceId, clsTCPClient.EventsId)> _
Public Class clsTCPClient

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "11f5ef8d-80b9-417c-a566-3a81d7388a3b"
    Public Const InterfaceId As String = "6b7c1f27-1624-4994-8abf-93f2bf7fd753"
    Public Const EventsId As String = "300a75a4-ae0f-49f3-989b-7048bef0bccb"
#End Region

    Private oClient As TcpClient
    Private oStream As NetworkStream
    Private NotifyThread As Thread
    Private m_IPAddress As String
    ''' <summary>
    ''' Kept as text and converted to an integer when Connect builds the endpoint. A non-numeric
    ''' value fails there and surfaces as ApplicationException.
    ''' </summary>
    Private m_IPPort As String
    Private m_IsConnected As Boolean = False
    Private m_IsNotify As Boolean = False
    Private m_MaxBufferSize As Integer

    Public ReadOnly Property LocalIP() As String
        Get
            Return Dns.GetHostEntry(Dns.GetHostName).AddressList(GetIPIndex).ToString
        End Get
    End Property
    Public Property IPAddress() As String
        Get
            Return m_IPAddress
        End Get
        Set(ByVal Value As String)
            m_IPAddress = Value
        End Set
    End Property
    Public Property IPPort() As String
        Get
            Return m_IPPort
        End Get
        Set(ByVal Value As String)
            m_IPPort = Value
        End Set
    End Property
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return m_IsConnected
        End Get
    End Property
    Public Property IsNotify() As Boolean
        Get
            Return m_IsNotify
        End Get
        Set(ByVal Value As Boolean)
            m_IsNotify = Value
            ' Clearing the flag stops a running poll thread at once.
            If Not Value AndAlso NotifyThread IsNot Nothing AndAlso NotifyThread.IsAlive Then
                NotifyThread.Abort()
            End If
        End Set
    End Property
    <Browsable(False)> Public Property MaxBufferSize() As Integer
        Get
            Return m_MaxBufferSize
        End Get
        Set(ByVal Value As Integer)
            m_MaxBufferSize = Value
        End Set
    End Property

    Public Event Notify()

    Public Sub Connect()
        oClient = New TcpClient
        Try
            Dim serverEndpoint As New IPEndPoint(Dns.GetHostEntry(IPAddress).AddressList(GetIPIndex(IPAddress)), IPPort)
            oClient.Connect(serverEndpoint)
            oStream = oClient.GetStream
            m_IsConnected = True

            ' A poll thread is started only when none is already held.
            If IsNotify AndAlso NotifyThread Is Nothing Then
                NotifyThread = New Thread(AddressOf CheckIncomingMessage)
                NotifyThread.Priority = ThreadPriority.Normal
                NotifyThread.Start()
            End If
        Catch ex As Exception
            ' Resolution, conversion and connection errors are rethrown with only their message.
            Throw New ApplicationException(ex.Message)
        End Try
    End Sub

    Public Sub Disconnect()
        If NotifyThread IsNot Nothing Then
            NotifyThread.Abort()
            NotifyThread = Nothing
        End If
        ' Throws NullReferenceException if Connect never obtained a stream.
        oStream.Close()
        oClient.Close()
        m_IsConnected = False
    End Sub

    Public Sub SendMsg(ByVal Msg As String)

        If oStream IsNot Nothing Then
            Dim SendBuff As Byte() = System.Text.Encoding.UTF8.GetBytes(Msg)
            ' Bytes are written with no length prefix or delimiter, so message boundaries are not
            ' marked on the wire.
            oStream.Write(SendBuff, 0, SendBuff.Length)
        End If

    End Sub
    Public Function ReceiveMsg() As String
        Dim MSG As String = Nothing

        If oStream IsNot Nothing Then
            Dim inStream As New List(Of Byte)

            ' Reads one byte at a time, and only while data is already buffered, so text still in
            ' transit is returned by a later call. With nothing waiting, the result is Nothing.
            While oStream.DataAvailable
                inStream.Add(CByte(oStream.ReadByte))
            End While

            If inStream.Count > 0 Then
                MSG = System.Text.Encoding.UTF8.GetString(inStream.ToArray, 0, inStream.Count)
            End If
        End If

        Return MSG
    End Function

    Private Sub CheckIncomingMessage()

        Do
            ' When data is waiting there is no sleep, so Notify is raised again on each pass until
            ' a reader drains the stream; otherwise the stream is checked every 500 ms. Notify
            ' runs on this background thread.
            If oStream.DataAvailable Then
                RaiseEvent Notify()
            Else
                Thread.Sleep(500)
            End If
        Loop

    End Sub

End Class
