' Marks a printed document as sent in the TALTENIX database, choosing the table and columns from
' the document kind. Each branch opens its own connection from _db, runs parameterised Dapper
' statements and disposes the connection when the branch ends, so calls share no state. Most kinds
' match a row by id using the given number. The Bon kind instead parses a combined key, and the
' remaining invoice kinds first read a system setting that can suppress the update.
Imports PrivoNix.Afdrukken
Imports Microsoft.Data.SqlClient

Namespace Afdrukken

    Partial Public Class SqlVersturen
        Implements IVersturen

        ''' <summary>
        ''' Zet het document om naar verstuurd
        ''' Als soort bestel: zet elk bestelbon bijbehorend met het nummer op verstuurd
        ''' </summary>
        Public Async Function AlsVerstuurdAsync(soort As DocumentSoort, nummer As String) As Task Implements IVersturen.AlsVerstuurdAsync

            Select Case soort
                ' A reminder has no statements in its branch, so marking it as sent leaves the
                ' database unchanged.
                Case DocumentSoort.Herinnering

                Case DocumentSoort.Bon
                    ' The number carries two keys separated by a pipe: the invoice id, then the
                    ' supplier id. A null number becomes an empty string, which yields one part
                    ' and so skips the update.
                    Dim NumberParts() As String = If(nummer, "").Split("|"c)

                    ' Numbers with fewer than two parts are silently ignored. Parts after the
                    ' second are not used. For example, "A123 |7" gives bon "A123" and lev 7.
                    If NumberParts.Length >= 2 Then
                        Dim SupplierId As Integer
                        ' A non-numeric supplier part also skips the update without an error.
                        ' TryParse accepts surrounding spaces, so " 7" still parses as 7.
                        If Integer.TryParse(NumberParts(1), SupplierId) Then
                            Using OrderSupplierConnection As SqlConnection = Await _db.OpenAsync

                                ' Every row for that invoice and supplier gets today's date as its
                                ' sent date, with no time part. The modifying user is cut to its
                                ' first 15 characters, and a null user is stored as an empty
                                ' string.
                                Await Dapper.SqlMapper.ExecuteAsync(
                                    cnn:=OrderSupplierConnection,
                                    sql:="UPDATE TALTENIX.order_suppliers " &
                                        "SET date_sent = CAST(GETDATE() AS date), " &
                                        "ts_modif = GETDATE(), " &
                                        "user_modif = @wie " &
                                        "WHERE invoice_id = @bon " &
                                        "AND supplier_id = @lev",
                                    param:=New With {
                                        .bon = NumberParts(0).Trim(),
                                        .lev = SupplierId,
                                        .wie = Left(If(_db.Gebruiker, ""), 15)
                                    })

                            End Using
                        End If
                    End If

                Case DocumentSoort.Pakbon

                    ' Only the sent flag is set here. Unlike Offerte, no sent date is recorded.
                    Using OrderConnection As SqlConnection = Await _db.OpenAsync

                        Await Dapper.SqlMapper.ExecuteAsync(
                            cnn:=OrderConnection,
                            sql:="UPDATE TALTENIX.[order] " &
                                "SET fl_sent = 1 " &
                                "WHERE id = @nummer",
                            param:=New With {
                                .nummer = nummer
                            })

                    End Using


                ' An estimate is marked both sent and printed in one statement, with both dates
                ' set to the server's current date.
                Case DocumentSoort.Offerte

                    Using EstimateConnection As SqlConnection = Await _db.OpenAsync

                        Await Dapper.SqlMapper.ExecuteAsync(
                            cnn:=EstimateConnection,
                            sql:="UPDATE TALTENIX.estimate " &
                                "SET fl_sent = 1, date_sent = CAST(GETDATE() AS date), " &
                                "fl_printed = 1, date_printed = CAST(GETDATE() AS date) " &
                                "WHERE id = @nummer",
                            param:=New With {
                                .nummer = nummer
                            })

                    End Using


                Case DocumentSoort.Verkoopofferte

                    Using SalesEstimateConnection As SqlConnection = Await _db.OpenAsync

                        Await Dapper.SqlMapper.ExecuteAsync(
                            cnn:=SalesEstimateConnection,
                            sql:="UPDATE TALTENIX.sales_estimate " &
                                "SET fl_sent = 1 " &
                                "WHERE id = @nummer",
                            param:=New With {
                                .nummer = nummer
                            })

                    End Using

                ' Purchase orders (Pakbon is the same kind) are marked in [order] above, not here.
                Case DocumentSoort.Bestelbon, DocumentSoort.Aankooporder

                    Using OrderCustomerConnection As SqlConnection = Await _db.OpenAsync

                        Await Dapper.SqlMapper.ExecuteAsync(
                            cnn:=OrderCustomerConnection,
                            sql:="UPDATE TALTENIX.order_customer " &
                                "SET fl_sent = 1 " &
                                "WHERE id = @nummer",
                            param:=New With {
                                .nummer = nummer
                            })

                    End Using


                ' Every kind not named above lands here, including Leveringsbon, Creditnota and
                ' any other invoice kind.
                Case Else

                    Using DocumentConnection As SqlConnection = Await _db.OpenAsync

                        If soort = DocumentSoort.Leveringsbon Then

                            Await Dapper.SqlMapper.ExecuteAsync(
                                cnn:=DocumentConnection,
                                sql:="UPDATE TALTENIX.delivery " &
                                    "SET fl_sent = 1 " &
                                    "WHERE id = @nummer",
                                param:=New With {
                                    .nummer = nummer
                                })

                        Else

                            ' Reads the first system row's setting for setting invoices as sent
                            ' manually. If the table has no row or the value is null, the result
                            ' counts as False.
                            Dim handmatigVerstuurd = Await Dapper.SqlMapper.ExecuteScalarAsync(Of Boolean?)(
                                cnn:=DocumentConnection,
                                sql:="SELECT TOP (1) CAST(fl_invoice_setflsentmanually AS bit) FROM TALTENIX.[system]"
                            )

                            ' When that setting is on, invoices are left untouched here, so their
                            ' sent state is set elsewhere.
                            If Not handmatigVerstuurd.GetValueOrDefault() Then

                                ' The type column separates credit notes from other invoices.
                                ' Creditnota gives type 2 and every other kind reaching this
                                ' branch gives 1, so an id shared by both types only updates the
                                ' matching one.
                                Await Dapper.SqlMapper.ExecuteAsync(
                                    cnn:=DocumentConnection,
                                    sql:="UPDATE TALTENIX.invoice SET fl_sent = 1, date_sent = CAST(GETDATE() AS date) " &
                                        "WHERE id = @nummer AND type = @type",
                                    param:=New With {.nummer = nummer, .type = If(soort = DocumentSoort.Creditnota, 2, 1)}
                                )

                            End If

                        End If

                    End Using


            End Select

        End Function


    End Class

End Namespace
