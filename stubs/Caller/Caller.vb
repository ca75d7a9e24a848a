' Stand-in for the calling program: encrypts the connection string the way frm_PDF.DecryptString
' decrypts it and starts GartaNor.exe with the ten start fields, then waits until it ends.
' Arguments: the path of GartaNor.exe, the connection string, then fields 1 to 9.
Imports System.Security.Cryptography

Public Module Caller
    Public Const ParametersPassword As String = "<parameters-password>"

    Public Function Encrypt(ByVal text As String) As String
        Dim key() As Byte = New PasswordDeriveBytes(ParametersPassword, Nothing).GetBytes(16)
        Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(text)
        Dim encryptor As ICryptoTransform = Rijndael.Create().CreateEncryptor(key, New Byte(15) {})
        Return Convert.ToBase64String(encryptor.TransformFinalBlock(data, 0, data.Length))
    End Function

    Sub Main(ByVal args() As String)
        Dim fields As New List(Of String)(args.Skip(2))
        fields.Insert(0, Encrypt(args(1)))
        Process.Start(args(0), """" & String.Join("|", fields) & """").WaitForExit()
    End Sub
End Module
