' Saves the approval settings for purchase invoices as key/value rows, suggests up to three
' approvers for an invoice, and appends dated lines to an invoice's remark text. Saving sends each
' setting through ZetAsync inside one transaction, so the six keys commit together, and disposing
' the uncommitted transaction rolls them back. VoorstelAsync loads the settings before opening its
' own connection, then calls a shared overload that takes an optional transaction.
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Aankoop
Imports PrivoNix.Lijsten
Imports Dapper

Namespace Aankoop
    Partial Public Class SqlAankoopfacturen
        Implements IAankoopfacturen, IWeergavebron

#Region "Settings"
        ''' <summary>
        ''' <i>Bewaart</i> de instellingen voor de goedkeuringslijn voor aankoopfacturen.
        ''' </summary>
        Public Async Function BewaarGoedkeurInstellingenAsync(i As GoedkeurInstellingen) As Task Implements IAankoopfacturen.BewaarGoedkeurInstellingenAsync
            ' Every ZetAsync call must pass tx, because SqlClient rejects commands on a connection
            ' with a pending transaction unless they carry that transaction.
            Using conn As SqlConnection = Await _db.OpenAsync(),
                  tx As SqlTransaction = conn.BeginTransaction()

                ' Each tuple becomes one settings row under Sleutel plus the name, and
                ' Projectleider is stored as "1" or "0".
                For Each paar In {
                    ("Financieel", i.Financieel.Trim()),
                    ("Projectleider", If(i.Projectleider, "1", "0")),
                    ("Herinnering", i.Herinnering.ToString()),
                    ("Weekdag", i.Weekdag.ToString()),
                    ("MaxDagen", i.MaxDagen.ToString()),
                    ("TestAdres", i.TestAdres.Trim())
                }
                    Await ZetAsync(conn, tx, paar.Item1, paar.Item2)
                Next

                tx.Commit()
            End Using
        End Function

        Private Async Function ZetAsync(conn As SqlConnection, tx As SqlTransaction, naam As String, waarde As String) As Task
            ' UPDLOCK and HOLDLOCK keep the checked key locked until the transaction ends, so two
            ' concurrent saves cannot both find the key missing and insert it twice; updates leave
            ' ts_crea and user_crea untouched.
            Await conn.ExecuteAsync("
IF EXISTS (SELECT 1 FROM TALTENIX.settings WITH (UPDLOCK, HOLDLOCK) WHERE setting_key = @sleutel)
    UPDATE TALTENIX.settings SET setting_value = @waarde, ts_modif = GETDATE(), user_modif = @wie WHERE setting_key = @sleutel
ELSE
    INSERT INTO TALTENIX.settings (setting_key, setting_value, ts_crea, user_crea, ts_modif, user_modif) VALUES (@sleutel, @waarde, GETDATE(), @wie, GETDATE(), @wie)",
                                    New With {.sleutel = Sleutel & naam, .waarde = waarde, .wie = Me.Login},
                                    tx)
        End Function

        ''' <summary>
        ''' Geeft voorstellingen van personen die kunnen gekozen worden om de aankoopfactuur te valideren.
        ''' </summary>
        Public Async Function VoorstelAsync(id As Integer) As Task(Of List(Of String)) Implements IAankoopfacturen.VoorstelAsync
            Dim i As GoedkeurInstellingen = Await GoedkeurInstellingenAsync()
            Using conn As SqlConnection = Await _db.OpenAsync()
                Return Await VoorstelAsync(conn, Nothing, id, i)
            End Using
        End Function

        Private Shared Async Function VoorstelAsync(conn As SqlConnection, tx As SqlTransaction,
                                                    id As Integer, i As GoedkeurInstellingen) As Task(Of List(Of String))
            Dim personen As New List(Of String)
            ' Header projects rank first, then account lines, then order lines; ties go to the
            ' manager with more lines. For example, header manager A, then two order lines for B
            ' and one for C, gives A, B, C.
            If i.Projectleider Then personen.AddRange(Await conn.QueryAsync(Of String)("
SELECT LTRIM(RTRIM(e.name)) FROM (
    SELECT project_id, 0 AS volgorde FROM TALTENIX.purchase WHERE id = @id
    UNION ALL SELECT project_id, 1 FROM TALTENIX.purchase_account_line WHERE purchase_id = @id
    UNION ALL SELECT project_id, 2 FROM TALTENIX.purchase_order_line WHERE purchase_id = @id) AS x
JOIN TALTENIX.project AS pr ON pr.id = x.project_id
JOIN TALTENIX.employee AS e ON e.id = pr.project_manager AND ISNULL(e.fl_active, 0) <> 0
WHERE ISNULL(x.project_id, N'') <> N'' AND LTRIM(RTRIM(ISNULL(e.name, N''))) <> N''
GROUP BY LTRIM(RTRIM(e.name)) ORDER BY MIN(x.volgorde), COUNT(*) DESC",
                New With {.id = id}, tx))
            ' The finance name comes after the managers, so it survives Take(3) only when there
            ' are fewer than three distinct managers. A case-insensitive duplicate keeps its
            ' earlier position.
            If i.Financieel.Trim() <> "" Then personen.Add(i.Financieel.Trim())
            Return personen.Distinct(StringComparer.OrdinalIgnoreCase).Take(3).ToList()
        End Function
#End Region

#Region "Teksten"
        Private Async Function LogAsync(conn As SqlConnection, tx As SqlTransaction,
                                        id As Integer, txtId As Integer, tekst As String) As Task
            ' A blank log becomes just the new line; otherwise trailing whitespace is trimmed and
            ' the line is joined with CRLF.
            Dim logTekst As String = Await Teksten.LeesAsync(conn, tx, txtId),
                regel As String = String.Format("{0:dd/MM/yyyy} ; {1} ; {2}", Date.Now, Me.Wie, tekst),
                nieuw As String = If(logTekst.Trim() = "", regel, logTekst.TrimEnd() & vbCrLf & regel),
                nieuwId As Integer = Await Teksten.BewaarAsync(conn, tx, txtId, nieuw, Me.Login)

            ' The remark column holds a text id, so the purchase row is set to the id BewaarAsync
            ' returns, within the same transaction.
            Await conn.ExecuteAsync("UPDATE TALTENIX.purchase SET remark = @nieuwId, ts_modif = GETDATE(), user_modif = @wie WHERE id = @id",
                New With {.nieuwId = nieuwId, .wie = Me.Login, .id = id}, tx)
        End Function
#End Region

    End Class
End Namespace
