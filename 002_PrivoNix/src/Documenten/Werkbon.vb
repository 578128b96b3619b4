' Holds one workorder on top of the fields it inherits from Verkoopdocument, mostly as plain
' auto-properties: status flags, an optional appointment window, a list of integer employee
' entries, distance and flat fee, billing switches and free-text fields. The only logic is the
' overridden Vergrendeld text, which turns the blocked and invoiced flags into a reason the bon
' may not be changed.
Namespace Documenten

Public Class Werkbon
    Inherits Verkoopdocument

    Public Property IsAfgewerkt As Boolean

    Public Property IsGeannuleerd As Boolean

    Public Property IsGefactureerd As Boolean

    Public Property IsDoorgeboekt As Boolean


    Public Property IsGeblokkeerd As Boolean

    ''' <summary>
    ''' Both ends are nullable, so a bon can have no appointment time or only one bound.
    ''' </summary>
    Public Property AfspraakVan As TimeSpan?

    Public Property AfspraakTot As TimeSpan?

    Public Property Werknemers As List(Of Integer) = New List(Of Integer)

    Public Property Afstand As Double

    Public Property Forfait As Double

    Public Property KmFactureren As Boolean = True

    Public Property StandaardFactureren As Boolean = True

    Public Property NaarCloud As Boolean

    Public Property InAanvraag As Boolean

    Public Property Gepland As Boolean

    Public Property Vervolgbon As Boolean

    Public Property BonBinnen As Boolean

    Public Property InBestelling As Boolean

    Public Property VoorUitvoering As Boolean

    Public Property Betaald As Boolean

    Public Property Voorafbetaald As Boolean

    Public Property OnzeReferentie As String = ""

    Public Property InterneOpmerking As String = ""

    Public Property ExtraVeld1 As String = ""

    Public Property ExtraVeld2 As String = ""

    Public Property ExtraVeld3 As String = ""

    Public Property AantalFotos As Integer


    Public Overrides ReadOnly Property Vergrendeld As String
        Get
            ' Blocked is checked before invoiced, so a bon with both flags reports the blocked
            ' reason; with neither flag set the text is empty.
            If IsGeblokkeerd Then
                Vergrendeld = "geblokkeerd in TALTENIX: niet te wijzigen"
            ElseIf IsGefactureerd Then
                Vergrendeld = "gefactureerd: niet meer te wijzigen"
            Else
                Vergrendeld = ""
            End If
        End Get
    End Property

End Class

End Namespace
