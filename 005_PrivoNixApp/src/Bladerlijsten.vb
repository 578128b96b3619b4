Imports Avalonia.Controls
Imports Avalonia.VisualTree
''' <summary>
''' Datagrids met blader-ruimte (door-blader-pijlen) registreren. Wat de
''' datagrid is aan rijen bladeren, blijft generiek: kaarten, orders,…
''' Na een doorklik ('Open'-actie) zoekt het formulier hier de overeenkomstige
''' datagrid (op schermtype + de ingestelde sleutel) om te bladeren in dezelfde
''' volgorde, met de gefilterde/gesorteerde rijen.
''' </summary>
Public NotInheritable Class Bladerlijsten
    Public Class Lijst
        Public Property Grid As DataGrid
        Public Property Scherm As String = ""
        ''' <summary>Sleutel (vaak het referentie-/nummerveld) van een datagrid-rij.</summary>
        Public Property Sleutel As Func(Of Object, String)
        ''' <summary>Open het gegeven record.</summary>
        Public Property Open As Action(Of String)
    End Class

    ''' <summary>
    ''' The grid key is held weakly, so a registration disappears once its grid is collected and
    ''' nothing needs to unregister it.
    ''' </summary>
    Private Shared ReadOnly _lijsten As New Runtime.CompilerServices.ConditionalWeakTable(Of DataGrid, Lijst)
    Private Sub New()
    End Sub

    Public Shared Sub Registreer(grid As DataGrid, scherm As String,
                                 sleutel As Func(Of Object, String), open As Action(Of String))
        ' An incomplete registration is ignored silently, so every stored Lijst has a key function
        ' and an open action.
        If grid Is Nothing OrElse sleutel Is Nothing OrElse open Is Nothing Then Return
        ' Registering the same grid again replaces its earlier entry. A Nothing screen type is
        ' stored as "" so the type lookup still works.
        _lijsten.AddOrUpdate(grid, New Lijst With {.Grid = grid, .Scherm = If(scherm, ""),
                                                   .Sleutel = sleutel, .Open = open})
    End Sub

    ''' <summary>Vind de blader-lijst die het gegeven record toont: binnen het gegeven
    ''' scherm, van een van de schermtypes (<paramref name="schermen"/>), met het record
    ''' (op sleutel) als geselecteerde rij, of anders als een van de getoonde rijen.</summary>
    Public Shared Function Zoek(scherm As Control, sleutel As String,
                                schermen As IEnumerable(Of String)) As Lijst
        If scherm Is Nothing OrElse String.IsNullOrEmpty(sleutel) Then Return Nothing
        ' Screen types match case-insensitively. The schermen argument must not be Nothing,
        ' because the HashSet constructor throws on it.
        Dim welke As New HashSet(Of String)(schermen, StringComparer.OrdinalIgnoreCase)
        Dim kandidaten As New List(Of Lijst)
        For Each p In _lijsten
            Dim l = p.Value
            If Not welke.Contains(l.Scherm) Then Continue For
            Dim grid = p.Key
            ' Only grids that are the given control itself or sit inside its visual tree are
            ' considered.
            If grid Is scherm OrElse grid.GetVisualAncestors.Contains(scherm) Then
                kandidaten.Add(l)
                ' A grid whose selected row is the record wins at once. Otherwise the first
                ' candidate that shows the record is used, in table enumeration order.
                If grid.SelectedItem IsNot Nothing AndAlso
                   SleutelVan(l, grid.SelectedItem).Equals(sleutel, StringComparison.OrdinalIgnoreCase) Then Return l
            End If
        Next
        Return kandidaten.FirstOrDefault(Function(l) GetoondeRijen(l.Grid).Any(
                                                 Function(r) SleutelVan(l, r).Equals(sleutel, StringComparison.OrdinalIgnoreCase)))
    End Function

    ''' <summary>
    ''' A null row, a Nothing key or a throwing key function all give "". That never matches,
    ''' because Zoek rejects an empty key.
    ''' </summary>
    Private Shared Function SleutelVan(l As Lijst, rij As Object) As String
        If rij Is Nothing Then Return ""
        Try : Return If(l.Sleutel(rij), "") : Catch : Return "" : End Try
    End Function

    Private Shared Function GetoondeRijen(g As DataGrid) As List(Of Object)
        ' The collection view gives the filtered and sorted order as shown. Without one, the raw
        ' ItemsSource order is used.
        Dim cv = g.CollectionView
        If cv IsNot Nothing Then Return cv.Cast(Of Object)().ToList()
        Return If(TryCast(g.ItemsSource, IEnumerable)?.Cast(Of Object)().ToList(), New List(Of Object)())
    End Function

    ''' <summary>Neem het eerstvolgende/vorige record van de (gefilterde, gesorteerde)
    ''' lijst ten opzichte van <paramref name="sleutel"/>. Geeft het volgende record en
    ''' zijn sleutel terug, of Nothing als het gegeven record niet (meer) in de lijst staat
    ''' of de buur er niet is.</summary>
    Public Shared Function Buur(l As Lijst, sleutel As String, vooruit As Boolean) As (Rij As Object, Sleutel As String)?
        Dim rijen = GetoondeRijen(l.Grid)
        Dim sleutels = rijen.Select(Function(r)
                                        Try : Return If(r IsNot Nothing, If(l.Sleutel(r), ""), "") : Catch : Return "" : End Try
                                    End Function).ToList()
        ' With duplicate keys, the first one in the shown order counts.
        Dim idx = sleutels.FindIndex(Function(k) k.Equals(sleutel, StringComparison.OrdinalIgnoreCase))
        If idx < 0 Then Return Nothing
        Dim stap = If(vooruit, 1, -1)
        Dim i = idx + stap
        ' Rows with an empty key are skipped. For keys A, "", C, the next from A is C, and the
        ' previous from A is Nothing.
        While i >= 0 AndAlso i < rijen.Count
            If sleutels(i) <> "" Then Return (rijen(i), sleutels(i))
            i += stap
        End While
        Return Nothing
    End Function
End Class
