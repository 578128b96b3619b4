' Holds one article's old and new cost and sale prices, plus a container gathering such changes
' and counts.
Namespace Beheer


Public Class Prijswijziging

    Public Property ArtikelId As Integer
    Public Property Code As String = ""
    Public Property Omschrijving As String = ""
    Property OudeKost As Double
    Property NieuweKost As Double
    Property OudeVerkoop As Double
    Property NieuweVerkoop As Double

    ReadOnly Property Verschil As Double
        Get
            ' Comparing a Double to Nothing compares to 0, so a zero old cost returns 0 instead of
            ' dividing; old 8 and new 10 give 25.
            If OudeKost <> Nothing Then
                Return (NieuweKost - OudeKost) / OudeKost * 100
            Else
                Return Nothing
            End If
        End Get
    End Property
End Class

Public Class Prijsupdate
    Property Leveranciersprijzen As Integer
    ''' <summary>
    ''' Both lists exist from construction, so callers can add without a null check.
    ''' </summary>
    Property Wijzigingen As New List(Of Prijswijziging)
    Property NietEenduidig As New List(Of String)
    Property NietGevonden As Integer
    Property Uitgevoerd As Boolean
End Class

End Namespace
