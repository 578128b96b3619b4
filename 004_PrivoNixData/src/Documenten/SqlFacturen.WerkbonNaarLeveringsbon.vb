' Books a werkbon through to a leveringsbon, either creating a new one or filling an existing one.
' WerkbonNaarLeveringsbonAsync optionally checks and seeds an existing target, then hands over to
' DoorboekenNaarAsync. That method books each werkbon in its own transaction and shares a
' dictionary of target numbers across them, so later werkbonnen reuse documents already made. The
' result is the first booked number or the first skip reason.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports System.Linq
Imports System.Threading.Tasks
Imports PrivoNix.Boekhouding
Imports PrivoNix.Contract
Imports PrivoNix.Data.Boekhouding
Imports PrivoNix.Data.Projecten
Imports PrivoNix.Data.Relaties
Imports PrivoNix.Data.Strings
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
Partial Public Class SqlFacturen
    Implements IFacturen, IWeergavebron

    ''' <summary>
    ''' Doorboek een werkbon naar een leveringsbon (via <see cref="NaarLeveringsbon"/>). Een
    ''' nieuwe leveringsbon wordt aangemaakt, tenzij een <paramref name="bestaandeBon">bestaande
    ''' bon</paramref> is aangegeven die dan wordt gevuld.
    ''' </summary>
    Public Async Function WerkbonNaarLeveringsbonAsync(
            werkbon As String,
            Optional opties As WerkbonFactuurOpties = Nothing,
            Optional bestaandeBon As String = "") As Task(Of DocumentResultaat) Implements IFacturen.WerkbonNaarLeveringsbonAsync
        ' Maps a key to a target document number; it is passed on as the start dictionary and
        ' shared, not copied.
        Dim doel As New Dictionary(Of (Integer, Integer), String)()

        If Not String.IsNullOrWhiteSpace(bestaandeBon) Then
            Using db = Await _db.OpenAsync()
                Dim klantEnProject = Await KlantEnProjectAsync(db, Nothing, "workdoc", werkbon)
                ' The existing bon is checked against the werkbon's klant and project before
                ' anything is booked, and an error stops the call at once.
                Dim doelFout = Await OpenDoelFoutAsync(db, Nothing, Doorboekspoor.Leveringsbon, bestaandeBon, klantEnProject.Item1, klantEnProject.Item2)
                If doelFout <> "" Then Return New DocumentResultaat With {.Fout = doelFout}

                ' Seeds the target under key (klant, 1), so a werkbon booked under that key fills
                ' this bon.
                doel((klantEnProject.Item1, 1)) = bestaandeBon
            End Using
        End If

        ' Doorboeken naar leveringsbon
        Dim doorgeboekt = Await DoorboekenNaarAsync({werkbon}, 0, If(opties, New WerkbonFactuurOpties), NaarLeveringsbon, doel)

        ' Resultaat
        Return If(doorgeboekt.Facturen.Count = 0,
                  New DocumentResultaat With {.Fout = If(doorgeboekt.Overgeslagen.FirstOrDefault.Item2, "niet gelukt")},
                  New DocumentResultaat With {.Nummer = doorgeboekt.Facturen(0).Item1})
    End Function

    ''' <summary>
    ''' Boekt elke werkbon in een eigen transactie door naar het gegeven doel. Bij een
    ''' sleutelconflict wordt tot vijf keer opnieuw geprobeerd.
    ''' </summary>
    Private Async Function DoorboekenNaarAsync(
            werkbonnen As IEnumerable(Of String),
            facturatiebedrijf As Integer,
            opties As WerkbonFactuurOpties,
            d As WerkbonDoel,
            Optional start As Dictionary(Of (Integer, Integer), String) = Nothing) As Task(Of DoorboekResultaat)
        ' Blank numbers are dropped, and numbers differing only in case are booked once.
        Dim lijst = werkbonnen.Where(Function(b) Not String.IsNullOrWhiteSpace(b)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        Dim resultaat As New DoorboekResultaat()
        Dim heeftMeerdere = lijst.Count > 1
        ' A given start dictionary is used itself, so the caller sees targets added here.
        Dim doelen = If(start, New Dictionary(Of (Integer, Integer), String)())

        For Each werkbon In lijst
            For poging = 1 To 5
                Using db = Await _db.OpenAsync()
                    Using tr = db.BeginTransaction()
                        Try
                            Dim uitkomst = Await WerkbonDoorboekenAsync(db, tr, werkbon, facturatiebedrijf, heeftMeerdere, doelen, opties, d)
                            ' A non-empty Item3 is a refusal: it is rolled back, recorded as
                            ' skipped and not retried.
                            If uitkomst.Item3 <> "" Then
                                tr.Rollback()
                                resultaat.Overgeslagen.Add((werkbon, uitkomst.Item3))
                            Else
                                tr.Commit()
                                ' The target is stored only after commit, so a later werkbon with
                                ' the same key reuses this document number.
                                doelen(uitkomst.Item2) = uitkomst.Item1
                                If Not resultaat.Facturen.Any(Function(f) f.Item1 = uitkomst.Item1) Then
                                    resultaat.Facturen.Add((uitkomst.Item1, FactuurSoort.Factuur))
                                End If
                            End If
                            ' Leaves the attempt loop after any attempt that ran to the end,
                            ' booked or skipped.
                            Exit For
                        Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso poging < 5
                            tr.Rollback()
                        End Try
                    End Using
                End Using
            Next
        Next

        Return resultaat
    End Function

End Class
End Namespace
