Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Base utilities: the site's settings, and the program's keys and encodings of stored data.
''' </summary>
Public Module BUtils
    ''' <summary>
    ''' The site's settings (web.config appSettings), read once.
    ''' </summary>
    Public ReadOnly Settings As System.Collections.Specialized.NameValueCollection = System.Configuration.ConfigurationManager.AppSettings

    ''' <summary>
    ''' A fixed-length key for a text (SHA-256, upper-case hex): the same text always gives the same key.
    ''' </summary>
    Public Function HashKey(ByVal s As String) As String
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(s & ""))).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' Stored compressed text (UTF-8, GZip, Base64) back to text. Text that is not in that form
    ''' was stored plain and comes back as it is.
    ''' </summary>
    Public Function AyDeCompress(ByRef s As String) As String
        If s = "" Then Return ""
        Dim b As Byte()
        Try
            b = Convert.FromBase64String(s)
        Catch ex As FormatException
            Return s
        End Try
        ' Plain text that happens to read as Base64: no GZip header.
        If b.Length < 2 OrElse b(0) <> &H1F OrElse b(1) <> &H8B Then Return s
        Try
            Using z As New GZipStream(New MemoryStream(b), CompressionMode.Decompress), r As New StreamReader(z, Encoding.UTF8)
                Return r.ReadToEnd()
            End Using
        Catch ex As InvalidDataException
            Return s
        End Try
    End Function

    ''' <summary>The password and file-name cipher, keyed by the setting "TBTKey".</summary>
    Public Function TBTEncrypt(ByVal s As String) As String
        Return Encrypt(s, Settings("TBTKey"))
    End Function

    Public Function TBTDecrypt(ByVal s As String) As String
        Return Decrypt(s, Settings("TBTKey"))
    End Function

    ''' <summary>
    ''' AES-256 (key: SHA-256 of the key text, a random IV before the cipher text), written as
    ''' URL-safe Base64 ("-" and "_", no padding) so it can stand in a URL or a JS string.
    ''' </summary>
    Public Function Encrypt(ByVal plain As String, ByVal key As String) As String
        Using aes As Aes = MakeAes(key), ms As New MemoryStream()
            ms.Write(aes.IV, 0, aes.IV.Length)
            Using cs As New CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write)
                Dim b As Byte() = Encoding.UTF8.GetBytes(plain & "")
                cs.Write(b, 0, b.Length)
            End Using
            Return Convert.ToBase64String(ms.ToArray()).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Using
    End Function

    Public Function Decrypt(ByVal token As String, ByVal key As String) As String
        Dim s As String = token.Replace("-"c, "+"c).Replace("_"c, "/"c)
        Dim b As Byte() = Convert.FromBase64String(s.PadRight(s.Length + (4 - s.Length Mod 4) Mod 4, "="c))
        Using aes As Aes = MakeAes(key)
            aes.IV = b.Take(16).ToArray()
            Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(b, 16, b.Length - 16))
        End Using
    End Function

    Private Function MakeAes(ByVal key As String) As Aes
        Dim aes As Aes = Aes.Create()
        Using sha As SHA256 = SHA256.Create()
            aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key & ""))
        End Using
        Return aes
    End Function
End Module
