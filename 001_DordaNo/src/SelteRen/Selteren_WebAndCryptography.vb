Imports System.Net
Imports System.Xml

Namespace SelteRen
Module Selteren_WebAndCryptography
    Public Class TripleEncryption

        ''' <summary>
        ''' Single provider shared by EncryptData and DecryptData; its Key and IV are set once in
        ''' the constructor, so both directions of one instance use the same key material.
        ''' </summary>
        Private tripleDes As New System.Security.Cryptography.TripleDESCryptoServiceProvider

        ''' <summary>
        ''' Derives fixed-length key bytes: the UTF-16 bytes of key are hashed with SHA-1 (20
        ''' bytes), then the array is resized to length; e.g. a 24-byte key keeps the 20 hash bytes
        ''' and pads 4 zero bytes, while an 8-byte IV keeps only the first 8 hash bytes.
        ''' </summary>
        Private Function TruncateHash(
        ByVal key As String,
        ByVal length As Integer) As Byte()

            Dim sha1 As New System.Security.Cryptography.SHA1CryptoServiceProvider

            ' Hash the key.
            Dim keyBytes() = System.Text.Encoding.Unicode.GetBytes(key)
            Dim hash() = sha1.ComputeHash(keyBytes)

            ' Truncate or pad the hash.
            ReDim Preserve hash(length - 1)
            Return hash
        End Function

        Public Sub New(ByVal key As String)
            ' Initialize the crypto provider.
            tripleDes.Key = TruncateHash(key, tripleDes.KeySize \ 8)
            tripleDes.IV = TruncateHash("", tripleDes.BlockSize \ 8)
        End Sub

        ''' <summary>
        ''' Encrypts the UTF-16 bytes of plaintext through a write-mode CryptoStream into memory and
        ''' returns Base64; only an instance built with the same key can reverse it with
        ''' DecryptData.
        ''' </summary>
        Public Function EncryptData(ByVal plaintext As String) As String
            ' Convert the plaintext string to a byte array. 
            Dim plaintextBytes() As Byte =
            System.Text.Encoding.Unicode.GetBytes(plaintext)

            ' Create the stream.
            Dim ms As New System.IO.MemoryStream
            ' Create the encoder to write to the stream.
            Dim encStream As New System.Security.Cryptography.CryptoStream(ms,
            tripleDes.CreateEncryptor(),
            System.Security.Cryptography.CryptoStreamMode.Write)

            ' Use the crypto stream to write the byte array to the stream.
            encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
            ' FlushFinalBlock writes the padded last block; without it ms would lack the final
            ' block and decryption would fail.
            encStream.FlushFinalBlock()

            ' Convert the encrypted stream to a printable string.
            Return Convert.ToBase64String(ms.ToArray)
        End Function

        ''' <summary>
        ''' Reverses EncryptData: Base64-decode, decrypt through a write-mode CryptoStream into
        ''' memory, then decode as UTF-16; invalid Base64 or a different key makes FromBase64String
        ''' or FlushFinalBlock throw.
        ''' </summary>
        Public Function DecryptData(ByVal encryptedtext As String) As String
            ' Null or empty input returns Nothing rather than an empty string, so callers must
            ' handle Nothing.
            If encryptedtext Is Nothing OrElse String.IsNullOrEmpty(encryptedtext) Then Return Nothing

            ' Convert the encrypted text string to a byte array. 
            Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)

            ' Create the stream.
            Dim ms As New System.IO.MemoryStream
            ' Create the decoder to write to the stream.
            Dim decStream As New System.Security.Cryptography.CryptoStream(ms,
            tripleDes.CreateDecryptor(),
            System.Security.Cryptography.CryptoStreamMode.Write)

            ' Use the crypto stream to write the byte array to the stream.
            decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
            decStream.FlushFinalBlock()

            ' Convert the plaintext stream to a string.
            Return System.Text.Encoding.Unicode.GetString(ms.ToArray)
        End Function
    End Class

    ''' <summary>
    ''' Returns the ping result for a fixed host within timeout milliseconds; any exception from
    ''' Ping, such as an unresolvable name, is turned into False.
    ''' </summary>
    Function IsConnectedToSelteRenSqlServer(Optional timeout As Integer = 1000) As Boolean
        Try
            Return My.Computer.Network.Ping("db-host.example", timeout)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the database check, against a different fixed host.
    ''' </summary>
    Function IsConnectedToSelteRenWordpressServer(Optional timeout As Integer = 1000) As Boolean
        Try
            Return My.Computer.Network.Ping("www.vendor-site.example", timeout)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Being able to open a fixed web page counts as being online; the stream is opened but never
    ''' read, and any failure yields False.
    ''' </summary>
    Function IsConnectedToInternet() As Boolean
        Try
            Using client = New WebClient()
                Using stream = client.OpenRead("http://www.google.com")
                    Return True
                End Using
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Valid means only that the MailAddress constructor accepts s; a null or malformed value
    ''' throws and gives False.
    ''' </summary>
    Public Function IsValidEmail(ByVal s As String) As Boolean
        Try
            Dim address As System.Net.Mail.MailAddress = New System.Net.Mail.MailAddress(s)
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Each of these three lookups downloads and parses the same JSON on its own, so calling all
    ''' three makes three requests; a failed request or a missing field (Item returns Nothing, then
    ''' ToString throws) returns Nothing.
    ''' </summary>
    Function GetIpAddress() As String
        Try

            Using client = New WebClient()
                Dim response = Newtonsoft.Json.Linq.JObject.Parse(client.DownloadString("https://api.myip.com/"))

                Return response.Item("ip").ToString()
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function GetIpCountry() As String
        Try

            Using client = New WebClient()
                Dim response = Newtonsoft.Json.Linq.JObject.Parse(client.DownloadString("https://api.myip.com/"))

                Return response.Item("country").ToString()
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function GetIpCountryCode() As String
        Try

            Using client = New WebClient()
                Dim response = Newtonsoft.Json.Linq.JObject.Parse(client.DownloadString("https://api.myip.com/"))

                Return response.Item("cc").ToString()
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Queries WMI Win32_Processor through late-bound COM and joins each ProcessorId with ", "; if
    ''' any step throws, it falls back to an MD5 of the computer name followed by the comma-joined
    ''' MAC addresses.
    ''' </summary>
    Function GetCpuId() As String
        Try
            Dim sVersion As String
            Dim oMService
            Dim oMObject, oMSet
            sVersion = "."
            oMService = GetObject("winmgmts:{impersonationLevel=impersonate}!" &
                   "\\" & sVersion & "\root\cimv2")
            oMSet = oMService.ExecQuery("Select * from Win32_Processor")
            Dim Result As String = ""
            For Each oMObject In oMSet
                Result = Result & ", " & oMObject.ProcessorId
            Next
            ' Each entry was prefixed with ", ", so the first two characters are dropped; e.g. ",
            ' A, B" becomes "A, B", and no processors leaves "".
            If Result.Length > 0 Then
                Result = Result.Substring(2)
            End If
            ' Assigning to the function name sets the return value when the Try block ends
            ' normally.
            GetCpuId = Result
        Catch ex As Exception
            Return GetMd5Hash(My.Computer.Name + String.Join(",", GetMacAdresses()))
        End Try
    End Function

    ''' <summary>
    ''' Collects the physical address of each network interface in enumeration order, as hex digits
    ''' without separators.
    ''' </summary>
    Function GetMacAdresses() As List(Of String)
        Dim myList As New List(Of String)

        For Each nic As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
            myList.Add(nic.GetPhysicalAddress.ToString())
        Next

        Return myList
    End Function

    ''' <summary>
    ''' Hashes the UTF-8 bytes and formats each of the 16 bytes as two lowercase hex digits, giving
    ''' a 32-character string.
    ''' </summary>
    Public Function GetMd5Hash(ByVal input As String) As String
        ' Use input string to calculate MD5 hash
        Using md5 = System.Security.Cryptography.MD5.Create()
            Dim inputBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(input)
            Dim hashBytes As Byte() = md5.ComputeHash(inputBytes)

            ' Convert the byte array to hexadecimal string
            Dim sb As New System.Text.StringBuilder()
            For i As Integer = 0 To hashBytes.Length - 1
                sb.Append(hashBytes(i).ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function
    ''' <summary>
    ''' The comparison ignores case, so an uppercase hex hash of the same input also matches.
    ''' </summary>
    Public Function VerifyMd5Hash(ByVal input As String, ByVal hash As String) As Boolean
        Dim hashOfInput As String = GetMd5Hash(input)
        Dim comparer As StringComparer = StringComparer.OrdinalIgnoreCase

        If 0 = comparer.Compare(hashOfInput, hash) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Prefixes a fixed salt to GetCpuId's result and returns the MD5 hex of it, except that one
    ''' specific hash value is replaced by a fixed label.
    ''' </summary>
    Function GetComputerUniqueID() As String
        Dim s As String = "SelteRenSalt"
        s += GetCpuId()
        Dim devGuid As String = GetMd5Hash(s)
        If devGuid = "c1127ed5b0a1acd2eed4909724466644" Then
            devGuid = "SelteRenDevComputerUniqueID"
        End If
        Return devGuid
    End Function

End Module
End Namespace
