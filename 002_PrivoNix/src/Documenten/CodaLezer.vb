Namespace Documenten

    ''' <summary>Leest een CODA-tekstbestand in gestructureerde bewegingen.</summary>
    Public Module CodaLezer

        ''' <summary>Ontleedt een coda-bestand: record 1 (rekening en afschrift) en record 2
        ''' (bewegingen, met tegenpartij en mededeling in de records 22 en 23).</summary>
        Public Function Lees(tekst As String, bestand As String) As List(Of CodaBeweging)
            Dim bewegingen As New List(Of CodaBeweging)
            Dim eigenRekening = ""
            Dim afschrift = ""
            Dim laatsteBeweging As CodaBeweging = Nothing
            Dim gestructureerd, metDetails As Boolean

            ' Bewegingsrecords 22 en 23 bevatten soms geen rekeningnummer en/of naam van
            ' de tegenpartij.
            ' Inlezer ziet af van diverse gegevens. Bv. rekeningsaldi. Amper relevant voor de
            ' boekhouding.

            ' https://portal.febelfin.be/nl/coda2-actueel

            For Each regel In tekst.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                ' Padding to the 128-character CODA record length keeps every fixed-position
                ' Substring below in range, even on short or trimmed lines.
                Dim r = regel.PadRight(128)
                Select Case r(0)

                    Case "1"c ' Record 1 (rekening)
                        afschrift = r.Substring(2, 3).Trim
                        Dim rekening = r.Substring(5, 37)
                        eigenRekening = If(r(1) = "2"c OrElse r(1) = "3"c, rekening.Substring(0, 34), rekening).Trim

                    Case "2"c

                        Select Case r(1)

                            Case "1"c ' Record 21 (beweging)

                                Dim rVolgnummer = r.Substring(2, 4)
                                Dim rNummer = r.Substring(6, 4)
                                Dim vervolg = rNummer <> "0000"
                                ' Only a main record (number 0000) updates metDetails; its detail
                                ' records reuse the value from the last main record.
                                If Not vervolg Then metDetails = r(124) <> "0"c AndAlso r(124) <> " "c

                                ' Een beweging met details wordt via haar detailrecords ingelezen
                                If vervolg <> metDetails Then
                                    laatsteBeweging = Nothing
                                    Continue For
                                End If

                                Dim beweging As New CodaBeweging With {.Bestand = bestand, .Rekening = eigenRekening, .Afschrift = afschrift}
                                ' Fifteen digits with three implied decimals: "000000000012500"
                                ' gives 12.5. Non-numeric text throws and aborts the whole file.
                                Dim bedrag = Decimal.Parse(r.Substring(32, 15), Globalization.CultureInfo.InvariantCulture) / 1000D
                                beweging.Bedrag = If(r(31) = "1"c, -bedrag, bedrag)
                                beweging.Datum = Datum(r.Substring(115, 6), Datum(r.Substring(47, 6), Date.Today))

                                ' The flag stays set for the records 22 and 23 that follow and
                                ' decides whether their text is added to the message.
                                gestructureerd = r(61) = "1"c
                                ' Type 101 carries the 12 payment-reference digits, which are
                                ' shown as "+++000/0000/10003+++" and are not checked here.
                                If gestructureerd AndAlso r.Substring(62, 3) = "101" Then
                                    beweging.Ogm = r.Substring(65, 12)
                                    beweging.Mededeling = $"+++{beweging.Ogm.Substring(0, 3)}/{beweging.Ogm.Substring(3, 4)}/{beweging.Ogm.Substring(7, 5)}+++"
                                ElseIf gestructureerd Then
                                    beweging.Mededeling = r.Substring(65, 50).Trim
                                Else
                                    beweging.Mededeling = r.Substring(62, 53).TrimEnd
                                End If

                                ' The amount enters the key without its sign.
                                beweging.Sleutel = $"{eigenRekening}|{afschrift}|{rVolgnummer}|{rNummer}|{r.Substring(10, 21).Trim}|{beweging.Datum:yyyyMMdd}|{bedrag}"

                                laatsteBeweging = beweging
                                bewegingen.Add(beweging)

                            Case "2"c ' Record 22 (vervolgregel 1)

                                If laatsteBeweging Is Nothing OrElse gestructureerd Then Continue For
                                ' Appended without a separator; the whitespace runs are collapsed
                                ' at the end.
                                laatsteBeweging.Mededeling &= r.Substring(10, 53).TrimEnd

                            Case "3"c ' Record 23 (vervolgregel 2)

                                If laatsteBeweging Is Nothing Then Continue For
                                With r.Substring(10, 37)
                                    ' Only the first 34 characters of this 37-character field form
                                    ' the counterparty account.
                                    laatsteBeweging.TegenRekening = (If(.Length >= 34, .Substring(0, 34), .ToString)).Trim
                                End With
                                laatsteBeweging.TegenNaam = r.Substring(47, 35).Trim
                                If Not gestructureerd Then laatsteBeweging.Mededeling &= r.Substring(82, 43).TrimEnd

                        End Select

                    Case Else

                        ' Any record type other than 1 or 2 ends the current movement, so later
                        ' records 22 or 23 are ignored.
                        laatsteBeweging = Nothing

                End Select
            Next

            ' Beeindig mededelingen
            For Each b In bewegingen
                ' Collapses the runs of spaces left by the fixed-width message fields.
                b.Mededeling = System.Text.RegularExpressions.Regex.Replace(b.Mededeling, "\s{2,}", " ").Trim
                ' Vul eventuele ontbrekende OGM in op basis van de mededeling
                If b.Ogm = "" Then b.Ogm = OgmUitTekst(b.Mededeling)
            Next

            Return bewegingen
        End Function

        ''' <summary>Ontleedt een op ddmmjj geformatteerde tekst in een datumwaarde.</summary>
        Private Function Datum(ddmmjj As String, standaard As Date) As Date
            Dim resultaat As Date
            If Date.TryParseExact(ddmmjj, "ddMMyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, resultaat) Then
                Return resultaat
            Else
                ' A blank or invalid date, which is all spaces after padding, falls back to the
                ' given default.
                Return standaard
            End If
        End Function

        ''' <summary>Trekt de eerste geldige 12-cijferige gestructureerde OGM uit de gegeven
        ''' tekst: 12 cijfers, eventueel in groepen van 3, 4 en 5 gescheiden door hoogstens
        ''' drie andere tekens, met geldige controlecijfers en niet deel van een langere
        ''' cijferreeks. Komen er meerdere geldige OGM's voor, dan wordt de eerste gebruikt.
        ''' </summary>
        Public Function OgmUitTekst(tekst As String) As String
            ' The lookarounds reject digits that are part of a longer run. Up to three non-digits
            ' may separate the groups of 3, 4 and 5.
            For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(If(tekst, ""), "(?<!\d)(\d{3})\D{0,3}(\d{4})\D{0,3}(\d{5})(?!\d)")
                Dim digits = $"{m.Groups(1).Value}{m.Groups(2).Value}{m.Groups(3).Value}"
                If OgmGeldig(digits) Then Return digits
            Next
            ' When there is no valid match, or the text is Nothing, the result is an empty string.
            Return ""
        End Function

        ''' <summary>Of een string 12 cijfers bevat waarvan de laatste twee gelijk zijn aan
        ''' de eerste tien modulo 97 (97 bij rest 0).</summary>
        Public Function OgmGeldig(cijfers As String) As Boolean
            If cijfers.Length <> 12 OrElse Not cijfers.All(AddressOf Char.IsDigit) Then Return False
            ' Decimal is used because ten digits can exceed Int32: "0000000100" gives 100 mod 97 =
            ' 3, so the check is "03".
            Dim controle = CInt(Decimal.Parse(cijfers.Substring(0, 10)) Mod 97D)
            ' "0000000097" leaves remainder 0, so its check digits are "97".
            If controle = 0 Then controle = 97
            Return controle = CInt(cijfers.Substring(10, 2))
        End Function

    End Module

End Namespace
