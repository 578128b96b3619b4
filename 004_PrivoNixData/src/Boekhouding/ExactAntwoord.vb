Option Strict On

Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

Namespace Boekhouding

    ''' <summary>
    ''' Het antwoord van een Exact REST-aanroep: de statuscode en de ongewijzigde inhoud.
    ''' </summary>
    Public Class ExactAntwoord

        Public ReadOnly Property Status As Integer

        Public ReadOnly Property Bytes As Byte()

        Public Sub New(status As Integer, bytes As Byte())

            Me.Status = status
            ' A missing body becomes an empty array, so Tekst, Id and the Length check never meet
            ' Nothing.
            Me.Bytes = If(bytes, Array.Empty(Of Byte)())

        End Sub

        Public ReadOnly Property Tekst() As String

            Get

                Return Encoding.UTF8.GetString(Me.Bytes)

            End Get

        End Property

        Public ReadOnly Property Gelukt() As Boolean

            Get

                ' Any 2xx status counts as success, so a 204 with an empty body succeeds too.
                Return Me.Status >= 200 AndAlso Me.Status < 300

            End Get

        End Property

        ''' <summary>
        ''' De Id van het zojuist aangemaakte record: de property <paramref name="veld"/> van
        ''' <c>d</c> in het antwoord; anders de eerste guid in het antwoord, of "".
        ''' </summary>
        Public Function Id(veld As String) As String

            Dim doc As String = Me.Tekst

            Try

                Using parsed As JsonDocument = JsonDocument.Parse(doc)

                    Dim d As JsonElement

                    If parsed.RootElement.ValueKind = JsonValueKind.Object AndAlso
                       parsed.RootElement.TryGetProperty("d", d) Then

                        Dim uitkomst As String = ExactJson.Tekst(d, veld)

                        ' An empty value falls through to the guid search instead of being
                        ' returned.
                        If uitkomst <> "" Then Return uitkomst

                    End If

                End Using

            Catch ex As JsonException

                ' Geen geldige json: terugvallen op de guid.

            End Try

            ' Terugvallen: een guid in het antwoord.
            Dim treffer As Match = Regex.Match(doc, "guid'([0-9a-fA-F-]{36})'")

            ' This matches a key written as guid'…' with exactly 36 hex digits and dashes. Without
            ' a match the result is "".
            Return If(treffer.Success, treffer.Groups(1).Value, "")

        End Function

        ''' <summary>
        ''' Een reden van het mislukken, op mensentaal: de statuscode, gevolgd door de
        ''' Exact-foutboodschap als die er is.
        ''' </summary>
        Public ReadOnly Property Fout() As String

            Get

                Dim reden As String = ExactJson.Foutboodschap(Me.Tekst)

                ' A 400 with a message gives "HTTP 400: <message>". With no message it gives just
                ' "HTTP 400".
                Return String.Format("HTTP {0}", Me.Status) & If(reden <> "", ": " & reden, "")

            End Get

        End Property

    End Class

End Namespace
