Imports Avalonia.Controls
Imports Avalonia.Interactivity

''' <summary>Wanneer een gekoppeld veld helemaal zonder hoofdletters is ingevuld, wordt
''' de eerste letter een hoofdletter zodra het veld verlaten wordt. Wie zelf ergens een
''' hoofdletter gebruikt (bv. "van der Berg", "du Pont"), houdt zijn wil.</summary>
Public Module Hoofdletters
    Public Const Sleutel = "Hoofdletters"

    Public Property HoofdlettersAan As Boolean = True

    Public Function MetEersteHoofdletter(tekst As String) As String
        ' Any uppercase letter anywhere leaves the text as typed.
        If String.IsNullOrEmpty(tekst) OrElse tekst.Any(AddressOf Char.IsUpper) Then Return tekst
        Dim i = 0
        ' Leading spaces and punctuation are skipped: "'s-hertogenbosch" becomes
        ' "'S-hertogenbosch"; "3e straat" stays unchanged.
        Do While i < tekst.Length AndAlso Not Char.IsLetterOrDigit(tekst(i)) : i += 1 : Loop
        If i >= tekst.Length OrElse Not Char.IsLetter(tekst(i)) Then Return tekst
        Return tekst.Substring(0, i) & Char.ToUpper(tekst(i)) & tekst.Substring(i + 1)
    End Function

    Public Sub KoppelHoofdletters(scherm As Control, ParamArray namen As String())
        For Each naam In namen
            Dim veld = scherm.FindControl(Of TextBox)(naam)
            ' Names that match no TextBox are skipped silently.
            If veld Is Nothing Then Continue For
            Dim vooraf As String = ""
            AddHandler veld.GotFocus, Sub(s, evt) vooraf = If(veld.Text, "")
            AddHandler veld.LostFocus, Sub(s, evt)
                ' The switch and read-only state are checked when leaving, not when linking.
                If Not HoofdlettersAan OrElse veld.IsReadOnly Then Return
                Dim nu = If(veld.Text, "")
                ' Leaving a field without editing it never changes its text.
                If nu = vooraf Then Return
                Dim mooi = MetEersteHoofdletter(nu)
                If mooi <> nu Then veld.Text = mooi
            End Sub
        Next
    End Sub
End Module
