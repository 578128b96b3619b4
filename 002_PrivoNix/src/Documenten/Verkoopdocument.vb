' Defines the data shared by sales documents: customer and address fields, remarks, pricing
' settings, lines, totals and audit fields. Each subclass decides through Vergrendeld when the
' document may no longer change. NummerControle and DocumentResultaat carry a number together with
' a Fout text describing a problem.
Namespace Documenten

    ''' <summary>Basisklasse voor verkoopdocumenten (Leveringsbon, ...)</summary>
    Public MustInherit Class Verkoopdocument
        Public Property Nummer As String = ""
        Public Property IsActief As Boolean = True
        'gewijzigde checkboxes tijdens huidge editie
        Public Property GewijzigdeVinkjes As New List(Of String)
        Public Property BtwType As Integer = 1
        ''' <summary>
        ''' Date.Today is evaluated when each instance is created, so a new document takes that
        ''' day's date with no time part.
        ''' </summary>
        Public Property Datum As Date = Date.Today
        Public Property RelatieId As Integer
        Public Property Klantnummer As String = ""
        Public Property Naam As String = ""
        Public Property Straat As String = ""
        Public Property Postcode As String = ""
        Public Property Gemeente As String = ""
        Public Property Btw As String = ""
        Public Property LeveringsadresVolgnr As Integer
        Public Property Contactpersoon As String = ""
        Public Property Email As String = ""
        Public Property ReferentieKlant As String = ""
        Public Property Opmerking1 As String = ""
        Public Property Opmerking2 As String = ""
        Public Property Status As Integer
        Public Property KlantkortingPct As Double
        Public Property Prijsbepaling As New Prijsbepaling
        ''' <summary>
        ''' Like GewijzigdeVinkjes, Lijnen starts as an empty list, so items can be added without a
        ''' null check.
        ''' </summary>
        Public Property Lijnen As New List(Of DocumentLijn)
        ''' <summary>
        ''' The totals are stored values that nothing here recalculates from Lijnen, so they change
        ''' only when they are set.
        ''' </summary>
        Public Property TotaalExcl As Double
        Public Property TotaalIncl As Double
        Public Property GewijzigdOp As Date?
        Public Property GewijzigdDoor As String = ""
        Public Property AangemaaktDoor As String = ""
        Public Property GekozenNummer As String = ""
        Public Property Taal As Integer

        ''' <summary>Reden waarom het document niet meer gewijzigd mag worden, leeg indien wijzigbaar</summary>
        Public MustOverride ReadOnly Property Vergrendeld As String

    End Class

    ''' <summary>Indicatie wat er verkeerd loopt met het gekozen nummer voor een document</summary>
    Public Class NummerControle
        ''' <summary>
        ''' Every field defaults to an empty string rather than Nothing, so it can be read without a
        ''' null check.
        ''' </summary>
        Public Property Fout As String = ""
        Public Property Nummer As String = ""
        Public Property Hoogste As String = ""
        Public Property Volgende As String = ""
        Public Property WordtHoogste As Boolean
        Public Property DaarnaVolgt As String = ""
    End Class

    ''' <summary>Resultaat van een verkoopdocument opslaan</summary>
    Public Class DocumentResultaat
        Public Property Nummer As String = ""
        Public Property Fout As String = ""
    End Class

End Namespace
