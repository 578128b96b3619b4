' Manages code types and their code values, each value described in up to four languages, in SQL
' tables through Dapper, with every table name prefixed by the database's schema prefix.
' SoortenAsync lists the types with a count of their values, and WaardenAsync lists the values of
' one type. BewaarAsync and VerwijderAsync change values inside serializable transactions. Both
' first ask AanpasbaarAsync, inside that same transaction, whether the type is flagged as
' updatable. The type in Facturatiebedrijven is left out of the list and refused on save, and the
' types in NooitVerwijderen are marked and refused for deletion.
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Beheer

Namespace Beheer

  Public Class SqlCodes
    Implements ICodes


    Private Const Facturatiebedrijven = 61

    ' Deze systeemcodes laten we nooit verwijderen.
    Private Shared ReadOnly NooitVerwijderen As Integer() =
      {3, 2, 11, 12, 4, 14, 10}


    Public Sub New(db As TaltenixDatabase)
      _db = db
    End Sub

    Private ReadOnly _db As TaltenixDatabase

    ''' <summary>
    ''' Turns null into an empty string, trims it and keeps at most the first 50 characters, so a
    ''' 60-character description is stored as its first 50.
    ''' </summary>
    Private Shared Function Kort(s As String) As String
      s = If(s, "").Trim()
      Return If(s.Length <= 50, s, s.Substring(0, 50))
    End Function

    ''' <summary>
    ''' Unlike Kort, this neither trims nor accepts null, so the caller passes a non-null string.
    ''' </summary>
    Private Shared Function Left(s As String, n As Integer) As String
      Return If(s.Length <= n, s, s.Substring(0, n))
    End Function


    Public Async Function SoortenAsync() As Task(Of List(Of Codesoort)) Implements ICodes.SoortenAsync
      ' Aantal comes from a correlated subquery per type, so a type without values still appears,
      ' with 0.
      Dim sql = $"
SELECT t.code AS Code, ISNULL(t.descr_l1, N'') AS Naam, CAST(ISNULL(t.fl_updateable, 0) AS bit) AS Aanpasbaar,
       (SELECT COUNT(*) FROM {_db.SchemaPrefix}code AS c WHERE c.code = t.code) AS Aantal
FROM {_db.SchemaPrefix}code_type AS t
WHERE t.code <> @Facturatiebedrijven
ORDER BY t.descr_l1"

      Using connection = Await _db.OpenAsync
        Dim soorten = (Await connection.QueryAsync(Of Codesoort)(sql, New With {.Facturatiebedrijven = Facturatiebedrijven})).ToList

        For Each soort In soorten
          ' VerwijderenKan is set in memory from NooitVerwijderen, not read from the database.
          soort.VerwijderenKan = Not NooitVerwijderen.Contains(soort.Code)
        Next

        Return soorten
      End Using
    End Function


    Public Async Function WaardenAsync(soort As Integer) As Task(Of List(Of Codewaarde)) Implements ICodes.WaardenAsync
      Dim sql = $"
SELECT code AS Soort, value AS Waarde, ISNULL(descr_l1, N'') AS Nederlands, ISNULL(descr_l2, N'') AS Frans,
       ISNULL(descr_l3, N'') AS Engels, ISNULL(descr_l4, N'') AS Duits
FROM {_db.SchemaPrefix}code WHERE code = @soort ORDER BY value"

      Using connection = Await _db.OpenAsync
        Return (Await connection.QueryAsync(Of Codewaarde)(sql, New With {.soort = soort})).ToList
      End Using
    End Function


    Private Async Function AanpasbaarAsync(connection As SqlConnection, transaction As SqlTransaction, soort As Integer) As Task(Of Boolean)
      ' MAX over the flag returns NULL when no row matches, and ISNULL turns that into false, so
      ' an unknown type counts as not updatable.
      Return Await connection.ExecuteScalarAsync(Of Boolean)($"SELECT CAST(ISNULL(MAX(CAST(fl_updateable AS int)), 0) AS bit) FROM {_db.SchemaPrefix}code_type WHERE code = @soort",
                                                       New With {.soort = soort}, transaction)
    End Function


    Public Async Function BewaarAsync(codewaarde As Codewaarde) As Task(Of Integer) Implements ICodes.BewaarAsync
      Dim nederlands = If(codewaarde.Nederlands, "").Trim
      Dim frans = If(codewaarde.Frans, "").Trim
      If (nederlands = "") Then Throw New InvalidOperationException("Vul de omschrijving in het Nederlands in.")
      If (frans = "") Then Throw New InvalidOperationException("Vul de omschrijving in het Frans in.")
      If (codewaarde.Soort = Facturatiebedrijven) Then Throw New InvalidOperationException("Facturatiebedrijven beheer je bij Bedrijven.")

      ' Only Dutch and French are required; English and German may end up empty after Kort, and
      ' the user name is cut to 15 characters.
      Dim parameters = New With {.soort = codewaarde.Soort, .waarde = codewaarde.Waarde,
        .en = Kort(codewaarde.Engels), .de = Kort(codewaarde.Duits),
        .nlk = Kort(nederlands), .frk = Kort(frans),
        .wie = Left(If(_db.Gebruiker, ""), 15)}

      Using connection = Await _db.OpenAsync
        Using transaction = connection.BeginTransaction(IsolationLevel.Serializable)
          If Not Await AanpasbaarAsync(connection, transaction, codewaarde.Soort) Then
            Throw New InvalidOperationException("Deze soort codes kan je niet aanpassen (ook niet in TALTENIX).")
          End If

          ' A Waarde of 0 asks for a new value, numbered MAX(value)+1 within the type: existing
          ' values 1, 2 and 5 give 6, and an empty type gives 1. UPDLOCK and HOLDLOCK under the
          ' serializable transaction keep two concurrent saves from taking the same number.
          If codewaarde.Waarde = 0 Then
            Dim sql = $"
DECLARE @nieuw smallint = ISNULL((SELECT MAX(value) FROM {_db.SchemaPrefix}code WITH (UPDLOCK, HOLDLOCK) WHERE code = @soort), 0) + 1;
INSERT INTO {_db.SchemaPrefix}code (code, value, descr_l1, descr_l2, descr_l3, descr_l4, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@soort, @nieuw, @nlk, @frk, @en, @de, GETDATE(), @wie, GETDATE(), @wie);
SELECT @nieuw;"
            Dim waarde = Await connection.ExecuteScalarAsync(Of Integer)(sql, parameters, transaction)
            transaction.Commit()
            Return waarde
          Else
            Dim sql = $"
UPDATE {_db.SchemaPrefix}code SET descr_l1 = @nlk, descr_l2 = @frk, descr_l3 = @en, descr_l4 = @de, ts_modif = GETDATE(), user_modif = @wie
WHERE code = @soort AND value = @waarde"
            ' Zero affected rows means the value is gone. The exception leaves before Commit, so
            ' disposing the transaction rolls the save back.
            If (Await connection.ExecuteAsync(sql, parameters, transaction)) = 0 Then
              Throw New InvalidOperationException("Deze code bestaat niet meer (intussen verwijderd?).")
            End If

            transaction.Commit()
            Return codewaarde.Waarde
          End If
        End Using
      End Using
    End Function


    Public Async Function VerwijderAsync(soort As Integer, waarde As Integer) As Task Implements ICodes.VerwijderAsync
      ' This check needs no database, so it runs before a connection is opened.
      If (NooitVerwijderen.Contains(soort)) Then
        Throw New InvalidOperationException("Codes van deze soort mag je niet verwijderen (ook niet in TALTENIX).")
      End If

      Using connection = Await _db.OpenAsync
        Using transaction = connection.BeginTransaction(IsolationLevel.Serializable)
          If Not Await AanpasbaarAsync(connection, transaction, soort) Then
            Throw New InvalidOperationException("Deze soort codes kan je niet aanpassen (ook niet in TALTENIX).")
          End If

          ' The count takes update locks on the type's rows, so a concurrent delete waits. When
          ' one value or fewer is left, the delete is refused, so each type keeps at least one
          ' value.
          If (Await connection.ExecuteScalarAsync(Of Integer)($"SELECT COUNT(*) FROM {_db.SchemaPrefix}code WITH (UPDLOCK, HOLDLOCK) WHERE code = @soort",
                                                       New With {.soort = soort}, transaction) <= 1) Then
            Throw New InvalidOperationException("De laatste code van een soort mag je niet verwijderen.")
          End If

          Await connection.ExecuteAsync($"DELETE FROM {_db.SchemaPrefix}code WHERE code = @soort AND value = @waarde",
                                  New With {.soort = soort, .waarde = waarde}, transaction)

          transaction.Commit()
        End Using
      End Using
    End Function

  End Class

End Namespace
