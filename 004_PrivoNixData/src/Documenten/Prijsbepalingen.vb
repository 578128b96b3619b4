' Reads and writes a document's pricing settings (three addition flags, price type, reduction
' group and four addition factors) in a caller-chosen table, filtered by a caller-supplied WHERE
' clause and parameters. LeesAsync maps one row into a Prijsbepaling, folding the flags into one
' PrijsWijze and attaching the relation's price agreement. LeesApartAsync wraps it with its own
' connection. BewaarAsync writes a Prijsbepaling back through the same table and filter.
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Documenten

Namespace Documenten
    Module Prijsbepalingen

        ''' <summary>
        ''' Dapper target for the read; the query's column aliases must match these property names.
        ''' </summary>
        Private Class KopRij
            Property AdditionCp As Boolean
            Property AdditionGroup As Boolean
            Property AdditionSp As Boolean
            Property Prijstype As Integer
            Property Groep As Integer
            Property FactorMaterial As Double
            Property FactorLabor As Double
            Property FactorEquipment As Double
            Property FactorSubcontract As Double
            Property Relatie As Integer
            Property Id As String = ""
        End Class

        Public Async Function LeesAsync(conn As SqlConnection, tx As SqlTransaction, tabel As String, waar As String, parameters As Object) As Task(Of Prijsbepaling)
            Dim sql =
$"
SELECT CAST(ISNULL(addition_cp, 0) AS bit) AS AdditionCp, CAST(ISNULL(addition_group, 0) AS bit) AS AdditionGroup, CAST(ISNULL(addition_sp, 0) AS bit) AS AdditionSp,
       ISNULL(price_type, 0) AS Prijstype, ISNULL(reduction_group, 0) AS Groep,
       ISNULL(addition_factor_material, 0) AS FactorMaterial, ISNULL(addition_factor_labor, 0) AS FactorLabor,
       ISNULL(addition_factor_equipment, 0) AS FactorEquipment, ISNULL(addition_factor_subcontract, 0) AS FactorSubcontract,
       ISNULL(relation_id, 0) AS Relatie, CAST(id AS nvarchar(30)) AS Id
FROM TALTENIX.{tabel} WHERE {waar}"

            Dim rij As KopRij = Await conn.QueryFirstOrDefaultAsync(Of KopRij)(sql, parameters, tx)

            ' When no row matches, the result is a fresh default Prijsbepaling, never Nothing.
            If rij Is Nothing Then Return New Prijsbepaling

            Dim wijze As PrijsWijze

            ' The flags are tested in order, so if several are set, contract price beats reduction
            ' group, which beats special. If none is set, the mode is Geen.
            If rij.AdditionCp Then
                wijze = PrijsWijze.VolgensContractprijs
            ElseIf rij.AdditionGroup Then
                wijze = PrijsWijze.VolgensKortingsgroep
            ElseIf rij.AdditionSp Then
                wijze = PrijsWijze.Speciaal
            Else
                wijze = PrijsWijze.Geen
            End If

            ' The document id is passed only for the sales_estimate table; every other table gets
            ' an empty string.
            Dim specifiekeAfspraak As String = Await SqlPrijsafspraken.AfspraakVoorDocumentAsync(conn, tx, rij.Relatie, If(tabel = "sales_estimate", rij.Id, ""))

            Return New Prijsbepaling With {.Wijze = wijze, .Prijstype = rij.Prijstype, .Kortingsgroep = rij.Groep,
                                           .FactorMateriaal = rij.FactorMaterial, .FactorArbeid = rij.FactorLabor, .FactorMaterieel = rij.FactorEquipment, .FactorOnderaanneming = rij.FactorSubcontract,
                                           .Bron = "van het document", .Afspraak = specifiekeAfspraak}
        End Function

        Public Async Function LeesApartAsync(db As TaltenixDatabase, tabel As String, waar As String, parameters As Object) As Task(Of Prijsbepaling)
            ' The connection is disposed after the single read, and no transaction is used.
            Using conn As SqlConnection = Await db.OpenAsync()
                Return Await LeesAsync(conn, Nothing, tabel, waar, parameters)
            End Using
        End Function

        Public Async Function BewaarAsync(conn As SqlConnection, tx As SqlTransaction, tabel As String, waar As String, parameters As Object, p As Prijsbepaling) As Task

            ' A Nothing argument leaves the row untouched.
            If p Is Nothing Then Exit Function

            ' The caller's parameters are copied in so the placeholders in the WHERE clause still
            ' resolve next to the pb-prefixed values.
            Dim dp As New DynamicParameters(parameters)
            ' At most one flag is true, and all three are false for Geen. Price type and group are
            ' kept only for Speciaal; for example, VolgensKortingsgroep with Prijstype 3 stores
            ' pbGrp true and pbType 0. The four factors are written in every mode.
            dp.AddDynamicParams(New With {.pbCp = (p.Wijze = PrijsWijze.VolgensContractprijs),
                                          .pbGrp = (p.Wijze = PrijsWijze.VolgensKortingsgroep),
                                          .pbSp = (p.Wijze = PrijsWijze.Speciaal),
                                          .pbType = If(p.Wijze = PrijsWijze.Speciaal, p.Prijstype, 0),
                                          .pbGroep = If(p.Wijze = PrijsWijze.Speciaal, p.Kortingsgroep, 0),
                                          .pbFm = p.FactorMateriaal, .pbFl = p.FactorArbeid, .pbFe = p.FactorMaterieel, .pbFs = p.FactorOnderaanneming
                                          })

            Await conn.ExecuteAsync(
$"
UPDATE TALTENIX.{tabel} SET addition_cp = @pbCp, addition_group = @pbGrp, addition_sp = @pbSp, price_type = @pbType, reduction_group = @pbGroep,
       addition_factor_material = @pbFm, addition_factor_labor = @pbFl, addition_factor_equipment = @pbFe, addition_factor_subcontract = @pbFs
WHERE {waar}", dp, tx)
        End Function

    End Module
End Namespace
