' Shows the documents that the open sales document comes from, and keeps the user's line view
' saved. ToonHerkomstAsync asks the document trail service for the origin of a number and fills
' the Herkomst panel with one button per origin document. It also leaves _herkomst and
' _herkomstVan set for other code. WeergaveMenu switches between the standard view and Mijn
' weergave, or changes its settings. Every such change goes through BewaarWeergaveStraks, which
' delays the write to the company settings until the changes pause.
Imports Avalonia
Imports Avalonia.Collections
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Documenten
Imports PrivoNix.ViewModel
Imports PrivoNix.ViewModel.Documenten
Partial Public Class VerkoopdocumentView
   Inherits UserControl
   Implements IHerkenbaar

#Region "Velden"

   ' De lijnweergave; _mijnWeergave onthoudt of nu "Mijn weergave" of de
   ' standaardweergave zichtbaar is.

   ' Timer voor het bewaren van de Mijn weergave, zodat dat niet bij elke
   ' kleine aanpassing gebeurt.

#End Region

#Region "Herkomst"

   ''' <summary>
   ''' Toont boven de lijnen "Komt van" gevolgd door een kaartje per document waar dit document van komt.
   ''' Een klik op een kaartje opent dat document. Zonder herkomst blijft het paneel verborgen.
   ''' </summary>
   Private Async Function ToonHerkomstAsync(nummer As String) As Task
      Dim paneel = FindControl(Of WrapPanel)("Herkomst")
      ' The panel is emptied and hidden first, so every early exit below leaves no cards from a
      ' previous document on screen.
      paneel.Children.Clear()
      paneel.IsVisible = False
      ' A trail kind of 0 means there is no trail to ask for. That happens when _bron or _bon is
      ' missing, or when Spoorsoort itself returns 0.
      Dim spoor As Integer = If(_bron Is Nothing OrElse _bon Is Nothing, 0, _bron.Spoorsoort(_bon))
      If spoor = 0 OrElse nummer = "" Then Exit Function
      Dim herkomst As List(Of Erp.Documenten.Herkomst)
      Try
         herkomst = Await _diensten.Documentspoor.HerkomstAsync(spoor, nummer)
      Catch
         ' A failed lookup is not reported; the panel simply stays hidden.
         Exit Function
      End Try
      _herkomst = herkomst
      _herkomstVan = nummer
      ' The number is checked again after the await because another document may have been loaded
      ' in the meantime, and then no cards are built for the stale result.
      If herkomst.Count = 0 OrElse _bon Is Nothing OrElse _bon.Nummer <> nummer Then Exit Function
      MarkeerHerkomstPerLijn(herkomst)
      Dim titel = Kaart.CreateTextBlock("Komt van", "Muted")
      titel.VerticalAlignment = VerticalAlignment.Center
      titel.Margin = New Thickness(0, 0, 8, 4)
      paneel.Children.Add(titel)
      For Each stk In herkomst
         ' A card without an open action is shown disabled, and its tooltip shows its own label
         ' instead of "Openen".
         Dim open = OpenVoorHerkomst(stk)
         Dim label = VertaalFuncties.Vt(Erp.Documenten.Doorboekspoor.Naam(stk.Soort), "soort") & " " & stk.Nummer
         Dim kaartje As New Button With {
            .Content = label,
            .Margin = New Thickness(0, 0, 6, 4),
            .IsEnabled = open IsNot Nothing
         }
         kaartje.Classes.Add("FilterLabel")
         ToolTip.SetTip(kaartje, If(open Is Nothing, label, "Openen"))
         AddHandler kaartje.Click, Sub()
                                      ' The open action is looked up again at click time rather
                                      ' than reusing open. If none is found, the click does
                                      ' nothing.
                                      Dim maker = OpenVoorHerkomst(stk)
                                      If maker Is Nothing Then Exit Sub
                                      _diensten.GaMetTerug(maker, Me)
                                   End Sub
         paneel.Children.Add(kaartje)
      Next
      paneel.IsVisible = True
   End Function

#End Region

#Region "Weergave onthouden"

   ''' <summary>
   ''' Bewaart de weergave met een korte vertraging, zodat niet bij elke kleine wijziging geschreven wordt.
   ''' </summary>
   Private Sub BewaarWeergaveStraks()
      If _diensten Is Nothing Then Exit Sub
      ' The timer is created once and then reused, so its Tick handler is attached only once.
      If _weergaveTimer Is Nothing Then
         _weergaveTimer = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(800)}
         AddHandler _weergaveTimer.Tick, Async Sub(s, e)
                                            ' Stopping first makes each countdown save only once.
                                            _weergaveTimer.Stop()
                                            Try
                                               Await _diensten.Bedrijfsinstellingen.BewaarErpWaardeAsync(WeergaveSleutel(), Schrijf(_weergave))
                                            Catch ex As Exception
                                               Melding(VertaalFuncties.Vt("Mijn weergave bewaren lukte niet: ") & ex.Message)
                                            End Try
                                         End Sub
      End If
      ' Restarting resets the 800 ms countdown. For example, changes at 0 ms and 500 ms give a
      ' single save at about 1300 ms.
      _weergaveTimer.Stop()
      _weergaveTimer.Start()
   End Sub

   ''' <summary>
   ''' Toont het menu om te wisselen tussen de standaardweergave en Mijn weergave, kolommen te kiezen,
   ''' Mijn weergave altijd te openen of Mijn weergave terug te zetten.
   ''' </summary>
   Private Sub WeergaveMenu(waar As Control)
      ' A selected item gets a check mark and two spaces, and other items get five spaces, so the
      ' texts line up.
      Dim selectie = Function(aan As Boolean, tekst As String) (If(aan, ChrW(&H2713) & "  ", "     ") & VertaalFuncties.Vt(tekst))

      ' The menu is rebuilt on every call, so its check marks reflect the current view and
      ' settings.
      Dim menu As New MenuFlyout
      Dim standaard As New MenuItem With {
         .Header = selectie(Not _mijnWeergave, "Standaardweergave")
      }
      Dim eigen As New MenuItem With {
         .Header = selectie(_mijnWeergave, "Mijn weergave")
      }
      Dim kolommenKiezen As New MenuItem With {
         .Header = "     " & VertaalFuncties.Vt("Kolommen kiezen…")
      }
      Dim altijdEigen As New MenuItem With {
         .Header = selectie(_weergave.AltijdMijn, "Altijd openen in Mijn weergave (dit soort document)")
      }
      Dim terugzetten As New MenuItem With {
         .Header = "     " & VertaalFuncties.Vt("Mijn weergave terugzetten (zoals de standaard)")
      }
      ToolTip.SetTip(altijdEigen, VertaalFuncties.Vt("Bij elk document van deze soort meteen Mijn weergave tonen (enkel voor jou)."))

      AddHandler standaard.Click, Sub()
                                     ZetMijnWeergave(False)
                                  End Sub
      AddHandler eigen.Click, Sub()
                                 ZetMijnWeergave(True)
                              End Sub
      AddHandler kolommenKiezen.Click, Async Sub(s, e) Await KolommenKiezenAsync()
      AddHandler altijdEigen.Click, Sub()
                                       ' Turning this on also switches to Mijn weergave; turning
                                       ' it off leaves the current view as it is.
                                       _weergave.AltijdMijn = Not _weergave.AltijdMijn
                                       If _weergave.AltijdMijn Then ZetMijnWeergave(True)
                                       BewaarWeergaveStraks()
                                    End Sub
      AddHandler terugzetten.Click, Sub()
                                       ' After the column list is emptied, BouwKolommen rebuilds
                                       ' the columns. Mijn weergave is made active directly here
                                       ' rather than through ZetMijnWeergave.
                                       _weergave.Kolommen.Clear()
                                       _mijnWeergave = True
                                       BouwKolommen()
                                       BewaarWeergaveStraks()
                                    End Sub

      menu.Items.Add(standaard)
      menu.Items.Add(eigen)
      menu.Items.Add(New Separator())
      menu.Items.Add(kolommenKiezen)
      menu.Items.Add(altijdEigen)
      menu.Items.Add(terugzetten)
      menu.ShowAt(waar)
   End Sub

#End Region

End Class
