' Helpers for delivery notes that query the TALTENIX tables on the caller's connection and
' transaction. One builds a multi-line address text for a note. It prefers a numbered delivery
' address of the relation over the relation's own address. The other reads a note's project,
' cancellation and customer-block flags in one query and turns the first failing condition into a
' Dutch error message on the result.
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten

  Partial Public Class SqlLeveringsbonnen
    Implements PrivoNix.Documenten.ILeveringsbonnen,
               PrivoNix.Lijsten.IWeergavebron

#Region "Helpers"

    Friend Shared Async Function AdrestekstAsync(conn As SqlConnection, tx As SqlTransaction,
                                                 bon As PrivoNix.Documenten.Verkoopdocument,
                                                 rel As RelatieRij) As Task(Of String)
      Dim zipcode = rel.zipcode
      Dim city = rel.city
      Dim extra = ""
      Dim naam = rel.name
      Dim straat = rel.street
      ' A sequence number of zero keeps the relation's own address and skips the lookup.
      If bon.LeveringsadresVolgnr <> 0 Then
        Dim afleveradres As (String, String, String, String, String) =
              Await conn.QuerySingleOrDefaultAsync(Of (String, String, String, String, String))(
                    "SELECT ISNULL(name, N''), ISNULL(street, N''), ISNULL(zipcode, N''), ISNULL(city, N''), ISNULL(extra, N'')
                     FROM TALTENIX.relation_delivery WHERE relation_id = @RelatieId AND seq_nr = @LeveringsadresVolgnr",
                     New With {.RelatieId = bon.RelatieId, .LeveringsadresVolgnr = bon.LeveringsadresVolgnr}, tx)
        ' Every column is wrapped in ISNULL, so Item1 is Nothing only when no row matched, and the
        ' relation's address then stays in place.
        If afleveradres.Item1 IsNot Nothing Then
          naam = afleveradres.Item1
          straat = afleveradres.Item2
          zipcode = afleveradres.Item3
          city = afleveradres.Item4
          extra = afleveradres.Item5
        End If
      End If
      ' Two leading letters are dropped when more follows, e.g. "AB1234" becomes "1234", while
      ' "AB" alone is kept.
      If zipcode.Length > 2 AndAlso Char.IsLetter(zipcode.Chars(0)) AndAlso Char.IsLetter(zipcode.Chars(1)) Then zipcode = zipcode.Substring(2)
      ' Five CRLF-separated lines: name, street, zipcode plus city, extra (empty for the
      ' relation's own address) and the note's contact person.
      Return naam & vbCrLf & straat & vbCrLf & zipcode & " " & city & vbCrLf & extra & vbCrLf & bon.Contactpersoon
    End Function

    Private Async Function BonNaarProjectKopAsync(conn As SqlConnection, tx As SqlTransaction, nummer As String) As Task(Of PrivoNix.Documenten.WerkbonNaarProject)
      Dim kop = Await conn.QueryFirstOrDefaultAsync(Of (ProjectId As String, Project As String, Bestaat As Boolean, ProjectIsVergrendeld As Boolean,
                                                        IsGeannuleerd As Boolean, IsGeblokkeerd As Boolean))(
            "
SELECT LTRIM(RTRIM(ISNULL(d.project_id, N''))), ISNULL(p.name, N''), CAST(CASE WHEN p.id IS NULL THEN 0 ELSE 1 END AS bit), CAST(ISNULL(p.fl_locked, 0) AS bit),
       CAST(ISNULL(d.fl_cancelled, 0) AS bit), CAST(ISNULL(r.fl_blocked, 0) AS bit)
FROM TALTENIX.delivery AS d LEFT JOIN TALTENIX.project AS p ON p.id = d.project_id LEFT JOIN TALTENIX.relation AS r ON r.id = d.relation_id
WHERE d.id = @nummer", New With {.nummer = nummer}, tx)
      ' ProjectId is Nothing only when no delivery row exists, since the query trims and ISNULLs
      ' it; If() keeps both result fields non-null.
      Dim res As New PrivoNix.Documenten.WerkbonNaarProject() With {.ProjectId = If(kop.ProjectId, ""), .Project = If(kop.Project, "")}
      ' Only the first matching check sets Fout, so a cancelled note reports cancellation even
      ' without a project; when all pass, Fout is not set.
      If kop.ProjectId Is Nothing Then
        res.Fout = "De leveringsbon bestaat niet."
      ElseIf kop.IsGeannuleerd Then
        res.Fout = "De leveringsbon is geannuleerd."
      ElseIf kop.ProjectId = "" Then
        res.Fout = "Kies eerst een project op de leveringsbon."
      ElseIf Not kop.Bestaat Then
        res.Fout = $"Project {kop.ProjectId} bestaat niet."
      ElseIf kop.ProjectIsVergrendeld Then
        res.Fout = $"Project {kop.ProjectId} is vergrendeld: er kan niets meer op geboekt worden."
      ElseIf kop.IsGeblokkeerd Then
        res.Fout = "De klant is geblokkeerd: geen doorboeking mogelijk."
      End If
      Return res
    End Function

#End Region

  End Class

End Namespace
