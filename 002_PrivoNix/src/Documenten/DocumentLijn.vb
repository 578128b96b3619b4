' Models one document line: an article or text line with price, discount and levy fields,
' booking-trail fields, and timesheet and travel fields for hour lines. Three values are computed.
' Spoor labels the trail from the forward target or the source document. Vervoerskost gives the
' billable travel cost of an hour line. IsTekstlijn marks lines that have no article and are not
' hours. Rekenen reads Aantal, Eenheidsprijs, Bijdragen, BtwCode and Vervoerskost from these lines
' to compute totals.
Namespace Documenten

Public Class DocumentLijn
    ' Documentlijn
    Public Property Volgnr As Integer
    Public Property ArtikelId As Integer
    Public Property ArtikelType As Integer
    Public Property Artikelcode As String = ""
    Public Property Omschrijving As String = ""
    Public Property Aantal As Double
    Public Property Eenheid As String = ""
    Public Property Eenheidsprijs As Double
    Public Property Catalogusprijs As Double
    Public Property Kostprijs As Double
    Public Property Prijstype As Integer
    Public Property Kortingsgroep As Integer
    Public Property Korting As Double
    Public Property Standaardprijs As Double
    Public Property Bijdragen As Double
    Public Property BtwCode As Integer
    Public Property BtwType As Integer
    Public Property MetDetail As Boolean
    Public Property Recupel As Double
    Public Property Auvibel As Double
    Public Property Bebat As Double
    Public Property Rekening As String = ""
    Public Property Fase As Integer
    Public Property Lotnummer As String = ""
    Public Property Serienummer As String = ""
    Public Property Aanvulling As String = ""
    Public Property IsDoorgeboekt As Boolean
    Public Property NaarSoort As Integer
    Public Property NaarNummer As String = ""
    Public Property VanOfferte As String = ""
    Public Property VanDocument As String = ""
    Public ReadOnly Property Spoor As String
        Get
            ' A forward booking (NaarSoort nonzero) wins over any source, and a source document
            ' wins over a quote number. For example, NaarSoort 3 with NaarNummer " F17 " gives "→
            ' Factuur F17". Unknown kinds still get a label through Doorboekspoor.Naam.
            If NaarSoort <> 0 Then
                Return "→ " & Doorboekspoor.Naam(NaarSoort) & If(NaarNummer.Trim <> "", $" {NaarNummer.Trim}", "")
            ElseIf VanDocument.Trim <> "" Then
                Return "← " & VanDocument.Trim
            ElseIf VanOfferte.Trim <> "" Then
                Return "← Offerte " & VanOfferte.Trim
            Else
                Return ""
            End If
        End Get
    End Property
    Public Property IsAfgeboekt As Boolean
    Public Property IsGereserveerd As Boolean
    ' Urenblad
    Public Property IsUren As Boolean
    Public Property WerknemerId As Integer
    Public Property WerknemerNaam As String = ""
    Public Property Datum As Date?       ' Datum in urenblad
    Public Property Uursoort As Integer
    Public Property Toelichting As String = ""
    Public Property ToelichtingOpFactuur As Boolean
    Public Property ContractId As Integer
    ' Vervoerkost
    Public Property Vervoer As Integer
    Public Property Km As Double
    Public Property KmPrijs As Double
    Public Property Forfait As Double
    Public Property KmFactureren As Boolean
    Public Property Van1 As TimeSpan?
    Public Property Tot1 As TimeSpan?
    Public Property Van2 As TimeSpan?
    Public Property Tot2 As TimeSpan?
    Public ReadOnly Property Vervoerskost As Double
        Get
            ' Only hour lines flagged to bill kilometres carry travel cost. All other lines return
            ' zero, so they add nothing here to Lijntotaal or the totals.
            If Not IsUren OrElse Not KmFactureren Then Return 0
            ' Only the kilometre amount is rounded to cents, and Forfait is added unrounded. For
            ' example, 12.5 km at 0.345 gives 4.3125, which rounds to 4.31, plus a forfait of 10
            ' gives 14.31.
            Return Math.Round(Km * KmPrijs, 2, MidpointRounding.AwayFromZero) + Forfait
        End Get
    End Property
    ' Rekenregels
    Public ReadOnly Property IsTekstlijn As Boolean
        Get
            ' A line with no article that is also not an hour line counts as a text line.
            Return ((ArtikelId = 0) AndAlso (Not IsUren))
        End Get
    End Property

End Class

End Namespace
