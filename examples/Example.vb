Imports MT3API.MT3APIWrapped

''' <summary>
''' Shows the library's jobs in turn and prints what comes back.
''' Arguments, all optional: server port name leverage balance.
''' </summary>
Module Example

    Const Symbol As String = "EURUSD"
    WithEvents Api As MT3APIWrapped

    ''' <summary>Runs one step; a failing call prints its exception and the program goes on.</summary>
    Sub Run(ByVal Title As String, ByVal Job As Action)
        If Title <> "" Then Console.WriteLine("== " & Title)
        ' An empty title prints no header, which the pumping handler relies on. Catching every
        ' exception keeps the steps independent: a failed step leaves its shared values unset, and
        ' the later steps still run, usually failing in turn.
        Try
            Job()
        Catch ex As Exception
            Console.WriteLine("   failed: " & ex.GetType().Name & ": " & ex.Message)
        End Try
    End Sub

    Function Arg(ByVal args As String(), ByVal index As Integer, ByVal fallback As String) As String
        ' When args has no entry at index, the fallback is returned; with only a server given,
        ' index 1 yields "443". An argument given as an empty string is kept, not replaced.
        Return If(args.Length > index, args(index), fallback)
    End Function

    Function Order(ByVal Cmd As OPEnum, ByVal Volume As Integer, ByVal Price As Double) As SendOrderInfo
        ' Assigns through the function's implicit return variable, so SL, TP and Order keep their
        ' defaults until SendOrder writes the ticket into Order. Volume counts hundredths of a
        ' lot, so 10 is 0.1 lot.
        Order.Symbol = Symbol : Order.Cmd = Cmd : Order.Volume = Volume : Order.Price = Price
    End Function

    Sub PrintTrades(ByVal records As TradeRecord())
        For Each r As TradeRecord In records
            ' Dividing Volume by 100 prints lots, so 10 shows as 0.1. Close_Time is whole seconds
            ' turned into a date.
            Console.WriteLine("   #{0} {1} {2} {3} at {4} SL {5} TP {6}, close {7} at {8}, profit {9}", r.Order, r.Cmd, _
                              r.Volume / 100, r.Symbol, r.Open_Price, r.SL, r.TP, IntTimeToDateTime(r.Close_Time), r.Close_Price, r.Profit)
        Next
    End Sub

    Sub OnPumpingMessage(ByVal Kind As UpdateEnum) Handles Api.OnPumpingMessage
        Console.WriteLine("   pumping message: " & Kind.ToString())
        ' Wrapped in Run with no title, so a failure while fetching the update is printed rather
        ' than escaping the event handler.
        Run("", Sub()
                    Select Case Kind
                        Case UpdateEnum.UPDATE_BIDASK
                            For Each t As TickInfo In Api.GetUpdatedTickInfo()
                                Console.WriteLine("     tick {0} {1} bid {2} ask {3}", IntTimeToDateTime(t.CTM), t.Symbol, t.Bid, t.Ask)
                            Next
                        Case UpdateEnum.UPDATE_NEWS
                            For Each n As NewsTopic In Api.GetLastNews()
                                Console.WriteLine("     news {0} {1} [{2}]: {3}", n.CTM, n.Topic, n.Keywords, Api.GetNewsBody(n.Key))
                            Next
                        Case UpdateEnum.UPDATE_MAIL
                            Dim path As String = Nothing, length As Integer
                            ' GetLastMail fills path through its ByRef argument, and the mail text
                            ' is then read from that file.
                            Api.GetLastMail(path, length)
                            Console.WriteLine("     mail " & path & vbLf & IO.File.ReadAllText(path))
                        Case UpdateEnum.UPDATE_TRADES
                            ' Nothing is passed for the account summary, since only the trade
                            ' count is printed.
                            Console.WriteLine("     open trades: " & Api.GetOpenTrades(Nothing).Length)
                    End Select
                End Sub)
    End Sub

    Sub Main(ByVal args As String())
        ' The step lambdas capture these locals, so a value one step sets, such as the quote or a
        ' ticket, is what later steps read. After a failed step the value stays zero.
        Dim info As DemoAccountInfo, bid, ask As Double, position, pending As SendOrderInfo
        ' Taken before any order, so the history step's window covers every trade of this run.
        Dim started As Integer = DateTimeToIntTime(Date.UtcNow)
        ' These conversions run outside Run, so a non-numeric leverage or balance argument ends
        ' the program before the first step.
        info.Name = Arg(args, 2, "Ann Smith") : info.Leverage = CInt(Arg(args, 3, "100")) : info.Balance = CDbl(Arg(args, 4, "10000"))
        ' Assigning the WithEvents field is what attaches the OnPumpingMessage handler.
        Api = New MT3APIWrapped
        Run("Version", Sub() Console.WriteLine("   " & Api.GetVersion()))
        Run("Working directory", Sub() Console.WriteLine("   " & IO.Path.GetTempPath() & ": " & Api.SetWorkingDirectory(IO.Path.GetTempPath()).ToString()))
        Run("Connect", Sub() Console.WriteLine("   " & Api.Connect(Arg(args, 0, "localhost"), CInt(Arg(args, 1, "443"))).ToString() & ", connected: " & Api.IsConnected))
        Run("Open a demo account", Sub()
                                       ' Fills info's login and passwords, which the login step
                                       ' then reads.
                                       Api.OpenDemoAccount(info)
                                       Console.WriteLine("   login {0}, password {1}, phone password {2}", info.Login, info.Password, info.PhonePassword)
                                   End Sub)
        Run("Log in", Sub() Console.WriteLine("   " & Api.Login(info.Login, info.Password).ToString() & ", logged in: " & Api.IsLoggedIn))
        Run("Change the password", Sub() Console.WriteLine("   " & Api.ChangePassword(info.Password & "2").ToString()))
        Run("Securities", Sub()
                              ' GetSecurities stays empty until a refresh.
                              Api.RefreshSecurities()
                              For Each s As ConSecurity In Api.GetSecurities()
                                  Console.WriteLine("   {0} {1}: digits {2}, point {3}, contract {4}, spread {5}", s.Name, s.Description, s.Digits, s.Point, s.Contract, s.Spread)
                              Next
                          End Sub)
        Run("Quote " & Symbol, Sub()
                                   ' The 1 is a volume, and zero is refused. The ask found here
                                   ' prices both the buy and the limit below it.
                                   Api.GetCurrentRate(Symbol, 1, bid, ask)
                                   Console.WriteLine("   bid {0} ask {1}", bid, ask)
                               End Sub)
        Run("H1 bars " & Symbol, Sub()
                                     ' Starts four hours back in UTC. The first bar begins at the
                                     ' period boundary at or before that time.
                                     For Each r As RateInfo In Api.GetHistoricalRates(Symbol, PeriodEnum.PERIOD_H1, Date.UtcNow.AddHours(-4))
                                         Console.WriteLine("   {0} open {1} low {2} high {3} close {4} ({5} samples)", r.CTMDateTime, r.Open, r.Low, r.High, r.Close, r.Vol)
                                     Next
                                 End Sub)
        Run("Buy 0.1 lot", Sub()
                               position = Order(OPEnum.OP_BUY, 10, ask)
                               Console.WriteLine("   " & Api.SendOrder(position).ToString() & ", ticket " & position.Order)
                           End Sub)
        Run("Place a buy limit", Sub()
                                     ' A buy limit must sit below the ask, here by 0.005.
                                     pending = Order(OPEnum.OP_BUY_LIMIT, 10, ask - 0.005)
                                     Console.WriteLine("   " & Api.SendOrder(pending).ToString() & ", ticket " & pending.Order)
                                 End Sub)
        Run("Open trades and account", Sub()
                                           Dim user As BriefUserInfo
                                           PrintTrades(Api.GetOpenTrades(user))
                                           Console.WriteLine("   {0} {1} ({2}): balance {3}, profit {4}, equity {5}, margin {6}, free margin {7}, leverage 1:{8}", _
                                                             user.Login, user.Name, user.Company, user.Balance, user.Profit, user.Equity, user.Margin, user.FreeMargin, user.Leverage)
                                       End Sub)
        ' Price 0, with stops 0.01 on each side of the earlier bid. A buy's stop loss above the
        ' bid is refused.
        Run("Modify the position's stops", Sub() Console.WriteLine("   " & Api.ModifyOrder(position.Order, 0, bid - 0.01, bid + 0.01).ToString()))
        Run("Cancel the buy limit", Sub() Console.WriteLine("   " & Api.CancelStopLimitOrder(pending.Order).ToString()))
        Run("Close the position", Sub()
                                      ' Requotes first, because closing at a price that no longer
                                      ' matches the bid is refused.
                                      Api.GetCurrentRate(Symbol, 1, bid, ask)
                                      Console.WriteLine("   " & Api.CloseOrder(position.Order, bid, position.Volume).ToString() & " at " & bid)
                                  End Sub)
        Run("History", Sub() PrintTrades(Api.GetTradeHistory(started, DateTimeToIntTime(Date.UtcNow))))
        Run("Pumping for 5 seconds", Sub()
                                         ' The symbol is watched before pumping starts so that
                                         ' ticks arrive, and during the sleep the handler prints
                                         ' each message.
                                         Api.AddSymbol(Symbol)
                                         Console.WriteLine("   " & Api.SetPumpingMode() & ", pumping: " & Api.IsPumping)
                                         Threading.Thread.Sleep(5000)
                                     End Sub)
        Run("Disable pumping", Sub()
                                   Api.DisablePumpingMode()
                                   Console.WriteLine("   pumping: " & Api.IsPumping)
                               End Sub)
        Run("Disconnect", Sub() Console.WriteLine("   " & Api.Disconnect().ToString() & ", connected: " & Api.IsConnected))
        ' Comes last, since disposing ends the session and its pumping thread.
        Run("Dispose", Sub() Api.Dispose())
    End Sub

End Module
