''' <summary>
''' Checks the WidgetSharedLibrary helpers against a bare Control subclass. It covers attribute
''' access by loose names, the mapping between pen numbers and colours, Param_Value read-back, the
''' DialogY offset under a MenuStrip, and how WidgetClientWindow keeps TopMost once activated.
''' </summary>
Public Class WidgetControlTests
    Private Class Sample
        Inherits Control
        Public Property HelpFile As String
        Public Property Level As Integer
    End Class

    <Fact>
    Public Sub AttributeByNameIgnoresCaseSpacesAndLeadingStar()
        Dim s As New Sample()
        ' The spaced, lower-case name still reaches HelpFile, so matching ignores spaces and case.
        WidgetSharedLibrary.Attribute(s, "help file") = "a.chm"
        WidgetSharedLibrary.Attribute(s, "*LEVEL") = 7
        Assert.Equal("a.chm", s.HelpFile)
        Assert.Equal(7, WidgetSharedLibrary.Attribute(s, "Level"))
        Assert.Equal(GetType(Integer), WidgetSharedLibrary.AttributeType(s, "LEVEL"))
        Assert.True(WidgetSharedLibrary.HasAttribute(s, "HELPFILE"))
        Assert.False(WidgetSharedLibrary.HasAttribute(s, "NoSuchThing"))
        ' An unknown name reads back as Nothing rather than throwing.
        Assert.Null(WidgetSharedLibrary.Attribute(s, "NoSuchThing"))
    End Sub

    <Fact>
    Public Sub PenNumbersMapToColoursAndBack()
        Assert.Equal(Color.FromArgb(255, 0, 0), WidgetSharedLibrary.ScreenBuilderGetColor(2))
        Assert.Equal(2, WidgetSharedLibrary.ScreenBuilderGetPen(Color.Red))
        ' Black is listed at 0 and 8: the first wins.
        Assert.Equal(0, WidgetSharedLibrary.ScreenBuilderGetPen(WidgetSharedLibrary.ScreenBuilderGetColor(8)))
        ' A colour that is not in the pen table gives -1.
        Assert.Equal(-1, WidgetSharedLibrary.ScreenBuilderGetPen(Color.FromArgb(1, 2, 3)))
    End Sub

    <Fact>
    Public Sub ParamValuesReadBackShortLongAndBoolean()
        Assert.Equal(12, New Param_Value(CShort(12)).IntegerValue)
        Assert.Equal(5000000000L, New Param_Value(5000000000L).LongValue)
        Assert.Equal(1, New Param_Value(True).IntegerValue)
    End Sub

    <Fact>
    Public Sub DialogYBelowAMenuStripReadsBackAsSet()
        Using parent As New Panel()
            Dim menu As New MenuStrip()
            parent.Controls.Add(menu)
            Dim s As New Sample()
            parent.Controls.Add(s)
            WidgetSharedLibrary.DialogY(s) = 10
            ' The setter adds the MenuStrip's height to Top and the getter subtracts it, so 10
            ' reads back as 10.
            Assert.Equal(10 + menu.Height, s.Top)
            Assert.Equal(10, WidgetSharedLibrary.DialogY(s))
        End Using
    End Sub

    <Fact>
    Public Sub AnActiveClientWindowKeepsTopMost()
        Using w As New WidgetClientWindow()
            ' OnActivated is protected, so reflection invokes it to make the window count as
            ' active.
            GetType(Form).GetMethod("OnActivated", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(w, {EventArgs.Empty})
            w.SetTopMost(True)
            w.SetTopMost(False)
            Assert.True(w.TopMost)
        End Using
    End Sub
End Class
