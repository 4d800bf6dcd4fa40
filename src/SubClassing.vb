Namespace velviTro

    ''' <summary>
    ''' Hands the messages of an existing window to CallBackProc, before the window's own
    ''' handling, while SubClass is True.
    ''' </summary>
    Public Class SubClassing : Inherits NativeWindow

        Private _Window As IntPtr

        Public Event CallBackProc(ByRef m As Message)

        Public Sub New(ByVal handle As IntPtr)
            _Window = handle
        End Sub

        Public Property SubClass() As Boolean
            Get
                Return Handle <> IntPtr.Zero
            End Get
            Set(ByVal value As Boolean)
                If value = SubClass Then Return
                If value Then AssignHandle(_Window) Else ReleaseHandle()
            End Set
        End Property

        ''' <summary>
        ''' Stops the subclassing and forgets the window, so SubClass cannot take it again.
        ''' </summary>
        Public Sub RemoveHandle()
            SubClass = False
            _Window = IntPtr.Zero
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            RaiseEvent CallBackProc(m)
            MyBase.WndProc(m)
        End Sub

    End Class

End Namespace
