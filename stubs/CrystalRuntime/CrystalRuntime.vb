' STAND-IN for the Crystal Reports runtime (COM CrystalRuntime.Application.11), a renderer: NOT the real thing.
' It reads no .rpt format: OpenReport takes the report's tables (with fields), formula fields, parameter fields and
' subreports from a JSON description, "<lay-out>.rpt.json" beside the .rpt or else the .rpt file itself:
'   {"Tabellen": [{"Naam": "invoice", "Locatie": "Oud.dbo.invoice", "Velden": ["id", "date"]}],
'    "Formules": {"Cur": "'EUR'"}, "Parameters": ["Nummer"], "Subrapporten": {"Header.rpt": { ...the same... }}}
' Export writes a plain PDF that lists what the caller set: table locations, formulas, parameters, selection, sorting.
' Only the members PrivoNix's TaltenixCrystalPdf calls. Under Mono, CreateObject finds the class by its ProgId.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json

<ProgId("CrystalRuntime.Application.11")>
Public Class Application
    ''' <summary>
    ''' The open-mode argument is ignored and no .rpt layout is parsed: the Crystal runtime reads
    ''' the report file itself, while this stub deserializes a JSON description of the report.
    ''' </summary>
    Public Function OpenReport(pad As String, Optional modus As Integer = 0) As Report
        Return Report.Lees(pad)
    End Function
End Class

Public Class Beschrijving
    Public Property Tabellen As New List(Of TabelBeschrijving)
    Public Property Formules As New Dictionary(Of String, String)
    Public Property Parameters As New List(Of String)
    Public Property Subrapporten As New Dictionary(Of String, Beschrijving)
End Class

Public Class TabelBeschrijving
    Public Property Naam As String = ""
    Public Property Locatie As String = ""
    Public Property Velden As New List(Of String)
End Class

''' <summary>A 1-based collection, as the runtime's are.</summary>
Public Class Verzameling(Of T)
    Implements IEnumerable(Of T)
    Protected ReadOnly Lijst As New List(Of T)

    Friend Sub New(Optional items As IEnumerable(Of T) = Nothing)
        If items IsNot Nothing Then Lijst.AddRange(items)
    End Sub

    Default Public ReadOnly Property Item(index As Integer) As T
        Get
            Return Lijst(index - 1)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Lijst.Count
        End Get
    End Property

    Public Sub Delete(index As Integer)
        Lijst.RemoveAt(index - 1)
    End Sub

    Friend Sub Voeg(item As T)
        Lijst.Add(item)
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return Lijst.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

Public Class Report
    Private ReadOnly _pad As String
    Private ReadOnly _subrapporten As New Dictionary(Of String, Report)
    Public ReadOnly Property Database As New Database
    Public ReadOnly Property Sections As New Verzameling(Of Section)
    Public ReadOnly Property FormulaFields As New Verzameling(Of FormulaField)
    Public ReadOnly Property ParameterFields As New ParameterFields
    Public ReadOnly Property RecordSortFields As New SortFields
    Public ReadOnly Property ExportOptions As New ExportOptions
    Public ReadOnly Property PrintingStatus As New PrintingStatus
    Public Property FormulaSyntax As Integer
    Public Property RecordSelectionFormula As String = ""
    Public Property DisplayProgressDialog As Boolean = True

    Friend Shared Function Lees(pad As String) As Report
        ' A "<path>.json" file beside the given path takes priority; otherwise the given file
        ' itself is read as JSON, so a real binary .rpt with no JSON beside it fails to
        ' deserialize.
        Dim json = If(File.Exists(pad & ".json"), pad & ".json", pad)
        Return New Report(pad, JsonSerializer.Deserialize(Of Beschrijving)(File.ReadAllText(json)))
    End Function

    Private Sub New(pad As String, b As Beschrijving)
        _pad = pad
        For Each t In b.Tabellen
            Database.Tables.Voeg(New DatabaseTable With {.Name = t.Naam, .Location = t.Locatie,
                .Fields = New Verzameling(Of DatabaseField)(t.Velden.Select(Function(v) New DatabaseField With {.Name = $"{{{t.Naam}.{v}}}", .DatabaseFieldName = v}))})
        Next
        For Each f In b.Formules
            FormulaFields.Voeg(New FormulaField With {.Name = $"{{@{f.Key}}}", .Text = f.Value})
        Next
        For Each p In b.Parameters
            ParameterFields.Voeg(New ParameterField With {.Name = p})
        Next
        ' Only one section is built, and it holds just the subreport objects, whereas the runtime
        ' exposes every section of the layout with all of its objects.
        Sections.Voeg(New Section(Me, "ReportHeaderSection1"))
        For Each s In b.Subrapporten
            _subrapporten(s.Key) = New Report(s.Key, s.Value)
            Sections(1).ReportObjects.Voeg(New ReportObject With {.Name = s.Key, .SubreportName = s.Key})
        Next
    End Sub

    Public Function OpenSubreport(naam As String) As Report
        Return _subrapporten(naam)
    End Function

    Friend Sub VoegSubrapportToe(naam As String, pad As String)
        _subrapporten(naam) = Lees(pad)
    End Sub

    Public Sub Export(Optional prompt As Boolean = True)
        ' Only destination 1 with format 31 is accepted and anything else throws, whereas the
        ' runtime exports to many formats and destinations; the prompt argument is never read, so
        ' no dialog ever appears.
        If ExportOptions.DestinationType <> 1 OrElse ExportOptions.FormatType <> 31 Then Throw New NotSupportedException("The stand-in exports PDF to a disk file only.")
        Dim regels As New List(Of String) From {
            "Crystal Reports runtime STAND-IN (not a real rendering): " & Path.GetFileName(_pad),
            "Selection: " & RecordSelectionFormula}
        regels.AddRange(RecordSortFields.Select(Function(s) $"Sort: {s.Field.Name} ({If(s.SortDirection = 0, "ascending", "descending")})"))
        regels.AddRange(ParameterFields.Select(Function(p) $"Parameter {p.Name} = {String.Join(", ", p.CurrentValues)}"))
        Inhoud(regels, "main report")
        For Each s In _subrapporten
            s.Value.Inhoud(regels, "subreport " & s.Key)
        Next
        PrintingStatus.NumberOfPages = Pdf.Schrijf(ExportOptions.DiskFileName, regels)
    End Sub

    Private Sub Inhoud(regels As List(Of String), wat As String)
        regels.Add($"[{wat}]")
        regels.AddRange(Database.Tables.Select(Function(t) $"Table {t.Name} = {t.Location} (server {t.Server}, database {t.DatabaseName}, user {t.UserName})"))
        regels.AddRange(FormulaFields.Select(Function(f) $"Formula {f.Name} = {f.Text}"))
    End Sub
End Class

Public Class Database
    Public ReadOnly Property Tables As New Verzameling(Of DatabaseTable)
End Class

Public Class DatabaseTable
    Public Property Name As String
    Public Property Location As String
    ''' <summary>
    ''' This is a fixed value, unlike the runtime, which reports the database driver that the table
    ''' actually uses.
    ''' </summary>
    Public ReadOnly Property DllName As String = "stand-in"
    Public Property Fields As Verzameling(Of DatabaseField)
    Public ReadOnly Property ConnectionProperties As New Dictionary(Of String, Object)
    Public Property Server As String = ""
    Public Property DatabaseName As String = ""
    Public Property UserName As String = ""

    ''' <summary>The password is not kept: the stand-in connects to nothing.</summary>
    Public Sub SetLogOnInfo(server As String, Optional database As String = "", Optional gebruiker As String = "", Optional wachtwoord As String = "")
        Me.Server = server
        DatabaseName = database
        UserName = gebruiker
    End Sub
End Class

Public Class DatabaseField
    Public Property Name As String
    Public Property DatabaseFieldName As String
End Class

Public Class FormulaField
    Public Property Name As String
    Public Property Text As String
End Class

Public Class ParameterField
    Public Property Name As String
    Public ReadOnly Property CurrentValues As New List(Of Object)

    Public Sub AddCurrentValue(waarde As Object)
        CurrentValues.Add(waarde)
    End Sub
End Class

Public Class ParameterFields
    Inherits Verzameling(Of ParameterField)

    ''' <summary>
    ''' The subreport argument is ignored and only this report's own parameters are searched,
    ''' whereas the runtime looks the name up in the named subreport.
    ''' </summary>
    Public Function GetItemByName(naam As String, Optional subrapport As String = "") As ParameterField
        Dim p = Lijst.FirstOrDefault(Function(x) x.Name = naam)
        If p Is Nothing Then Throw New ArgumentException($"No parameter field '{naam}' in the report.")
        Return p
    End Function
End Class

Public Class SortField
    Public Property Field As DatabaseField
    Public Property SortDirection As Integer
End Class

Public Class SortFields
    Inherits Verzameling(Of SortField)

    Public Sub Add(veld As DatabaseField, richting As Integer)
        Voeg(New SortField With {.Field = veld, .SortDirection = richting})
    End Sub
End Class

Public Class Section
    Private ReadOnly _rapport As Report
    Public ReadOnly Property Name As String
    Public ReadOnly Property ReportObjects As New Verzameling(Of ReportObject)

    Friend Sub New(rapport As Report, naam As String)
        _rapport = rapport
        Name = naam
    End Sub

    Public Function ImportSubreport(pad As String, links As Integer, boven As Integer) As ReportObject
        Dim obj As New ReportObject With {.Name = Path.GetFileName(pad), .SubreportName = Path.GetFileName(pad)}
        _rapport.VoegSubrapportToe(obj.SubreportName, pad)
        ReportObjects.Voeg(obj)
        Return obj
    End Function
End Class

''' <summary>Only subreport objects (Kind 5) are described.</summary>
Public Class ReportObject
    Public Property Name As String
    Public ReadOnly Property Kind As Integer = 5
    Public Property SubreportName As String
    Public Property BorderColor As Integer
End Class

Public Class ExportOptions
    Public Property DiskFileName As String = ""
    Public Property DestinationType As Integer
    Public Property FormatType As Integer
    Public Property PDFExportAllPages As Boolean
End Class

Public Class PrintingStatus
    Public Property NumberOfPages As Integer
End Class

''' <summary>A minimal PDF 1.4: Helvetica text lines, 50 to a page.</summary>
Friend Module Pdf
    Function Schrijf(pad As String, tekst As List(Of String)) As Integer
        Dim regels = tekst.SelectMany(Function(t) (t & "").Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)) _
                          .SelectMany(Function(t) Enumerable.Range(0, Math.Max(1, (t.Length + 94) \ 95)).Select(Function(i) t.Substring(i * 95, Math.Min(95, t.Length - i * 95)))).ToList()
        Dim paginas = Math.Max(1, (regels.Count + 49) \ 50)
        Dim objecten As New List(Of String) From {
            "<< /Type /Catalog /Pages 2 0 R >>",
            $"<< /Type /Pages /Kids [{String.Join(" ", Enumerable.Range(0, paginas).Select(Function(i) $"{4 + 2 * i} 0 R"))}] /Count {paginas} >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"}
        For p = 0 To paginas - 1
            Dim stroom As New StringBuilder("BT /F1 10 Tf 12 TL 40 800 Td" & vbLf)
            For Each r In regels.Skip(p * 50).Take(50)
                stroom.Append("(" & r.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") Tj T*" & vbLf)
            Next
            stroom.Append("ET")
            objecten.Add($"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents {5 + 2 * p} 0 R >>")
            objecten.Add($"<< /Length {stroom.Length} >>" & vbLf & "stream" & vbLf & stroom.ToString() & vbLf & "endstream")
        Next
        Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim posities As New List(Of Integer)
        For i = 0 To objecten.Count - 1
            posities.Add(pdf.Length)
            pdf.Append($"{i + 1} 0 obj" & vbLf & objecten(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref = pdf.Length
        pdf.Append("xref" & vbLf & $"0 {objecten.Count + 1}" & vbLf & "0000000000 65535 f " & vbLf)
        For Each positie In posities
            pdf.Append(positie.ToString("D10") & " 00000 n " & vbLf)
        Next
        pdf.Append($"trailer << /Size {objecten.Count + 1} /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        File.WriteAllBytes(pad, Encoding.GetEncoding("iso-8859-1").GetBytes(pdf.ToString()))
        Return paginas
    End Function
End Module
