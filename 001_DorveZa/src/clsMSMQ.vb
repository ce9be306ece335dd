' Wraps a System.Messaging queue so COM clients can send string messages and receive them through
' an event. Initialize must run first: it builds the queue path, creates a plain queue when it is
' missing, and opens it with an XML string formatter and with sent time enabled. StartListening
' begins an asynchronous receive. The completion handler stores the message, raises Received and
' starts the next receive, so listening continues as a loop until StopListening sets IsStopped and
' closes the queue.
Imports System.Messaging
Imports System.ComponentModel

<ComClass(clsMSMQ.ClassId, clsMSMQ.InterfaceId, clsMSMQ.EventsId)> _
Public Class clsMSMQ

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "fc34c1d0-2a23-4d06-a297-514eba508375"
    Public Const InterfaceId As String = "5e744c67-706f-4226-a29a-3a9626fd574c"
    Public Const EventsId As String = "336377f0-c4b6-4ea1-b64d-94975770d52c"
#End Region

    Private WithEvents MSMQ As MessageQueue
    ''' <summary>
    ''' Checked by the completion handler. While it is True, completed receives are ignored and no
    ''' further receive is started.
    ''' </summary>
    Private IsStopped As Boolean = True

    Private m_ComputerName As String
    Public Property ComputerName() As String
        Get
            Return m_ComputerName
        End Get
        Set(ByVal Value As String)
            m_ComputerName = Value
        End Set
    End Property
    Private m_FolderName As String
    Public Property FolderName() As String
        Get
            Return m_FolderName
        End Get
        Set(ByVal Value As String)
            m_FolderName = Value
        End Set
    End Property
    Private m_QueueName As String
    Public Property QueueName() As String
        Get
            Return m_QueueName
        End Get
        Set(ByVal Value As String)
            m_QueueName = Value
        End Set
    End Property

    Private m_LastLabel As String = Nothing
    <Browsable(False)> Public ReadOnly Property LastLabel() As String
        Get
            Return m_LastLabel
        End Get
    End Property
    Private m_LastBody As String = Nothing
    <Browsable(False)> Public ReadOnly Property LastBody() As String
        Get
            Return m_LastBody
        End Get
    End Property
    Private m_LastTime As String = Nothing
    <Browsable(False)> Public ReadOnly Property LastTime() As String
        Get
            Return m_LastTime
        End Get
    End Property

    Public Event Received(ByVal Label As String, ByVal Body As String, ByVal Time As DateTime)

    Public Sub Initialize()

        Dim Path As String
        ' Example: computer PC and queue Q give PC\Q. With folder F the path is PC\F\Q.
        If FolderName = Nothing Then
            Path = ComputerName + "\" + QueueName
        Else
            Path = ComputerName + "\" + FolderName & "\" & QueueName
        End If

        Try
            IsStopped = False

            ' A queue is created only when no folder is given, so a path with a folder must
            ' already name an existing queue.
            If FolderName = Nothing AndAlso Not (MessageQueue.Exists(Path)) Then
                MessageQueue.Create(Path)
            End If

            MSMQ = New MessageQueue(Path)
            With MSMQ
                .MessageReadPropertyFilter.SentTime = True
                .Formatter = New XmlMessageFormatter(New Type() {GetType(String)})
            End With
        Catch ex As Exception
            ' Only the message is kept; the original exception type and stack are replaced.
            Throw New ApplicationException(ex.Message)
        End Try

    End Sub

    Public Sub StartListening()
        If MSMQ IsNot Nothing Then
            IsStopped = False
            MSMQ.BeginReceive()
        End If
    End Sub

    Public Sub StopListening()
        If MSMQ IsNot Nothing Then
            IsStopped = True
            MessageQueue.ClearConnectionCache()
            MSMQ.Close()
        End If
    End Sub

    Public Sub SendMsg(ByVal Label As String, ByVal Body As String)
        Dim MSG As New Messaging.Message(Body, New XmlMessageFormatter)
        Try
            ' If Initialize has not run, MSMQ is Nothing. The resulting NullReferenceException
            ' passes through unwrapped, since only MessageQueueException is caught here.
            MSMQ.Send(MSG, Label)
        Catch ex As MessageQueueException
            Throw New ApplicationException(ex.Message)
        End Try
    End Sub

    Private Sub MSMQ_ReceiveCompleted(ByVal sender As Object, ByVal e As ReceiveCompletedEventArgs) Handles MSMQ.ReceiveCompleted
        If Not IsStopped Then
            Dim LastMsg As Messaging.Message = MSMQ.EndReceive(e.AsyncResult)
            m_LastLabel = LastMsg.Label
            m_LastBody = LastMsg.Body.ToString
            ' LastTime keeps only the short time text, while the event gets the full sent
            ' DateTime.
            m_LastTime = LastMsg.SentTime.ToShortTimeString
            RaiseEvent Received(LastMsg.Label, LastMsg.Body, LastMsg.SentTime)
            ' Re-arming after each message keeps one receive pending at a time.
            MSMQ.BeginReceive()
        End If
    End Sub

End Class
