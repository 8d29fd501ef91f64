Namespace Funcion
    Public Class Funcion
        ' The key kept for a password: a random salt and the password's PBKDF2 hash with it, in base 64, joined by ":".
        Public Function ColocaClave(ByVal clave As String) As String
            Dim sal(15) As Byte
            Security.Cryptography.RandomNumberGenerator.Create().GetBytes(sal)
            Dim hash = New Security.Cryptography.Rfc2898DeriveBytes(clave, sal, 10000, Security.Cryptography.HashAlgorithmName.SHA256).GetBytes(32)
            Return Convert.ToBase64String(sal) & ":" & Convert.ToBase64String(hash)
        End Function
    End Class
End Namespace
