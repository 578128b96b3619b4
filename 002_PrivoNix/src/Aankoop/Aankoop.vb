' Data shapes for purchase invoices. AankoopfactuurKort is the summary row and derives its
' approval and payment labels from its own fields. Aankoopfactuur wraps one summary in Kort and
' adds booking lines, invoice articles, approvals and project splits. AankoopOverzicht holds
' dashboard totals as tuple lists. BestelbonMatch compares one purchase order's ordered, delivered
' and invoiced amounts with this invoice and rates the fit.
Namespace Aankoop

    Public Class AankoopfactuurKort
        Public Property Id As Integer
        Public Property Soort As Integer
        Public Property Journaal As String = ""
        Public Property Factuurnummer As String = ""
        Public Property LeverancierId As Integer
        Public Property Leverancier As String = ""
        Public Property Datum As Date?
        Public Property Vervaldatum As Date?
        Public Property Excl As Double
        Public Property Incl As Double
        Public Property Betaald As Boolean
        Public Property Status As String = ""
        Public Property GoedgekeurdBetaling As Boolean
        Public Property GoedgekeurdBoekhouding As Boolean
        Public Property Goedkeurders As String = ""
        Public Property Wachtend As String = ""
        Public Property Afgekeurd As Boolean

        ''' <summary>
        ''' Checks run in priority order: a rejection beats pending approvers, and pending beats
        ''' completed approvers. For example, Wachtend "X" with Goedkeurders "Y" gives "Te keuren".
        ''' With all three fields empty or false, the result is "".
        ''' </summary>
        Public ReadOnly Property Goedkeuring As String
            Get
                If Afgekeurd Then
                    Return "Afgekeurd"
                ElseIf Wachtend <> "" Then
                    Return "Te keuren"
                ElseIf Goedkeurders <> "" Then
                    Return "Goedgekeurd"
                Else
                    Return ""
                End If
            End Get
        End Property

        Public Property ProjectId As String = ""
        Public Property NogNaarProject As Integer
        ''' <summary>
        ''' Defaults to True. When it is False, Toestand returns "" no matter what Betaald holds.
        ''' </summary>
        Public Property BetalingBijgehouden As Boolean = True

        ''' <summary>
        ''' True only when Soort equals 2; every other value counts as not a credit note.
        ''' </summary>
        Public ReadOnly Property IsCreditnota As Boolean
            Get
                Return Soort = 2
            End Get
        End Property

        ''' <summary>
        ''' Overdue needs three things: unpaid, a due date present, and that date strictly before
        ''' today. A due date of today is not overdue, and a missing due date never is.
        ''' </summary>
        Public ReadOnly Property IsVervallen As Boolean
            Get
                Return Not Betaald AndAlso Vervaldatum.HasValue AndAlso
                       Vervaldatum.Value < Date.Today
            End Get
        End Property

        ''' <summary>
        ''' Order matters here: "Betaald" is checked before overdue, so a paid invoice past its due
        ''' date still reads "Betaald".
        ''' </summary>
        Public ReadOnly Property Toestand As String
            Get
                If Not BetalingBijgehouden Then Return ""
                If Betaald Then Return "Betaald"
                If IsVervallen Then Return "Vervallen"
                Return "Open"
            End Get
        End Property
    End Class

    Public Class Boekingslijn
        Public Property Rekening As String = ""
        Public Property SeqNr As Integer
        Public Property Omschrijving As String = ""
        Public Property Debet As Double
        Public Property Credit As Double
        Public Property Btw As Double
        Public Property ProjectId As String = ""
        Public Property Fase As Integer
        Public Property Kostsoort As Integer
        Public Property Doorgeboekt As Integer

        ''' <summary>
        ''' Signed amount: Debet 0 and Credit 50 give -50.
        ''' </summary>
        Public ReadOnly Property Bedrag As Double
            Get
                Return Debet - Credit
            End Get
        End Property
    End Class

    Public Class Factuurartikel
        Public Property SeqNr As Integer
        Public Property Bestelbon As String = ""
        Public Property BestelLijn As Integer
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Aantal As Double
        Public Property Eenheid As String = ""
        Public Property Prijs As Double
        Public Property Bestelprijs As Double
        Public Property ProjectId As String = ""

        ''' <summary>
        ''' Extra cost against the order price for the whole quantity. For example, Prijs 12,
        ''' Bestelprijs 10 and Aantal 3 give 6. A price lower than the order price gives a negative
        ''' value.
        ''' </summary>
        Public ReadOnly Property Verschil As Double
            Get
                Return (Prijs - Bestelprijs) * Aantal
            End Get
        End Property
    End Class

    Public Class Aankoopfactuur
        ''' <summary>
        ''' Created with a new instance, so a fresh invoice already has a summary to fill. Its three
        ''' lists likewise start empty instead of Nothing.
        ''' </summary>
        Public Property Kort As New AankoopfactuurKort
        Public Property LeverancierNummer As String = ""
        Public Property Boekdatum As Date?
        Public Property Btw As Double
        Public Property Ogm As String = ""
        Public Property Referentie As String = ""
        Public Property Opmerking As String = ""
        Public Property Goedkeuringen As New List(Of Goedkeuring)
        Public Property GoedgekeurdBoekhouding As Boolean
        Public Property NaarBoekhouding As Boolean
        Public Property Boekingslijnen As New List(Of Boekingslijn)
        Public Property Artikels As New List(Of Factuurartikel)
        Public Property OpProjecten As New List(Of (ProjectId As String, FaseNaam As String, Excl As Double))
    End Class

    Public Class AankoopOverzicht
        Public Property BetalingBijgehouden As Boolean
        Public Property TeBetalen As Double
        Public Property TeBetalenAantal As Integer
        Public Property Vervallen As Double
        Public Property VervallenAantal As Integer
        Public Property DezeMaand As Double
        Public Property VorigeMaand As Double
        Public Property NogNaarProjectAantal As Integer
        Public Property NogNaarProjectBedrag As Double
        Public Property Maanden As New List(Of (Maand As Date, Bedrag As Double))
        Public Property PerLeverancier As New List(Of (Leverancier As String, Aantal As Integer, Bedrag As Double))
        ''' <summary>
        ''' The tuple field name FaiteAantal is part of the type and must match wherever the tuple
        ''' is read by name.
        ''' </summary>
        Public Property Prijsverschillen As New List(Of (ProjectId As String, FaiteAantal As Integer, Verschil As Double))
    End Class

    Public Class BestelbonMatch
        Public Property Bestelbon As String = ""
        Public Property Datum As Date?
        Public Property ProjectId As String = ""
        Public Property ProjectNaam As String = ""
        Public Property Referentie As String = ""
        Public Property Status As String = ""
        Public Property Besteld As Double
        Public Property Geleverd As Double
        Public Property AlGefactureerd As Double
        Public Property OpDezeFactuur As Double
        Public Property FactuurExcl As Double
        Public Property Gekoppeld As Boolean
        Public Property Reden As String = ""
        Public Property Score As Integer

        ''' <summary>
        ''' Delivered value not yet invoiced. It goes negative when invoicing exceeds delivery.
        ''' </summary>
        Public ReadOnly Property OpenGeleverd As Double
            Get
                Return Geleverd - AlGefactureerd
            End Get
        End Property

        Public ReadOnly Property Oordeel As String
            Get
                ' The order's share of this invoice is used only when the order is linked and that
                ' share is not near zero. Otherwise the whole invoice excl. amount is compared.
                Dim factuurBedrag = If(Gekoppeld AndAlso Math.Abs(OpDezeFactuur) > 0.005, OpDezeFactuur, FactuurExcl)
                ' The tolerance is 2% of the amount, but never below 1. An amount of 200 gives 4,
                ' and an amount of 30 gives 1.
                Dim marge = Math.Max(1, Math.Abs(factuurBedrag) * 0.02)

                ' The first matching branch wins. For example, Geleverd 100, AlGefactureerd 20,
                ' amount 80 and marge 1.6: 100 is not above 101.6, and the open 80 minus 80 is
                ' within 1.6, so the result is "Past". With amount 50 instead, the gap of 30
                ' exceeds 1, so the result is "Deels".
                If Geleverd < 0.005 AndAlso Besteld > 0.005 Then
                    Return "Nog niets geleverd"
                ElseIf AlGefactureerd + factuurBedrag > Geleverd + marge Then
                    Return "Meer dan geleverd"
                ElseIf Math.Abs(OpenGeleverd - factuurBedrag) <= marge Then
                    Return "Past"
                Else
                    Return "Deels"
                End If
            End Get
        End Property
    End Class

End Namespace
