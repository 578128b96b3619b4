Imports PrivoNix.Data.Uren
Imports PrivoNix.Uren

''' <summary>The planning board's TaltenixMobile appointments: which days an appointment takes.</summary>
Public Class Part004TaltenixMobilePlanningTests

    <Fact>
    Public Sub EenEindeOmMiddernachtHoortBijDeDagErvoorEnMeerdaagsWordtHeleDag()
        Dim r As New TaltenixMobilePlanning()
        Dim rijen = {
            New TaltenixMobilePlanningLezer.PlanningRij With {.Id = 1, .MedewerkerId = 7, .Van = New Date(2026, 12, 14, 9, 0, 0), .Tot = New Date(2026, 12, 16, 0, 0, 0), .Onderwerp = "Werf"},
            New TaltenixMobilePlanningLezer.PlanningRij With {.Id = 2, .MedewerkerId = 0, .Werknemer = "Smet", .Van = New Date(2026, 12, 14, 8, 0, 0)}}
        TaltenixMobilePlanningLezer.Zet(r, rijen, New List(Of TaltenixMobilePlanningLezer.BordRij), New Date(2026, 12, 14), New Date(2026, 12, 20))
        ' Monday 9:00 to Wednesday 0:00 covers Monday and Tuesday, both as whole days.
        Assert.Equal({New Date(2026, 12, 14), New Date(2026, 12, 15)}, r.Items.Select(Function(i) i.Datum).ToArray())
        Assert.All(r.Items, Sub(i) Assert.True(i.Afspraak.HeleDag AndAlso i.Van Is Nothing))
        Assert.Equal(New Date(2026, 12, 15), r.Items(0).Afspraak.Tot)
        ' A row without an ERP employee is listed, not placed.
        Assert.Equal({"Smet"}, r.NietGekoppeld.ToArray())
    End Sub

End Class
