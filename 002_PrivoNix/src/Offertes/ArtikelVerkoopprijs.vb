' Groups an article's sale price as four Double amounts, one per cost category.
Namespace Offertes

    Public Class ArtikelVerkoopprijs

        Public Property Materiaal As Double

        Public Property PerUur As Double

        Public Property Materieel As Double

        Public Property Onderaanneming As Double

    End Class
End Namespace
