''' <summary>
''' Tests the push-button widget's states and labels, clicks that step its state with wrap-around
''' and log ACTIVATED, greyed captions and ignored clicks when not sensitive, and PanelDefault as
''' the form's AcceptButton. NewButton puts the button inside a panel from PanelTests.NewPanel, so
''' the button's form is the test's form. Darkest draws the button to a bitmap and returns the
''' darkest red value inside the frame, which tells a black caption from a grey one.
''' </summary>
Public Class PushButtonTests
    ' A button inside a panel on a shown form.
    Private Shared Function NewButton(f As Form) As WPushButton.WPushButton
        Dim b As New WPushButton.WPushButton() With {.Name = "Button1"}
        PanelTests.NewPanel(f).Controls.Add(b)
        Return b
    End Function

    <Fact>
    Public Sub StatesStateAndLabels()
        Using f As New Form()
            Dim b = NewButton(f)
            ' Three states get default labels "Label 1" to "Label 3".
            b.Attribute("States") = 3
            Assert.Equal({"Label 1", "Label 2", "Label 3"}, b.Attribute("Labels"))
            b.Attribute("State") = 2
            b.Attribute("Labels") = {"X", "Y", "Z"}
            Assert.Equal({"X", "Y", "Z"}, b.Attribute("Labels"))
            ' State 2 counts from 0, so the caption is the third label, "Z".
            Assert.Equal("Z", b.Text)
            b.Attribute("Label") = "W"
            ' Label changes only the current state's label.
            Assert.Equal({"X", "Y", "W"}, b.Attribute("Labels"))
            ' 257 states are refused, and so is State 3 when 3 states give 0 to 2.
            PanelTests.Reports(Errors.Index_Range_Error, b, "States", 257)
            PanelTests.Reports(Errors.Index_Range_Error, b, "State", 3)
            Assert.Equal(2, b.Attribute("State"))
            ' Fewer states than State moves it to the new last state.
            b.Attribute("States") = 2
            ' With State 2 and only 2 states left, State moves to 1.
            Assert.Equal(1, b.Attribute("State"))
            b.Attribute("Label") = "V"
            Assert.Equal({"X", "V"}, b.Attribute("Labels"))
        End Using
    End Sub

    <Fact>
    Public Sub EachClickAdvancesStateWrappingAndLogsActivated()
        Using f As New Form()
            Dim b = NewButton(f), n = WidgetManagement.SysFlushQueuedEvents
            b.Attribute("States") = 2
            WidgetManagement.SysQueueEvents = True
            ' With 2 states a click moves 0 to 1 and the next wraps back to 0.
            b.PerformClick()
            WidgetManagement.SysQueueEvents = False
            Assert.Equal(1, b.Attribute("State"))
            Assert.Equal({"Button1", "ACTIVATED"}, WidgetManagement.SysQueuedEvent())
            b.PerformClick()
            Assert.Equal(0, b.Attribute("State"))
        End Using
    End Sub

    <Fact>
    Public Sub SensitiveFalseGreysTheCaptionAndIgnoresClicks()
        Using f As New Form()
            Dim b = NewButton(f)
            b.Attribute("Pen") = Color.Black
            ' A black caption draws pixels with red 0.
            Assert.Equal(0, Darkest(b))
            b.Attribute("Sensitive") = False
            ' Greyed, no caption pixel is darker than red 100.
            Assert.True(Darkest(b) > 100)
            b.PerformClick()
            ' The ignored click left State at 0.
            Assert.Equal(0, b.Attribute("State"))
        End Using
    End Sub

    ' The darkest red value inside the 4-pixel frame.
    Private Shared Function Darkest(b As Control) As Integer
        Dim least As Integer = 255
        Using bmp As New Bitmap(b.Width, b.Height)
            b.DrawToBitmap(bmp, New Rectangle(0, 0, b.Width, b.Height))
            ' From 4 to size - 5 leaves out 4 pixels on each side.
            For x = 4 To b.Width - 5 : For y = 4 To b.Height - 5
                    least = Math.Min(least, bmp.GetPixel(x, y).R)
                Next : Next
        End Using
        Return least
    End Function

    <Fact>
    Public Sub PanelDefaultMakesItTheFormsDefaultButton()
        Using f As New Form()
            Dim b = NewButton(f)
            b.Attribute("PanelDefault") = True
            Assert.Same(b, f.AcceptButton)
            Assert.True(b.Attribute("PanelDefault"))
            b.Attribute("PanelDefault") = False
            ' Turning PanelDefault off clears the form's AcceptButton.
            Assert.Null(f.AcceptButton)
        End Using
        Using cf As New ContainedForm() ' a level-0 button has no form to be default in
            Dim b As New WPushButton.WPushButton() With {.Dock = DockStyle.Fill}
            cf.Controls.Add(b)
            ' The setting is refused with Panels_Not_Layered_Screen.
            PanelTests.Reports(Errors.Panels_Not_Layered_Screen, b, "PanelDefault", True)
        End Using
    End Sub
End Class
