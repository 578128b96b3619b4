' Stand-in for DPAPI (Windows' data protection, System.Security.Cryptography.ProtectedData), which is the operating
' system's service and does not exist off Windows. Only the members the program calls: Protect and Unprotect with
' CurrentUser scope. The data is sealed with AES-GCM under a random key kept per user in
' ~/.config/PrivoNix-dpapi.key (mode 600), so only the same user on the same machine reads it back.
Imports System.Security.Cryptography

Namespace Global.System.Security.Cryptography

    Public Enum DataProtectionScope
        CurrentUser = 0
        LocalMachine = 1
    End Enum

    Public NotInheritable Class ProtectedData
        Private Sub New()
        End Sub

        Private Shared Function Sleutel(scope As DataProtectionScope) As Byte()
            If scope <> DataProtectionScope.CurrentUser Then Throw New PlatformNotSupportedException("Alleen CurrentUser.")
            Dim map = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Dim pad = Path.Combine(map, "PrivoNix-dpapi.key")
            SyncLock GetType(ProtectedData)
                If Not File.Exists(pad) Then
                    Directory.CreateDirectory(map)
                    Using f = New FileStream(pad, FileMode.CreateNew, FileAccess.Write)
                        f.Write(RandomNumberGenerator.GetBytes(32))
                    End Using
                    File.SetUnixFileMode(pad, UnixFileMode.UserRead Or UnixFileMode.UserWrite)
                End If
                Return File.ReadAllBytes(pad)
            End SyncLock
        End Function

        Public Shared Function Protect(userData As Byte(), optionalEntropy As Byte(), scope As DataProtectionScope) As Byte()
            If userData Is Nothing Then Throw New ArgumentNullException(NameOf(userData))
            Dim nonce = RandomNumberGenerator.GetBytes(12)
            Dim tag(15) As Byte
            Dim versleuteld(userData.Length - 1) As Byte
            Using aes As New AesGcm(Sleutel(scope), 16)
                aes.Encrypt(nonce, userData, versleuteld, tag, optionalEntropy)
            End Using
            Return nonce.Concat(tag).Concat(versleuteld).ToArray()
        End Function

        Public Shared Function Unprotect(encryptedData As Byte(), optionalEntropy As Byte(), scope As DataProtectionScope) As Byte()
            If encryptedData Is Nothing Then Throw New ArgumentNullException(NameOf(encryptedData))
            If encryptedData.Length < 28 Then Throw New CryptographicException("Ongeldige gegevens.")
            Dim klaar(encryptedData.Length - 29) As Byte
            Using aes As New AesGcm(Sleutel(scope), 16)
                aes.Decrypt(encryptedData.AsSpan(0, 12), encryptedData.AsSpan(28), encryptedData.AsSpan(12, 16), klaar, optionalEntropy)
            End Using
            Return klaar
        End Function
    End Class

End Namespace
