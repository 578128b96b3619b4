''' <summary>
''' Holds the result of one export run. Samenvatting builds its one-line summary: when Toestand is
''' set, it gives new, changed and removed counts, or the full record count on a first run. When
''' Toestand is not set, it gives only the record count.
''' </summary>
Public Class ExportUitkomst

    Public Property Pad As String = ""
    Public Property ManifestPad As String = ""
    Public Property Records As Integer
    Public Property Nieuw As Integer
    Public Property Gewijzigd As Integer
    Public Property Verwijderd As Integer
    Public Property Toestand As Byte()
    Public Property EersteKeer As Boolean

    Public ReadOnly Property Samenvatting As String
        Get
            If Toestand IsNot Nothing Then
                If Not EersteKeer Then
                    Return VtF($"{Nieuw} nieuw, {Gewijzigd} gewijzigd, {Verwijderd} weg")
                End If

                Return VtF($"{Records} records (eerste keer: alles)")
            End If

            Return VtF($"{Records} records")
        End Get
    End Property
End Class
