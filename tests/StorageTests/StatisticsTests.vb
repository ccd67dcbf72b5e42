Imports Xunit

Public Class StatisticsTests
    Private ReadOnly stats As New Statistics.Statistics.Statistics

    <Fact>
    Public Sub DescriptiveFunctionsSkipSlotZero()
        ' Slot 0 holds 100, which no function may read.
        Dim x() As Double = {100, 2, 4, 6, 8}
        ' Slot 0 is skipped. The mean of 2, 4, 6, 8 is 5, and the variances take that mean as an
        ' argument, so squared deviations 9 + 1 + 1 + 9 = 20 give 20/4 = 5 (population) and 20/3
        ' (sample).
        Assert.Equal(5.0, stats.average(x))
        Assert.Equal(2.0, stats.min(x))
        Assert.Equal(8.0, stats.max(x))
        Assert.Equal(5.0, stats.variancep(x, 5.0))
        Assert.Equal(20.0 / 3, stats.variances(x, 5.0), 12)
        Assert.Equal(Math.Sqrt(5.0), stats.STDDEVP(x, 5.0), 12)
        Assert.Equal(Math.Sqrt(20.0 / 3), stats.STDDEVS(x, 5.0), 12)
    End Sub

    <Fact>
    Public Sub ShortSeriesGiveZero()
        Dim one() As Double = {0, 7}
        ' Nothing, or an array holding only slot 0, averages to 0, and a single value in slot 1
        ' gives 0 from all three spread measures.
        Assert.Equal(0.0, stats.average(Nothing))
        Assert.Equal(0.0, stats.average(New Double() {3}))
        Assert.Equal(0.0, stats.variances(one, 7.0))
        Assert.Equal(0.0, stats.STDDEVS(one, 7.0))
        Assert.Equal(0.0, stats.STDDEVP(one, 7.0))
    End Sub

    <Theory>
    <InlineData(0.0, 0.5)>
    <InlineData(1.96, 0.9750021)>
    <InlineData(-1.0, 0.1586553)>
    <InlineData(3.0, 0.9986501)>
    Public Sub CumulativeNormals(z As Double, p As Double)
        ' CumNorm and CND must agree to six places, and inverseNormal must undo them to four.
        Assert.Equal(p, stats.CumNorm(z), 6)
        Assert.Equal(p, stats.CND(z), 6)
        Assert.Equal(z, stats.inverseNormal(p), 4)
    End Sub

    <Fact>
    Public Sub CndIsClampedBeyondSeven()
        ' CND returns exactly 1 or 0 beyond ±7, while Normal_Prob is the density, 1/√(2π) at zero.
        Assert.Equal(1.0, stats.CND(7.5))
        Assert.Equal(0.0, stats.CND(-7.5))
        Assert.Equal(1 / Math.Sqrt(2 * Math.PI), stats.Normal_Prob(0), 12)
    End Sub

    <Fact>
    Public Sub InverseNormalTails()
        Assert.Equal(-2.326348, stats.inverseNormal(0.01), 5)
        Assert.Equal(3.090232, stats.inverseNormal(0.999), 5)
    End Sub
End Class

Public Class Tau3Tests
    <Fact>
    Public Sub Tau3RanksOnlyTheSeries()
        ' Slot 0 is left at 0, above the series' smallest value -3.
        Dim y() As Double = {0, 5, -3, 2}
        Dim risk As Object = New CommodityStorage.Storage.Storage.RiskAdjStruct With {.M = New Double(2) {}, .L = New Double(3) {}}
        ' The expected figures are the L-moments of the sorted series -3, 2, 5. Here b0 = 4/3, b1
        ' = 2 and b2 = 5/3 give λ2 = 2b1 − b0 = 8/3 and λ3 = 6b2 − 6b1 + b0 = −2/3, so τ3 = −0.25.
        ' Tau3 both returns this and stores it on the passed structure, along with the mean in
        ' M(0) and λ2 in L(2).
        Assert.Equal(-0.25, New Statistics.Statistics.Statistics().Tau3(y, risk), 12)
        Assert.Equal(-0.25, CDbl(risk.Tau3), 12)
        Assert.Equal(4.0 / 3, CDbl(risk.M(0)), 12)
        Assert.Equal(8.0 / 3, CDbl(risk.L(2)), 12)
    End Sub
End Class
