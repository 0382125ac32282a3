Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Base utilities: the program's keys and encodings.
''' </summary>
Public Module BUtils
    ''' <summary>
    ''' A fixed-length key for a text (SHA-256, upper-case hex): the same text always gives the same key.
    ''' </summary>
    Public Function HashKey(ByVal s As String) As String
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(s & ""))).Replace("-", "")
        End Using
    End Function
End Module
