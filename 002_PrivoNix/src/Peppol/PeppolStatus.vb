' Holds one document's stored Peppol send data. Toestand and Tekst are not stored: PeppolRegels
' recomputes them on every read, with Tekst built from the freshly derived Toestand.
Imports System.Text.Json.Serialization

Namespace Peppol

    Public Class PeppolStatus

        Public Property Nummer As String = ""
        Public Property Type As Integer = 1
        Public Property Verstuurd As Boolean
        Public Property PeppolId As String = ""
        Public Property Status As String = ""

        Public ReadOnly Property Toestand As PeppolToestand
            Get
                Return PeppolRegels.Toestand(Verstuurd, PeppolId, Status)
            End Get
        End Property

        Public ReadOnly Property Tekst As String
            Get
                Return PeppolRegels.Tekst(Toestand, Status)
            End Get
        End Property

    End Class


End Namespace
