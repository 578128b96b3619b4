' Formats weekday text in Belgian French or Dutch, chosen on each call by Vertaling.IsFrans.
Imports System.Globalization

Module UrenTaal
    Friend Function Datumcultuur() As CultureInfo
        Return CultureInfo.GetCultureInfo(If(Vertaling.IsFrans, "fr-BE", "nl-BE"))
    End Function

    Friend Function DagKort(d As Date) As String
        Dim dag As String = d.ToString("ddd", Datumcultuur())
        ' French abbreviations are cut to two characters; Math.Min keeps a shorter name from
        ' throwing.
        If Vertaling.IsFrans Then Return dag.Substring(0, Math.Min(2, dag.Length))
        Return dag
    End Function

    Friend Function DagTitel(tekst As String) As String
        If String.IsNullOrEmpty(tekst) Then Return tekst
        ' Dutch title-cases every word, while French uppercases only the first character, so
        ' "lundi 3 mai" becomes "Lundi 3 mai".
        If Not Vertaling.IsFrans Then Return CultureInfo.GetCultureInfo("nl-BE").TextInfo.ToTitleCase(tekst)
        Return Char.ToUpper(tekst(0), Datumcultuur()) & tekst.Substring(1)
    End Function
End Module
