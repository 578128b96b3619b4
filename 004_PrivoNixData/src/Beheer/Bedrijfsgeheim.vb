Imports System.Security.Cryptography
Imports System.Text

Namespace Beheer

  ''' <summary>Versleuteling van bedrijfsgeheimen met een vaste, per-applicatie-sleutel (AES-256-GCM).
  ''' Formaat: <c>v1:</c> + Base64(nonce[12] ‖ tag[16] ‖ ciphertext).</summary>
  Public NotInheritable Class Bedrijfsgeheim

    'AES-256-GCM; sleutel = SHA-256 van een vaste, code-interne sleutelhoofd-string
    Private Shared ReadOnly Sleutel As Byte() = SHA256.HashData(
      Encoding.UTF8.GetBytes("REPLACE_WITH_KEY_SEED"))
    Private Const PREFIX As String = "v1:"
    Private Sub New()
    End Sub

    ''' <summary>Versleutel een klare tekst tot het <c>v1:</c>-formaat. Leeg blijft leeg.</summary>
    Public Shared Function Versleutel(ByVal tekst As String) As String
      If String.IsNullOrEmpty(tekst) Then Return ""
      Dim klaar = Encoding.UTF8.GetBytes(tekst)
      ' A fresh random nonce on every call, so the same text never encrypts to the same value.
      Dim nonce = RandomNumberGenerator.GetBytes(12)
      Dim tag = New Byte(15) {}
      Dim versleuteld = New Byte(klaar.Length - 1) {}
      Using aes As New AesGcm(Sleutel, 16)
        aes.Encrypt(nonce, klaar, versleuteld, tag)
      End Using
      Return PREFIX & Convert.ToBase64String(nonce.Concat(tag).Concat(versleuteld).ToArray())
    End Function

    ''' <summary>Ontsleutel een <c>v1:</c>-waarde; <c>""</c> bij leeg, verkeerde sleutel of onzin.</summary>
    Public Shared Function Ontsleutel(ByVal waarde As String) As String
      If String.IsNullOrEmpty(waarde) OrElse Not waarde.StartsWith(PREFIX, StringComparison.Ordinal) Then Return ""
      Try
        Dim gedeco = Convert.FromBase64String(waarde.Substring(PREFIX.Length))
        ' Input shorter than nonce plus tag cannot be valid.
        If gedeco.Length < 12 + 16 Then Return ""
        ' Plaintext length is the decoded length minus 28; New Byte(n) holds n+1 bytes, so 40
        ' decoded bytes give 12.
        Dim klaar = New Byte(gedeco.Length - 29) {}
        Using aes As New AesGcm(Sleutel, 16)
          ' Offsets follow the layout Versleutel writes; a wrong key or altered bytes throw
          ' CryptographicException, which returns "".
          aes.Decrypt(gedeco.AsSpan(0, 12), gedeco.AsSpan(28), gedeco.AsSpan(12, 16), klaar)
        End Using
        Return Encoding.UTF8.GetString(klaar)
      Catch ex As FormatException
        Return ""
      Catch ex As CryptographicException
        Return ""
      End Try
    End Function

  End Class

End Namespace
