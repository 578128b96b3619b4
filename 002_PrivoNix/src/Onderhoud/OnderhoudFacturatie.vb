' Collects a billing run's result: invoice lines per contract, and the contracts skipped with a
' reason.
Namespace Onderhoud

    Public Class OnderhoudFacturatie

        Public Property Facturen As New List(Of (OnderhoudcontractId As String, Datum As Date, Omschrijving As String, Bedrag As Double))
        Public Property Overgeslagen As New List(Of (OnderhoudcontractId As String, Datum As Date, Reden As String))

    End Class


End Namespace
