' Builds a Crystal print job for one document, chosen by document kind and number. It opens a
' single database connection, passes it to the builder that matches the kind, and returns that
' builder's result. The connection is closed once the builder's task has finished.
Imports System.Threading
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Afdrukken.Documenten.RapportCrystal
Imports PrivoNix.Afdrukken.Documenten.Facturen

Partial Public Class CrystalAfdrukken

    Public Async Function OpdrachtAsync(ByVal soort As DocumentSoort, ByVal nummer As String, Optional ByVal opties As AfdrukOpties = Nothing) As Task(Of CrystalOpdracht)
        ' The connection is opened without a cancellation token. Because each builder is awaited
        ' inside the Using block, the connection stays open until the builder completes and is
        ' disposed afterwards.
        Using verbinding As SqlConnection = Await _db.OpenAsync(CancellationToken.None)
            Select Case soort
                Case DocumentSoort.Factuur
                    ' Factuur and Creditnota share FactuurAsync and differ only in the integer
                    ' third argument: 1 here, 2 below.
                    Return Await FactuurAsync(verbinding, nummer, 1)
                Case DocumentSoort.Creditnota
                    Return Await FactuurAsync(verbinding, nummer, 2)
                Case DocumentSoort.Werkbon
                    Return Await WerkbonAsync(verbinding, nummer)
                Case DocumentSoort.VerkoopOfferte
                    Return Await OfferteAsync(verbinding, nummer)
                Case DocumentSoort.Bestelbon
                    ' When the caller passes Nothing, If(opties, New AfdrukOpties) supplies a
                    ' default options object, so no builder receives Nothing.
                    Return Await BestelbonAsync(verbinding, nummer, If(opties, New AfdrukOpties))
                Case DocumentSoort.Prijsaanvraag
                    Return Await PrijsaanvraagAsync(verbinding, nummer)
                Case DocumentSoort.GroteOfferte
                    Return Await GroteOfferteAsync(verbinding, nummer, If(opties, New AfdrukOpties))
                Case DocumentSoort.Klantorder
                    ' Klantorder and LeverbaarOverzicht share KlantorderAsync. The Boolean
                    ' argument is False here and True for LeverbaarOverzicht.
                    Return Await KlantorderAsync(verbinding, nummer, False, If(opties, New AfdrukOpties))
                Case DocumentSoort.LeverbaarOverzicht
                    Return Await KlantorderAsync(verbinding, nummer, True, If(opties, New AfdrukOpties))
                Case DocumentSoort.Vorderingsstaat
                    Return Await VorderingsstaatAsync(verbinding, nummer, If(opties, New AfdrukOpties))
                Case DocumentSoort.Schuldvordering
                    Return Await SchuldvorderingAsync(verbinding, nummer)
                Case DocumentSoort.Voorblad
                    ' Voorblad, TotaalHuidige and TotaalAlle take only VorderingSoort from the
                    ' options. When opties is Nothing, that value comes from a default instance.
                    Dim voorbladOpties = If(opties, New AfdrukOpties)
                    Return Await VoorbladAsync(verbinding, nummer, voorbladOpties.VorderingSoort)
                Case DocumentSoort.TotaalHuidige
                    Dim voorbladOpties = If(opties, New AfdrukOpties)
                    Return Await TotaalHuidigeAsync(verbinding, nummer, voorbladOpties.VorderingSoort)
                Case DocumentSoort.TotaalAlle
                    Dim voorbladOpties = If(opties, New AfdrukOpties)
                    Return Await TotaalAlleAsync(verbinding, nummer, voorbladOpties.VorderingSoort)
                Case DocumentSoort.Verletstaat
                    Return Await VerletstaatAsync(verbinding, nummer)
                ' Any kind not matched above falls through to LeveringsbonAsync, including kinds
                ' that have no case of their own.
                Case Else
                    Return Await LeveringsbonAsync(verbinding, nummer, If(opties, New AfdrukOpties))
            End Select
        End Using
    End Function
End Class
