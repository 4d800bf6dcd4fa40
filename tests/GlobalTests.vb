''' <summary>
''' Checks the time helpers and the Windows Sockets start-up. Times convert both ways as whole
''' seconds from the Unix epoch, negative ones included, up to Integer.MaxValue; one second past
''' that overflows. Startup reports the requested version and pairs with one successful cleanup. An
''' extra cleanup, or a request for version &amp;H1, fails.
''' </summary>
Public Class GlobalTests

    <Fact>
    Public Sub TimesConvertBothWays()
        Assert.Equal(#1970-01-02#, IntTimeToDateTime(86400))
        Assert.Equal(#12/31/1969 11:00:00 PM#, IntTimeToDateTime(-3600))
        Assert.Equal(1700000000, DateTimeToIntTime(IntTimeToDateTime(1700000000)))
        Assert.Equal(-86400, DateTimeToIntTime(#12/31/1969#))
        Assert.Equal(Integer.MaxValue, DateTimeToIntTime(#1/19/2038 3:14:07 AM#))
        Assert.Throws(Of OverflowException)(Function() DateTimeToIntTime(#1/19/2038 3:14:08 AM#))
    End Sub

    <Fact>
    Public Sub WindowsSocketsStartAndCleanUp()
        Dim data As WSAData
        Assert.Equal(0, WSAStartup(WS_VERSION_REQD, data))
        Assert.Equal(CShort(WS_VERSION_REQD), data.wVersion)
        Assert.NotEmpty(data.szDescription)
        Assert.True(data.wMaxSockets >= MIN_SOCKETS_REQD)
        Assert.Equal(0, WSACleanup())
        Assert.Equal(-1, WSACleanup())
        Assert.Equal(10092, WSAStartup(&H1, data))
    End Sub

End Class
