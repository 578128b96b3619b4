' Compact summary row of a delivery note, whose Toestand turns the three status flags into one
' label.
Namespace Documenten

    Public Class LeveringsbonKort
        Public Property Nummer As String = ""
        Public Property Datum As Date?
        Public Property Klant As String = ""
        Public Property Referentie As String = ""
        Public Property Status As String = ""
        Public Property Totaal As Double
        Public Property IsAfgewerkt As Boolean
        Public Property IsDoorgeboekt As Boolean
        Public Property IsGeannuleerd As Boolean

        Public ReadOnly Property Toestand As String
            Get
                ' The checks run in priority order, so a cancelled note reads Geannuleerd even
                ' when it is also invoiced, and a note with no flag set reads Open.
                If IsGeannuleerd Then Return "Geannuleerd"
                If IsDoorgeboekt Then Return "Gefactureerd"
                If IsAfgewerkt Then Return "Afgewerkt"
                Return "Open"
            End Get
        End Property
    End Class

End Namespace
