' Supplies three ready-made example import profiles, each paired with a display title and a short
' description. Each profile maps target fields (Doel) to source fields (Bron). K builds one such
' mapping.
Imports PrivoNix.Importeren

Public Module ImportVoorbeelden

    ''' <summary>
    ''' Builds one mapping: Doel is the target field and Bron the source field.
    ''' </summary>
    Private Function K(doel As String, bron As String) As ImportKoppeling
        Return New ImportKoppeling With {.Doel = doel, .Bron = bron}
    End Function

    Public Function Alle() As List(Of (String, String, Importprofiel))
        ' Matches on btw, so a customer with the same VAT number is updated. Source "naam" and
        ' "email" each feed two targets: the customer and its contact person.
        Dim klanten = New ImportProfiel With {.Naam = "Klanten (JSON)", .Doel = "relatie", .Lijst = "klanten", .Modus = "beide", .Sleutel = "btw", .Patroon = "*.json",
                                              .Koppelingen = New List(Of ImportKoppeling) From {K("naam", "naam"), K("btw", "btw"), K("straat", "adres.straat"), K("postcode", "adres.postcode"), K("gemeente", "adres.gemeente"), K("land", "adres.land"), K("telefoon", "telefoon"), K("email", "email"), K("taal", "taal"),
                                                                               K("contact.naam", "naam"), K("contact.functie", "functie"), K("contact.gsm", "gsm"), K("contact.email", "email")}}
        ' Targets prefixed "contact." take their values from the source list "contactpersonen".
        klanten.Sublijsten("contact") = "contactpersonen"
        ' Each file becomes a work order keyed by referentie, which is filled from the source
        ' field "ticket".
        Dim invoer = New ImportProfiel With {.Naam = "Oproepen uit een ticketsysteem (JSON)", .Doel = "werkbon", .Modus = "beide", .Sleutel = "referentie", .Patroon = "*.json",
                                             .Koppelingen = New List(Of ImportKoppeling) From {K("referentie", "ticket"), K("klantnummer", "klant.nummer"), K("klantbtw", "klant.btw"), K("datum", "datum"), K("omschrijving", "onderwerp"), K("opmerking", "beschrijving"), K("contactpersoon", "melder.naam"), K("email", "melder.email"), K("afspraakvan", "afspraak.van"), K("afspraaktot", "afspraak.tot"), K("leveringsadres", "werf"), K("lijn.artikelcode", "code"), K("lijn.omschrijving", "omschrijving"), K("lijn.aantal", "aantal")}}
        ' Targets prefixed "lijn." are filled per entry of the source list "lijnen".
        invoer.Sublijsten("lijn") = "lijnen"
        ' The pattern lists two extensions separated by a semicolon. The Bron values are column
        ' headers. No sublist is set here, although contact.naam is mapped.
        Dim excel = New ImportProfiel With {.Naam = "Klanten (Excel of CSV)", .Doel = "relatie", .Modus = "beide", .Sleutel = "klantnummer", .Patroon = "*.xlsx;*.csv",
                                            .Koppelingen = New List(Of ImportKoppeling) From {K("klantnummer", "Klantnummer"), K("naam", "Naam"), K("straat", "Straat"), K("postcode", "Postcode"), K("gemeente", "Gemeente"), K("btw", "Btw-nummer"), K("email", "E-mail"), K("telefoon", "Telefoon"), K("contact.naam", "Contactpersoon")}}

        ' Each tuple holds a title, a description and a profile. The second title differs from its
        ' profile's Naam.
        Return New List(Of (String, String, Importprofiel)) From {
            ("Klanten (JSON)",
               $"Een lijst klanten met adres en contactpersonen; bestaande (zelfde btw-nummer) worden bijgewerkt.", klanten),
            ("Oproepen (JSON)",
               $"Elk bestand is een oproep uit het ticketsysteem van een klant: een werkbon met de lijnen.", invoer),
            ("Klanten (Excel of CSV)",
               $"Een kolom per veld, zoals een export uit een ander programma; sleutel = klantnummer.", excel)
        }
    End Function
End Module
