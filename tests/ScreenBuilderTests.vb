Imports System.Reflection
Imports ScreenBuilderDotNet

' The Screen Builder driven as a user drives it: its default MainForm (the one its classes reach
' by name), the handlers its clicks reach, its toolbox, design surface and loader.
Public Class ScreenBuilderTests
    Private Const All = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance
    ' A member of the program's classes, Friend or Private, by name.
    Private Shared Function F(o As Object, name As String) As Object
        Dim p = o.GetType().GetProperty(name, All)
        If p IsNot Nothing Then Return p.GetValue(o)
        Return o.GetType().GetField(name, All).GetValue(o)
    End Function
    ' Runs a handler the way its click or key reaches it.
    Private Shared Sub Run(o As Object, name As String, ParamArray args As Object())
        o.GetType().GetMethod(name, All).Invoke(o, args)
    End Sub
    ' My.Forms.MainForm of the program, showing a blank design.
    Private Shared Function Main() As MainForm
        Dim my = GetType(MainForm).Assembly.GetType("ScreenBuilderDotNet.My.MyProject")
        Dim forms = my.GetProperty("Forms", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim m As MainForm = forms.GetType().GetProperty("MainForm").GetValue(forms)
        m.Show()
        m.ProjectModified = False
        m.DoNew()
        Return m
    End Function
    Private Shared Function Toolbox(m As MainForm) As ListView
        Return F(F(m, "BpToolbox1"), "m_listView")
    End Function
    Private Shared Function Designer(m As MainForm) As DesignerForm
        Return F(m, "m_designerForm")
    End Function

    <Fact>
    Public Sub StartsWithToolboxAndBlankDesignForm()
        Dim m = Main()
        Dim found = CType(F(m, "BpToolbox1"), BPToolbox).ControlToolTypes.Keys.Where(Function(k) k <> "SYSTEM")
        Dim listed = Toolbox(m).Items.Cast(Of ListViewItem).Select(Function(i) i.Text)
        Assert.Equal(found.OrderBy(Function(k) k), listed.OrderBy(Function(k) k))
        Assert.Contains("Panel", listed)
        Assert.Contains("PULLDOWN MENU", listed)
        Assert.Contains("MENU TOGGLE", listed)
        Dim d = Designer(m)
        Assert.Same(d.Surface.DesignerHost.RootComponent, d.Surface.DesignForm)
        Assert.Empty(d.Loader.GetWidgets())
        Assert.Empty(d.Surface.DesignForm.Controls)
        Assert.Equal("Screen Builder - ", m.Text)
    End Sub
End Class
