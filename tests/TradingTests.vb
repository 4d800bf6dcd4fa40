Imports MT3API.MT3APIWrapped

Public Class TradingTests

    ''' <summary>
    ''' Builds a market or pending order. SL, TP and Order stay zero, and SendOrder writes the
    ''' ticket into Order.
    ''' </summary>
    Private Shared Function Order(ByVal Cmd As OPEnum, ByVal Volume As Integer, ByVal Price As Double, _
                                  Optional ByVal Symbol As String = "EURUSD") As SendOrderInfo
        Dim o As SendOrderInfo
        o.Symbol = Symbol : o.Cmd = Cmd : o.Volume = Volume : o.Price = Price
        Return o
    End Function

    ''' <summary>Each call in a new session on the account, so that none waits out the throttle.</summary>
    Private Shared Sub EachThrows(ByVal info As DemoAccountInfo, ByVal expected As Type(), ByVal calls As Func(Of MT3APIWrapped, RetEnum)())
        ' expected and calls pair by index. LoggedIn receives a non-zero login and so reuses the
        ' account. Record.Exception gives the thrown exception or Nothing, and IsType requires the
        ' exact type, not a subclass.
        For i As Integer = 0 To calls.Length - 1
            Dim api As MT3APIWrapped = LoggedIn(info)
            Assert.IsType(expected(i), Record.Exception(Function() calls(i)(api)))
            api.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub PositionsAndOrdersRunFromOpenToHistory()
        Dim info As DemoAccountInfo
        ' info starts with login 0, so LoggedIn opens an account and writes it back through its
        ' ByRef parameter.
        Dim api As MT3APIWrapped = LoggedIn(info)
        api.RefreshSecurities()
        ' Contract turns volume into money: volume / 100 lots times Contract units.
        Dim lot As Double = Array.Find(api.GetSecurities(), Function(s) s.Name = "EURUSD").Contract
        Dim started As Integer = DateTimeToIntTime(Date.UtcNow)
        Dim q As Double() = Quote(api, "EURUSD")
        Dim buy As SendOrderInfo = Order(OPEnum.OP_BUY, 20, q(1))
        api.SendOrder(buy)
        ' Requoted before the sell, which must trade at the current bid.
        q = Quote(api, "EURUSD")
        Dim sell As SendOrderInfo = Order(OPEnum.OP_SELL, 10, q(0))
        api.SendOrder(sell)
        Dim pending As SendOrderInfo = Order(OPEnum.OP_BUY_LIMIT, 10, q(1) - 0.005)
        api.SendOrder(pending)
        ' Each of the three orders got its own ticket.
        Assert.Equal(3, New HashSet(Of Integer)({buy.Order, sell.Order, pending.Order}).Count)
        api.CancelStopLimitOrder(pending.Order)
        ' The stops sit 0.01 on each side of q(0), the bid the sell used, which is why they are
        ' later compared with sell.Price.
        api.ModifyOrder(buy.Order, 0, q(0) - 0.01, q(0) + 0.01)
        q = Quote(api, "EURUSD")
        ' Of the buy's 20, 5 are closed here and 10 are closed against the sell, leaving 5 under
        ' the same ticket.
        api.CloseOrder(buy.Order, q(0), 5)
        api.CloseByOrder(buy.Order, sell.Order)

        Dim user As BriefUserInfo
        Dim left As TradeRecord = Assert.Single(api.GetOpenTrades(user))
        Assert.Equal(buy.Order, left.Order)
        Assert.Equal(5, left.Volume)
        Assert.True(left.Login = info.Login AndAlso left.Symbol = "EURUSD" AndAlso left.Digits = 4 AndAlso left.Cmd = OPEnum.OP_BUY)
        Assert.True(left.Open_Price = buy.Price AndAlso left.Open_Time >= started)
        Assert.Equal(sell.Price - 0.01, left.SL, 6)
        Assert.Equal(sell.Price + 0.01, left.TP, 6)
        ' Floating profit is the price move times lots times Contract, rounded to cents: a move of
        ' 0.0010 on volume 5 with a Contract of 100000 gives 5.00.
        Assert.Equal(Math.Round((left.Close_Price - left.Open_Price) * 5 / 100 * lot, 2), left.Profit, 0.01)

        Dim history As TradeRecord() = api.GetTradeHistory(started, DateTimeToIntTime(Date.UtcNow))
        ' Four records: the cancelled limit, the sell closed against the buy, and the buy's two
        ' closed parts of 5 and 10.
        Assert.Equal(4, history.Length)
        Assert.Contains(history, Function(r) r.Order = pending.Order AndAlso r.Profit = 0)
        ' The sell shows no profit and closes at its own price, while the close-by profit is
        ' booked on the buy's 10-part.
        Assert.Contains(history, Function(r) r.Order = sell.Order AndAlso r.Volume = 10 AndAlso r.Close_Price = sell.Price AndAlso r.Profit = 0)
        Dim closed As TradeRecord = Array.Find(history, Function(r) r.Order = buy.Order AndAlso r.Volume = 5)
        Assert.Equal(q(0), closed.Close_Price)
        Assert.Equal((q(0) - buy.Price) * 5 / 100 * lot, closed.Profit, 0.01)
        Dim closedBy As TradeRecord = Array.Find(history, Function(r) r.Order = buy.Order AndAlso r.Volume = 10)
        Assert.Equal((sell.Price - buy.Price) * 10 / 100 * lot, closedBy.Profit, 0.01)
        ' A window ending before the first order holds nothing.
        Assert.Empty(api.GetTradeHistory(0, started - 1))

        Assert.Equal(info.Login, user.Login)
        ' Balance gains only closed profits, and equity adds the open position's profit. Free
        ' margin takes off lots times Contract times open price over leverage, for example 0.05 ×
        ' 100000 × 1.1 / 100 = 55.
        Assert.Equal(info.Balance + closed.Profit + closedBy.Profit, user.Balance, 6)
        Assert.Equal(user.Balance + left.Profit, user.Equity, 6)
        Assert.Equal(user.Equity - left.Volume / 100 * lot * left.Open_Price / info.Leverage, user.FreeMargin, 6)
        api.Dispose()
    End Sub

    <Fact>
    Public Sub OrderCallsNeedALogin()
        ' Each call gets a session that is connected but not logged in, is refused for lack of
        ' rights, and leaves no trade open.
        Dim calls As Func(Of MT3APIWrapped, RetEnum)() = {
            Function(api) api.SendOrder(Order(OPEnum.OP_BUY, 1, 1)),
            Function(api) api.CancelStopLimitOrder(1),
            Function(api) api.ModifyOrder(1, 1, 0, 0),
            Function(api) api.CloseOrder(1, 1, 1),
            Function(api) api.CloseByOrder(1, 2)}
        For Each c As Func(Of MT3APIWrapped, RetEnum) In calls
            Dim api As MT3APIWrapped = Connected()
            Assert.Throws(Of NotEnoughRightsException)(Function() c(api))
            Assert.Empty(api.GetOpenTrades(Nothing))
            api.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub SendOrderRejectsBadOrders()
        Dim info As DemoAccountInfo
        Dim api As MT3APIWrapped = LoggedIn(info)
        Dim q As Double() = Quote(api, "EURUSD")
        ' This one quote prices every bad order, and each order then runs in a fresh session from
        ' EachThrows.
        api.Dispose()
        Dim stopLossAbove As SendOrderInfo = Order(OPEnum.OP_BUY, 1, q(1)), takeProfitAbove As SendOrderInfo = Order(OPEnum.OP_SELL, 1, q(0))
        stopLossAbove.SL = q(1) + 0.001 : takeProfitAbove.TP = q(0) + 0.001
        ' In order: a balance command and an unknown symbol (both invalid data), volume 0, a price
        ' 0.01 off the ask, a buy limit above the ask and a buy stop below it, a buy's stop loss
        ' and a sell's take profit above the price, and 10 lots, more than the balance covers.
        Dim orders As SendOrderInfo() = {Order(OPEnum.OP_BALANCE, 1, q(1)), Order(OPEnum.OP_BUY, 1, q(1), "XXXYYY"),
            Order(OPEnum.OP_BUY, 0, q(1)), Order(OPEnum.OP_BUY, 1, q(1) + 0.01), Order(OPEnum.OP_BUY_LIMIT, 1, q(1) + 0.001),
            Order(OPEnum.OP_BUY_STOP, 1, q(1) - 0.001), stopLossAbove, takeProfitAbove, Order(OPEnum.OP_BUY, 1000, q(1))}
        Dim expected As Type() = {GetType(InvalidDataException), GetType(InvalidDataException),
            GetType(InvalidVolumeException), GetType(PriceChangedException), GetType(BadPricesException),
            GetType(BadPricesException), GetType(BadStopsException), GetType(BadStopsException), GetType(NoMoneyException)}
        EachThrows(info, expected, Array.ConvertAll(orders, Function(o) New Func(Of MT3APIWrapped, RetEnum)(Function(a) a.SendOrder(o))))
        api = LoggedIn(info)
        ' None of the refused orders opened a trade.
        Assert.Empty(api.GetOpenTrades(Nothing))
        api.Dispose()
    End Sub

    <Fact>
    Public Sub OrderChangesRejectBadTicketsStopsVolumesAndPrices()
        Dim info As DemoAccountInfo
        Dim api As MT3APIWrapped = LoggedIn(info)
        Dim q As Double() = Quote(api, "EURUSD")
        Dim position As SendOrderInfo = Order(OPEnum.OP_BUY, 10, q(1)), pending As SendOrderInfo = Order(OPEnum.OP_BUY_LIMIT, 10, q(1) - 0.01)
        api.SendOrder(position)
        api.SendOrder(pending)
        api.Dispose()
        ' In order: cancelling a market position, an unknown ticket, a buy's stop loss above the
        ' bid, a limit's take profit below its price, closing 11 of 10, closing at a stale price,
        ' closing a pending order, and closing a position against a pending one.
        Dim calls As Func(Of MT3APIWrapped, RetEnum)() = {
            Function(a) a.CancelStopLimitOrder(position.Order),
            Function(a) a.ModifyOrder(pending.Order + 1000, 0, 0, 0),
            Function(a) a.ModifyOrder(position.Order, 0, q(0) + 0.001, 0),
            Function(a) a.ModifyOrder(pending.Order, pending.Price, 0, pending.Price - 0.001),
            Function(a) a.CloseOrder(position.Order, q(0), 11),
            Function(a) a.CloseOrder(position.Order, q(0) + 0.01, 10),
            Function(a) a.CloseOrder(pending.Order, q(0), 10),
            Function(a) a.CloseByOrder(position.Order, pending.Order)}
        Dim expected As Type() = {GetType(InvalidDataException), GetType(InvalidDataException),
            GetType(BadStopsException), GetType(BadStopsException), GetType(InvalidVolumeException),
            GetType(PriceChangedException), GetType(InvalidDataException), GetType(InvalidDataException)}
        EachThrows(info, expected, calls)
        api = LoggedIn(info)
        Dim user As BriefUserInfo
        ' Both trades survive the refused changes, and the balance is untouched.
        Assert.Equal(2, api.GetOpenTrades(user).Length)
        Assert.Equal(info.Balance, user.Balance)
        api.Dispose()
    End Sub

End Class
