Public Class WebBrowserTests
    ' Mono's WebBrowser has no engine here: nothing renders and navigation never completes, so
    ' these tests check what the widget's attributes compute, not the pages.
    Private Shared Function NewBrowser(ByVal f As Form) As WWebBrowser.WWebBrowser
        Dim w As New WWebBrowser.WWebBrowser()
        w.Name = "Web1"
        f.Controls.Add(w)
        w.Initialize()
        f.Show()
        WidgetManagement.AddNamedWidget("Web1", 511, w, 0)
        Return w
    End Function

    ' Sets an attribute the way the interpreter does, and returns the error it left.
    Private Shared Function SysSet(ByVal name As String, ByVal value As Object) As Errors
        WidgetManagement.Report_Error(Errors.ERR_NO_ERROR)
        Dim p As New Param_Value(value)
        p.wid = 511
        WidgetManagement.SysSetBPlusAttribute(name, p)
        Return WidgetManagement.GetLastError()
    End Function

    <Fact>
    Public Sub NavigationAttributes()
        Using f As New Form()
            Dim b As IWidget = NewBrowser(f)
            Assert.Equal(Errors.ERR_NO_ERROR, SysSet("WebUrl", "about:blank"))
            Assert.Equal("about:blank", b.Attribute("WEBURL"))
            Assert.Equal(Errors.ERR_NO_ERROR, SysSet("WebPageText", "<html><body>Hi</body></html>"))
            Assert.False(b.Attribute("CanGoBack"))
            Assert.False(b.Attribute("CanGoForward"))
            ' GoBack, GoForward and GoHome are actions: they take a value and have none to read.
            For Each action In {"GoBack", "GoForward", "GoHome"}
                Assert.Equal(Errors.ERR_NO_ERROR, SysSet(action, 1))
            Next
            Assert.Equal(Errors.ERR_BPLUS_BADVALUE, SysSet("CanGoBack", 1))
        End Using
    End Sub

    <Fact>
    Public Sub BrowserOptions()
        Using f As New Form()
            Dim w = NewBrowser(f)
            Dim b As IWidget = w
            Assert.True(b.Attribute("SuppressScriptErrors"))
            Dim options As New Dictionary(Of String, Func(Of Boolean)) From {
                {"SuppressScriptErrors", Function() w.ScriptErrorsSuppressed}, {"NavigationAllowed", Function() w.AllowNavigation},
                {"DropAllowed", Function() w.AllowDrop}, {"EnableScrollBars", Function() w.ScrollBarsEnabled}}
            For Each kv In options
                For Each v In {True, False}
                    b.Attribute(kv.Key) = v
                    Assert.Equal(v, kv.Value.Invoke())
                    Assert.Equal(v, CBool(b.Attribute(kv.Key.ToUpper())))
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub GenericAttributesReadBackWhatWasSetAndShowInThePropertyGrid()
        Using f As New WidgetForm()
            Dim w As New WWebBrowser.WWebBrowser()
            Dim b As IWidget = w
            w.Dock = DockStyle.Fill
            f.Controls.Add(w)
            f.Show()
            w.Initialize()
            Assert.Equal("WebBrowser", b.Attribute("Title"))
            Dim values As New Dictionary(Of String, Object) From {
                {"Background", Color.Red}, {"Pen", Color.Blue}, {"Border", False}, {"Font", New Font(FontFamily.GenericSansSerif, 12)},
                {"X", 5}, {"Y", 6}, {"Width", 220}, {"Height", 90}, {"Title", "Web"}, {"UserData", "u"}, {"Visible", False}}
            For Each kv In values
                b.Attribute(kv.Key) = kv.Value
            Next
            For Each kv In values
                Assert.Equal(kv.Value, b.Attribute(kv.Key.ToUpper()))
            Next
            Dim grid = ComponentModel.TypeDescriptor.GetProperties(w)
            grid("WebUrl").SetValue(w, "about:blank")
            Assert.Equal("about:blank", w.WebUrl)
        End Using
    End Sub
End Class
