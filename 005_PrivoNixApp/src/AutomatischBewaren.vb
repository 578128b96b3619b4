' Stores a sent document's PDF in an automatic document folder and returns a short message for the
' user. NaVersturenAsync picks a folder key and storage source from the document kind, then passes
' the PDF path to BewaarAsync. BewaarAsync reads the bytes if needed, hands them to the
' document-folder service and turns its result, or any exception, into text. Non-empty results
' start with a space, so they can be appended to another message.
Imports PrivoNix.Afdrukken
Imports PrivoNix.Documenten

Public Module AutomatischBewaren

    ''' <summary>
    ''' Automatisch bewaart de daarnavolgende verstuurbare afdruk soorten.
    ''' </summary>
    ''' <param name="diensten">Toegang tot software functionaliteit</param>
    ''' <param name="soort">Soort document</param>
    ''' <param name="nummer">Nummer van vestiging, verkoop, aankoop, opdracht</param>
    ''' <param name="pdfPad">Volledig pad en bestandsnaam van PDF-afdruk</param>
    ''' <returns>Bericht aan de gebruiker</returns>
    Public Async Function NaVersturenAsync(diensten As Diensten, soort As DocumentSoort, nummer As String, pdfPad As String) As Task(Of String)

        ' The key string and the storage source are always chosen together as one pair per
        ' document kind.
        Dim soortEnBron As (soort As String, bron As Bewaarbron)

        Select Case soort
            Case DocumentSoort.VerkoopBestelbon
                soortEnBron = ("VerstuurdeOffertes", Bewaarbron.VerstuurdeBestelbonVerkoop)
            Case DocumentSoort.VerkoopOrderbevestiging
                soortEnBron = ("VerstuurdeOffertes", Bewaarbron.VerstuurdeOrderbevestiging)
            ' Sales invoices and credit notes share the same key and source.
            Case DocumentSoort.VerkoopFactuur, DocumentSoort.VerkoopKrediet
                soortEnBron = ("VerstuurdeFacturen", Bewaarbron.VerstuurdeFactuur)
            Case DocumentSoort.AankoopBestelbon
                soortEnBron = ("VerstuurdeBestelbonnen", Bewaarbron.VerstuurdeBestelbon)
            Case DocumentSoort.OpdrachtWerkbon
                soortEnBron = ("VerstuurdeWerkbonnen", Bewaarbron.VerstuurdeWerkbon)
            Case DocumentSoort.VerkoopLeveringsbon
                soortEnBron = ("VerstuurdeLeveringsbonnen", Bewaarbron.VerstuurdeLeveringsbon)
            Case DocumentSoort.IntracursusOrderbevestiging, DocumentSoort.IntracursusOrderbevestigingE
                soortEnBron = ("VerstuurdeOrderbevestigingen", Bewaarbron.VerstuurdeOrderbevestigingIntracursus)
            ' Any unlisted kind returns an empty string without touching the file.
            Case Else
                ' Niet bewaren
                Return ""
        End Select

        ' Only the file name is passed as the name, e.g. "C:\out\F12.pdf" gives "F12.pdf". The
        ' full path is passed too, so BewaarAsync can read the bytes itself.
        Return Await BewaarAsync(diensten, soortEnBron.soort, soortEnBron.bron,
                                 nummer, System.IO.Path.GetFileName(pdfPad), pdfPad)

    End Function

    Public Async Function BewaarAsync(
            diensten As Diensten, sleutel As String, bron As Bewaarbron, nummer As String,
            naam As String, Optional pad As String = Nothing, Optional inhoud As Byte() = Nothing) As Task(Of String)

        Try

            ' Bytes given by the caller win. The path is read only when no bytes were given and
            ' the file exists, so a missing file yields an empty result rather than an error.
            If inhoud Is Nothing AndAlso pad IsNot Nothing AndAlso
                System.IO.File.Exists(pad) Then
                inhoud = Await System.IO.File.ReadAllBytesAsync(pad)
            End If

            If inhoud Is Nothing Then
                Return ""
            Else

                Dim docPad As (bestandsPad As String, uitleg As String) = Await diensten.Documentmappen.AutomatischBewarenMetUitlegAsync(sleutel, bron, nummer, naam, inhoud)

                ' Without a stored path, only the service's explanation is returned, prefixed with
                ' a space, or nothing at all.
                If docPad.bestandsPad = "" Then
                    Return If(docPad.uitleg = "", "", " " & docPad.uitleg)
                Else
                    ' Only the folder of the stored file is reported, not the full file name.
                    Return VtF($" Bewaard in {System.IO.Path.GetDirectoryName(docPad.bestandsPad)}.") &
                    If(docPad.uitleg <> "", " " & docPad.uitleg, "")
                End If

            End If

        Catch ex As Exception
            ' Any failure in reading or storing is caught and returned as message text, so callers
            ' get a string instead of an exception.
            Return Vt(" (Automatisch bewaren in de map lukte niet: ") & ex.Message & ")"
        End Try

    End Function

End Module
