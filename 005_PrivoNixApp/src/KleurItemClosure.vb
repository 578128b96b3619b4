Imports Avalonia.Interactivity

Partial Public Class OfferteView
    Partial Private Class Werkblad

        ''' <summary>Eén kleur in de lijst van een kleurkeuzeknop.</summary>
        Friend NotInheritable Class KleurItemClosure
            Public Parent As KleurSelectClosure
            Public Kleur2 As String

            ''' <summary>
            ''' Copies the parent and colour from another item; with Nothing both fields stay unset
            ''' and must be filled in before a click arrives.
            ''' </summary>
            Public Sub New(other As KleurItemClosure)
                If other IsNot Nothing Then
                    Parent = other.Parent
                    Kleur2 = other.Kleur2
                End If
            End Sub

            ''' <summary>
            ''' Hands Kleur2 to the parent's ColorSelected first and only then closes the parent's
            ''' flyout, so Parent and both of its members must be set.
            ''' </summary>
            Friend Sub OnKleurClick(s As Object, e As RoutedEventArgs)
                Parent.ColorSelected.Invoke(Kleur2)
                Parent.Flyout.Hide()
            End Sub
        End Class

    End Class
End Class
