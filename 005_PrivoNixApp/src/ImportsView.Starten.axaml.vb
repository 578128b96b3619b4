' Starts the view's data loading by awaiting LaadAsync with 0 from an Async Sub.
Imports Avalonia.Controls
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Eigen
Imports PrivoNix.Importeren
Imports Dapper
Imports Microsoft.Data.SqlClient

Partial Public Class ImportsView
    Inherits UserControl

    '***************************************
    ' LADEN
    ' kop
    Private Async Sub StartLoad()
        ' Callers can't await StartLoad, since it is an Async Sub.
        Await LaadAsync(0)
    End Sub

End Class
