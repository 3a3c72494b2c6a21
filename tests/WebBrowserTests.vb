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
            Assert.Equal(Errors.ERR_BPLUS_BADVALUE, SysSet("CanGoBack", 1))
        End Using
    End Sub
End Class
