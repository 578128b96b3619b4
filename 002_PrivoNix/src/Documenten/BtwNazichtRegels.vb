Namespace Documenten

    ''' <summary>Een btw-lijn ter vergelijking met de (vermeend) juiste codering.
    ''' Enkel lijnen met bedrag of ontbrekende btw-codering worden behandeld.</summary>
    Public Class BtwLijn
        Public Property Volgnr As Integer
        Public Property Omschrijving As String = ""
        Public Property BtwType As Integer
        Public Property BtwCode As Integer
        Public Property MetBedrag As Boolean
    End Class

    ''' <summary>Een mogelijke fout in de btw-codering van een factuurlijn, met de
    ''' bestaande waarde en de voorgestelde vervanging.</summary>
    Public Class BtwAfwijking
        Public Property Volgnr As Integer
        Public Property Omschrijving As String = ""
        Public Property HuidigType As Integer
        Public Property HuidigCode As Integer
        Public Property Huidig As String = ""
        Public Property VoorstelType As Integer
        Public Property VoorstelCode As Integer
        Public Property Voorstel As String = ""
        Public Property Reden As String = ""
        ''' <summary>Of de voorgestelde correctie aanbevolen, dan wel een twijfelgeval is.</summary>
        Public Property Aanbevolen As Boolean
    End Class

    ''' <summary>Het resultaat van het btw-nazicht op een bestaande factuur of kredietnota.</summary>
    Public Class BtwControle
        Public Property Nummer As String = ""
        Public Property Klant As String = ""
        Public Property KopType As Integer
        Public Property KopCode As Integer
        Public Property Kop As String = ""
        Public Property MetFactuuradres As Boolean
        Public Property Afwijkingen As New List(Of BtwAfwijking)
        Public Property NetGemaakt As Boolean
    End Class

    ''' <summary>Regels van het btw-nazicht m.b.t. de codering van een factuur of kredietnota.</summary>
    Public Module BtwNazichtRegels

        ''' <summary>Tekstuele weergave van een btw-type en tarief.</summary>
        Public Function BtwOmschrijving(type As Integer, code As Integer, typen As IDictionary(Of Integer, String), tarieven As IEnumerable(Of BtwTarief)) As String
            Dim naamType = If(type = 0, "geen btw-type",
                If(typen IsNot Nothing AndAlso typen.ContainsKey(type), typen(type), $"type {type}"))
            Dim tarief = tarieven.FirstOrDefault(Function(x) x.Code = code)
            Dim naamTarief = If(code = 0, "geen tarief",
                If(tarief Is Nothing, $"code {code}", $"{tarief.Percentage:0.##} %"))
            Return $"{naamType}, {naamTarief}"
        End Function

        ''' <summary>Herbereken de btw-lijnen van een factuur of kredietnota tegenover de
        ''' (vermeend) juiste codering op basis van de klant, de mogelijke btw-typen en de
        ''' geldige btw-tarieven. Een afwijking wordt enkel gemeld indien de voorgestelde
        ''' codering verschilt van de huidige.</summary>
        ''' <param name="kopType">Btw-type van de klant.</param>
        ''' <param name="kopCode">Btw-tarief van de klant.</param>
        ''' <param name="lijnen">De factuurlijnen.</param>
        ''' <param name="typen">Dictionary van geldige btw-typen (code → naam).</param>
        ''' <param name="tarieven">Alle geldige btw-tarieven.</param>
        ''' <returns>Lijst van voorgestelde correcties.</returns>
        Public Function Afwijkingen(kopType As Integer, kopCode As Integer, lijnen As IEnumerable(Of BtwLijn),
            typen As IDictionary(Of Integer, String), tarieven As IList(Of BtwTarief)) As List(Of BtwAfwijking)
            Dim resultaat As New List(Of BtwAfwijking)
            Dim kopTarief = tarieven.FirstOrDefault(Function(x) x.Code = kopCode)

            ' Land van de klant (bepaalt welk percentage voor een type geldig is)
            Dim land = If(kopTarief?.Land, 1)

            ' Tarieven kunnen in de tarieflijst ontbreken. Voorgestelde codes zijn dan de
            ' bestaande die daadwerkelijk overeenkomt met het percentage van het type, en
            ' anders de code van de factuurkop.
            Dim tariefVoor = Function(code As Integer) As Double?
                Dim tarief = tarieven.FirstOrDefault(Function(x) x.Code = code)
                If tarief Is Nothing Then Return Nothing
                Return tarief.Percentage
            End Function
            Dim tariefCode = Function([percentage] As Double) As Integer
                Dim tarief = tarieven.FirstOrDefault(Function(x) x.Land = land AndAlso Math.Abs(x.Percentage - [percentage]) < 0.001)
                If tarief IsNot Nothing Then Return tarief.Code
                Return kopCode
            End Function
            Dim naamType = Function(type As Integer) As String
                Return If(typen IsNot Nothing AndAlso typen.ContainsKey(type), typen(type), $"type {type}")
            End Function

            For Each lijn In lijnen

                If lijn.MetBedrag OrElse lijn.BtwType = 0 OrElse lijn.BtwCode = 0 Then

                    Dim redenen As New List(Of String)

                    Dim aanbevolen = False
                    Dim voorstelType = lijn.BtwType
                    Dim voorstelCode = lijn.BtwCode

                    ' Bestaande factuurlijnen zonder enige info, oftwel zonder type…
                    If lijn.BtwType = 0 Then
                        voorstelType = kopType
                        aanbevolen = True
                        redenen.Add("geen btw-type")
                    End If

                    Dim typePercentage = Relaties.RelatieRegels.VastPercentage(voorstelType)

                    Dim codePercentage = tariefVoor(lijn.BtwCode)

                    If lijn.BtwCode = 0 OrElse Not codePercentage.HasValue Then

                        ' … of zonder code of gekend tarief
                        voorstelCode = If(typePercentage.HasValue, tariefCode(typePercentage.Value), kopCode)
                        aanbevolen = True
                        redenen.Add("geen btw-tarief")

                    Else

                        ' Is de gebruikte code te verantwoorden voor het (nieuwe) type?

                        If typePercentage.HasValue Then
                            If Not (Math.Abs(codePercentage.Value - typePercentage.Value) < 0.001 OrElse
                               (voorstelType = 13 AndAlso Math.Abs(codePercentage.Value - 12) < 0.001)) Then

                                voorstelCode = If(kopTarief IsNot Nothing AndAlso Relaties.RelatieRegels.BtwCombinatieFout(voorstelType, "", kopTarief.Percentage) = "", kopCode, tariefCode(typePercentage.Value))
                                aanbevolen = True
                                redenen.Add($"{codePercentage.Value:0.##} % kan niet bij ‘{naamType(voorstelType)}’")

                            End If

                        Else

                            ' Bestaande factuurlijnen zonder verantwoord type kunnen wijzen op een
                            ' mogelijk verkeerd gebruikt percentage
                            If kopTarief IsNot Nothing AndAlso voorstelType = kopType AndAlso
                               Math.Abs(codePercentage.Value - kopTarief.Percentage) > 0.001 Then

                                ' Kan dit gebruikt tarief beschouwd worden als een te zeldzaam
                                ' voorkomend percentage voor het huidige type?
                                Dim lijnPercentage = Relaties.RelatieRegels.VastPercentage(lijn.BtwType)
                                voorstelCode = kopCode
                                If voorstelType <> lijn.BtwType AndAlso
                                   lijnPercentage.HasValue AndAlso Math.Abs(codePercentage.Value - lijnPercentage.Value) < 0.001 Then
                                    ' OK, we kunnen verwachten dat het huidige type verkeerd is
                                    aanbevolen = True
                                    redenen.Add($"{codePercentage.Value:0.##} % hoorde bij ‘{naamType(lijn.BtwType)}’")
                                Else
                                    redenen.Add($"ander tarief dan de klant ({codePercentage.Value:0.##} % i.p.v. {kopTarief.Percentage:0.##} %), misschien bewust")
                                End If
                            End If

                        End If

                    End If

                    If voorstelType <> lijn.BtwType OrElse voorstelCode <> lijn.BtwCode Then
                        resultaat.Add(New BtwAfwijking With {
                            .Volgnr = lijn.Volgnr,
                            .Omschrijving = lijn.Omschrijving,
                            .HuidigType = lijn.BtwType,
                            .HuidigCode = lijn.BtwCode,
                            .Huidig = BtwOmschrijving(lijn.BtwType, lijn.BtwCode, typen, tarieven),
                            .VoorstelType = voorstelType,
                            .VoorstelCode = voorstelCode,
                            .Voorstel = BtwOmschrijving(voorstelType, voorstelCode, typen, tarieven),
                            .Reden = String.Join("; ", redenen),
                            .Aanbevolen = aanbevolen
                        })
                    End If
                End If
            Next

            Return resultaat
        End Function

    End Module

End Namespace
