Namespace SelteRen
    Friend Module Selteren_WebAndCryptography


        ''' <summary>
        ''' Pings the license server host. It returns False both when no reply arrives within
        ''' timeout milliseconds and on any exception, such as an unresolvable name, so callers
        ''' never see an exception.
        ''' </summary>
        Public Function IsConnectedToSelteRenSqlServer(Optional timeout As Integer = 1000) As Boolean
            Try
                Return My.Computer.Network.Ping("software-license.vendor-server.example", timeout)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Same pattern as the license server check, aimed at the web site host, with the same 1000
        ''' ms default wait.
        ''' </summary>
        Public Function IsConnectedToSelteRenWordpressServer(Optional timeout As Integer = 1000) As Boolean
            Try
                Return My.Computer.Network.Ping("www.vendor-site.example", timeout)
            Catch ex As Exception
                Return False
            End Try

        End Function


        ''' <summary>
        ''' True only if an HTTP read stream to a public site can be opened. Nothing is read, and
        ''' both stream and client are disposed on the way out. Any failure, including DNS or proxy
        ''' errors, gives False.
        ''' </summary>
        Public Function IsConnectedToInternet() As Boolean
            Try
                Using client = New System.Net.WebClient()
                    Using stream = client.OpenRead("http://www.google.com")
                        Return True
                    End Using
                End Using
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Relies on the MailAddress constructor throwing for malformed, empty or Nothing input.
        ''' The created object is only a probe and is discarded.
        ''' </summary>
        Public Function IsValidEmail(s As String) As Boolean
            Try
                Dim addr = New Net.Mail.MailAddress(s)
            Catch
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Each call downloads JSON from a public IP lookup service and returns its "ip" field. A
        ''' network error or invalid JSON yields Nothing. A missing field also ends as Nothing,
        ''' because the indexer returns Nothing and the following ToString throws inside the Try.
        ''' </summary>
        Public Function GetIpAddress() As String
            Try
                Using client As New System.Net.WebClient
                    Dim Json = client.DownloadString("https://api.myip.com/")
                    Return Newtonsoft.Json.Linq.JObject.Parse(Json)("ip").ToString
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Makes its own request, separate from GetIpAddress, and reads "country"; a caller needing
        ''' several fields pays one download per field.
        ''' </summary>
        Public Function GetIpCountry() As String
            Try
                Using client As New System.Net.WebClient
                    Dim Json = client.DownloadString("https://api.myip.com/")
                    Return Newtonsoft.Json.Linq.JObject.Parse(Json)("country").ToString
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Same pattern, reading the "cc" field from a fresh download.
        ''' </summary>
        Public Function GetIpCountryCode() As String
            Try
                Using client As New System.Net.WebClient
                    Dim Json = client.DownloadString("https://api.myip.com/")
                    Return Newtonsoft.Json.Linq.JObject.Parse(Json)("cc").ToString
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Uses late-bound WMI calls, which need Option Strict Off, to collect the ProcessorId of
        ''' each processor. Any exception switches to the MAC-based fallback below.
        ''' </summary>
        Public Function GetCpuId() As String

            Try
                Dim machine = "."
                Dim st As String
                Dim objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & machine & "\root\cimv2")

                Dim colItems = objWMIService.ExecQuery("Select * from Win32_Processor")
                Dim objItem As Object
                st = ""
                ' Example: processors "A" and "B" build ", A, B", and Substring(2) strips the
                ' leading separator to give "A, B". With no processors the empty string is
                ' returned as is.
                For Each objItem In colItems
                    st &= ", " & objItem.ProcessorId
                Next

                If (st.Length > 0) Then
                    st = st.Substring(2)
                End If

                Return st
            Catch ex As Exception
                ' When WMI fails, the fallback hashes the machine name followed by the
                ' comma-joined MAC list. The result is still tied to this machine but has a
                ' different form: 32 hex characters instead of raw processor IDs.
                Return GetMd5Hash(My.Computer.Name & String.Join(",", GetMacAdresses))
            End Try
        End Function

        ''' <summary>
        ''' Adds one entry per interface, in the order the system returns them, including interfaces
        ''' with no physical address, which contribute an empty string.
        ''' </summary>
        Public Function GetMacAdresses() As List(Of String)

            Dim macAddresses As New List(Of String)()

            For Each networkInterface As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                macAddresses.Add(networkInterface.GetPhysicalAddress.ToString())
            Next

            Return macAddresses
        End Function

        ''' <summary>
        ''' Hashes the UTF-8 bytes into a 16-byte digest and writes each byte as two lowercase hex
        ''' digits, so the result is always 32 characters.
        ''' </summary>
        Public Function GetMd5Hash(input As String) As String

            Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                Dim data As Byte() = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(input))
                Dim sBuilder As New System.Text.StringBuilder()
                For i As Integer = 0 To data.Length - 1
                    sBuilder.Append(data(i).ToString("x2"))
                Next
                Return sBuilder.ToString()
            End Using
        End Function

        ' Verify a hash against a string.
        Public Function VerifyMd5Hash(input As String, hash As String) As Boolean
            ' The comparison ignores case, so a hash supplied in uppercase hex still matches
            ' GetMd5Hash output.
            Dim hashOfInput As String = GetMd5Hash(input)
            Dim comparer As StringComparer = StringComparer.OrdinalIgnoreCase
            If 0 = comparer.Compare(hashOfInput, hash) Then
                Return True
            Else
                Return False
            End If
        End Function


        ''' <summary>
        ''' Hashes a fixed salt prefix plus the CPU ID into a 32-character hex ID, and one specific
        ''' digest is replaced by a fixed label. Changing the salt or GetCpuId changes every
        ''' computer's ID, and with it values built from it, such as the offline license.
        ''' </summary>
        Public Function GetComputerUniqueID() As String
            Dim rep = GetMd5Hash("SelteRenSalt" & GetCpuId)
            If rep = "c1127ed5b0a1acd2eed4909724466644" Then rep = "SelteRenDevComputerUniqueID"
            Return rep
        End Function


        ''' <summary>
        ''' Provides symmetric string encryption with TripleDES. The key is derived from a
        ''' passphrase, so encrypting and decrypting instances must be built from the same key
        ''' string.
        ''' </summary>
        Public NotInheritable Class TripleEncryption
            ' Use a class from System.Security.Cryptography.
            Dim tripleDes As New System.Security.Cryptography.TripleDESCryptoServiceProvider

            ' Define a private method to truncate and existing byte 
            ' array by using the Array.Copy method.
            Private Function TruncateHash(
             ByVal key As String,
             ByVal length As Integer) As Byte()

                ' SHA1 yields 20 bytes, and ReDim Preserve keeps the first length bytes,
                ' zero-padding when length is larger. With the default 192-bit key, length is 24
                ' and 4 zero bytes are appended; for the 64-bit block IV, length is 8 and the
                ' first 8 bytes are kept.
                Dim sha1 As New System.Security.Cryptography.SHA1CryptoServiceProvider

                ' Hash the key.
                Dim keyBytes() As Byte =
                    System.Text.Encoding.Unicode.GetBytes(key)
                Dim hash() As Byte = sha1.ComputeHash(keyBytes)

                ' Truncate or pad the hash.
                ReDim Preserve hash(length - 1)
                Return hash
            End Function

            Sub New(ByVal key As String)
                ' Initialize the crypto provider.
                tripleDes.Key = TruncateHash(key, tripleDes.KeySize \ 8)
                ' The IV comes from a fixed input that is the same in every instance. Equal key
                ' and plaintext therefore always give equal ciphertext, and any instance with that
                ' key can decrypt.
                tripleDes.IV = TruncateHash("", tripleDes.BlockSize \ 8)
            End Sub

            ''' <summary>
            ''' Plaintext is encoded as UTF-16 (2 bytes per character), and DecryptData must decode
            ''' with the same encoding.
            ''' </summary>
            Public Function EncryptData(
              ByVal plaintext As String) As String

                ' Convert the plaintext string to a byte array. 
                Dim plaintextBytes() As Byte =
                    System.Text.Encoding.Unicode.GetBytes(plaintext)

                ' Create the stream.
                Dim ms As New System.IO.MemoryStream
                ' Create the encoder to write to the stream.
                Dim encStream As New System.Security.Cryptography.CryptoStream(ms,
                    tripleDes.CreateEncryptor(),
                    System.Security.Cryptography.CryptoStreamMode.Write)

                ' Write that data to the stream.
                encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
                ' FlushFinalBlock writes the last, padded block; without it the stream would lack
                ' that block. Example: "abc" is 6 bytes, padded to 8, which Base64 turns into 12
                ' characters.
                encStream.FlushFinalBlock()

                ' Convert the encrypted stream to a printable string.
                Return Convert.ToBase64String(ms.ToArray)
            End Function

            ''' <summary>
            ''' Nothing or empty input returns Nothing without decrypting. Invalid Base64 throws
            ''' FormatException, and a wrong key or altered data usually surfaces as a
            ''' CryptographicException from FlushFinalBlock; neither is caught here.
            ''' </summary>
            Public Function DecryptData(
              ByVal encryptedtext As String) As String

                If encryptedtext Is Nothing OrElse String.IsNullOrEmpty(encryptedtext) Then Return Nothing
                ' Convert the encrypted text string to a byte array.
                Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)

                ' Create the stream.
                Dim ms As New System.IO.MemoryStream
                ' Create the decoder to write to the stream.
                Dim decStream As New System.Security.Cryptography.CryptoStream(ms,
                    tripleDes.CreateDecryptor(),
                    System.Security.Cryptography.CryptoStreamMode.Write)

                ' Write the data to the stream to decrypt it.
                decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
                ' The padding check and its removal happen here, so this is where a key mismatch
                ' is usually detected.
                decStream.FlushFinalBlock()

                ' Convert the plaintext stream to a string.
                Return System.Text.Encoding.Unicode.GetString(ms.ToArray)
            End Function

        End Class
    End Module
End Namespace
