Imports MT3API.MT3APIWrapped

Public Class MarketTests

    <Fact>
    Public Sub QuotesForTwoSymbolsKeepTheirSpreadAndTheThrottle()
        Dim api As MT3APIWrapped = Connected()
        api.RefreshSecurities()
        Dim securities As ConSecurity() = api.GetSecurities()
        ' Both quotes together must span at least 4.9 seconds, so one session spaces its
        ' GetCurrentRate calls about five seconds apart.
        Dim started As Date = Now
        For Each symbol As String In {"EURUSD", "USDJPY"}
            Dim security As ConSecurity = Array.Find(securities, Function(s) s.Name = symbol)
            Dim q As Double() = Quote(api, symbol)
            Assert.True(q(0) > 0)
            ' Ask minus bid is the spread in points times Point: a spread of 2 with Point 0.0001
            ' gives 0.0002, compared to six decimals.
            Assert.Equal(security.Spread * security.Point, q(1) - q(0), 6)
        Next
        Assert.True((Now - started).TotalSeconds >= 4.9)
        api.Dispose()
    End Sub

    <Fact>
    Public Sub GetCurrentRateNeedsAConnectionAKnownSymbolAndLots()
        Dim bid, ask As Double
        Dim api As New MT3APIWrapped
        ' The checks run in this order: no connection, unknown symbol, zero volume. Each case gets
        ' its own session.
        Assert.Throws(Of NoConnectException)(Function() api.GetCurrentRate("EURUSD", 1, bid, ask))
        api.Dispose()
        api = Connected()
        Assert.Throws(Of InvalidDataException)(Function() api.GetCurrentRate("XXXYYY", 1, bid, ask))
        api.Dispose()
        api = Connected()
        Assert.Throws(Of InvalidVolumeException)(Function() api.GetCurrentRate("EURUSD", 0, bid, ask))
        api.Dispose()
    End Sub

    <Fact>
    Public Sub HistoricalRatesRunFromTheAlignedStartToTheBarOfNow()
        Dim api As MT3APIWrapped = Connected()
        Dim from As Date = Now.ToUniversalTime().AddDays(-1)
        For Each period As PeriodEnum In {PeriodEnum.PERIOD_H1, PeriodEnum.PERIOD_M5}
            ' The enum value times 60 is the bar length in seconds, which is also the step between
            ' consecutive CTM values.
            Dim size As Integer = period * 60
            ' Taken before the call, so the last bar may be this one, or the next one if a
            ' boundary passes meanwhile.
            Dim before As Integer = (DateTimeToIntTime(Date.UtcNow) \ size) * size
            Dim bars As RateInfo() = api.GetHistoricalRates("GBPUSD", period, from)
            ' The first bar starts at the boundary at or before from: 7300 seconds with a size of
            ' 3600 gives 3600.
            Assert.Equal((DateTimeToIntTime(from) \ size) * size, bars(0).CTM)
            Assert.InRange(bars(bars.Length - 1).CTM, before, before + size)
            For i As Integer = 0 To bars.Length - 1
                Dim bar As RateInfo = bars(i)
                If i > 0 Then Assert.Equal(bars(i - 1).CTM + size, bar.CTM)
                Assert.Equal(IntTimeToDateTime(bar.CTM), bar.CTMDateTime)
                Assert.True(bar.Low <= Math.Min(bar.Open, bar.Close) AndAlso Math.Max(bar.Open, bar.Close) <= bar.High)
                Assert.True(bar.Low > 0 AndAlso bar.Vol > 0)
            Next
        Next
        ' Unlike GetCurrentRate, an unknown symbol or an unconnected session yields an empty array
        ' rather than an exception.
        Assert.Empty(api.GetHistoricalRates("XXXYYY", PeriodEnum.PERIOD_H1, from))
        api.Dispose()
        Assert.Empty(New MT3APIWrapped().GetHistoricalRates("EURUSD", PeriodEnum.PERIOD_H1, from))
    End Sub

    <Fact>
    Public Sub SecuritiesComeAfterARefresh()
        Dim api As New MT3APIWrapped
        Assert.Throws(Of NoConnectException)(Function() api.RefreshSecurities())
        api.Connect("localhost", 443)
        ' Stays empty until RefreshSecurities is called, even when connected.
        Assert.Empty(api.GetSecurities())
        api.RefreshSecurities()
        Dim securities As ConSecurity() = api.GetSecurities()
        Assert.Contains(securities, Function(s) s.Name = "EURUSD" AndAlso s.Description <> "")
        For Each s As ConSecurity In securities
            ' Point equals 10 to the power of minus Digits, so 4 digits gives 0.0001.
            Assert.Equal(10 ^ -s.Digits, s.Point, 10)
            Assert.True(s.Contract > 0 AndAlso s.Spread > 0 AndAlso s.Trade = 1)
        Next
        api.Dispose()
    End Sub

End Class
