''' <summary>
''' The window of a level-0 widget at run time: a WidgetForm that lives inside the
''' WidgetClientWindow instead of being a top-level window of its own.
''' </summary>
Public Class ContainedForm : Inherits WidgetForm

    Private Const WM_NCLBUTTONDOWN As Integer = &HA1

    ''' <summary>
    ''' Raised when the user presses the mouse on the frame to start moving the window.
    ''' </summary>
    Public Event BeginMove As EventHandler

    ''' <summary>
    ''' True while the interpreter, not a widget of this window, holds the input focus.
    ''' </summary>
    Public Property ApplicationFocus As Boolean

    Public Sub New()
        MyBase.New()
        TopLevel = False
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg = WM_NCLBUTTONDOWN Then RaiseEvent BeginMove(Me, EventArgs.Empty)
        MyBase.WndProc(m)
    End Sub
End Class
