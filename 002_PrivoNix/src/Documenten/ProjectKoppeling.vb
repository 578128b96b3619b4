Namespace Documenten

    Public Class ProjectKoppeling
        Public Property ProjectId As String = ""
        Public Property Project As String = ""
        Public Property Klant As String = ""
        Public Property HuidigProject As String = ""
        Public Property HuidigProjectNaam As String = ""
        Public Property Vergrendeld As Boolean
        Public Property Wijzigingen As List(Of ProjectOvername) = New List(Of ProjectOvername)
        Public Property Fout As String = ""

        ''' <summary>
        ''' De standaardinstelling: wat de koppeling bij het aanmaken zou aanvinken.
        ''' Het werfadres hoort alleen bij een klant, dus wordt weggelaten wanneer
        ''' geen klant gekoppeld is.
        ''' </summary>
        Public Function Standaard() As List(Of ProjectOvername)
            ' Only the changes with Aan set are kept. An empty Wijzigingen list gives an empty
            ' result.
            Dim lijst = Wijzigingen.Where(Function(w) w.Aan).ToList()
            ' The site address is dropped only when a "klant" change exists but is not ticked.
            ' With no "klant" entry at all, it is kept. Keys are compared case-sensitively.
            If Wijzigingen.Any(Function(w) w.Sleutel = "klant") _
                AndAlso Not lijst.Any(Function(w) w.Sleutel = "klant") Then
                lijst.RemoveAll(Function(w) w.Sleutel = "werfadres")
            End If
            Return lijst
        End Function
    End Class

End Namespace
