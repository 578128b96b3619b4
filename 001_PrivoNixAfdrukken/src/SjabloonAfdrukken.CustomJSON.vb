' Nests a private class DocUur in SjabloonAfdrukken with five numeric properties; only vat_code is
' Integer.
Imports System.Text.Json
Imports PrivoNix.Data
Imports Dapper

Partial Public Class SjabloonAfdrukken
    Implements IAfdrukken

    Private Class DocUur
        Property uren As Double
        Property km As Double
        Property bedrag As Double
        Property vat_code As Integer
        Property pct As Double
    End Class
End Class
