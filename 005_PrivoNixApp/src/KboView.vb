Imports System.Collections.ObjectModel
Imports PrivoNix.Contract
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports Avalonia.Media
Imports Avalonia.Threading
Imports Avalonia
Imports PrivoNix.Data

''' <summary>De lijst van ondernemingen van de Kruispuntbank.</summary>
Partial Public Class KboView
    Inherits UserControl
    Implements ILaadbaar

    Private Const Maximum As Integer = 5000
    Private ReadOnly _services As Diensten
    Private ReadOnly _taal As Integer
    Private ReadOnly _magRelaties As Boolean
    Private ReadOnly _lijst As Grid
    Private _versieTellingen As Integer
    Private _versieLijst As Integer
    Private _bezigMetLaden As Boolean
    ''' <summary>De groep voor prospecten uit de KBO.</summary>
    Public Const ProspectGroep As String = "Prospecten KBO"
    ''' <summary>De keuzes voor het opvolgingsfilter, in vaste volgorde.</summary>
    Private Shared ReadOnly OpvolgingSleutels As List(Of String) = New List(Of String) From {"", "opgevolgd", "mijn", "vandaag", "nooit"}

    ''' <summary>Klaar met laden.</summary>
    Public ReadOnly Property Geladen As Task Implements ILaadbaar.Geladen
        Get
            ' Each call returns the same task from one completion source, so every caller
            ' awaits one shared result. The task finishes only once the source is completed,
            ' and it stays pending until then.
            Return _klaar.Task
        End Get
    End Property

End Class
