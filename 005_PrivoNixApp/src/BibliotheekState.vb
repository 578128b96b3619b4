Imports Avalonia.Controls
Imports Avalonia.Platform

Partial Public Class OfferteView
    Partial Private Class Werkblad

        ''' <summary>Het bibliotheekvenster van het werkblad: waar het opent en wat het onthoudt.</summary>
        Friend NotInheritable Class BibliotheekState
            Public Sheet As Werkblad
            Public Window As Window
            Public InitialScreen As Screen

            ''' <summary>Een ander scherm dan dat van het werkblad.</summary>
            Friend Function IsDifferentScreen(sc As Screen) As Boolean
                Return InitialScreen Is Nothing OrElse Not sc.Bounds.Equals(InitialScreen.Bounds)
            End Function

            ''' <summary>Onthoudt plaats en grootte van het venster in de instellingen van het werkblad.</summary>
            Friend Sub OnWindowClosing(s As Object, e As WindowClosingEventArgs)
                If Program.Schermafdruk <> "" OrElse Window.WindowState <> WindowState.Normal Then Return
                Sheet._inst.BibX = Window.Position.X : Sheet._inst.BibY = Window.Position.Y
                Sheet._inst.BibBreedte = Window.Bounds.Width : Sheet._inst.BibHoogte = Window.Bounds.Height
                Werkbladkolommen.Bewaar(Sheet._inst)
            End Sub
        End Class

    End Class
End Class
