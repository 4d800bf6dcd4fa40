''' <summary>
''' Converts between Date values and whole-second counts from midnight 1970-01-01, with no time-zone
''' adjustment in either direction. It also declares the Winsock startup and cleanup imports, the
''' WSAData structure that WSAStartup fills, and the RegisterWindowMessage import. Under the Winsock
''' rules, each successful WSAStartup call is matched by a later WSACleanup call.
''' </summary>
Public Module [Global]

#Region "Conversions"

    ''' <summary>
    ''' Negative inputs give dates before 1970, so the whole Integer range converts without error.
    ''' </summary>
    Function IntTimeToDateTime(ByVal IntTime As Integer) As Date
        ' For example, an input of 86400 returns 1970-01-02 00:00:00.
        Return DateAdd(DateInterval.Second, IntTime, #1970-01-01#)
    End Function

    Function DateTimeToIntTime(ByVal DateTime As Date) As Integer
        ' DateDiff returns a Long, so CInt throws OverflowException for dates more than 2147483647
        ' seconds away from the epoch in either direction.
        Return CInt(DateDiff(DateInterval.Second, #1970-01-01#, DateTime))
    End Function

#End Region

#Region "Windows Sockets"
    'New

    Public Const WS_VERSION_REQD As Integer = &H101
    Public Const MIN_SOCKETS_REQD As Integer = 1

    ''' <summary>
    ''' A return value of zero means success, and on success the Winsock DLL has filled lpWSADATA.
    ''' </summary>
    Declare Function WSAStartup Lib "WSOCK32" (ByVal wVersionRequired As Integer, ByRef lpWSADATA As WSAData) As Integer

    Declare Function WSACleanup Lib "WSOCK32" () As Integer


    'Old
    Public Declare Function RegisterWindowMessage Lib "user32" Alias "RegisterWindowMessageA" (ByVal lpString As String) As UInteger

    ' UPGRADE_ISSUE: Windows API データ型 WSAData を取得しようとしました。不正確なコードが生成されているか、コードが生成されていない可能性があります。 詳細については、'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="7BE6FFAE-50A2-4B3A-9FEA-5860C7841B7B"' をクリックしてください。
    Structure WSAData
        ' UPGRADE_NOTE: 構造体インスタンスが宣言されると、構造体の各メンバーは既定値で初期化されます。 詳細については、'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="22B99EF8-1FD7-47B8-A043-CD4AA9BA76A4"' をクリックしてください。
        Public wVersion As Short
        ' UPGRADE_NOTE: 構造体インスタンスが宣言されると、構造体の各メンバーは既定値で初期化されます。 詳細については、'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="22B99EF8-1FD7-47B8-A043-CD4AA9BA76A4"' をクリックしてください。
        Public wHighVersion As Short
        ''' <summary>
        ''' Each string is marshalled inline as a fixed-length character array, 257 characters here
        ''' and 129 below, so longer values are cut off.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=257)> Public szDescription As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=129)> Public szSystemStatus As String
        ' UPGRADE_NOTE: 構造体インスタンスが宣言されると、構造体の各メンバーは既定値で初期化されます。 詳細については、'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="22B99EF8-1FD7-47B8-A043-CD4AA9BA76A4"' をクリックしてください。
        Public wMaxSockets As Short
        ' UPGRADE_NOTE: 構造体インスタンスが宣言されると、構造体の各メンバーは既定値で初期化されます。 詳細については、'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="22B99EF8-1FD7-47B8-A043-CD4AA9BA76A4"' をクリックしてください。
        Public wMaxUDPDG As Short
        ' UPGRADE_NOTE: 構造体インスタンスが宣言されると、構造体の各メンバーは既定値で初期化されます。 詳細については、'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="22B99EF8-1FD7-47B8-A043-CD4AA9BA76A4"' をクリックしてください。
        Public dwVendorInfo As Integer
    End Structure
#End Region

End Module
