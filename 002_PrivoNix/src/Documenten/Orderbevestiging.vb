' Declares data-only classes for sales documents, plus two computed read-only properties and one
' ToString override. Orderbevestiging extends Verkoopdocument and overrides its Vergrendeld lock
' text using only the cancellation flag. OrderbevestigingKort is a lighter summary row whose
' Toestand turns three flags into one status label. The other classes carry selected lines, option
' switches, preview counts and a result. Two of those classes also have a Fout string for an error
' message. None of these classes calls another, and they share no state beyond the Documenten
' namespace.
Namespace Documenten

Public Class Orderbevestiging
    Inherits Verkoopdocument

    Public Property Leverdatum As Date?
    Public Property ProjectId As String = ""
    Public Property ProjectNaam As String = ""
    Public Property DossierId As String = ""
    Public Property Referentie As String = ""
    Public Property IsAfgewerkt As Boolean
    Public Property IsGeannuleerd As Boolean
    Public Property IsDoorgeboekt As Boolean
    Public Property IsWerkvoorbereiding As Boolean

    ''' <summary>
    ''' Returns an empty string unless the order is cancelled, and "geannuleerd" when it is.
    ''' IsAfgewerkt and IsDoorgeboekt are not checked here, so a finished or posted order is not
    ''' locked by this property.
    ''' </summary>
    Public Overrides ReadOnly Property Vergrendeld As String
        Get
            If Not IsGeannuleerd Then
                Return ""
            End If
            Return "geannuleerd"
        End Get
    End Property
End Class

Public Class OrderbevestigingKort
    Public Property Nummer As String = ""
    Public Property Datum As Date?
    Public Property Leverdatum As Date?
    Public Property Klant As String = ""
    Public Property Referentie As String = ""
    Public Property ProjectId As String = ""
    Public Property DossierId As String = ""
    Public Property Status As String = ""
    Public Property TotaalExcl As Double
    Public Property IsAfgewerkt As Boolean
    Public Property IsGeannuleerd As Boolean
    Public Property IsDoorgeboekt As Boolean

    ''' <summary>
    ''' Checks the flags in a fixed priority: cancelled, then finished, then partly delivered. For
    ''' example, with both IsGeannuleerd and IsAfgewerkt true the result is "Geannuleerd". With no
    ''' flag set it falls through to "Open".
    ''' </summary>
    Public ReadOnly Property Toestand As String
        Get
            If IsGeannuleerd Then
                Return "Geannuleerd"
            End If
            If IsAfgewerkt Then
                Return "Afgewerkt"
            End If
            If IsDoorgeboekt Then
                Return "Deels geleverd"
            End If
            Return "Open"
        End Get
    End Property
End Class

''' <summary>
''' Lijnen and Posten start as empty lists rather than Nothing, so callers can add to them right
''' away. Fout starts as an empty string.
''' </summary>
Public Class OfferteDocumentLijnen
    Public Property RelatieId As Integer
    Public Property Omschrijving As String = ""
    Public Property ProjectId As String = ""
    Public Property DossierId As String = ""
    Public Property ReferentieKlant As String = ""
    Public Property Contact As String = ""
    Public Property ContactEmail As String = ""
    Public Property WerfadresVolgnr As Integer
    Public Property Lijnen As New List(Of DocumentLijn)
    Public Property Posten As New List(Of Integer)
    Public Property Fout As String = ""
End Class

''' <summary>
''' Four switches default to True: DossierMaken, Goedkeuren, Materiaallijst and ArtikelnrDoorboeken.
''' PerTitel and ProjectMaken default to False, and Leverdatum stays Nothing unless it is set.
''' </summary>
Public Class DoorboekOpties
    Public Property PerTitel As Boolean
    Public Property DossierMaken As Boolean = True
    Public Property ProjectMaken As Boolean
    Public Property Goedkeuren As Boolean = True
    Public Property Leverdatum As Date?
    Public Property ReferentieKlant As String = ""
    Public Property Materiaallijst As Boolean = True
    Public Property ArtikelnrDoorboeken As Boolean = True
End Class

Public Class DoorboekVoorbeeld
    Public Property Klant As String = ""
    Public Property Omschrijving As String = ""
    Public Property DossierId As String = ""
    Public Property ProjectId As String = ""
    Public Property Posten As Integer
    Public Property Titels As Integer
    Public Property Totaal As Double
    Public Property AlDoorgeboekt As Integer
    Public Property AlNaar As String = ""
    Public Property NietMee As Integer
    Public Property Materialen As Integer
    Public Property MateriaalTotaal As Double
    Public Property Werkvoorbereiding As String = ""
End Class

''' <summary>
''' Meldingen starts as an empty list, so messages can be appended without a null check. Fout
''' defaults to an empty string.
''' </summary>
Public Class OrderResultaat
    Public Property Nummer As String = ""
    Public Property DossierId As String = ""
    Public Property ProjectId As String = ""
    Public Property Lijnen As Integer
    Public Property Fout As String = ""
    Public Property Meldingen As New List(Of String)
End Class

Public Class LeverancierPrijs
    Public Property Id As Integer
    Public Property Naam As String = ""
    Public Property Kostprijs As Double
    Public Property Catalogusprijs As Double
    Public Property Korting As Double
    Public Property Ref As String = ""
    Public Property TeBestellen As Boolean

    ''' <summary>
    ''' Returns only Naam, so anything that shows these objects through ToString displays just the
    ''' name. Two entries with the same name then look identical.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Naam
    End Function
End Class

End Namespace
