' Reads and writes one revision of a project statement, using the caller's connection and
' transaction. The statement table is chosen by StaatTabel from the formula code, and StaatTermen
' and StaatVast map each term key to its column names. Reading and saving use the same mapping, so
' a saved revision reads back into the same terms. Formula F250 also keeps its X terms as separate
' rows in state_250_bx. Formula Pk carries J0 and the Mk/Pk amounts as extra fields.
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Projecten

Namespace Projecten
Partial Public Class SqlVorderingen
  Implements IVorderingen

  ' Lees één herziening (fase A of definitieve fase) van een staat.
  ' Geeft Nothing als de tabel of de rij voor die staat ontbreekt. Voor formule 6 worden
  ' de X-termen uit state_250_bx gelezen, voor formule 2 ook J0 uit project_revision.
  Private Shared Async Function LeesHerzieningAsync(conn As SqlConnection, tx As SqlTransaction, projectId As String, nr As Integer, code As Integer) As Task(Of Herziening)

    Dim tabel = StaatTabel(code)
    ' An unknown code yields an empty table name, so reading returns Nothing here, while saving
    ' throws for the same case.
    If tabel = "" Then Return Nothing
    If Not Await TabelBestaatAsync(conn, tx, tabel) Then Return Nothing

    Dim rij = Await LeesRijAsync(conn, tx, $"SELECT * FROM TALTENIX.{tabel} WHERE project_id = @projectId AND state_id = @nr", New With {.projectId = projectId, .nr = nr})
    If rij Is Nothing Then Return Nothing

    ' Only formula AB keeps both phases in one row and uses fl_phase_a to pick one; every other
    ' code is read as phase A. For example, AB with fl_phase_a = 0 gives FaseA False and the
    ' definitive-phase columns.
    Dim faseA = (code <> Herzieningsformule.AB OrElse Getal(rij, "fl_phase_a") <> 0)

    Dim herz As New Herziening With {
      .Code = code,
      .FaseA = faseA,
      .HC = Getal(rij, "HC"),
      .Vast = Getal(rij, StaatVast(code, faseA)),
      .PBasis = Getal(rij, "P_Basis"),
      .PMeerwerk = Getal(rij, "P_Meerwerk")
    }

    Dim termDefs = StaatTermen(code, faseA)
    ' TermDefinities fixes the order and default labels. Each of its keys must also exist in the
    ' StaatTermen mapping for this code and phase.
    For Each def In Herzieningsformule.TermDefinities(code, faseA)

      Dim term = termDefs(def.Sleutel)
      Dim h As New HerzieningsTerm With {
        .Sleutel = def.Sleutel,
        .Label = def.Label,
        .BasisLabel = def.BasisLabel,
        .CoefNaam = def.CoefKolom,
        .Reeks = def.Reeks,
        .MaandVerschuiving = def.MaandVerschuiving,
        .Coef = Getal(rij, term.Coef),
        .Basis = Getal(rij, term.Basis),
        .Huidig = Getal(rij, term.Huidig)
      }

      If term.ExtraBasis <> "" Then
        h.HeeftExtra = True
        h.ExtraBasis = Getal(rij, term.ExtraBasis)
        h.ExtraHuidig = Getal(rij, term.ExtraHuidig)
      End If

      ' A stored name replaces the default label only when a name column exists and holds
      ' non-empty text.
      If term.Naam <> "" AndAlso TekstVan(rij, term.Naam) <> "" Then
        h.Label = TekstVan(rij, term.Naam)
      End If

      herz.Termen.Add(h)
    Next

    If code = Herzieningsformule.F250 Then
      Dim templateX = Await conn.ExecuteScalarAsync(Of String)(
        "SELECT TOP 1 X_text_value FROM TALTENIX.project_revision WHERE project_id = @projectId AND type_revision = 6",
        New With {.projectId = projectId}, tx)
      ' The X label prefix comes from the text of the project's type 6 revision.
      Dim naamX = Herzieningsformule.NaamX(templateX)

      Dim stateBx = Await conn.QueryAsync(Of (Id As Integer, B As Double, Xx As Double, X As Double))(
        "SELECT id, ISNULL(b, 0), ISNULL(Xx, 0), ISNULL(x, 0) FROM TALTENIX.state_250_bx WHERE project_id = @projectId AND state_id = @nr ORDER BY id",
        New With {.projectId = projectId, .nr = nr}, tx)

      For Each r In stateBx

        ' Each bx row becomes its own term; Id 3 gives key "x3" and coefficient name "b3". Id is
        ' set only here, which lets saving tell these terms apart.
        herz.Termen.Add(New HerzieningsTerm With {
          .Sleutel = "x" & r.Id,
          .Label = naamX & r.Id,
          .BasisLabel = naamX.ToUpperInvariant() & r.Id,
          .CoefNaam = "b" & r.Id,
          .Coef = r.B,
          .Basis = r.Xx,
          .Huidig = r.X,
          .Id = r.Id
        })
      Next
    End If

    If code = Herzieningsformule.Pk Then
      ' ISNULL around the subquery turns a missing type 2 revision into 0 instead of null.
      herz.J0 = Await conn.ExecuteScalarAsync(Of Double)(
        "SELECT ISNULL((SELECT TOP 1 j0 FROM TALTENIX.project_revision WHERE project_id = @projectId AND type_revision = 2), 0)",
        New With {.projectId = projectId}, tx)

      herz.J0k = Getal(rij, "J0k")
      herz.Mk0Basis = Getal(rij, "BMK0")
      herz.MkBasis = Getal(rij, "BMk")
      herz.MkVorigBasis = Getal(rij, "BMk_prev")
      herz.PkBasis = Getal(rij, "BPk")

      herz.Mk0Meerwerk = Getal(rij, "MMk0")
      herz.MkMeerwerk = Getal(rij, "MMk")
      herz.MkVorigMeerwerk = Getal(rij, "MMk_prev")
      herz.PkMeerwerk = Getal(rij, "MPk")
      herz.PkHerzieningBasis = Getal(rij, "HBedragB")
      herz.PkHerzieningMeerwerk = Getal(rij, "HBedragM")
    End If

    Return herz
  End Function

  ' Bewaart één herziening (fase A of definitieve fase) als rij in de herzieningsstaat
  ' en, voor staat 6, in state_250_bx. De kolommen komen uit StaatTermen; de waarden
  ' uit de meegegeven herziening.
  Private Async Function BewaarHerzieningAsync(conn As SqlConnection, tx As SqlTransaction,
                                               pid As String, nr As Integer, h As Herziening) As Task

    Dim tabel = StaatTabel(h.Code)
    If tabel = "" Then Throw New InvalidOperationException($"Onbekende herzieningsformule {h.Code}.")

    ' veld names each parameter after its column's position, so column n binds to @p{n};
    ' project_id becomes p0 and state_id p1.
    Dim kolommen As New List(Of String)
    Dim waarden As New DynamicParameters()
    Dim veld = Sub(naam As String, waarde As Object)
                 kolommen.Add(naam)
                 waarden.Add($"p{kolommen.Count - 1}", waarde)
               End Sub

    veld("project_id", pid)
    veld("state_id", nr)

    Dim termenColumns = StaatTermen(h.Code, h.FaseA)

    For Each t In h.Termen
      Dim ti As StaatTerm = Nothing
      ' Terms without a column mapping, such as the F250 X terms, are skipped here.
      If termenColumns.TryGetValue(t.Sleutel, ti) Then
        veld(ti.Coef, t.Coef)
        veld(ti.Basis, t.Basis)
        veld(ti.Huidig, t.Huidig)
        If ti.ExtraBasis <> "" Then
          veld(ti.ExtraBasis, t.ExtraBasis)
          veld(ti.ExtraHuidig, t.ExtraHuidig)
        End If
        ' The stored name is cut to 10 characters by Kort.
        If ti.Naam <> "" Then veld(ti.Naam, Kort(t.Label, 10))
      End If
    Next

    veld("HC", h.HC)

    If h.IsPk Then
      veld("J0", h.J0)
      veld("J0k", h.J0k)
      veld("BMK0", h.Mk0Basis)
      veld("BMk", h.MkBasis)
      veld("BMk_prev", h.MkVorigBasis)
      veld("BPk", h.PkBasis)
      veld("HBedragB", h.BedragBasis)
      veld("MMk0", h.Mk0Meerwerk)
      veld("MMk", h.MkMeerwerk)
      veld("MMk_prev", h.MkVorigMeerwerk)
      veld("MPk", h.PkMeerwerk)
      veld("HBedragM", h.BedragMeerwerk)
    Else
      veld(StaatVast(h.Code, h.FaseA), h.Vast)
      If h.Code = Herzieningsformule.AB Then
        veld("fl_phase_a", h.FaseA)

        ' An AB row also holds the columns of the other phase. These are filled from a fresh
        ' revision built from the stored formula, with current values set to 0.
        Dim formule = Await LeesFormuleAsync(conn, tx, pid, Herzieningsformule.AB)
        Dim andereFase = formule.NieuweHerziening(Not h.FaseA)
        Dim andereFaseTermen = StaatTermen(Herzieningsformule.AB, Not h.FaseA)
        veld(StaatVast(Herzieningsformule.AB, Not h.FaseA), andereFase.Vast)
        For Each t In andereFase.Termen
          Dim ti = andereFaseTermen(t.Sleutel)
          veld(ti.Coef, t.Coef)
          veld(ti.Basis, t.Basis)
          veld(ti.Huidig, 0.0)
        Next
      End If

      veld("P_Basis", h.PBasis)
      veld("P_Meerwerk", h.PMeerwerk)
      ' The revised amounts are P times HC, rounded; P_Basis 1000 with HC 1.05 stores Rond(1050).
      veld("Pp_Basis", Vordering.Rond(h.PBasis * h.HC))
      veld("Pp_Meerwerk", Vordering.Rond(h.PMeerwerk * h.HC))
      veld("HBedragB", h.BedragBasis)
      veld("HBedragM", h.BedragMeerwerk)
    End If

    waarden.Add("wie", Wie)

    ' Each column and parameter carries a trailing ", ", so the audit columns follow directly.
    ' Both timestamps come from GETDATE and both users from Wie.
    Await conn.ExecuteAsync(
      $"
INSERT INTO TALTENIX.{tabel} ({String.Join("", kolommen.Select(Function(k) $"[{k}], "))}ts_crea, user_crea, ts_modif, user_modif)
VALUES ({String.Join("", kolommen.Select(Function(k, n) $"@p{n}, "))}GETDATE(), @wie, GETDATE(), @wie)",
      waarden, tx)

    If h.Code = Herzieningsformule.F250 Then
      ' Only terms with Id > 0, which are the X terms read from state_250_bx, go to the side
      ' table. Dapper runs the insert once for each element of the list.
      Dim bxRows = h.Termen.Where(Function(t) t.Id > 0).
        Select(Function(t) New With {.pid = pid, .nr = nr, .id = t.Id, .b = t.Coef, .xx = t.Basis, .x = t.Huidig}).ToList()
      If bxRows.Count > 0 Then
        Await conn.ExecuteAsync(
          "INSERT INTO TALTENIX.state_250_bx (project_id, state_id, id, b, Xx, x) VALUES (@pid, @nr, @id, @b, @xx, @x)",
          bxRows, tx)
      End If
    End If
  End Function
End Class
End Namespace
