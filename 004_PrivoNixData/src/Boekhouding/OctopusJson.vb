' Builds JSON text step by step in a StringBuilder through chained calls, each of which returns
' the same writer. A stack holds one flag per open object or array, true until that container gets
' its first entry. Every call that writes a value goes through Waarde, which decides whether a
' comma is needed. Name sets a marker so the value after it is written without a comma. Begin and
' BeginLijst must be closed by Einde and EindeLijst in reverse order, and ToString returns the
' text written so far.
Imports System.Globalization
Imports System.Text

Namespace Boekhouding

    ''' <summary>
    ''' Een kleine JSON-writer. Het gebruik gaat via aaneengeschakelde aanroepen:
    ''' json.Begin().Name("x").Tekst("y").Einde().
    ''' </summary>
    Friend Class OctopusJson

        ''' <summary>
        ''' Collects the output; text is only ever appended.
        ''' </summary>
        Private ReadOnly _sb As New StringBuilder
        ''' <summary>
        ''' The top of the stack belongs to the innermost open container; True means it has no entry
        ''' yet.
        ''' </summary>
        Private ReadOnly _eerste As New Stack(Of Boolean)
        ''' <summary>
        ''' True between a name and its value.
        ''' </summary>
        Private _naNaam As Boolean

        ''' <summary>
        ''' Inside an object, Name("a") finds True, writes no comma and pushes False; a later
        ''' Name("b") finds False and writes a comma first. At top level the stack is empty, so
        ''' nothing is written.
        ''' </summary>
        Private Sub Waarde()
            ' The name already wrote the separator and updated the flag, so the value only clears
            ' the marker.
            If _naNaam Then
                _naNaam = False
            ElseIf _eerste.Count > 0 Then

                If Not _eerste.Peek Then
                    _sb.Append(",")
                End If

                ' Pop then push replaces the top flag, because Stack cannot update it in place.
                _eerste.Pop()
                _eerste.Push(False)
            End If
        End Sub

        Public Function Begin() As OctopusJson
            Waarde()
            _sb.Append("{")
            ' This is pushed after Waarde, so the comma check applies to the enclosing container
            ' rather than the new one.
            _eerste.Push(True)
            Return Me
        End Function

        Public Function Einde() As OctopusJson
            ' Drops this container's flag; a closing call with no matching opening call finds an
            ' empty stack and throws InvalidOperationException.
            _eerste.Pop()
            _sb.Append("}")
            Return Me
        End Function

        Public Function BeginLijst() As OctopusJson
            Waarde()
            _sb.Append("[")
            _eerste.Push(True)
            Return Me
        End Function

        Public Function EindeLijst() As OctopusJson
            _eerste.Pop()
            _sb.Append("]")
            Return Me
        End Function

        Public Function Name(n As String) As OctopusJson
            Waarde()
            Schrijf(n)
            _sb.Append(":")
            ' Makes the next value call skip the comma logic.
            _naNaam = True
            Return Me
        End Function

        Public Function Tekst(s As String) As OctopusJson
            Waarde()
            ' Nothing is written as JSON null rather than as a string.
            If s Is Nothing Then
                _sb.Append("null")
            Else
                Schrijf(s)
            End If
            Return Me
        End Function

        Public Function Getal(n As Integer) As OctopusJson
            Waarde()
            _sb.Append(n.ToString(CultureInfo.InvariantCulture))
            Return Me
        End Function

        ''' <summary>Een decimaal getal, altijd van een decimaalpunt voorzien.</summary>
        Public Function Dec(d As Decimal) As OctopusJson
            Waarde()
            ' Decimal keeps its scale, so 5.00 gives "5.00", while 5 gives "5", which becomes
            ' "5.0" below.
            Dim s = d.ToString(CultureInfo.InvariantCulture)
            If s.IndexOf("."c) < 0 Then
                s &= ".0"
            End If
            _sb.Append(s)
            Return Me
        End Function

        Public Function Bool(b As Boolean) As OctopusJson
            Waarde()
            _sb.Append(If(b, "true", "false"))
            Return Me
        End Function

        Public Function Null() As OctopusJson
            Waarde()
            _sb.Append("null")
            Return Me
        End Function

        Public Function Datum(d As DateTime) As OctopusJson
            Waarde()
            ' The F specifiers drop trailing zero digits of the fraction, and the dot too when all
            ' are zero; exactly 12:30:00 gives "T12:30:00".
            _sb.Append(ControlChars.Quote).Append(d.ToString("yyyy-MM-dd'T'HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture))
            ' Utc gets Z and Local gets the local offset such as +01:00. Unspecified gets no
            ' suffix.
            Select Case d.Kind
                Case DateTimeKind.Utc
                    _sb.Append("Z")
                Case DateTimeKind.Local
                    _sb.Append(d.ToString("zzz", CultureInfo.InvariantCulture))
            End Select
            _sb.Append(ControlChars.Quote)
            Return Me
        End Function

        Private Sub Schrijf(s As String)
            _sb.Append(ControlChars.Quote)
            For Each c As Char In s
                Select Case c
                    Case ControlChars.Quote
                        _sb.Append("\""")
                    Case "\"c
                        _sb.Append("\\")
                    Case ControlChars.Back
                        _sb.Append("\b")
                    Case ControlChars.Tab
                        _sb.Append("\t")
                    Case ControlChars.Lf
                        _sb.Append("\n")
                    Case ControlChars.FormFeed
                        _sb.Append("\f")
                    Case ControlChars.Cr
                        _sb.Append("\r")
                    Case ChrW(&H85), ChrW(&H2028), ChrW(&H2029)
                        _sb.Append("\u").Append(AscW(c).ToString("x4", CultureInfo.InvariantCulture))
                    Case Else
                        If c < " "c Then
                            _sb.Append("\u").Append(AscW(c).ToString("x4", CultureInfo.InvariantCulture))
                        Else
                            _sb.Append(c)
                        End If
                End Select
            Next
            _sb.Append(ControlChars.Quote)
        End Sub

        Public Overrides Function ToString() As String
            Return _sb.ToString
        End Function

    End Class

End Namespace
