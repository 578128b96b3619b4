Imports PrivoNix.Documenten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
Partial Public Class SqlWerkbonnen
    Implements IWerkbonnen

    ''' <summary>Verwijder een foto uit een werkbon.</summary>
    Public Async Function FotoVerwijderenAsync(ByVal werkbon As String, ByVal volgnr As Integer) As Task Implements IWerkbonnen.FotoVerwijderenAsync
        Using conn = Await _db.OpenAsync()
            ' A photo that does not exist is not an error.
            Await conn.ExecuteAsync(
                      "DELETE FROM TALTENIX.workdoc_pictures WHERE workdoc_id = @werkbon AND seq_nr = @volgnr",
                      New With {.werkbon = werkbon, .volgnr = volgnr})
        End Using
    End Function

    ''' <summary>Geeft een voorstel voor een kopie van een werkbon.</summary>
    Public Async Function KopieVoorstelAsync(ByVal werkbon As String) As Task(Of WerkbonKopieVoorstel) Implements IWerkbonnen.KopieVoorstelAsync
        Using conn = Await _db.OpenAsync
            ' Pak de info.
            Dim voorstel = Await conn.QuerySingleOrDefaultAsync(Of WerkbonKopieVoorstel)(
                "
SELECT CAST(ISNULL(r.fl_blocked, 0) AS bit) AS KlantGeblokkeerd,
       (SELECT COUNT(*) FROM TALTENIX.workdoc_material WHERE workdoc_id = w.id) AS Materiaallijnen,
       (SELECT COUNT(*) FROM TALTENIX.workdoc_labor WHERE workdoc_id = w.id) AS Urenlijnen
FROM TALTENIX.workdoc AS w LEFT JOIN TALTENIX.relation AS r ON r.id = w.relation_id
WHERE w.id = @werkbon",
                New With {.werkbon = werkbon})

            ' An unknown work order returns Nothing without a suffix lookup.
            If voorstel IsNot Nothing Then
                ' Pak het eerste vrije vervolgnummer (achtervoegsel) in de reeks (vb "1542A").
                voorstel.Vervolgnummer = Await VervolgnummerAsync(conn, Nothing, werkbon)
            End If

            Return voorstel
        End Using
    End Function

    ''' <summary>Bereken het eerste vrije nummer (achtervoegsel) in de reeks van een werkbon (vb "1542B").</summary>
    Friend Shared Async Function VervolgnummerAsync(ByVal conn As SqlConnection, ByVal tx As SqlTransaction, ByVal werkbon As String) As Task(Of String)
        ' All trailing letters are stripped, so "1542" and "1542B" look in the same series.
        Dim patroon = (If(werkbon, "").Trim.TrimEnd("ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz".ToCharArray)) ' Strip de letters van het achtervoegsel uit de string.
        If patroon = "" Then patroon = (If(werkbon, "").Trim) ' Als er niets overbleef, neem dan het volledige nummer.
        ' Brackets escape the LIKE wildcards so the base is matched literally, and the trailing
        ' "_" matches exactly one character: "1542B" gives "1542_" and "1542Z_", which find "1542A",
        ' "1542C" and "1542ZA" but not "1542".
        Dim basis = patroon.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]")
        Dim reeks = Await conn.QueryAsync(Of String)("SELECT id FROM TALTENIX.workdoc WHERE id LIKE @patroon OR id LIKE @patroonZ",
                                                         New With {.patroon = basis + "_", .patroonZ = basis + "Z_"}, transaction:=tx)

        ' Zoek de hoogste letter in de reeks.
        ' Het achtervoegsel bevat één letter, of "Z" gevolgd door één letter.
        Dim hoogste = ChrW(0)
        Dim hoogsteZ = ChrW(0)
        For Each id In reeks
            Dim vervolg = If(id, "").Trim
            ' Only ids one character longer than the base, or two starting with "Z", count, and
            ' lowercase suffixes count as uppercase.
            If vervolg.Length = patroon.Length + 1 Then
                Dim teken = Char.ToUpperInvariant(vervolg.Chars(vervolg.Length - 1))
                If teken >= "A"c AndAlso teken <= "Z"c Then
                    If teken > hoogste Then hoogste = teken
                End If
            ElseIf vervolg.Length = patroon.Length + 2 AndAlso Char.ToUpperInvariant(vervolg.Chars(patroon.Length)) = "Z"c Then
                Dim teken = Char.ToUpperInvariant(vervolg.Chars(vervolg.Length - 1))
                If teken >= "A"c AndAlso teken <= "Z"c Then
                    If teken > hoogsteZ Then hoogsteZ = teken
                End If
            End If
        Next

        ' Gaps are not filled: with "1542A" and "1542C" present, the result is "1542D".
        If hoogste = ChrW(0) Then Return patroon & "A" ' We beginnen met een "A".
        If hoogste < "Z"c Then Return patroon & ChrW(AscW(hoogste) + 1) ' We verhogen de letter.
        If hoogsteZ = ChrW(0) Then Return patroon & "ZA" ' Na "Z" volgt "ZA".
        If hoogsteZ < "Z"c Then Return patroon & "Z" & ChrW(AscW(hoogsteZ) + 1) ' We verhogen de tweede letter.
        Return patroon & "ZZA"
    End Function

    ''' <summary>Bereken een nieuw vrij werkbonnummer.</summary>
    Friend Shared Async Function NieuwNummerAsync(ByVal conn As SqlConnection, ByVal tx As SqlTransaction) As Task(Of String)
        ' Pak het vorige nummer.
        Dim vorigeId = Await conn.ExecuteScalarAsync(Of String)(
            "SELECT COALESCE(MAX(CASE WHEN id NOT LIKE N'%[A-Za-z]' THEN id END), MAX(id))
                 FROM TALTENIX.workdoc WITH (UPDLOCK, HOLDLOCK) WHERE ISNULL(name, N'') <> N'xxx'",
            transaction:=tx)

        ' Bereken het eerstvolgende nummer.
        Dim nummer As String
        If Not String.IsNullOrWhiteSpace(vorigeId) Then
            ' Als er al records aanwezig zijn, pak dan het eerstvolgende nummer.
            nummer = DocumentNummer.Volgende(vorigeId, Date.MinValue)
        Else
            ' Als er nog geen nummers zijn, begin dan met nummer 1 in het huidige jaar.
            nummer = Date.Today.ToString("yyyy") & "000001"
        End If

        ' Kijk of het nummer vrij is.
        Dim pogingen = 1
        ' At most 50 numbers are tried; after that the last, already taken, number is returned.
        Do
            ' UPDLOCK and HOLDLOCK keep the checked key locked until the transaction ends, so a
            ' concurrent copy cannot take the same number first.
            If Await conn.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.workdoc WITH (UPDLOCK, HOLDLOCK) WHERE id = @nummer", New With {.nummer = nummer}, transaction:=tx) = 0 Then
                ' Vrij nummer gevonden! Geef terug.
                Return nummer
            End If

            ' Het nummer bestaat al; bereken het volgende nummer en ga verder.
            nummer = DocumentNummer.Volgende(nummer, Date.MinValue)
            pogingen += 1
        Loop While pogingen <= 50

        ' Er was geen vrij nummer gevonden in 50 pogingen; geef toch het laatste nummer terug, de volgende actie zal wel foutgeven.
        Return nummer
    End Function


    ''' <summary>Kopieer een werkbon.</summary>
    Public Async Function KopieerAsync(ByVal werkbon As String, ByVal kopie As WerkbonKopie) As Task(Of DocumentResultaat) Implements IWerkbonnen.KopieerAsync
        ' A missing copy request uses the default options.
        If kopie Is Nothing Then kopie = New WerkbonKopie

        Dim poging As Integer = 1
        Do
            Using conn = Await _db.OpenAsync
                Using tx = conn.BeginTransaction
                    ' Every attempt gets a new connection and transaction, so a new number is
                    ' calculated. Only key conflicts on the first four attempts of a non-follow-up
                    ' copy are retried; other exceptions propagate.
                    Try
                        Dim resultaat = Await KopieerInTransactieAsync(conn, tx, werkbon, kopie)

                        ' A business error rolls back and is returned without retrying.
                        If resultaat.Fout <> "" Then
                            tx.Rollback()
                        Else
                            tx.Commit()
                        End If

                        Return resultaat
                    Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso poging < 5 AndAlso Not kopie.AlsVervolgbon
                        ' Conflict bij het toekennen van het nummer (het bestaat al). Draai terug en probeer opnieuw met een volgend nummer.
                        tx.Rollback()
                    End Try
                End Using
            End Using

            poging += 1
        Loop While poging <= 5

        ' Reached only after five key conflicts.
        Return New DocumentResultaat With {.Fout = "Geen vrij nummer gevonden; probeer opnieuw."}
    End Function

End Class
End Namespace
