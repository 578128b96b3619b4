Namespace Beheer
''' <summary>De berekeningen achter de fiches.</summary>
Public Module BeheerRegels

    ''' <summary>Rekent, na een wijziging, de velden na zodat ze kloppen - vóór alles
    ''' wordt opgeslagen. Geeft de velden terug die er aan te pas kwamen.</summary>
    Public Function NaWijziging(soort As BeheerSoort, kolom As String, f As BeheerFiche) As List(Of String)
        Dim gewijzigd As New List(Of String)
        Dim veld = kolom.ToLowerInvariant
        Select Case soort
            Case BeheerSoort.Materiaal
                ' Kostprijs en korting horen bij elkaar: één van beide trekt de andere mee.
                If veld = "catalog_price" OrElse veld = "discount" Then
                    ' Example: 120 with 25% discount gives 90, rounded to 4 decimals.
                    Zet(f, "costprice", Math.Round(f.Getal("catalog_price") * (100 - f.Getal("discount")) / 100, 4), gewijzigd)
                ElseIf veld = "costprice" AndAlso f.Getal("discount") < 100 Then
                    Zet(f, "catalog_price", Math.Round(f.Getal("costprice") * 100 / (100 - f.Getal("discount")), 4), gewijzigd)
                End If

            Case BeheerSoort.Element
                If {"norm", "labor_c_price", "costprice_material", "costprice_equipment", "costprice_subcontract"}.Contains(veld) Then
                    Dim arbeid = Math.Round(f.Getal("labor_c_price") * f.Getal("norm"), 4)
                    Zet(f, "costprice_labor", arbeid, gewijzigd)
                    ' Uses the fresh arbeid value, not the stored field.
                    Zet(f, "costprice", f.Getal("costprice_material") + arbeid + f.Getal("costprice_equipment") + f.Getal("costprice_subcontract"), gewijzigd)
                End If

        End Select
        Return gewijzigd
    End Function

    Private Sub Zet(f As BeheerFiche, kolom As String, waarde As Double, gewijzigd As List(Of String))
        ' Differences below 0.00005 count as unchanged and are not reported.
        If Math.Abs(f.Getal(kolom) - waarde) < 0.00005 Then Return
        f.Waarden(kolom) = waarde
        gewijzigd.Add(kolom)
    End Sub

End Module
End Namespace
