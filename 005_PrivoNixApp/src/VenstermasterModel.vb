''' <summary>Basis van de modellen van de vensters (x:DataType van het hoofdvenster).</summary>
Public Class VenstermasterModel
End Class
