Imports System.Security.Cryptography
Imports System.Text

Namespace Global.eTimeTrackLiteLibrary.Utilities
    ''' <summary>
    ''' Encrypts stored secrets (database and SMTP passwords, templates) with TripleDES under a key
    ''' phrase, as Base64 text.
    ''' </summary>
    Public Class Encryption64
        ''' <summary>
        ''' The same eight-byte IV serves every call, so one text under one key always encrypts to
        ''' the same Base64, and Decrypt can only undo Encrypt because both take the IV from here.
        ''' </summary>
        Private Shared ReadOnly IV() As Byte = {18, 52, 86, 120, 144, 171, 205, 239}

        Private Shared Function CreateAlgorithm(ByVal Key As String) As TripleDESCryptoServiceProvider
            Dim objAlgorithm As New TripleDESCryptoServiceProvider
            Using objHash As New MD5CryptoServiceProvider
                ' MD5 turns a key phrase of any length into 16 bytes, which TripleDES accepts as a
                ' two-part key; mode and padding stay at the provider's defaults, CBC and PKCS7.
                objAlgorithm.Key = objHash.ComputeHash(Encoding.UTF8.GetBytes(Key))
            End Using
            objAlgorithm.IV = IV
            Return objAlgorithm
        End Function

        Public Shared Function Encrypt(ByVal Text As String, ByVal Key As String) As String
            Dim Input() As Byte = Encoding.UTF8.GetBytes(Text & "")
            Using objAlgorithm As TripleDESCryptoServiceProvider = CreateAlgorithm(Key)
                ' PKCS7 padding fills the input out to whole 8-byte blocks, so three bytes of text
                ' give 8 bytes, or 12 Base64 characters.
                Return Convert.ToBase64String(objAlgorithm.CreateEncryptor().TransformFinalBlock(Input, 0, Input.Length))
            End Using
        End Function

        Public Shared Function Decrypt(ByVal Text As String, ByVal Key As String) As String
            Dim Input() As Byte = Convert.FromBase64String(Text & "")
            ' An empty value is no password (settings store "" for one not given).
            If Input.Length = 0 Then Return ""
            Using objAlgorithm As TripleDESCryptoServiceProvider = CreateAlgorithm(Key)
                Return Encoding.UTF8.GetString(objAlgorithm.CreateDecryptor().TransformFinalBlock(Input, 0, Input.Length))
            End Using
        End Function
    End Class
End Namespace
