' Builds Avalonia DataGrid columns from a header, a binding path and width settings: plain text,
' right-aligned amounts, badges, editable text, long wrapping text and checkboxes. Each factory
' returns a fully configured column. Template columns disable recycling, so each cell gets a fresh
' control. Rechts and Badge also put a Meting in the column's Tag, whose Tekst function turns a
' row object into the same text the cell shows. Lang puts a string in the Tag instead. The format
' constants, the tabular-figures feature and the right-aligned header template are shared by all
' columns.
Imports System.Globalization
Imports System.Reflection
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports Avalonia.Data
Imports Avalonia.Layout
Imports Avalonia.Media

''' <summary>
''' Factories voor Avalonia DataGrid-kolommen.
''' Formatstandaard — gebruik deze constanten overal zodat de presentatie
''' uniform blijft: datums als dd/MM/yyyy, geldbedragen met €.
''' </summary>
Public Module Kolom
    ''' <summary>
    ''' Three sections, positive;negative;zero, with whole-euro rounding. In the .NET rules for
    ''' custom formats, a nonzero value that rounds to zero uses the third section, so -0.4 gives "€
    ''' 0" rather than a signed zero. 1234.6 gives "€ 1,235", with the grouping separator taken from
    ''' the culture.
    ''' </summary>
    Public Const EuroFormaat As String = "{0:€ #,##0;−€ #,##0;€ 0}"
    ''' <summary>
    ''' Same three-section layout with two decimals; for example 12.5 gives "€ 12.50", using the
    ''' culture's separators.
    ''' </summary>
    Public Const PrijsFormaat As String = "{0:€ #,##0.00;−€ #,##0.00;€ 0}"
    ''' <summary>
    ''' Written as a composite format so it fits both Binding.StringFormat and String.Format.
    ''' </summary>
    Public Const DatumFormaat As String = "{0:dd/MM/yyyy}"

    ' Tabulaire cijfers laten getallen onder elkaar uitlijnen in rechtse kolommen.
    Private mTabulair As New FontFeatureCollection From {FontFeature.Parse("tnum")}

    ''' <summary>
    ''' One shared collection is handed to every amount cell rather than a new one per cell.
    ''' </summary>
    Public ReadOnly Property Tabulair As FontFeatureCollection
        Get
            Return mTabulair
        End Get
    End Property

    ''' Tekstkolom: leest pad en toont de (optioneel geformatteerde) tekst.
    ''' breedte > 0 geeft een vaste breedte; anders rekt de kolom uit.
    Public Function Tekst(header As String, pad As String, breedte As Double,
                         Optional minBreedte As Double = 0,
                         Optional formaat As String = Nothing) As DataGridTextColumn
        ' A null source value shows "—". formaat is only applied when a value is supplied.
        Dim k = If(formaat Is Nothing,
                   New Binding(pad) With {.TargetNullValue = "—"},
                   New Binding(pad) With {.TargetNullValue = "—", .StringFormat = formaat})
        Dim c = New DataGridTextColumn With {.Header = header, .Binding = k}
        ' A positive breedte is a fixed pixel width. Zero or a negative value gives a star width
        ' of weight 1 that shares the leftover space. minBreedte only acts as a floor in that star
        ' case.
        If breedte > 0 Then
            c.Width = New DataGridLength(breedte)
        Else
            c.Width = New DataGridLength(1, DataGridLengthUnitType.Star)
            c.MinWidth = minBreedte
        End If
        Return c
    End Function

    ' Rechtskolom-kop: tekstkop rechts uitgelijnd.
    Private ReadOnly RechtseKop As FuncDataTemplate(Of Object) = New FuncDataTemplate(Of Object)(
        Function(h As Object, ns As INameScope) As Control
            ' Convert.ToString turns a null header into an empty string. The "RechtseKop" class
            ' lets styles target these headers.
            Dim tb = New TextBlock With {
                .Text = Convert.ToString(h),
                .HorizontalAlignment = HorizontalAlignment.Right,
                .TextAlignment = TextAlignment.Right
            }
            tb.Classes.Add("RechtseKop")
            Return tb
        End Function, supportsRecycling:=False)

    ''' Bedragkolom: rechts uitgelijnde, vetgedrukte tekst met tabulaire cijfers.
    ''' Met rood worden Double-waarden boven 0,5 in het rood getoond.
    Public Function Rechts(header As String, pad As String, formaat As String,
                           breedte As Double, Optional rood As Boolean = False) As DataGridTemplateColumn
        ' Captured by the Tekst closure, so the property lookup is cached across calls for the
        ' life of the column.
        Dim p As PropertyInfo = Nothing

        Dim meting = New Meting With {.Tekst = Function(w)
                                                   ' The lookup is repeated on the first call, and
                                                   ' whenever the row is not an instance of the type
                                                   ' that declared the cached property. Rows of
                                                   ' different types can therefore share one column. If
                                                   ' pad names no property, p stays Nothing and the
                                                   ' text becomes "—".
                                                   If p Is Nothing OrElse Not p.DeclaringType.IsInstanceOfType(w) Then
                                                       p = w.GetType().GetProperty(pad)
                                                   End If

                                                   ' --- Bepaal de te tonen tekstwaarde ----
                                                   Dim templateTekst As String
                                                   Dim r = p?.GetValue(w)
                                                   If r Is Nothing Then
                                                       templateTekst = "—"
                                                   Else
                                                       ' An empty or missing formaat falls back to plain
                                                       ' conversion. Example: with PrijsFormaat and a value
                                                       ' of 3.5, the text is "€ 3.50" in the current
                                                       ' culture.
                                                       templateTekst = If(String.IsNullOrEmpty(formaat),
                                                                          Convert.ToString(r, CultureInfo.CurrentCulture),
                                                                          String.Format(CultureInfo.CurrentCulture, formaat, r))
                                                   End If

                                                   Return templateTekst
                                               End Function
                                 }

        ' SortMemberPath lets the grid sort this template column on the bound property.
        Dim t As New DataGridTemplateColumn With {
            .Header = header,
            .Width = New DataGridLength(breedte),
            .SortMemberPath = pad,
            .HeaderTemplate = RechtseKop,
            .Tag = meting
        }

        t.CellTemplate = New FuncDataTemplate(Of Object)(
            Function(w As Object, ns As INameScope) As Control
                Dim tb = New TextBlock With {
                    .HorizontalAlignment = HorizontalAlignment.Right,
                    .VerticalAlignment = VerticalAlignment.Center,
                    .Margin = New Thickness(0, 0, 10, 0),
                    .FontWeight = FontWeight.SemiBold,
                    .FontFeatures = Tabulair
                }
                ' Same path, format and null text as the Meting, so the cell text and the Tag text
                ' agree.
                Dim binding As New Binding(pad) With {
                    .StringFormat = formaat,
                    .TargetNullValue = "—"
                }
                tb.Bind(TextBlock.TextProperty, binding)
                ' The colour is chosen once, when the cell is created, by reading the value
                ' through reflection. Later value changes update the text through the binding but
                ' not the colour. Only a Double qualifies: 0.6 turns red, 0.5 does not, and an
                ' Integer 1 does not.
                If rood AndAlso w IsNot Nothing Then
                    Dim waarde = w.GetType().GetProperty(pad)?.GetValue(w)
                    If TypeOf waarde Is Double AndAlso CDbl(waarde) > 0.5 Then
                        tb.Foreground = Thema.Borstel("#C53030")
                    End If
                End If

                Return tb
            End Function, supportsRecycling:=False)
        Return t
    End Function

    ''' Badgekolom voor statussen en andere categorieën: toont de tekst van label
    ''' als badge; een lege tekst geeft een lege cel.
    Public Function Badge(Of T As Class)(header As String, label As Func(Of T, String),
                                        breedte As Double) As DataGridTemplateColumn
        ' Rows that are not a T yield Nothing, so callers reading the Tag get no text for foreign
        ' rows.
        Dim badgeMeting As New Meting With {
            .IsBadge = True,
            .Tekst = Function(w)
                         If Not TypeOf w Is T Then Return Nothing
                         Return label(DirectCast(w, T))
                     End Function
        }
        Dim kolom As New DataGridTemplateColumn With {
            .Header = header,
            .Width = New DataGridLength(breedte),
            .Tag = badgeMeting
        }
        kolom.CellTemplate = New FuncDataTemplate(Of T)(
            Function(r As T, ns As INameScope) As Control
                ' A null row, or a label that is null or empty, gives an empty TextBlock, which
                ' leaves the cell blank instead of showing an empty badge.
                Dim labeltext = If(r Is Nothing, Nothing, label(r))
                If String.IsNullOrEmpty(labeltext) Then Return New TextBlock()
                Dim kaartBadge = Kaart.Badge(labeltext)
                ' Offsets the badge from the cell's left edge.
                kaartBadge.Margin = New Thickness(8, 0, 0, 0)
                Return kaartBadge
            End Function, supportsRecycling:=False)
        Return kolom
    End Function

    ''' Bewerkbare tekstkolom met een TwoWay-binding, die de waarde terugschrijft
    ''' wanneer de celbewerking eindigt (niet bij elke toets).
    ''' Met rechts worden de cellen en de kop rechts uitgelijnd.
    Public Function Bewerkbaar(header As String, pad As String, breedte As Double,
                                Optional rechts As Boolean = False,
                                Optional minBreedte As Double = 0) As DataGridTextColumn
        Dim columnelem = New DataGridTextColumn With {.Header = header}
        ' With LostFocus, the edited text is written to the source when the editor loses focus,
        ' not on each keystroke.
        columnelem.Binding = New Binding(pad) With {
            .Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.LostFocus
        }
        columnelem.IsReadOnly = False
        If breedte > 0 Then
            columnelem.Width = New DataGridLength(breedte)
        Else
            columnelem.Width = New DataGridLength(1, DataGridLengthUnitType.Star)
            columnelem.MinWidth = minBreedte
        End If
        ' The "Rechts" class aligns the cells through styles, and the shared template aligns the
        ' header to match.
        If rechts Then
            columnelem.CellStyleClasses.Add("Rechts")
            columnelem.HeaderTemplate = RechtseKop
        End If
        Return columnelem
    End Function

    ''' Brede, uitrekkende tekstkolom. omloop=True laat de tekst teruglopen.
    Public Function Lang(header As String, pad As String, minBreedte As Double,
                         Optional formaat As String = Nothing,
                         Optional gewicht As Double = 1, Optional omloop As Boolean = True) As DataGridTemplateColumn

        ' The Tag records the wrap choice as "rek" or "vast". gewicht is the star weight: a column
        ' with weight 2 next to a weight-1 star column gets twice as much of the extra width.
        ' minBreedte sets the lower bound.
        Dim tc As New DataGridTemplateColumn With {
            .Header = header,
            .Width = New DataGridLength(gewicht, DataGridLengthUnitType.Star),
            .MinWidth = minBreedte,
            .SortMemberPath = pad,
            .Tag = If(omloop, "rek", "vast")
        }
        tc.CellTemplate = New FuncDataTemplate(Of Object)(
            Function(r As Object, ns As INameScope) As Control
                ' Without wrapping, long text stays on one line. The margins apply in both cases.
                Dim tb = New TextBlock With {
                    .TextWrapping = If(omloop, TextWrapping.Wrap, TextWrapping.NoWrap),
                    .VerticalAlignment = VerticalAlignment.Center,
                    .Margin = New Thickness(12, 6, 12, 6)
                }
                tb.Bind(TextBlock.TextProperty,
                        New Binding(pad) With {.TargetNullValue = "—", .StringFormat = formaat})
                Return tb
            End Function, supportsRecycling:=False)
        Return tc
    End Function

    ''' Aan/uit-kolom met een gecentreerd selectievakje (TwoWay-binding);
    ''' bij elke klik wordt gewijzigd aangeroepen.
    Public Function Vink(header As String, pad As String,
                        gewijzigd As Action,
                        Optional breedte As Double = 56) As DataGridTemplateColumn
        Dim tc As New DataGridTemplateColumn With {
            .Header = header,
            .Width = New DataGridLength(breedte),
            .SortMemberPath = pad
        }
        ' Rows are typed as Object, so any row with a property at pad can be bound.
        tc.CellTemplate = New FuncDataTemplate(Of Object)(
            Function(r As Object, ns As INameScope) As Control
                Dim cb = New CheckBox With {
                    .HorizontalAlignment = HorizontalAlignment.Center,
                    .VerticalAlignment = VerticalAlignment.Center
                }
                ' The TwoWay binding writes the checked state back to the row's property.
                cb.Bind(ToggleButton.IsCheckedProperty,
                        New Binding(pad) With {.Mode = BindingMode.TwoWay})
                ' gewijzigd may be Nothing, and the null-conditional call then does nothing. It
                ' takes no arguments, so the callback does not know which row changed.
                AddHandler cb.Click, Sub(s, e) gewijzigd?.Invoke()
                Return cb
            End Function, supportsRecycling:=False)
        Return tc
    End Function

    ''' <summary>
    ''' Pairs a row-to-text function with a flag that marks badge columns; Rechts and Badge store
    ''' one in the column's Tag.
    ''' </summary>
    Public Class Meting
        Public Property Tekst As Func(Of Object, String)
        Public Property IsBadge As Boolean
    End Class
End Module
