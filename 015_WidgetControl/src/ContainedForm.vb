''' <summary>
''' The window of a level-0 widget at run time: a WidgetForm that lives inside the
''' WidgetClientWindow instead of being a top-level window of its own.
''' </summary>
Public Class ContainedForm : Inherits WidgetForm

    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const WM_SYSCOMMAND As Integer = &H112
    Private Const SC_CLOSE As Integer = &HF060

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
        ' The close command takes the path of the user's close below, so it is reported once.
        If m.Msg = WM_SYSCOMMAND AndAlso (m.WParam.ToInt32() And &HFFF0) = SC_CLOSE Then
            Close()
            Return
        End If
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' A user's close (Mono's close box calls Close and sends no close command) keeps the window;
    ''' a closeable one gives its CLOSE event.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            If Closeable Then WidgetManagement.SystemCloseEvent(Me)
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
