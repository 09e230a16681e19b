Imports System.Net
Imports System.Net.WebClient
Imports System.Text.RegularExpressions

Module SelteRen_License_Rhino
    ''' <summary>
    ''' Gets the external IPv4 address of the current user.
    ''' </summary>
    ''' <returns>System.String - IPv4 address</returns>
    Public Function GetExternalIp() As String
        ' Any network or parse failure returns "Unknown" instead of throwing.
        Try
            Dim ipv4 = (New System.Net.WebClient).DownloadString("http://checkip.dyndns.org/")
            ' Takes the first dotted-quad in the reply; with no match, the index throws and the
            ' catch returns "Unknown".
            ipv4 = (New System.Text.RegularExpressions.Regex("\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}")).Matches(ipv4)(0).ToString
            Return ipv4
        Catch
            Return "Unknown"
        End Try
    End Function
End Module
