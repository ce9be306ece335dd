Imports System
Imports System.IO.Ports
Imports VB = Microsoft.VisualBasic
Imports System.Threading.Thread
Imports System.Net.Sockets
Imports System.Net

Public Module Functions
    ''' <summary>
    ''' Returns the index of the first host address that is not IPv6 link-local and has the dotted
    ''' IPv4 form. Returns 0 when none matches.
    ''' </summary>
    Public Function GetIPIndex() As Integer
        Dim i As Integer = 0

        For j As Integer = 0 To Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList.Length - 1
            If Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList(j).IsIPv6LinkLocal = False And _
               IsValidIP(Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList(j).ToString) = True Then
                i = j
                Exit For
            End If
        Next

        Return i
    End Function

    Private Function IsValidIP(ByVal IP As String) As Boolean
        Dim Temp1 As Integer = 0
        Dim Temp2 As String
        For Each chr As Char In IP
            If CStr(chr) = "." Then Temp1 = Temp1 + 1
        Next
        If Temp1 = 3 Then
            Temp2 = IP.Replace(".", "")
            If IsNumeric(Temp2) Then
                IsValidIP = True
            Else
                IsValidIP = False
            End If
        Else
            IsValidIP = False
        End If
    End Function


End Module
