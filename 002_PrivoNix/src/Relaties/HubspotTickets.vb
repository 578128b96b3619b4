' Models tickets and a per-company ticket collection as plain data. Text fields default to empty
' and dates are nullable for unknown values. Toestand turns the closed flag into a two-way label.
Namespace Relaties
    Public Class HubspotTicket
        Public Property Id As String = ""
        Public Property Onderwerp As String = ""
        Public Property Inhoud As String = ""

        Public Property Fase As String = ""
        Public Property Pipeline As String = ""
        Public Property IsGesloten As Boolean
        Public Property Prioriteit As String = ""

        Public Property Eigenaar As String = ""
        Public Property Aangemaakt As Date?
        Public Property Gewijzigd As Date?

        Public Property Url As String = ""

        Public Property PipelineId As String = ""
        Public Property FaseId As String = ""
        Public Property EigenaarId As String = ""

        Public Property Klant As String = ""
        Public Property KlantRelatieId As Integer

        Public ReadOnly Property Toestand As String
            Get
                ' Only the closed flag counts here: closed reads Afgewerkt and everything else
                ' reads Open, whatever the Fase.
                Return If(IsGesloten, "Afgewerkt", "Open")
            End Get
        End Property
    End Class

    Public Class HubspotTickets
        Public Property BedrijfId As String = ""

        Public Property BedrijfNaam As String = ""

        Public Property BedrijfUrl As String = ""

        Public Property GevondenOp As String = ""

        ''' <summary>
        ''' Starts as an empty list, so callers can enumerate or add to it without a null check.
        ''' </summary>
        Public Property Tickets As New List(Of HubspotTicket)

        Public Property Melding As String = ""
    End Class
End Namespace
