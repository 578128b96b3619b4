' Shows a dialog that asks for SQL Server administrator credentials so that
' Testomgeving.GeefRechtenAsync can grant the rights in r.NodigeSql, and reports whether the
' caller may retry. The administrator login and password are kept in module-level fields shared by
' all calls. A grant that succeeds stores them, so the next call first tries them silently and
' skips the dialog. VergeetBeheerder clears them. The dialog is reshown in a loop until a grant
' succeeds or the user cancels.
Imports Avalonia.Controls
Imports Avalonia.Media
Imports PrivoNix.Data.Beheer

Public Module Testomgevingdialoog

    ' Onthoudt beheerderscredentials tijdens de sessie.
    Private _beheerder As String = ""
    Private _beheerderWachtwoord As String = ""

    ''' <summary>
    ''' After this, the next ToonRechtenAsync call shows the dialog again instead of retrying
    ''' silently.
    ''' </summary>
    Public Sub VergeetBeheerder()
        _beheerder = ""
        _beheerderWachtwoord = ""
    End Sub
    
    ''' <summary>
    ''' Stacks a "FieldLabel" caption above the given control, 4 pixels apart.
    ''' </summary>
    Private Function Veld(label As String, c As Control) As StackPanel
        Dim s As New StackPanel With {.Spacing = 4}
        s.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        s.Children.Add(c)
        Return s
    End Function

    ''' <returns>True als de gebruiker toestemming gaf, de rechten met succes zijn
    ''' verleend en de aanroeper opnieuw mag proberen; anders False.</returns>
    Public Async Function ToonRechtenAsync(vanaf As Control, r As TestomgevingRechten, connectionString As String) As Task(Of Boolean)
        ' Onthouden beheerder: direct proberen, zonder vraag.
        If _beheerder <> "" Then
            ' An empty result means the grant succeeded, as the loop below also assumes. On any
            ' error the remembered values stay in place, and the code falls through to the dialog
            ' without showing that error.
            If Await Testomgeving.GeefRechtenAsync(connectionString, _beheerder, _beheerderWachtwoord, r.NodigeSql) = "" Then Return True
        End If

        Dim uitleg = Kaart.CreateTextBlock(VtF($"De SQL-gebruiker {r.Login} mag op deze server nog geen testomgeving maken. Meld hier eenmalig aan als beheerder van SQL Server (meestal sa; het wachtwoord kent support): de ERP geeft {r.Login} dan de nodige rechten, en daarna lukt een testomgeving ook zonder beheerder."), "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap

        Dim ontbreekt As New List(Of String)
        If Not r.KanAanmaken Then ontbreekt.Add(Vt("databases aanmaken (serverrol dbcreator)"))
        ' The backup item is added once if either backup flag is false. If no flag is false, the
        ' line lists nothing.
        If Not r.KanBackupData OrElse Not r.KanBackupSysteem Then ontbreekt.Add(Vt("een backup nemen van de databases (db_backupoperator)"))

        Dim ontbrekenRegel = Kaart.CreateTextBlock(Vt("Ontbreekt: ") & String.Join(", ", ontbreekt) & ".", "Muted")
        ontbrekenRegel.TextWrapping = TextWrapping.Wrap

        ' The user field is prefilled with the remembered administrator, or "sa" if none is
        ' remembered. The password field always starts empty.
        Dim beheerderGebruiker As New TextBox With {.Text = If(_beheerder = "", "sa", _beheerder)}
        Dim beheerderWw As New TextBox With {.PasswordChar = "●"c}
        ' Three columns: 180 for the user field (column 0 by default), a 12-pixel gap, then the
        ' password field filling the rest.
        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("180,12,*")}
        rij.Children.Add(Veld(Vt("Beheerder", "sql"), beheerderGebruiker))
        Dim wwKolom = Veld(Vt("Wachtwoord"), beheerderWw)
        Grid.SetColumn(wwKolom, 2)
        rij.Children.Add(wwKolom)

        Dim fout = Kaart.CreateTextBlock("", "Muted")
        fout.TextWrapping = TextWrapping.Wrap : fout.IsVisible = False

        Dim sqlVak = New TextBox With {.Text = r.NodigeSql, .IsReadOnly = True,
                                          .AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap}
        sqlVak.FontFamily = New FontFamily("Consolas, Courier New, monospace") : sqlVak.MinHeight = 70
        Dim kopieerKnop As New Button With {.Content = "Kopiëren", .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Left}
        kopieerKnop.Classes.Add("Secondary")
        ' If no top level or clipboard is found, nothing is copied, but the caption still changes
        ' to the confirmation.
        AddHandler kopieerKnop.Click, Async Sub(s As Object, e As Avalonia.Interactivity.RoutedEventArgs)
                                  Dim klipbord = TopLevel.GetTopLevel(vanaf)?.Clipboard
                                  If klipbord IsNot Nothing Then Await klipbord.SetTextAsync(r.NodigeSql)
                                  kopieerKnop.Content = Vt("✓ Gekopieerd")
                              End Sub
        Dim zelf As New StackPanel With {.Spacing = 8, .IsVisible = False}
        zelf.Children.Add(Kaart.CreateTextBlock(Vt("Voer dit uit als sa (of een andere beheerder) en probeer daarna opnieuw:"), "Muted"))
        zelf.Children.Add(sqlVak)
        zelf.Children.Add(kopieerKnop)
        Dim zelfKnop As New Button With {.Content = "Liever zelf in SQL Server Management Studio…"}
        ' Each click toggles the panel with the SQL for running the grant by hand.
        zelfKnop.Classes.Add("Ghost") : AddHandler zelfKnop.Click, Sub() zelf.IsVisible = Not zelf.IsVisible

        Dim voorbehoud = Kaart.CreateTextBlock(Vt("Enkel op een server voor testen of bij de klant met zijn akkoord: met dbcreator mag deze gebruiker databases aanmaken en verwijderen. Het wachtwoord van de beheerder wordt niet bewaard."), "Muted")
        voorbehoud.TextWrapping = TextWrapping.Wrap

        Dim andereBeheerderLet As New Border With {.Child = New TextBlock With {.Text = VtF($"Let op: dit is een ander wachtwoord dan bij het verbinden. Daar was het dat van de SQL-gebruiker {r.Login}; hier is het dat van de beheerder van SQL Server (sa)."), .TextWrapping = TextWrapping.Wrap}}
        andereBeheerderLet.Classes.Add("Uitleg")
        Dim inhoud As New StackPanel With {.Spacing = 10}
        inhoud.Children.Add(uitleg)
        inhoud.Children.Add(andereBeheerderLet)
        inhoud.Children.Add(ontbrekenRegel)
        inhoud.Children.Add(rij)
        inhoud.Children.Add(fout)
        inhoud.Children.Add(zelfKnop)
        inhoud.Children.Add(zelf)
        inhoud.Children.Add(voorbehoud)
        AddHandler beheerderWw.KeyDown, Sub(sender As Object, e As Avalonia.Input.KeyEventArgs)
                                            If e.Key <> Avalonia.Input.Key.Enter Then Return
                                            e.Handled = True : Dialoog.KlikKnop(vanaf, "Rechten geven")
                                        End Sub
        ' Posting to the UI dispatcher delays the focus call until the attach in progress has
        ' completed.
        AddHandler beheerderWw.AttachedToVisualTree, Sub() Avalonia.Threading.Dispatcher.UIThread.Post(Sub() beheerderWw.Focus())

        Do
            ' The same inhoud panel is passed on every pass, so typed values and the error line
            ' carry over between attempts.
            Dim gekozen = Await Dialoog.ToonAsync(vanaf, Vt("Rechten nodig op SQL Server"), inhoud, 640, "Annuleren", "Rechten geven")
            ' Index 1 is the "Rechten geven" button; any other result, such as cancel, ends with
            ' False.
            If gekozen <> 1 Then Return False
            Dim rechtenFout = Await Testomgeving.GeefRechtenAsync(connectionString, beheerderGebruiker.Text, beheerderWw.Text, r.NodigeSql)
            Select Case rechtenFout
                Case ""
                    _beheerder = If(beheerderGebruiker.Text, "").Trim()
                    _beheerderWachtwoord = If(beheerderWw.Text, "")
                    Return True
                Case Else
                    ' A failed grant shows its message, and the loop reopens the dialog.
                    fout.Text = "✗ " & rechtenFout : fout.IsVisible = True
            End Select
        Loop
    End Function
End Module
