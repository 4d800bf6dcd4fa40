Public Class InvisibleForm : Inherits Form

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Hide requests fall through and do nothing; a show request always ends hidden again.
    ''' </summary>
    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        If value Then
            'Since our form's host is invisible, skip the OnShown call
            MyBase.ShowInTaskbar = False
            MyBase.SetDesktopBounds(0, 0, 0, 0)
            MyBase.SetVisibleCore(True)
            MyBase.SetVisibleCore(False)
        End If
    End Sub

End Class
