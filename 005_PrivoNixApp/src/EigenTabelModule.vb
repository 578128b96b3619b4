' Turns a user-defined table into a menu module. The properties take their key, group, title and
' icon from the table, with fixed fallbacks for an empty group or icon. The module is visible only
' when a user is logged in and the table is active and in the menu, and its screen is an
' EigenTabelView of that table. The shared Maak builds one module per active, in-menu table and
' gives each an order that places it among the fixed modules.
Imports Avalonia.Controls
Imports PrivoNix.Eigen

''' <summary>
''' Een eigen tabel als menu-module.
''' </summary>
Public Class EigenTabelModule
    Implements IModule

    Private ReadOnly _tabel As EigenTabel
    Private ReadOnly _volgorde As Integer

    Public ReadOnly Property MenuId As Integer = 0 Implements IModule.MenuId

    Public Sub New(tabel As EigenTabel, volgorde As Integer)
        _tabel = tabel
        _volgorde = volgorde
    End Sub

    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return "eigen:" & _tabel.Sleutel
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            ' An empty group falls back to "EIGEN", the same fallback Maak uses when it computes
            ' the order.
            Return If(_tabel.Groep = "", "EIGEN", _tabel.Groep)
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return _tabel.Naam
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            Return If(_tabel.Icoon = "", "codes", _tabel.Icoon)
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return _volgorde
        End Get
    End Property

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        Return diensten.Gebruiker IsNot Nothing AndAlso _tabel.Actief AndAlso _tabel.InMenu
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        Return New EigenTabelView(diensten, _tabel, Nothing, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Maakt een EigenTabelModule voor elke actieve, in-menu eigen tabel. De
    ''' volgorde sluit aan bij de vaste modules van dezelfde groep, anders komt
    ''' de module net voor de groep BEHEER.
    ''' </summary>
    Public Shared Function Maak(tabellen As IEnumerable(Of EigenTabel), vast As IEnumerable(Of IModule)) As List(Of IModule)
        Dim resultaat As New List(Of IModule)
        ' Lowest order among the BEHEER modules, or 1000 if there are none; BEHEER orders 900 and
        ' 950 give 900.
        Dim onderaan As Integer = (From m In vast Where m.Groep = "BEHEER" Select m.Volgorde).DefaultIfEmpty(1000).Min()
        Dim i As Integer = 0
        For Each t In tabellen.Where(Function(x) x.Actief AndAlso x.InMenu)
            i += 1
            Dim groep = If(t.Groep = "", "EIGEN", t.Groep)
            Dim basis = (From m In vast Where m.Groep = groep Select v = m.Volgorde).ToList()
            ' A group that has fixed modules takes their highest order, e.g. 40 from orders 20 and
            ' 40. Otherwise the order is onderaan - 1, e.g. 899, so all such tables share that
            ' value.
            Dim volgorde = If(basis.Count > 0, basis.Max(), onderaan - 1)
            resultaat.Add(New EigenTabelModule(t, volgorde))
        Next
        Return resultaat
    End Function

End Class
