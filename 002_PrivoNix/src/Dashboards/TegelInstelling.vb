Namespace Dashboards

    ''' <summary>
    ''' Alle instellingen van één tegel: wat wordt gemeten, hoe het
    ''' wordt gegroepeerd en hoe het wordt begrensd.
    ''' </summary>
    Public Class TegelInstelling

        ''' <summary>
        ''' Eigen titel van de tegel.
        ''' </summary>
        Public Property Titel As String = ""

        ''' <summary>
        ''' Sleutel van de gebruikte dataset (<see cref="DashboardDataset.Sleutel"/>).
        ''' </summary>
        Public Property Dataset As String = ""

        ''' <summary>
        ''' Vorm waarop de gegevens getoond worden. Standaard "kpi".
        ''' </summary>
        Public Property Vorm As String = "kpi"

        ''' <summary>
        ''' Naam-string van de maat.
        ''' </summary>
        Public Property Maat As String = ""

        ''' <summary>
        ''' Optionele tweede maat.
        ''' </summary>
        Public Property Maat2 As String = ""

        ''' <summary>
        ''' Groepering: naam-string van een veld uit de dataset; leeg
        ''' betekent alle gegevens samen.
        ''' </summary>
        Public Property Groep As String = ""

        ''' <summary>
        ''' Optionele tweede categorie waarmee de gegevens worden
        ''' uitgesplitst.
        ''' </summary>
        Public Property Reeks As String = ""

        ''' <summary>
        ''' Naam-string van het datumveld waarop de periode-filter
        ''' toegepast wordt (zie <see cref="DashboardDataset.Datum"/>).
        ''' </summary>
        Public Property DatumVeld As String = ""

        ''' <summary>
        ''' Gekozen periode, of leeg voor specificatie van
        ''' <see cref="Van"/> en <see cref="Tot"/>.
        ''' </summary>
        Public Property Periode As String = "12maanden"

        ''' <summary>Startdatum bij expliciete opgave; leeg is toegestaan.</summary>
        Public Property Van As Date?

        ''' <summary>Einddatum bij expliciete opgave; leeg is toegestaan.</summary>
        Public Property Tot As Date?

        ''' <summary>
        ''' Waarmee wordt vergeleken, of leeg.
        ''' </summary>
        Public Property Vergelijk As String = ""

        ''' <summary>
        ''' Eventueel doelbedrag; Nothing betekent geen doel.
        ''' </summary>
        Public Property Doel As Double?

        ''' <summary>
        ''' Aantal te tonen regels.
        ''' </summary>
        Public Property Top As Integer = 10

        ''' <summary>
        ''' Filters van de tegel; elk filter bevat een Veld en een of
        ''' meer Waarden.
        ''' </summary>
        Public Property Filters As New List(Of TegelFilter)

        ''' <summary>
        ''' True wanneer de tegel de 'Mijn'-variant is.
        ''' </summary>
        Public Property Mijn As Boolean

        ''' <summary>
        ''' Optionele tegel-kleur. Leeg is toegestaan.
        ''' </summary>
        Public Property Kleur As String = ""

        ''' <summary>
        ''' Optionele notitie. Leeg is altijd toegestaan.
        ''' </summary>
        Public Property Notitie As String = ""

        ''' <summary>Maak een diepe kopie van deze instelling.</summary>
        Public Function Kopie() As TegelInstelling
            ' MemberwiseClone copies every property, including Van, Tot and Doel and the strings,
            ' which cannot be changed in place. The Filters reference is copied too and would
            ' still point at the original's list. Any reference-type property added later would
            ' also be shared unless it is replaced the way Filters is.
            Dim k = CType(MemberwiseClone(), TegelInstelling)
            ' Each filter gets its own Waarden list, so editing the copy's filters or values
            ' leaves the original untouched. A property added to TegelFilter must also be listed
            ' here, or the copy gets its default. This throws if Filters is Nothing or contains a
            ' Nothing entry.
            k.Filters = Filters.
                Select(Function(f) New TegelFilter() With {
                    .Veld = f.Veld,
                    .Niet = f.Niet,
                    .Waarden = New List(Of String)(f.Waarden)}).
                ToList()
            Return k
        End Function

    End Class

End Namespace
