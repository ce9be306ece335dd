' Builds a command line and starts SbbWin.exe from the directory in FennotraPvxPath, optionally
' blocking until it exits. The path setters normalize trailing backslashes as values come in, so
' Launch can append the file name to the directory directly. Launch joins the INI path,
' application name, user, password and argument in a fixed order, each passed through Quote. A
' failure to start the process is shown in a message box rather than thrown to the caller.
Imports System.Diagnostics

''' <summary>
''' Starts SbbWin.exe from FennotraPvxPath with the INI path, application name, user, password and an
''' optional argument. Each argument is wrapped in double quotes.
''' </summary>
<ComClass(clsLauncher.ClassId, clsLauncher.InterfaceId, clsLauncher.EventsId)> _
Public Class clsLauncher

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "6754ac0a-b755-4354-9a66-92e3126c7328"
    Public Const InterfaceId As String = "4f884f85-c894-47c5-a9ce-42fe8f445511"
    Public Const EventsId As String = "a8d8f3a8-6e48-4a92-904b-6f6dff2c1db8"
#End Region

    Private m_FennotraPvxPath As String
    Public Property FennotraPvxPath() As String
        Get
            Return m_FennotraPvxPath
        End Get
        Set(Value As String)
            ' The program directory keeps a trailing backslash, added if missing, so C:\Pvx
            ' becomes C:\Pvx\, which Launch relies on when it appends the file name.
            m_FennotraPvxPath = AdjPath(Value, True)
        End Set
    End Property
    Private m_FennotraINIPath As String
    Public Property FennotraINIPath() As String
        Get
            Return m_FennotraINIPath
        End Get
        Set(Value As String)
            ' The INI path and the working directory are stored with one trailing backslash
            ' removed.
            m_FennotraINIPath = AdjPath(Value, False)
        End Set
    End Property
    Private m_WorkingDirectory As String
    Public Property WorkingDirectory() As String
        Get
            Return m_WorkingDirectory
        End Get
        Set(Value As String)
            m_WorkingDirectory = AdjPath(Value, False)
        End Set
    End Property
    Private m_FennotraAppName As String
    Public Property FennotraAppName() As String
        Get
            Return m_FennotraAppName
        End Get
        Set(Value As String)
            m_FennotraAppName = Value
        End Set
    End Property
    Private m_FennotraUser As String
    Public Property FennotraUser() As String
        Get
            Return m_FennotraUser
        End Get
        Set(Value As String)
            m_FennotraUser = Value
        End Set
    End Property
    Private m_UserPwd As String
    Public Property UserPwd() As String
        Get
            Return m_UserPwd
        End Get
        Set(Value As String)
            m_UserPwd = Value
        End Set
    End Property
    Private m_Argument As String
    Public Property Argument() As String
        Get
            Return m_Argument
        End Get
        Set(Value As String)
            m_Argument = Value
        End Set
    End Property
    Private m_WaitForExit As Boolean
    Public Property WaitForExit() As Boolean
        Get
            Return m_WaitForExit
        End Get
        Set(Value As Boolean)
            m_WaitForExit = Value
        End Set
    End Property

    Public Sub Launch()

        Dim StartInfo As New ProcessStartInfo
        ' If FennotraPvxPath was never set it is Nothing, and VB string concatenation then yields
        ' just SbbWin.exe.
        Dim FileName As String = FennotraPvxPath + "SbbWin.exe"
        ' Example: INI C:\a.ini, application APP, user u, password p and no argument give -MN
        ' "C:\a.ini" "APP" -arg "u" "p" "". An unset password or argument still adds an empty
        ' quoted pair.
        Dim Arguments As String = "-MN " + Quote(FennotraINIPath)
        Arguments = Arguments + " " + Quote(FennotraAppName)
        Arguments = Arguments + " -arg " + Quote(FennotraUser)
        Arguments = Arguments + (" " + Quote(UserPwd)).TrimEnd
        Arguments = Arguments + (" " + Quote(Argument)).TrimEnd

        With StartInfo
            .FileName = FileName
            .Arguments = Arguments
            .WindowStyle = ProcessWindowStyle.Normal
            .WorkingDirectory = WorkingDirectory
        End With

        Try
            If WaitForExit Then
                Process.Start(StartInfo).WaitForExit()
            Else
                Process.Start(StartInfo)
            End If
        Catch ex As Exception
            ' Start failures, such as a missing executable, are reported to the user here, and
            ' Launch then returns normally.
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Alert")
        End Try

    End Sub

    ''' <summary>
    ''' Only one trailing backslash is added or removed, so C:\dir\\ with AddSlash False becomes
    ''' C:\dir\. A Nothing Path makes EndsWith throw, so setting a path property to Nothing fails.
    ''' </summary>
    Private Function AdjPath(ByVal Path As String, ByVal AddSlash As Boolean) As String
        If AddSlash Then
            If Not Path.EndsWith("\") Then Path = Path + "\"
        Else
            If Path.EndsWith("\") Then Path = Path.Substring(0, Path.Length - 1)
        End If
        Return Path
    End Function

    Private Function Quote(ByVal s As String) As String
        If s = Nothing Then s = String.Empty
        ' Embedded double quotes are removed rather than escaped, so ab"c becomes "abc". Trailing
        ' backslashes are doubled, so the closing quote is not read as escaped.
        s = s.Replace("""", "")
        ' The suffix is the run of trailing backslashes. For C:\dir\ the trimmed length is 6,
        ' Substring(6) is one backslash, and the result is "C:\dir\\".
        Return """" & s & s.Substring(s.TrimEnd("\"c).Length) & """"
    End Function

End Class
