' Wraps the native mtapi.dll trading API in one class that owns a single native handle, which the
' constructor creates and Dispose frees, and passes it to every per-instance call. Each public
' method forwards to a private DllImport entry point, and CheckException turns any code other than
' RET_OK or RET_OK_NONE into a typed exception. List-returning calls copy a native array into
' managed structures with PtrToObjectArray, which also frees the native block. Most calls hold the
' instance lock, and WaitForAnotherCall spaces the five order calls, and separately
' GetCurrentRate, at least five seconds apart. SetPumpingMode runs a hidden form on its own thread
' and raises OnPumpingMessage when the registered window message arrives. Connect, Login and
' SetPumpingMode set public flags that Dispose reads to decide what to undo.
Imports System.Runtime.InteropServices
Public Class MT3APIWrapped

    'Dynamic library interaction
    <DllImport("mtapi.dll", EntryPoint:="MtGetVersion", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtGetVersion() As Integer
    End Function
    ''' <summary>
    ''' No CharSet is given on these imports, so every String argument and String return is
    ''' marshaled as an ANSI string.
    ''' </summary>
    <DllImport("mtapi.dll", EntryPoint:="MtSetWorkingDirectory", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtSetWorkingDirectory(ByVal path As String) As Integer
    End Function
    ''' <summary>
    ''' Returns the native handle that the constructor stores in hSocket; the constructor treats -1
    ''' as failure.
    ''' </summary>
    <DllImport("mtapi.dll", EntryPoint:="MtCreate", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtCreate() As Integer
    End Function
    ''' <summary>
    ''' Releases the handle from MtCreate; Dispose calls it last, after pumping and the connection
    ''' have been shut down.
    ''' </summary>
    <DllImport("mtapi.dll", EntryPoint:="MtDelete", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtDelete(ByVal handle As Integer) As Integer
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtConnect", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtConnect(ByVal handle As Integer, ByVal server As String, ByVal port As Integer) As Integer
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtDisconnect", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtDisconnect(ByVal handle As Integer) As Integer
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtLogin", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtLogin(ByVal handle As Integer, ByVal login As Integer, ByVal password As String) As Integer
    End Function
    ''' <summary>
    ''' The structure is passed by reference, so values the native side writes into it reach the
    ''' caller through OpenDemoAccount's ByRef parameter.
    ''' </summary>
    <DllImport("mtapi.dll", EntryPoint:="MtOpenDemoAccount", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtOpenDemoAccount(ByVal handle As Integer, ByRef info As DemoAccountInfo) As Integer
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtChangePassword", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtChangePassword(ByVal handle As Integer, ByVal newpass As String) As Integer
    End Function
    ''' <summary>
    ''' Returns a pointer to a native array and writes its element count into count;
    ''' PtrToObjectArray copies the elements and frees the block with FreeCoTaskMem, and the other
    ''' IntPtr-returning imports below are used the same way.
    ''' </summary>
    <DllImport("mtapi.dll", EntryPoint:="MtGetRates", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtGetRates(ByVal handle As Integer, ByVal symbol As String, ByVal period As Integer, ByVal fromtime As Integer, ByRef count As Integer) As IntPtr
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtGetTrades", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtGetTrades(ByVal handle As Integer) As Integer
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtGetTradeRecords", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtGetTradeRecords(ByVal handle As Integer, ByRef bui As BriefUserInfo, ByRef items As Integer) As IntPtr
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtGetTradeHistory", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtGetTradeHistory(ByVal handle As Integer, ByVal fromtime As Integer, ByVal totime As Integer, ByRef items As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' For a String return the marshaler copies the native text and releases the native buffer with
    ''' CoTaskMemFree, so the native side must allocate it with that allocator.
    ''' </summary>
    <DllImport("mtapi.dll", EntryPoint:="MtGetNewsBody", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtGetNewsBody(ByVal handle As Integer, ByVal key As Integer) As String
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtGetPrices", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtGetPrices(ByVal handle As Integer, ByVal symbol As String, ByVal lots As Integer, ByRef bid As Double, ByRef ask As Double) As Integer
    End Function
    ''' <summary>
    ''' The structure travels by reference with its packed layout, so the native side reads the
    ''' order fields from the caller's copy and can write back into it.
    ''' </summary>
    <DllImport("mtapi.dll", EntryPoint:="MtSendOrder", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtSendOrder(ByVal handle As Integer, ByRef soi As SendOrderInfo) As Integer
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtDeleteOrder", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtDeleteOrder(ByVal handle As Integer, ByVal order As Integer) As Integer
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtModifyOrder", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtModifyOrder(ByVal handle As Integer, ByVal order As Integer, ByVal price As Double, ByVal sl As Double, ByVal tp As Double) As Integer
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtCloseOrder", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtCloseOrder(ByVal handle As Integer, ByVal order As Integer, ByVal price As Double, ByVal volume As Integer) As Integer
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtCloseByOrder", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtCloseByOrder(ByVal handle As Integer, ByVal order As Integer, ByVal byorder As Integer) As Integer
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtRefreshSecurities", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtRefreshSecurities(ByVal handle As Integer) As Integer
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtGetSecurities", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtGetSecurities(ByVal handle As Integer, ByRef items As Integer) As IntPtr
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtAddSymbol", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtAddSymbol(ByVal handle As Integer, ByVal symbol As String) As Integer
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtHideSymbol", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtHideSymbol(ByVal handle As Integer, ByVal symbol As String) As Integer
    End Function
    ''' <summary>
    ''' Hands the native side a window handle and the registered message id;
    ''' PumpingMsgSubclass_CallBackProc matches incoming messages against that same id.
    ''' </summary>
    <DllImport("mtapi.dll", EntryPoint:="MtSetPumpingMode", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtSetPumpingMode(ByVal handle As Integer, ByVal destwnd As IntPtr, ByVal eventmsg As UInt32) As Integer
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtGetUpdatedTickInfo", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtGetUpdatedTickInfo(ByVal handle As Integer, ByRef items As Integer) As IntPtr
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtGetLastNews", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtGetLastNews(ByVal handle As Integer, ByRef items As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' Both path and lenofpath are ByRef, so values written by the native side come back to
    ''' GetLastMail's caller.
    ''' </summary>
    <DllImport("mtapi.dll", EntryPoint:="MtGetLastMail", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtGetLastMail(ByVal handle As Integer, ByRef path As String, ByRef lenofpath As Integer) As Integer
    End Function
    <DllImport("mtapi.dll", EntryPoint:="MtGetErrorDescription", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function MtGetErrorDescription(ByVal errorcode As Integer) As String
    End Function

    'Variables to track failed connections
    Public var_IsConnected As Boolean
    ''' <summary>
    ''' Raised from PumpingMsgSubclass_CallBackProc with the update kind taken from the message's
    ''' WParam.
    ''' </summary>
    Public Event OnPumpingMessage(ByVal PumpingMessageType As UpdateEnum)
    ''' <summary>
    ''' Created in SetPumpingMode on the hidden form's handle; its CallBackProc event feeds
    ''' PumpingMsgSubclass_CallBackProc, and DisablePumpingMode releases it and sets it back to
    ''' Nothing.
    ''' </summary>
    Dim WithEvents PumpingMsgSubclass As velviTro.SubClassing
    ''' <summary>
    ''' Hidden form created on _PumpingThread; SetPumpingMode polls this field until its window
    ''' handle exists, and DisablePumpingMode closes it.
    ''' </summary>
    Dim WithEvents _frmMsg As System.Windows.Forms.Form
    ''' <summary>
    ''' This class sets it after MtSetPumpingMode succeeds and clears it in DisablePumpingMode;
    ''' Dispose reads it to decide whether to stop pumping.
    ''' </summary>
    Public var_IsPumping As Boolean
    ''' <summary>
    ''' In this class it is set by a successful Login and cleared only by a successful Disconnect.
    ''' </summary>
    Public var_IsLoggedIn As Boolean
    ''' <summary>
    ''' Zero until SetPumpingMode registers the message; the callback compares each incoming message
    ''' id against this value.
    ''' </summary>
    Dim MetaTraderAPI_Pumping_Message As UInt32

    ''' <summary>
    ''' Native handle from MtCreate, passed to every per-instance native call until Dispose frees it
    ''' with MtDelete.
    ''' </summary>
    Private hSocket As Integer
    ''' <summary>
    ''' Both start at DateTime's default value, so the first throttled call does not wait. _LastCall
    ''' is shared by the five order calls, while GetCurrentRate keeps its own timer, so price
    ''' queries and order calls do not delay each other.
    ''' </summary>
    Dim _LastCall, _GetCurrentRateLastCall As DateTime

#Region "Defined Enumerations to support MT3APIWrapped"

    'Return codes enum
    Enum RetEnum As Integer
        ''' <summary>
        ''' Values count up from 0 to 23 in this order and are compared directly with the native
        ''' return codes; CheckException maps each non-success value to its own exception and
        ''' anything outside 0 to 23 to UnknownException.
        ''' </summary>
        RET_OK = 0
        RET_OK_NONE
        RET_ERROR
        RET_INVALID_DATA
        RET_TECH_PROBLEM
        RET_ACCOUNT_DISABLED
        RET_BAD_ACCOUNT_INFO
        RET_TIMEOUT
        RET_BAD_PRICES
        RET_MARKET_CLOSED
        RET_TRADE_DISABLE
        RET_NO_MONEY
        RET_PRICE_CHANGED
        RET_OFFQUOTES
        RET_BROKER_BUSY
        RET_OLD_VERSION
        RET_MULTI_CONNECT
        RET_NO_CONNECT
        RET_NOT_ENOUGH_RIGHTS
        RET_BAD_STOPS
        RET_SKIPPED
        RET_TOO_FREQUENT
        RET_INVALID_VOLUME
        RET_INVALID_HANDLE
    End Enum

    'Operation enum
    Enum OPEnum As Byte
        ''' <summary>
        ''' Declared As Byte, so a Cmd field takes exactly one byte in TradeRecord and
        ''' SendOrderInfo; values run 0 to 7.
        ''' </summary>
        OP_BUY = 0
        OP_SELL
        OP_BUY_LIMIT
        OP_SELL_LIMIT
        OP_BUY_STOP
        OP_SELL_STOP
        OP_BALANCE
        OP_CREDIT
    End Enum

    'Periods enum
    Enum PeriodEnum As Integer
        ''' <summary>
        ''' Each value is the period's length in minutes, e.g. H4 = 4 × 60 = 240 and W1 = 7 × 1440 =
        ''' 10080; GetHistoricalRates passes it unchanged to MtGetRates.
        ''' </summary>
        PERIOD_M1 = 1
        PERIOD_M5 = 5
        PERIOD_M15 = 15
        PERIOD_M30 = 30
        PERIOD_H1 = 60
        PERIOD_H4 = 240
        PERIOD_D1 = 1440
        PERIOD_W1 = 10080
    End Enum

    'Update messages enum
    Enum UpdateEnum As Integer
        ''' <summary>
        ''' Values 0 to 4 arrive in the pumping message's WParam and are cast straight to this type,
        ''' so a number outside the range still reaches OnPumpingMessage as an undeclared UpdateEnum
        ''' value.
        ''' </summary>
        UPDATE_BIDASK = 0
        UPDATE_NEWS
        UPDATE_TRADES
        UPDATE_MAIL
        END_PUMPING
    End Enum

#End Region

#Region "Defined Structures to support MT3APIWrapped"
    'Structures, which are used to exchange info between MT3APIWrapped and client 
    'applications

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure BriefUserInfo
        ''' <summary>
        ''' Pack:=1 removes all padding, so every field starts where the previous one ends, e.g.
        ''' Allow_Flags begins right after the one-byte MarginType. Field order, types and string
        ''' sizes must match the native layout exactly.
        ''' </summary>
        Dim Login As Integer
        Dim IsDemo As Integer
        ''' <summary>
        ''' ByValTStr embeds a fixed 64-byte buffer in the record; longer text is cut so that the
        ''' terminating null still fits.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Dim Name As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Dim Company As String
        Dim Balance As Double
        Dim Equity As Double
        Dim Credit As Double
        Dim Margin As Double
        Dim FreeMargin As Double
        Dim Profit As Double
        Dim MarginMode As Integer
        Dim MarginCall As Integer
        Dim MarginType As Byte
        Dim Allow_Flags As Integer
        Dim Leverage As Integer
    End Structure

    ''' <summary>
    ''' Has no StructLayout attribute, so it uses default sequential layout with natural alignment:
    ''' CTM at 0, Symbol at 4, four padding bytes, Bid at 16 and Ask at 24, giving 32 bytes per
    ''' element for PtrToObjectArray to step by.
    ''' </summary>
    Public Structure TickInfo
        Dim CTM As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8)> Dim Symbol As String
        Dim Bid As Double
        Dim Ask As Double
    End Structure

    ''' <summary>
    ''' With Pack:=1 an element is 4 + 4 × 8 + 4 = 40 bytes, so PtrToObjectArray reads bar n at byte
    ''' offset 40 × n.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure RateInfo
        Dim CTM As Integer
        Dim Open As Double
        Dim Low As Double
        Dim High As Double
        Dim Close As Double
        Dim Vol As Integer
        ''' <summary>
        ''' Converts CTM through IntTimeToDateTime on every read; the raw integer stays in CTM.
        ''' </summary>
        ReadOnly Property CTMDateTime() As DateTime
            Get
                Return IntTimeToDateTime(CTM)
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Uses default alignment: Order at 0, Login 4, Symbol 8, Digits 16, Cmd 18, one padding byte,
    ''' Volume 20, Open_Time 24, then four padding bytes so Open_Price starts at 32; the native
    ''' records must use the same layout.
    ''' </summary>
    Public Structure TradeRecord
        Dim Order As Integer
        Dim Login As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8)> Dim Symbol As String
        Dim Digits As Short
        Dim Cmd As OPEnum
        Dim Volume As Integer
        Dim Open_Time As Integer
        Dim Open_Price As Double
        Dim Close_Time As Integer
        Dim Close_Price As Double
        Dim SL As Double
        Dim TP As Double
        Dim Commission As Double
        Dim Agent_Commission As Double
        Dim Storage As Double
        Dim Profit As Double
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>  Dim Comment As String
    End Structure

    ''' <summary>
    ''' Packed to one byte: Req_Code 0, Order 1, Symbol 5, Volume 13, Cmd 17, Price 18, SL 26, TP
    ''' 34, CRC 42, 46 bytes in all. Symbol holds at most 7 characters because its 8-byte buffer
    ''' also keeps the terminating null.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure SendOrderInfo
        Dim Req_Code As Byte
        Dim Order As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8)> Dim Symbol As String
        Dim Volume As Integer
        Dim Cmd As OPEnum
        Dim Price As Double
        Dim SL As Double
        Dim TP As Double
        Dim CRC As Integer
    End Structure

    ''' <summary>
    ''' Passed by reference to MtOpenDemoAccount, so these field sizes fix where the native side
    ''' reads and writes each value; changing one SizeConst shifts every later field.
    ''' </summary>
    Structure DemoAccountInfo
        Dim Login As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> Dim Password As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> Dim PhonePassword As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>  Dim Name As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)>  Dim Group As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Dim Country As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Dim City As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Dim State As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> Dim Zipcode As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Dim Address As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Dim Phone As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Dim Email As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=72)> Dim Unused As String
        Dim Leverage As Integer
        Dim Balance As Double
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=20)> Dim Reserved As String
    End Structure

    ''' <summary>
    ''' From and Subject are fixed 64- and 128-byte buffers stored inside the record, between the
    ''' Time and ToAccount integers and before Readed.
    ''' </summary>
    Structure MailBoxHeader

        Dim Time As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Dim From As String
        Dim ToAccount As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Dim Subject As String
        Dim Readed As Integer
    End Structure

    ''' <summary>
    ''' CTM is a fixed 20-byte text buffer here rather than an integer as in the other records. Body
    ''' is a plain String field, so it is marshaled as a pointer to separate native text, which
    ''' PtrToObjectArray copies and then releases through DestroyStructure.
    ''' </summary>
    Structure NewsTopic

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=20)> Dim CTM As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Dim Topic As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Dim Keywords As String
        Dim Len As Integer
        Dim Body As String
        Dim Key As Integer
        Dim NewKey As Integer
    End Structure

    ''' <summary>
    ''' Twelve Short fields followed by six Integer fields, 48 bytes with no padding; ConSecurity
    ''' embeds seven of these inline, one per Day field.
    ''' </summary>
    Structure ConSession
        Dim Open_Hour As Short
        Dim Open_Min As Short
        Dim Close_Hour As Short
        Dim Close_Min As Short
        Dim Open_Hour2 As Short
        Dim Open_Min2 As Short
        Dim Close_Hour2 As Short
        Dim Close_Min2 As Short
        Dim Open_Hour3 As Short
        Dim Open_Min3 As Short
        Dim Close_Hour3 As Short
        Dim Close_Min3 As Short
        Dim Open As Integer
        Dim Close As Integer
        Dim Open2 As Integer
        Dim Close2 As Integer
        Dim Open3 As Integer
        Dim Close3 As Integer
    End Structure

    ''' <summary>
    ''' Read element by element from the block returned by MtGetSecurities; the seven ConSession
    ''' values are stored inline and Unused is a fixed array of 16 integers, so any size change here
    ''' changes the stride PtrToObjectArray uses.
    ''' </summary>
    Public Structure ConSecurity
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8)> Dim Name As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Dim Description As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8)> Dim Source As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> Dim SecName As String
        Dim Type As Integer
        Dim Logging As Integer
        Dim Indirect As Integer
        Dim Filter As Integer
        Dim Trade As Integer
        Dim Spread As Integer
        Dim ExeMode As Integer
        Dim count As Integer
        Dim Realtime As Integer
        Dim Swap_Type As Integer
        Dim SLong As Double
        Dim SShort As Double
        Dim Digits As Integer
        Dim Contract As Double
        Dim Margin_Mode As Integer
        Dim InitialMargin As Double
        Dim Maintenance As Double
        Dim Hedged As Double
        Dim Margin_Divider As Double
        Dim Point As Double
        Dim Multiply As Double
        Dim Stops As Integer
        Dim TickValue As Double
        Dim TickValue2 As Double
        Dim TickSize As Double
        Dim Starting As Integer
        Dim Expiration As Integer
        Dim Day1 As ConSession
        Dim Day2 As ConSession
        Dim Day3 As ConSession
        Dim Day4 As ConSession
        Dim Day5 As ConSession
        Dim Day6 As ConSession
        Dim Day7 As ConSession
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Dim Unused() As Integer
        Dim NextConSecurity As IntPtr
    End Structure

#End Region


#Region "MT3APICalls"

    ''' <summary>
    ''' Returns the native value as is, with no return-code check.
    ''' </summary>
    Public Function GetVersion() As Integer
        SyncLock Me
            Return MtGetVersion()
        End SyncLock
    End Function

    ''' <summary>
    ''' Stores the native code in the function's return variable and passes it to CheckException,
    ''' which throws on any code other than RET_OK or RET_OK_NONE, so a value is returned only on
    ''' success; most wrappers below follow this pattern.
    ''' </summary>
    Public Function SetWorkingDirectory(ByVal Path As String) As RetEnum
        SyncLock Me
            SetWorkingDirectory = MtSetWorkingDirectory(Path)
            CheckException(SetWorkingDirectory)
        End SyncLock
    End Function

    ''' <summary>
    ''' Gets the error description string for a given MT error ErrorCode
    ''' </summary>
    ''' <param name="ErrorCode">The error code of which to get description.  
    ''' Normally passse this with RetEnum</param>
    ''' <returns>a string describing the given error ErrorCode</returns>
    Public Shared Function GetErrorDescription(ByVal ErrorCode As Integer) As String
        ' Shared and lock-free, so MT3Exception can call it while building a message without
        ' needing an instance.
        Return MtGetErrorDescription(ErrorCode)
    End Function


    ''' <summary>
    ''' Sets var_IsConnected only on RET_OK or RET_OK_NONE; any other code throws from
    ''' CheckException before the Return, so the flag keeps its earlier value.
    ''' </summary>
    Public Function Connect(ByVal Server As String, ByVal Port As Integer) As RetEnum

        Dim ret As RetEnum = MtConnect(hSocket, Server, Port)

        Select Case ret
            Case RetEnum.RET_OK_NONE, RetEnum.RET_OK
                var_IsConnected = True
            Case Else
                CheckException(ret)
        End Select

        Return ret

    End Function

    ''' <summary>
    ''' Clears both the login and connection flags only when the native disconnect succeeds; on
    ''' failure CheckException throws and both flags keep their values.
    ''' </summary>
    Public Function Disconnect() As RetEnum

        Dim ret As RetEnum = MtDisconnect(hSocket)

        Select Case ret
            Case RetEnum.RET_OK_NONE, RetEnum.RET_OK
                var_IsLoggedIn = False
                var_IsConnected = False
            Case Else
                CheckException(ret)
        End Select
        Return ret
    End Function

    Public Function Login(ByVal AccountNumber As Integer, ByVal Password As String) As RetEnum
        SyncLock Me
            Login = MtLogin(hSocket, AccountNumber, Password)

            ' The first Case takes both success codes, so the Is <> test catches every remaining
            ' code and hands it to CheckException.
            Select Case Login
                Case RetEnum.RET_OK_NONE, RetEnum.RET_OK
                    var_IsLoggedIn = True
                Case Is <> RetEnum.RET_OK_NONE
                    CheckException(Login)
            End Select

        End SyncLock
    End Function

    Public Function OpenDemoAccount(ByRef AccountInfo As DemoAccountInfo) As RetEnum
        SyncLock Me
            OpenDemoAccount = MtOpenDemoAccount(hSocket, AccountInfo)
            CheckException(OpenDemoAccount)
        End SyncLock
    End Function

    Public Function ChangePassword(ByVal NewPassword As String) As RetEnum
        SyncLock Me
            ChangePassword = MtChangePassword(hSocket, NewPassword)
            CheckException(ChangePassword)
        End SyncLock
    End Function

    Public Function GetCurrentRate(ByVal Symbol As String, ByVal Lots As Integer, _
                                     ByRef Bid As Double, ByRef Ask As Double) As RetEnum
        SyncLock Me

            ' Waits until 5 seconds have passed since the previous price query, e.g. a second call
            ' 1.5 s after the first sleeps 3.5 s. The sleep happens inside the lock, so other
            ' locked calls on this instance wait too.
            WaitForAnotherCall(_GetCurrentRateLastCall, 5)

            ' Bid and Ask are ByRef and are filled by the native call; Lots is passed through
            ' unchanged.
            GetCurrentRate = MtGetPrices(hSocket, Symbol, Lots, Bid, Ask)
            CheckException(GetCurrentRate)
        End SyncLock
    End Function

    Public Function GetHistoricalRates(ByVal Symbol As String, ByVal Period As PeriodEnum, _
                                    ByVal FromTime As DateTime) As RateInfo()
        SyncLock Me

            Dim items As Integer
            ' items is written by the native call; FromTime is converted with DateTimeToIntTime
            ' before it is passed.
            Dim p As IntPtr = MtGetRates(hSocket, Symbol, Period, _
                                         DateTimeToIntTime(FromTime), items)

            ' Dim ret(items - 1) gives exactly items elements; with items = 0 it is ret(-1), an
            ' empty array, and PtrToObjectArray's loop does not run.
            Dim ret(items - 1) As RateInfo
            ' PtrToObjectArray returns boxed Objects and CopyTo unboxes each into the typed array.
            ' The native block is freed inside that call, so p must not be used afterward.
            PtrToObjectArray(p, GetType(RateInfo), items).CopyTo(ret, 0)

            Return ret

        End SyncLock
    End Function

    Public Function GetOpenTrades(ByRef UserInfo As BriefUserInfo) As TradeRecord()
        SyncLock Me

            Dim items As Integer
            ' UserInfo is passed by reference, so values the native call writes into it reach the
            ' caller along with the records.
            Dim p As IntPtr = MtGetTradeRecords(hSocket, UserInfo, items)

            Dim ret(items - 1) As TradeRecord
            PtrToObjectArray(p, GetType(TradeRecord), items).CopyTo(ret, 0)

            Return ret

        End SyncLock
    End Function

    Public Function GetTradeHistory(ByVal FromDateTime As Integer, _
                                        ByVal ToDateTime As Integer) As TradeRecord()
        SyncLock Me

            Dim items As Integer
            ' The time bounds are passed through as integers without conversion, unlike
            ' GetHistoricalRates, which converts a DateTime first.
            Dim p As IntPtr = MtGetTradeHistory(hSocket, FromDateTime, ToDateTime, items)

            Dim ret(items - 1) As TradeRecord
            PtrToObjectArray(p, GetType(TradeRecord), items).CopyTo(ret, 0)

            Return ret

        End SyncLock

    End Function

    Public Function SendOrder(ByRef OrderInfo As SendOrderInfo) As RetEnum
        SyncLock Me
            ' Shares _LastCall with the other four order calls, so any two of them run at least 5
            ' seconds apart, e.g. ModifyOrder 2 s after SendOrder sleeps 3 s first.
            WaitForAnotherCall(_LastCall, 5)

            ' OrderInfo is passed by reference, so the native call can write back into the
            ' caller's structure.
            SendOrder = MtSendOrder(hSocket, OrderInfo)
            CheckException(SendOrder)

        End SyncLock

    End Function

    Public Function CancelStopLimitOrder(ByVal Order As Integer) As RetEnum

        SyncLock Me

            WaitForAnotherCall(_LastCall, 5)
            CancelStopLimitOrder = MtDeleteOrder(hSocket, Order)
            CheckException(CancelStopLimitOrder)

        End SyncLock

    End Function

    Public Function ModifyOrder(ByVal Order As Integer, ByVal Price As Double, _
                                        ByVal SL As Double, ByVal TP As Double) As RetEnum

        SyncLock Me

            WaitForAnotherCall(_LastCall, 5)
            ModifyOrder = MtModifyOrder(hSocket, Order, Price, SL, TP)
            CheckException(ModifyOrder)

        End SyncLock

    End Function

    Public Function CloseOrder(ByVal Order As Integer, ByVal Price As Double, _
                                        ByVal Volume As Integer) As RetEnum

        SyncLock Me

            WaitForAnotherCall(_LastCall, 5)

            CloseOrder = MtCloseOrder(hSocket, Order, Price, Volume)
            CheckException(CloseOrder)

        End SyncLock

    End Function

    Public Function CloseByOrder(ByVal Order As Integer, ByVal ByOrder As Integer) As RetEnum

        SyncLock Me

            WaitForAnotherCall(_LastCall, 5)

            CloseByOrder = MtCloseByOrder(hSocket, Order, ByOrder)
            CheckException(CloseByOrder)

        End SyncLock

    End Function

    Public Function RefreshSecurities() As RetEnum

        SyncLock Me

            RefreshSecurities = MtRefreshSecurities(hSocket)
            CheckException(RefreshSecurities)

        End SyncLock

    End Function

    Public Function GetSecurities() As ConSecurity()

        SyncLock Me

            Dim items As Integer
            Dim p As IntPtr = MtGetSecurities(hSocket, items)

            Dim ret(items - 1) As ConSecurity
            PtrToObjectArray(p, GetType(ConSecurity), items).CopyTo(ret, 0)

            Return ret

        End SyncLock

    End Function

    Public Function AddSymbol(ByVal Symbol As String) As RetEnum

        SyncLock Me

            AddSymbol = MtAddSymbol(hSocket, Symbol)
            CheckException(AddSymbol)

        End SyncLock

    End Function

    Public Function RemoveSymbol(ByVal Symbol As String) As RetEnum

        SyncLock Me

            RemoveSymbol = MtHideSymbol(hSocket, Symbol)
            CheckException(RemoveSymbol)


        End SyncLock

    End Function

    Public Function SetPumpingMode() As Integer
        'prepare to set the pumping mode
        Dim handle As IntPtr
        ' The field initializer creates an unstarted thread, so IsAlive is False on the first call
        ' and after a previous loop has ended; a new Thread object is built because a finished
        ' thread cannot be restarted.
        If Not _PumpingThread.IsAlive Then
            _PumpingThread = New Threading.Thread(AddressOf PumpingMessageLoop)
            _PumpingThread.Name = "MT3 Pumping Message Loop"
            _PumpingThread.Start()
            ' Waits until the new thread has created _frmMsg and its window, whose Handle is read below.
            Do : Threading.Thread.Sleep(300) : Loop Until _frmMsg IsNot Nothing AndAlso _frmMsg.IsHandleCreated
        End If
        handle = _frmMsg.Handle
        ' RegisterWindowMessage returns the same id for the same name on every call, so repeated
        ' SetPumpingMode calls compare against an unchanged id.
        MetaTraderAPI_Pumping_Message = RegisterWindowMessage("MetaTraderAPI_Pumping_Message")


        ' The subclass hook is installed before MtSetPumpingMode runs, so the handler is already
        ' in place when the native side is given the window.
        PumpingMsgSubclass = New velviTro.SubClassing(handle)
        PumpingMsgSubclass.SubClass = True

        SyncLock Me
            'set the pumping mode
            Dim ret As RetEnum = MtSetPumpingMode(hSocket, handle, Me.MetaTraderAPI_Pumping_Message)
            ' var_IsPumping is set only on success; Dispose relies on it to decide whether to call
            ' DisablePumpingMode.
            If ret = RetEnum.RET_OK OrElse ret = RetEnum.RET_OK_NONE Then
                var_IsPumping = True
            Else
                CheckException(ret)
            End If
            Return ret
        End SyncLock
    End Function

    ''' <summary>
    ''' Created but not started here, so on the first SetPumpingMode it only serves the IsAlive
    ''' check.
    ''' </summary>
    Dim _PumpingThread As New Threading.Thread(AddressOf PumpingMessageLoop)
    Sub PumpingMessageLoop()

        ' Application.Run keeps this thread pumping window messages for the hidden form and
        ' returns when the form is closed, which ends the thread.
        _frmMsg = New InvisibleForm
        System.Windows.Forms.Application.Run(_frmMsg)

    End Sub

    Sub DisablePumpingMode()
        ' Has no effect unless a subclass object exists, so calling it twice or before
        ' SetPumpingMode changes nothing.
        If Not PumpingMsgSubclass Is Nothing Then
            PumpingMsgSubclass.SubClass = False
            PumpingMsgSubclass.RemoveHandle()
            PumpingMsgSubclass = Nothing
            If Not _frmMsg Is Nothing Then
                ' Closing the form ends Application.Run on the pumping thread, so that thread
                ' finishes and a later SetPumpingMode starts a new one.
                _frmMsg.Close()
                _frmMsg = Nothing
            End If
            var_IsPumping = False
        End If
    End Sub

    Public Function GetUpdatedTickInfo() As TickInfo()

        Dim items As Integer
        ' Runs without the instance lock or the call throttle, and no return code is checked; the
        ' count and pointer come straight from the native call.
        Dim p As IntPtr = MtGetUpdatedTickInfo(hSocket, items)

        Dim ret(items - 1) As TickInfo
        PtrToObjectArray(p, GetType(TickInfo), items).CopyTo(ret, 0)

        Return ret

    End Function

    Public Function GetLastNews() As NewsTopic()

        Dim items As Integer
        ' Each NewsTopic's Body text is copied and its native memory released by DestroyStructure
        ' inside PtrToObjectArray.
        Dim p As IntPtr = MtGetLastNews(hSocket, items)

        Dim ret(items - 1) As NewsTopic
        PtrToObjectArray(p, GetType(NewsTopic), items).CopyTo(ret, 0)

        Return ret

    End Function

    Public Function GetNewsBody(ByVal NewsKey As Integer) As String
        ' The returned string is copied by the marshaler; no return code is checked.
        Return MtGetNewsBody(hSocket, NewsKey)
    End Function

    Public Function GetLastMail(ByRef MailPath As String, ByRef LenOfPath As Integer) As Integer
        ' Unlike the other lock-free calls here, the code is still passed to CheckException, so a
        ' failure throws.
        GetLastMail = MtGetLastMail(hSocket, MailPath, LenOfPath)
        CheckException(GetLastMail)
    End Function

#End Region

#Region "Class constructor and destructor"
    Public Sub New()
        MyBase.New()
        SyncLock Me
            ' MtCreate is called under the lock; -1 is the only value treated as failure, and that
            ' exception uses MT3Exception's message-string constructor.
            hSocket = MtCreate()
        End SyncLock
        If hSocket = -1 Then
            Throw New MT3Exception("Unable to create socket handle.")
        End If

    End Sub

    ''' <summary>
    ''' Pumping is stopped and the connection closed first because both steps still use hSocket.
    ''' MtDelete comes last, even when one of them throws; after it the instance must not be used.
    ''' </summary>
    Public Sub Dispose()
        Try
            If var_IsPumping Then DisablePumpingMode()
            If var_IsConnected Then Disconnect()
        Finally
            SyncLock Me
                MtDelete(hSocket)
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Read-only views of the public flag fields that Connect, Login, Disconnect and the pumping
    ''' methods update.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return var_IsConnected
        End Get
    End Property

    Public ReadOnly Property IsPumping() As Boolean
        Get
            Return var_IsPumping
        End Get
    End Property

    Public ReadOnly Property IsLoggedIn() As Boolean
        Get
            Return var_IsLoggedIn
        End Get
    End Property

#End Region

#Region "Defined exceptions to support MT3APIWrapped"

    ''' <summary>
    ''' Both success codes fall through with no action, and every other named code throws its
    ''' matching exception; since all 24 RetEnum values are listed, Case Else is reached only by
    ''' values outside 0 to 23.
    ''' </summary>
    Private Sub CheckException(ByVal ReturnCode As RetEnum)
        Select Case ReturnCode
            Case RetEnum.RET_OK, RetEnum.RET_OK_NONE
            Case RetEnum.RET_ACCOUNT_DISABLED
                Throw New AccountDisabledException
            Case RetEnum.RET_BAD_ACCOUNT_INFO
                Throw New BadAccountInfoException
            Case RetEnum.RET_BAD_PRICES
                Throw New BadPricesException
            Case RetEnum.RET_BAD_STOPS
                Throw New BadStopsException
            Case RetEnum.RET_BROKER_BUSY
                Throw New BrokerBusyException
            Case RetEnum.RET_ERROR
                Throw New SomeErrorException
            Case RetEnum.RET_INVALID_DATA
                Throw New InvalidDataException
            Case RetEnum.RET_INVALID_HANDLE
                Throw New InvalidHandleException
            Case RetEnum.RET_INVALID_VOLUME
                Throw New InvalidVolumeException
            Case RetEnum.RET_MARKET_CLOSED
                Throw New MarketClosedException
            Case RetEnum.RET_MULTI_CONNECT
                Throw New MultiConnectException
            Case RetEnum.RET_NO_CONNECT
                Throw New NoConnectException
            Case RetEnum.RET_NO_MONEY
                Throw New NoMoneyException
            Case RetEnum.RET_NOT_ENOUGH_RIGHTS
                Throw New NotEnoughRightsException
            Case RetEnum.RET_OFFQUOTES
                Throw New OffQuotesException
            Case RetEnum.RET_OLD_VERSION
                Throw New OldVersionException
            Case RetEnum.RET_PRICE_CHANGED
                Throw New PriceChangedException
            Case RetEnum.RET_SKIPPED
                Throw New SkippedException
            Case RetEnum.RET_TECH_PROBLEM
                Throw New TechProblemException
            Case RetEnum.RET_TIMEOUT
                Throw New TimeOutException
            Case RetEnum.RET_TOO_FREQUENT
                Throw New TooFrequentException
            Case RetEnum.RET_TRADE_DISABLE
                Throw New TradeDisableException
            Case Else
                Throw New UnknownException
        End Select
    End Sub

    ''' <summary>
    ''' The RetEnum constructor builds its message from GetErrorDescription, so each subclass's text
    ''' comes from the native library; the string constructor serves errors with no native code,
    ''' such as a failed MtCreate.
    ''' </summary>
    Public Class MT3Exception : Inherits ApplicationException

        Public Sub New(ByVal ErrorCode As RetEnum)
            MyBase.New(MT3APIWrapped.GetErrorDescription(CType(ErrorCode, Integer)))
        End Sub
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' Used only by CheckException's Case Else, for codes that match no RetEnum value.
    ''' </summary>
    Public Class UnknownException : Inherits MT3Exception
        Public Sub New()
            MyBase.New("unknown error (RetEnum > 23 or < 0).")
        End Sub
    End Class
    ''' <summary>
    ''' Each subclass below passes its fixed code to the MT3Exception constructor, so callers can
    ''' catch one failure kind by type or all of them as MT3Exception.
    ''' </summary>
    Public Class SomeErrorException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_ERROR)
        End Sub
    End Class
    Public Class InvalidDataException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_INVALID_DATA)
        End Sub
    End Class
    Public Class TechProblemException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_TECH_PROBLEM)
        End Sub
    End Class
    Public Class AccountDisabledException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_ACCOUNT_DISABLED)
        End Sub
    End Class
    Public Class BadAccountInfoException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_BAD_ACCOUNT_INFO)
        End Sub
    End Class
    Public Class TimeOutException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_TIMEOUT)
        End Sub
    End Class
    Public Class BadPricesException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_BAD_PRICES)
        End Sub
    End Class
    Public Class MarketClosedException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_MARKET_CLOSED)
        End Sub
    End Class
    Public Class TradeDisableException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_TRADE_DISABLE)
        End Sub
    End Class
    Public Class NoMoneyException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_NO_MONEY)
        End Sub
    End Class
    Public Class PriceChangedException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_PRICE_CHANGED)
        End Sub
    End Class
    Public Class OffQuotesException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_OFFQUOTES)
        End Sub
    End Class
    Public Class BrokerBusyException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_BROKER_BUSY)
        End Sub
    End Class
    Public Class OldVersionException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_OLD_VERSION)
        End Sub
    End Class
    Public Class MultiConnectException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_MULTI_CONNECT)
        End Sub
    End Class
    Public Class NoConnectException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_NO_CONNECT)
        End Sub
    End Class
    Public Class NotEnoughRightsException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_NOT_ENOUGH_RIGHTS)
        End Sub
    End Class
    Public Class BadStopsException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_BAD_STOPS)
        End Sub
    End Class
    Public Class SkippedException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_SKIPPED)
        End Sub
    End Class
    Public Class TooFrequentException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_TOO_FREQUENT)
        End Sub
    End Class
    Public Class InvalidVolumeException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_INVALID_VOLUME)
        End Sub
    End Class
    Public Class InvalidHandleException : Inherits MT3Exception
        Public Sub New()
            MyBase.New(RetEnum.RET_INVALID_HANDLE)
        End Sub
    End Class

#End Region


    Private Sub PumpingMsgSubclass_CallBackProc(ByRef m As System.Windows.Forms.Message) Handles PumpingMsgSubclass.CallBackProc
        ' Only the registered pumping message is acted on; WParam carries the update kind and is
        ' cast to UpdateEnum without a range check, and m is not modified.
        If m.Msg = CInt(MetaTraderAPI_Pumping_Message) Then
            RaiseEvent OnPumpingMessage(CType(m.WParam.ToInt32, UpdateEnum))

        End If
    End Sub

#Region "Misc Functions to support MT3APIWrapped"

    ''' <summary>
    ''' Copies ObjectCount consecutive native structures starting at ObjectPtr, then frees the whole
    ''' block with FreeCoTaskMem, so the native side must allocate it with the COM task allocator
    ''' and the pointer is dead after this call.
    ''' </summary>
    Function PtrToObjectArray(ByRef ObjectPtr As IntPtr, ByVal ObjectType As Type, _
                              ByVal ObjectCount As Integer) As Object()
        Dim p As IntPtr = ObjectPtr
        Dim index As Integer
        ' TmpResult(ObjectCount - 1) sizes the array to exactly ObjectCount; with 0 it is empty
        ' and the loop is skipped, leaving only the free call.
        Dim TmpResult(ObjectCount - 1) As Object
        For index = 0 To ObjectCount - 1
            TmpResult(index) = Marshal.PtrToStructure(p, ObjectType)
            ' DestroyStructure frees native memory referenced by pointer fields such as
            ' NewsTopic.Body once the copy exists; the pointer then advances by Marshal.SizeOf of
            ' the element, e.g. 40 bytes per RateInfo.
            Marshal.DestroyStructure(p, ObjectType)
            'this is an advancer so that the pointer points to the next member of the array in memory
            p = New IntPtr(p.ToInt64 + Marshal.SizeOf(TmpResult(index)))
        Next
        Marshal.FreeCoTaskMem(ObjectPtr)
        Return TmpResult
    End Function
    ''' <summary>
    ''' LastCall is ByRef, so the caller's timer field is updated to the moment this call goes
    ''' ahead; any exception in the timing step is discarded, so the native call still runs.
    ''' </summary>
    Private Sub WaitForAnotherCall(ByRef LastCall As DateTime, ByVal SecondsFromLastCall As Integer)
        Try
            ' tmp is the time still missing from the interval, e.g. 5 - 1.2 = 3.8 seconds sleeps
            ' 3800 ms, while a LastCall at DateTime's default gives a large negative tmp and no
            ' sleep.
            Dim tmp As Double = SecondsFromLastCall - Now.Subtract(LastCall).TotalSeconds
            If tmp > 0 Then Threading.Thread.Sleep(CInt(tmp * 1000))
            ' The timer is reset after the sleep, so the next interval is measured from when this
            ' call actually proceeded.
            LastCall = Now

        Catch ex As Exception

        End Try
    End Sub


#End Region

End Class
