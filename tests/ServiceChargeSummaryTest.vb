Public Class ServiceChargeSummaryTest
    Inherits ReportTest

    <Fact>
    Public Sub SplitsTheServiceChargeOverThePayTypes()
        Sale(1, 1, "2026-12-01 12:00", {{FriedRice, 1, 100}}, {{Cash, 110}}, ServiceCharge:=10)
        Sale(2, 2, "2026-12-02 12:00", {{GreenTea, 1, 200}}, {{Cash, 110}, {Card, 110}}, ServiceCharge:=20)

        Dim Html As String = Reports.ServiceChargeSummary("gray", "admin", 0, "'2026-12-01'", "'2026-12-03'", Cnn)

        Assert.Contains(">Cash</td><td class=""smallText"" align=""right"">20.00</td><td class=""smallText"" align=""right"">66.67%", Html)
        Assert.Contains(">Card</td><td class=""smallText"" align=""right"">10.00</td><td class=""smallText"" align=""right"">33.33%", Html)
        Assert.Contains(">Total</td><td class=""smallText"" align=""right"">30.00</td>", Html)
    End Sub
End Class
