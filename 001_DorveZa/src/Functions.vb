Imports System
Imports System.IO.Ports
Imports VB = Microsoft.VisualBasic
Imports System.Threading.Thread
Imports System.Net.Sockets
Imports System.Net

Public Module Functions
    ''' <summary>
    ''' Returns the index of the first address of HostName (the local host when none is given) that
    ''' is not IPv6 link-local and has the dotted IPv4 form. Returns 0 when none matches.
    ''' </summary>
    Public Function GetIPIndex(Optional ByVal HostName As String = Nothing) As Integer
        Dim i As Integer = 0
        If HostName = Nothing Then HostName = System.Net.Dns.GetHostName()

        For j As Integer = 0 To Net.Dns.GetHostEntry(HostName).AddressList.Length - 1
            If Net.Dns.GetHostEntry(HostName).AddressList(j).IsIPv6LinkLocal = False And _
               IsValidIP(Net.Dns.GetHostEntry(HostName).AddressList(j).ToString) = True Then
                i = j
                Exit For
            End If
        Next

        Return i
    End Function

    Private Function IsValidIP(ByVal IP As String) As Boolean
        Dim DotCount As Integer = 0
        Dim IPWithoutDots As String
        For Each chr As Char In IP
            If chr = "."c Then DotCount = DotCount + 1
        Next
        If DotCount = 3 Then
            IPWithoutDots = IP.Replace(".", "")
            If IsNumeric(IPWithoutDots) Then
                IsValidIP = True
            Else
                IsValidIP = False
            End If
        Else
            IsValidIP = False
        End If
    End Function


End Module
