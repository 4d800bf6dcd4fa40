Imports System.Collections.Concurrent

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Sessions on the stand-in server for the tests: one stand-in process, so the tests run one at
''' a time.
''' </summary>
Module Sessions

    Function Connected() As MT3APIWrapped
        Dim api As New MT3APIWrapped
        api.SetWorkingDirectory(IO.Path.GetTempPath())
        api.Connect("localhost", 443)
        Return api
    End Function

    Function NewAccount(ByVal api As MT3APIWrapped) As MT3APIWrapped.DemoAccountInfo
        Dim info As MT3APIWrapped.DemoAccountInfo
        info.Name = "Ann Smith" : info.Leverage = 100 : info.Balance = 10000
        api.OpenDemoAccount(info)
        Return info
    End Function

    ''' <summary>A new session logged in to the account, or to a new one when none is given.</summary>
    Function LoggedIn(Optional ByRef Info As MT3APIWrapped.DemoAccountInfo = Nothing) As MT3APIWrapped
        Dim api As MT3APIWrapped = Connected()
        If Info.Login = 0 Then Info = NewAccount(api)
        api.Login(Info.Login, Info.Password)
        Return api
    End Function

    Function Quote(ByVal api As MT3APIWrapped, ByVal Symbol As String) As Double()
        Dim bid, ask As Double
        api.GetCurrentRate(Symbol, 1, bid, ask)
        Return {bid, ask}
    End Function

    ''' <summary>Collects the session's pumping messages.</summary>
    Function Watch(ByVal api As MT3APIWrapped) As BlockingCollection(Of MT3APIWrapped.UpdateEnum)
        Dim received As New BlockingCollection(Of MT3APIWrapped.UpdateEnum)
        AddHandler api.OnPumpingMessage, Sub(kind) received.Add(kind)
        Return received
    End Function

    ''' <summary>Waits up to ten seconds for a message of the kind, dropping the others.</summary>
    Function WaitFor(ByVal received As BlockingCollection(Of MT3APIWrapped.UpdateEnum), ByVal kind As MT3APIWrapped.UpdateEnum) As Boolean
        Dim deadline As Date = Now.AddSeconds(10), taken As MT3APIWrapped.UpdateEnum
        While received.TryTake(taken, CInt(Math.Max(0, (deadline - Now).TotalMilliseconds)))
            If taken = kind Then Return True
        End While
        Return False
    End Function

End Module
