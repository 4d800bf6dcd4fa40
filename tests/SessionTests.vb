Imports MT3API.MT3APIWrapped

Public Class SessionTests

    <Fact>
    Public Sub SessionRunsFromCreateToDispose()
        Dim api As New MT3APIWrapped
        ' Works before Connect and needs only a new session.
        Assert.True(api.GetVersion() > 0)
        api.SetWorkingDirectory(IO.Path.GetTempPath())
        api.Connect("localhost", 443)
        Assert.True(api.IsConnected)
        Dim info As DemoAccountInfo = NewAccount(api)
        Assert.True(info.Login > 0)
        Assert.NotEmpty(info.Password)
        Assert.NotEmpty(info.PhonePassword)
        api.Login(info.Login, info.Password)
        Assert.True(api.IsLoggedIn)
        ' The change outlives the session: after reconnecting, the old password is refused and the
        ' new one accepted.
        api.ChangePassword("new secret")
        api.Disconnect()
        ' Disconnect clears both flags.
        Assert.False(api.IsLoggedIn Or api.IsConnected)
        api.Connect("localhost", 443)
        Assert.Throws(Of BadAccountInfoException)(Function() api.Login(info.Login, info.Password))
        api.Login(info.Login, "new secret")
        Assert.True(api.IsLoggedIn)
        api.Dispose()
    End Sub

    <Fact>
    Public Sub NewThrowsWhenNoSessionIsLeft()
        Dim made As New List(Of MT3APIWrapped)
        ' Sessions are made until the constructor fails, which shows there is a limited supply of
        ' socket handles.
        Dim ex As MT3Exception = Assert.Throws(Of MT3Exception)(Sub()
                                                                    Do
                                                                        made.Add(New MT3APIWrapped)
                                                                    Loop
                                                                End Sub)
        Assert.Equal("Unable to create socket handle.", ex.Message)
        Assert.NotEmpty(made)
        ' Disposing every session returns its handle, so a new session can be made again.
        made.ForEach(Sub(api) api.Dispose())
        made(0) = New MT3APIWrapped
        made(0).Dispose()
    End Sub

    <Fact>
    Public Sub FailingCallThrowsTheTypeOfItsCodeWithItsDescription()
        Dim api As New MT3APIWrapped
        ' A failing call throws the subclass for its return code, with that code's description as
        ' the message.
        Dim ex As MT3Exception = Assert.Throws(Of InvalidDataException)(Function() api.SetWorkingDirectory("/no/such/folder"))
        Assert.Equal(GetErrorDescription(RetEnum.RET_INVALID_DATA), ex.Message)
        Assert.NotEqual(GetErrorDescription(RetEnum.RET_NO_CONNECT), ex.Message)
        ' A code without a description of its own gets a text containing "unknown".
        Assert.Contains("unknown", GetErrorDescription(24))
        api.Dispose()
    End Sub

    <Fact>
    Public Sub ConnectNeedsAServerAndAPortInRange()
        Dim api As New MT3APIWrapped
        Assert.Throws(Of InvalidDataException)(Function() api.Connect("", 443))
        ' Ports 1 to 65535 are accepted. Port 0, port 65536 and an empty server are refused, and
        ' the session stays unconnected.
        Assert.Throws(Of InvalidDataException)(Function() api.Connect("localhost", 0))
        Assert.Throws(Of InvalidDataException)(Function() api.Connect("localhost", 65536))
        Assert.False(api.IsConnected)
        api.Connect("localhost", 65535)
        api.Dispose()
    End Sub

    <Fact>
    Public Sub AccountCallsNeedAConnectionALoginAndValidData()
        Dim api As New MT3APIWrapped
        Dim info As DemoAccountInfo
        info.Name = "Ann" : info.Leverage = 100 : info.Balance = 1000
        ' The connection is checked before anything else, even before the account data.
        Assert.Throws(Of NoConnectException)(Function() api.OpenDemoAccount(info))
        Assert.Throws(Of NoConnectException)(Function() api.Login(1, "x"))
        api.Connect("localhost", 443)
        ' A password change while connected but not logged in fails for lack of rights.
        Assert.Throws(Of NotEnoughRightsException)(Function() api.ChangePassword("x"))
        Dim noName As DemoAccountInfo = info, noLeverage As DemoAccountInfo = info, noBalance As DemoAccountInfo = info
        ' Each copy breaks one field, and an empty name, zero leverage and zero balance are each
        ' refused.
        noName.Name = "" : noLeverage.Leverage = 0 : noBalance.Balance = 0
        For Each wrong As DemoAccountInfo In {noName, noLeverage, noBalance}
            Assert.Throws(Of InvalidDataException)(Function() api.OpenDemoAccount(wrong))
        Next
        info = NewAccount(api)
        ' A wrong login and a wrong password fail alike, and both leave the session logged out.
        Assert.Throws(Of BadAccountInfoException)(Function() api.Login(info.Login + 1000, info.Password))
        Assert.Throws(Of BadAccountInfoException)(Function() api.Login(info.Login, info.Password & "x"))
        Assert.False(api.IsLoggedIn)
        api.Login(info.Login, info.Password)
        ' An empty new password is refused even when logged in.
        Assert.Throws(Of InvalidDataException)(Function() api.ChangePassword(""))
        api.Dispose()
    End Sub

End Class
