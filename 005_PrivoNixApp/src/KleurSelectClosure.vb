Imports Avalonia.Controls
Imports Avalonia.Media

Partial Public Class OfferteView
    Partial Private Class Werkblad

        ''' <summary>Een kleurkeuzeknop: het staaltje, de lijst met kleuren en wat er met de keuze gebeurt.</summary>
        Friend NotInheritable Class KleurSelectClosure
            Public Callback As Action(Of String)
            Public Swatch As Border
            Public Flyout As Flyout
            Public ColorSelected As ClassAction(Of String)

            Public Sub New(other As KleurSelectClosure)
                If other IsNot Nothing Then
                    Callback = other.Callback
                    Swatch = other.Swatch
                    Flyout = other.Flyout
                    ColorSelected = other.ColorSelected
                End If
            End Sub

            ''' <summary>Kleurt het staaltje (leeg: geen kleur) en geeft de kleur door.</summary>
            Friend Sub ApplyKleur(kleur As String)
                Swatch.Background = If(kleur = "", Brushes.Transparent, Thema.Borstel(kleur))
                Callback?.Invoke(kleur)
            End Sub
        End Class

    End Class
End Class
