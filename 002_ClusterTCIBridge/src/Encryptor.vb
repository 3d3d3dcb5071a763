''' <summary>
''' Protects and recovers strings with the Windows data-protection API, scoped to the current user,
''' so text encrypted here can be decrypted only under the same Windows account. The entropy string,
''' taken as ASCII bytes, must be the same for Encrypt and Decrypt. Plain text is handled as UTF-8
''' and the protected bytes travel as Base64. A null or empty text or entropy yields "". Any
''' exception is caught and returned as "EXCEPTION: " plus its message, so callers must check for
''' that prefix.
''' </summary>
Public Class Encryptor

    Public Shared Function Encrypt(
                           ByVal strText As String,
                           ByVal strEntropy As String) As String

        Try
            If String.IsNullOrEmpty(strText) Or String.IsNullOrEmpty(strEntropy) Then
                Return ""
            End If

            Dim entropyBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(strEntropy)
            Dim b() As Byte = Security.Cryptography.ProtectedData.Protect(
                         System.Text.Encoding.UTF8.GetBytes(strText.ToCharArray),
                         entropyBytes,
                         Security.Cryptography.DataProtectionScope.CurrentUser)
            Return Convert.ToBase64String(b)
        Catch ex As Exception
            Return "EXCEPTION: " & ex.Message
        End Try
    End Function

    Public Shared Function Decrypt(
                           ByVal strText As String,
                           ByVal strEntropy As String) As String

        Try
            If String.IsNullOrEmpty(strText) Or String.IsNullOrEmpty(strEntropy) Then
                Return ""
            End If

            Dim entropyBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(strEntropy)
            Dim b() As Byte = Security.Cryptography.ProtectedData.Unprotect(
                         Convert.FromBase64String(strText),
                         entropyBytes,
                         Security.Cryptography.DataProtectionScope.CurrentUser)
            ' The bytes are read back as UTF-8 to mirror the encoding used in Encrypt.
            Return System.Text.Encoding.UTF8.GetString(b)
        Catch ex As Exception
            Return "EXCEPTION: " & ex.Message
        End Try
    End Function

End Class
