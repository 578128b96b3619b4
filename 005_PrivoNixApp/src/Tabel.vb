''' <summary>Tabelnamen van de TALTENIX-database die het programma nakijkt.</summary>
Public NotInheritable Class Tabel

    Private Sub New()
    End Sub

    ''' <summary>De relaties: klanten en leveranciers.</summary>
    Public Const Klant As String = "TALTENIX.relation"

End Class
