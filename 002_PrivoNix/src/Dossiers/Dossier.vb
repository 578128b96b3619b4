' Data models for the dossier module, with no behaviour of their own. Dossier holds the header
' fields and a list of Aanvrager entries. DossierKort is a flattened overview row: its status is
' text and its applicants and projects are single strings. DossierFiche pairs a Dossier with its
' DossierDocument entries, and each document carries an AanvragerVolgnr.
Namespace Dossiers

    ''' <summary>
    ''' Gemeenschappelijke modelklassen van de Dossiersmodule. Een dossier
    ''' groepeert de aanvragen van een of meer aanvragers.
    ''' </summary>
    Public Class Dossier
        Public Property Id As String = ""            ' stabiele nr, vb "260015"
        Public Property Naam As String = ""          ' korte naam
        Public Property Omschrijving As String = ""
        Public Property Onderwerp As String = ""
        ''' <summary>
        ''' Defaults to the date when the object is created, so a new dossier starts dated today.
        ''' The type is nullable, so the date can be cleared.
        ''' </summary>
        Public Property Datum As Date? = Date.Today
        Public Property Aanbesteding As Date?
        Public Property Opvolgen As Date?
        Public Property Status As Integer
        Public Property Soort As Integer
        Public Property Herkomst As Integer
        Public Property Verantwoordelijke As String = ""
        ''' <summary>
        ''' New dossiers start active.
        ''' </summary>
        Public Property Actief As Boolean = True
        Public Property GewijzigdOp As Date?
        Public Property GewijzigdDoor As String = ""

        ''' <summary>
        ''' The list is created with the object, so callers can add applicants without a Nothing
        ''' check.
        ''' </summary>
        Public Property Aanvragers As New List(Of Aanvrager)
    End Class

    Public Class Aanvrager
        Public Property Volgnr As Integer
        Public Property RelatieId As Integer
        Public Property Naam As String = ""
        ''' <summary>
        ''' Starts at status 1, while Dossier.Status starts at 0. The meaning of these codes is not
        ''' defined here.
        ''' </summary>
        Public Property Status As Integer = 1
        ''' <summary>
        ''' Like Dossier.Datum, this defaults to the creation date and can be cleared.
        ''' </summary>
        Public Property Ontvangen As Date? = Date.Today
        Public Property Omschrijving As String = ""
        Public Property ReferentieKlant As String = ""
        Public Property Verantwoordelijke As String = ""
    End Class

    ''' <summary>Dossierrij voor het overzicht (afgeleide velden).</summary>
    Public Class DossierKort
        Public Property Id As String = ""
        Public Property Omschrijving As String = ""
        Public Property Datum As Date?
        ''' <summary>
        ''' Unlike the integer in Dossier, the status here is text, so the row holds a display form.
        ''' </summary>
        Public Property Status As String = ""
        Public Property Aanvragers As String = ""
        ''' <summary>
        ''' A count only, with no document list, which keeps overview rows light.
        ''' </summary>
        Public Property AantalOffertes As Integer
        Public Property Projecten As String = ""
        Public Property Verantwoordelijke As String = ""
        Public Property Actief As Boolean
    End Class

    ''' <summary>Een gekoppeld document voor de fiche.</summary>
    Public Class DossierDocument
        Public Property Soort As String = ""
        Public Property Nummer As String = ""
        Public Property Datum As Date?
        Public Property Klant As String = ""
        Public Property Omschrijving As String = ""
        Public Property Status As String = ""
        Public Property Bedrag As Double
        Public Property AanvragerVolgnr As Integer
    End Class

    ''' <summary>Fiche: dossier met de gekoppelde documenten.</summary>
    Public Class DossierFiche
        ''' <summary>
        ''' Both members start filled, so a new fiche has an empty dossier and no documents instead
        ''' of Nothing.
        ''' </summary>
        Public Property Dossier As New Dossier()
        Public Property Documenten As New List(Of DossierDocument)
    End Class
End Namespace
