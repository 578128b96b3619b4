' Holds a set of totals with no logic of its own: integer counts alongside Double amounts, all
' filled in by the caller.
Namespace Onderhoud

    Public Class OnderhoudOverzicht

        Public Property Actief As Integer
        Public Property Jaarbedrag As Double
        Public Property TeFactureren As Integer
        Public Property TeFacturerenBedrag As Double
        Public Property ZonderPlanning As Integer
        Public Property VervallenBeurten As Integer

    End Class


End Namespace
