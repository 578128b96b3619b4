Namespace Kbo
    ''' <summary>
    ''' De selectiecriteria voor het uittrekken van ondernemingen uit het KBO-bestand.
    ''' </summary>
    Public Class KboFilter

        ' ReSharper disable InconsistentNaming
        Public Property Codes As New List(Of String)
        Public Property Versie As Integer = 2025
        Public Property EnkelHoofd As Boolean
        ''' <summary>
        ''' Both dates are nullable and start as Nothing, so a new filter sets no start or end bound
        ''' until a caller assigns one.
        ''' </summary>
        Public Property Van As Date?
        Public Property Tot As Date?
        Public Property Regio As String = ""
        Public Property Provincie As String = ""
        Public Property Zoek As String = ""
        Public Property EnkelRechtspersonen As Boolean = True
        Public Property EnkelNieuw As Boolean
        Public Property Taal As Integer = 2
        Public Property Maximum As Integer = 5000
        Public Property Opvolging As String = ""
        ' ReSharper restore InconsistentNaming
    End Class
End Namespace
