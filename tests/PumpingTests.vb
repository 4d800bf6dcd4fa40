Imports System.Reflection
Imports MT3API.MT3APIWrapped

Public Class PumpingTests

    <Fact>
    Public Sub WatchedSymbolsGetTicksAndARemovedOneNone()
        Dim api As MT3APIWrapped = Connected()
        ' Watching starts before pumping, so no early message is missed.
        Dim received = Watch(api)
        api.AddSymbol("EURUSD")
        api.AddSymbol("USDJPY")
        api.SetPumpingMode()
        Assert.True(api.IsPumping)
        Assert.True(WaitFor(received, UpdateEnum.UPDATE_BIDASK))
        ' Ticks arrive in non-decreasing CTM order, each with a positive bid below its ask.
        Dim ticks As TickInfo() = api.GetUpdatedTickInfo()
        Assert.Contains(ticks, Function(t) t.Symbol = "USDJPY")
        For i As Integer = 0 To ticks.Length - 1
            Assert.Contains(ticks(i).Symbol, {"EURUSD", "USDJPY"})
            Assert.True(ticks(i).Ask > ticks(i).Bid AndAlso ticks(i).Bid > 0)
            If i > 0 Then Assert.True(ticks(i - 1).CTM <= ticks(i).CTM)
        Next
        api.RemoveSymbol("USDJPY")
        ' Drains the ticks queued before the removal, so the next batch holds only later ones.
        api.GetUpdatedTickInfo()
        ' Two messages are awaited because the first may have been raised before the drain; the
        ' second carries ticks from after it.
        Assert.True(WaitFor(received, UpdateEnum.UPDATE_BIDASK) AndAlso WaitFor(received, UpdateEnum.UPDATE_BIDASK))
        ticks = api.GetUpdatedTickInfo()
        Assert.NotEmpty(ticks)
        Assert.All(ticks, Sub(t) Assert.Equal("EURUSD", t.Symbol))
        api.Dispose()
    End Sub

    <Fact>
    Public Sub SymbolsMustBeKnownAndWatched()
        Dim api As New MT3APIWrapped
        Assert.Throws(Of NoConnectException)(Function() api.AddSymbol("EURUSD"))
        api.Connect("localhost", 443)
        Assert.Throws(Of InvalidDataException)(Function() api.AddSymbol("XXXYYY"))
        ' Removing a symbol that is not watched is refused, just like an unknown symbol.
        Assert.Throws(Of InvalidDataException)(Function() api.RemoveSymbol("EURUSD"))
        api.Dispose()
    End Sub

    <Fact>
    Public Sub ALineAddedToTheNewsFileArrivesAsNews()
        ' The news feed is the file named by MTAPI_NEWS. When that is unset, a temp file is named
        ' in this process's environment before connecting.
        Dim feed As String = Environment.GetEnvironmentVariable("MTAPI_NEWS")
        If feed Is Nothing Then
            feed = IO.Path.GetTempFileName()
            Environment.SetEnvironmentVariable("MTAPI_NEWS", feed)
        End If
        Dim api As MT3APIWrapped = Connected()
        Dim received = Watch(api)
        api.SetPumpingMode()
        ' The tick count makes the body unique, so Find picks this test's item out of any earlier
        ' lines.
        Dim body As String = "The bank keeps its rates at " & Now.Ticks
        ' One line per item, with topic, keywords and body separated by tabs.
        IO.File.AppendAllText(feed, "Rates hold" & vbTab & "rates, bank" & vbTab & body & vbLf)
        Assert.True(WaitFor(received, UpdateEnum.UPDATE_NEWS))
        Dim item As NewsTopic = Array.Find(api.GetLastNews(), Function(n) n.Body = body)
        Assert.Equal("Rates hold", item.Topic)
        Assert.Equal("rates, bank", item.Keywords)
        Assert.Equal(body.Length, item.Len)
        Assert.NotEmpty(item.CTM)
        ' Each item is returned once, so a second call right away comes back empty.
        Assert.Empty(api.GetLastNews())
        Assert.Equal(body, api.GetNewsBody(item.Key))
        ' An unknown key gives an empty string, not an exception.
        Assert.Equal("", api.GetNewsBody(item.Key + 1000))
        api.Dispose()
    End Sub

    <Fact>
    Public Sub TheWelcomeMailArrivesAtTheFirstLogin()
        Dim api As MT3APIWrapped = Connected()
        Dim path As String = Nothing, length As Integer
        ' Before any login there is no mail: the call returns RET_OK_NONE and an empty path.
        Assert.Equal(RetEnum.RET_OK_NONE, api.GetLastMail(path, length))
        Assert.Equal("", path)
        Dim info As DemoAccountInfo = NewAccount(api)
        api.Login(info.Login, info.Password)
        Dim received = Watch(api)
        api.SetPumpingMode()
        Assert.True(WaitFor(received, UpdateEnum.UPDATE_MAIL))
        Assert.Equal(RetEnum.RET_OK, api.GetLastMail(path, length))
        ' length is the length of the path, not of the mail text.
        Assert.Equal(path.Length, length)
        Assert.StartsWith(IO.Path.GetTempPath(), path)
        Dim text As String = IO.File.ReadAllText(path)
        ' The mail repeats NewAccount's login, name, leverage 100 written as 1:100, and balance
        ' with two decimals.
        For Each detail As String In {info.Login.ToString(), info.Name, "1:100", "10000.00"}
            Assert.Contains(detail, text)
        Next
        api.Dispose()
    End Sub

    <Fact>
    Public Sub ATradeRaisesUpdateTrades()
        Dim api As MT3APIWrapped = LoggedIn()
        Dim received = Watch(api)
        api.SetPumpingMode()
        Dim order As SendOrderInfo
        ' A one-hundredth-lot buy limit at 0.5 stays pending, and placing it is enough to raise
        ' UPDATE_TRADES.
        order.Symbol = "EURUSD" : order.Cmd = OPEnum.OP_BUY_LIMIT : order.Volume = 1 : order.Price = 0.5
        api.SendOrder(order)
        Assert.True(WaitFor(received, UpdateEnum.UPDATE_TRADES))
        api.Dispose()
    End Sub

    ''' <summary>Sets pumping mode with EURUSD watched and waits for its first tick.</summary>
    Private Shared Function PumpingEURUSD(ByVal api As MT3APIWrapped) As Concurrent.BlockingCollection(Of UpdateEnum)
        Dim received = Watch(api)
        api.AddSymbol("EURUSD")
        api.SetPumpingMode()
        Assert.True(WaitFor(received, UpdateEnum.UPDATE_BIDASK))
        Return received
    End Function

    <Fact>
    Public Sub DisconnectEndsPumpingOnceAndDisposeEndsItsThread()
        Dim api As MT3APIWrapped = Connected()
        Dim received = PumpingEURUSD(api)
        ' Disconnect raises END_PUMPING once and then nothing more, yet the pumping thread lives
        ' on until Dispose.
        api.Disconnect()
        Assert.True(WaitFor(received, UpdateEnum.END_PUMPING))
        Threading.Thread.Sleep(2000)
        Assert.Empty(received)
        ' Reads the private _PumpingThread field by name, so renaming that field breaks this test.
        Dim thread As Threading.Thread = GetType(MT3APIWrapped).GetField("_PumpingThread", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(api)
        Assert.True(thread.IsAlive)
        api.Dispose()
        Assert.True(thread.Join(5000))
    End Sub

    <Fact>
    Public Sub DisablePumpingModeStopsTheMessages()
        Dim api As MT3APIWrapped = Connected()
        Dim received = PumpingEURUSD(api)
        api.DisablePumpingMode()
        Assert.False(api.IsPumping)
        ' The pause lets messages already under way arrive; they are then drained before the
        ' silence is checked.
        Threading.Thread.Sleep(500)
        While received.TryTake(Nothing) : End While
        Threading.Thread.Sleep(2500)
        Assert.Empty(received)
        api.Dispose()
    End Sub

End Class
