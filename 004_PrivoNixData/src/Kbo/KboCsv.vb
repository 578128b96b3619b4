' Reads comma-separated records one line at a time from a TextReader, handling double-quoted
' fields, doubled quotes inside them, and quoted fields that run over several lines. Each
' successful Lees call clears and refills the shared Velden list, so callers must copy values
' before reading again. The shared helpers turn field text into nullable numbers or dates and
' return Nothing instead of throwing on bad input.
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace Kbo
Friend NotInheritable Class KboCsv

    Private ReadOnly _lezer As TextReader
    Private ReadOnly _velden As New List(Of String)(16)
    Private ReadOnly _sb As New StringBuilder(256)

    Public Sub New(lezer As TextReader)
        _lezer = lezer
    End Sub

    Public ReadOnly Property Velden As List(Of String)
        Get
            Return _velden
        End Get
    End Property

    ''' <summary>
    ''' Returns False only at end of input; an empty line still gives one empty field.
    ''' </summary>
    Public Function Lees() As Boolean
        Dim lijn = _lezer.ReadLine()
        If lijn Is Nothing Then Return False
        _velden.Clear()
        _sb.Clear()
        Dim gequote = False
        Dim i = 0
        Do
            Do While i < lijn.Length
                Dim c = lijn(i)
                If gequote Then
                    If c = """"c Then
                        ' A doubled quote inside a quoted field yields one quote, so "a""b"
                        ' becomes a"b.
                        If i + 1 < lijn.Length AndAlso lijn(i + 1) = """"c Then
                            _sb.Append(""""c)
                            i += 1
                        Else
                            gequote = False
                        End If
                    Else
                        _sb.Append(c)
                    End If
                Else
                    If c = ","c Then
                        _velden.Add(_sb.ToString())
                        _sb.Clear()
                    ElseIf c = """"c Then
                        ' A quote outside a quoted field only switches state, so the quote
                        ' character itself is never stored.
                        gequote = True
                    Else
                        _sb.Append(c)
                    End If
                End If
                i += 1
            Loop
            ' If a line ends inside quotes, the next line is joined with a space; at end of input
            ' the partial field is kept.
            If Not gequote Then Exit Do
            Dim vervolg = _lezer.ReadLine()
            If vervolg Is Nothing Then Exit Do
            _sb.Append(" "c)
            lijn = vervolg
            i = 0
        Loop
        ' A trailing comma leaves a final empty field, so a,b, gives three fields.
        _velden.Add(_sb.ToString())
        Return True
    End Function

    ''' <summary>
    ''' Only digits count and dots or spaces are skipped, so 0123.456.789 gives 123456789; any other
    ''' character, or no digits at all, gives Nothing.
    ''' </summary>
    Public Shared Function Nummer(s As String) As Long?
        If String.IsNullOrEmpty(s) Then Return Nothing
        Dim waarde As Long = 0
        Dim cijfers = 0
        For Each c In s
            If c >= "0"c AndAlso c <= "9"c Then
                waarde = waarde * 10 + (AscW(c) - AscW("0"c))
                cijfers += 1
            ElseIf c <> "."c AndAlso c <> " "c Then
                Return Nothing
            End If
        Next
        If cijfers = 0 Then Return Nothing
        Return waarde
    End Function

    Public Shared Function Datum(s As String) As Date?
        ' Expects dd-mm-yyyy exactly, so 29-02-2023 fails the DaysInMonth check.
        If String.IsNullOrEmpty(s) OrElse s.Length <> 10 OrElse s(2) <> "-"c OrElse s(5) <> "-"c Then Return Nothing
        Dim d As Integer
        Dim m As Integer
        Dim j As Integer
        If Not Integer.TryParse(s.AsSpan(0, 2), NumberStyles.None, CultureInfo.InvariantCulture, d) _
                OrElse Not Integer.TryParse(s.AsSpan(3, 2), NumberStyles.None, CultureInfo.InvariantCulture, m) _
                OrElse Not Integer.TryParse(s.AsSpan(6, 4), NumberStyles.None, CultureInfo.InvariantCulture, j) Then Return Nothing
        If j < 1753 OrElse m < 1 OrElse m > 12 OrElse d < 1 OrElse d > Date.DaysInMonth(j, m) Then Return Nothing
        Return New Date(j, m, d)
    End Function

    Public Shared Function Getal(s As String) As Integer?
        Dim w As Integer
        If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, w) Then Return w
        Return Nothing
    End Function

End Class
End Namespace
