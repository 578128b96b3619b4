Imports PrivoNix.Lijsten

''' <summary>De totalen van een kolom in de groeps- en totaalrijen van een eigen weergave.</summary>
Friend NotInheritable Class WeergaveTotaal

    Private Sub New()
    End Sub

    ''' <summary>De som van de waarden; lege waarden en waarden die geen getal zijn, tellen niet mee.</summary>
    Friend Shared Function Som(waarden As IEnumerable(Of Object)) As Double
        Dim totaal = 0.0
        For Each w In waarden
            If w Is Nothing OrElse TypeOf w Is DBNull Then Continue For
            Try
                totaal += Convert.ToDouble(w, EigenWeergave.BelgianCulture)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException
            End Try
        Next
        Return totaal
    End Function

    ''' <summary>De som als tekst, in de opmaak van de kolom.</summary>
    Friend Shared Function Bereken(waarden As IEnumerable(Of Object), soort As WeergaveSoort) As String
        Return EigenWeergave.Opmaak(Som(waarden), soort)
    End Function

End Class
