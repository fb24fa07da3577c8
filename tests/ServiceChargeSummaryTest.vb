''' <summary>
''' Checks that ServiceChargeSummary, over every shop (0), spreads each receipt's service charge
''' over its payments by amount: receipt 2's 20 splits evenly, so Cash gets 10 + 10 = 20 and Card
''' 10, or 66.67% and 33.33%.
''' </summary>
Public Class ServiceChargeSummaryTest
    Inherits ReportTest

    <Fact>
    Public Sub SplitsTheServiceChargeOverThePayTypes()
        Sale(1, 1, "2026-12-01 12:00", {{FriedRice, 1, 100}}, {{Cash, 110}}, ServiceCharge:=10)
        Sale(2, 2, "2026-12-02 12:00", {{GreenTea, 1, 200}}, {{Cash, 110}, {Card, 110}}, ServiceCharge:=20)

        Dim Html As String = Reports.ServiceChargeSummary("gray", "admin", 0, "'2026-12-01'", "'2026-12-03'", Cnn)

        Assert.Contains("|Cash 20.00 66.67%|", Text(Html))
        Assert.Contains("|Card 10.00 33.33%|", Text(Html))
        Assert.Contains("|Total 30.00 100.00%|", Text(Html))
    End Sub
End Class
