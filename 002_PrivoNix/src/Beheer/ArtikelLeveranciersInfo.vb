' Bundles an article's supplier lines with its Prijsvolging and a VoorkeurId value.
Namespace Beheer

    Public Class ArtikelLeveranciersInfo
        Public Property Lijst As New List(Of ArtikelLeverancier)
        Public Property Prijsvolging As Prijsvolging
        Public Property VoorkeurId As Integer
    End Class

End Namespace
