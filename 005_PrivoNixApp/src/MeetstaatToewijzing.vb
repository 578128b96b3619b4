Imports PrivoNix.Offertes

Partial Public Class OfferteView

    ''' <summary>
    ''' Welke kolom van een meetstaat welk veld is, en de lijnen die daaruit volgen (voor het voorbeeld
    ''' en de import).
    ''' </summary>
    Private NotInheritable Class MeetstaatToewijzing
        Private ReadOnly _det As MeetstaatbestandData
        Public ReadOnly Property Kolommen As List(Of MeetstaatVeld)

        Private Sub New(det As MeetstaatbestandData, kolommen As IEnumerable(Of MeetstaatVeld))
            _det = det
            Me.Kolommen = kolommen.ToList()
        End Sub

        ''' <summary>Het veld dat bij elke kolom herkend werd.</summary>
        Public Shared Function Raadt(det As MeetstaatbestandData) As MeetstaatVeld()
            Return det.Herkenning.Kolommen.ToArray()
        End Function

        Public Shared Function Maak(det As MeetstaatbestandData, kolommen As IEnumerable(Of MeetstaatVeld)) As MeetstaatToewijzing
            Return New MeetstaatToewijzing(det, kolommen)
        End Function

        ''' <summary>Wat de toewijzing oplevert, als tekst voor onder het voorbeeld.</summary>
        Public Shared Function Samenvatting(det As MeetstaatbestandData, kolommen As IEnumerable(Of MeetstaatVeld)) As String
            If Not kolommen.Contains(MeetstaatVeld.Omschrijving) Then Return Vt("Kies welke kolom de omschrijving is.")
            Dim lijnen = Maak(det, kolommen).Lijnen()
            Return VtF($"{lijnen.Where(Function(l) l.Soort = "P").Count()} posten, {lijnen.Where(Function(l) l.Soort <> "P").Count()} titels en teksten.")
        End Function

        ''' <summary>De kolomletter in Excel: 0 is A, 26 is AA.</summary>
        Public Shared Function ExcelNaam(kolom As Integer) As String
            Dim naam = ""
            kolom += 1
            While kolom > 0
                kolom -= 1
                naam = ChrW(AscW("A"c) + kolom Mod 26) & naam
                kolom \= 26
            End While
            Return naam
        End Function

        Private Function Lijnen() As List(Of MeetstaatLijn)
            If _det.Werkblad Is Nothing Then Return New List(Of MeetstaatLijn)
            Return Meetstaat.Lijnen(_det.Werkblad.Rijen, New MeetstaatHerkenning With {.KopRij = _det.HeaderRij, .Kolommen = Kolommen})
        End Function

        Public Function Rijen() As IEnumerable(Of ImportRij)
            Return Lijnen().Select(Function(l) New ImportRij(l))
        End Function
    End Class

End Class
