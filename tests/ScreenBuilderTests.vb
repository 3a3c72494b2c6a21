' The Screen Builder driven as a user drives it: its default MainForm (the one its classes reach
' by name), the handlers its clicks reach, its toolbox, design surface and loader.
Public Class ScreenBuilderTests
    Implements IClassFixture(Of ScreenBuilderTests.Closer)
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
    ' Closes the window after the tests: Mono unloads a design surface left open from the
    ' finalizer thread, which hangs the end of the test run.
    Public Class Closer
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
            Main().Dispose()
        End Sub
    End Class
    Private Shared Function Toolbox(m As MainForm) As ListView
        Return F(F(m, "BpToolbox1"), "m_listView")
    End Function
    Private Shared Function Designer(m As MainForm) As DesignerForm
        Return F(m, "m_designerForm")
    End Function
    Private Shared Function Widgets(m As MainForm) As List(Of IWidget)
        Return Designer(m).Loader.GetWidgets()
    End Function
    ' Double-clicks the toolbox item of a widget type, with the given selection on the surface.
    Private Shared Function Place(m As MainForm, widgetName As String, Optional selected As Object = Nothing) As Object
        Dim s = Designer(m).Surface
        s.CurrentlySelectedObject = If(selected, s.DesignForm)
        Dim lv = Toolbox(m)
        lv.SelectedItems.Clear()
        lv.Items.Cast(Of ListViewItem).First(Function(i) i.Text = widgetName).Selected = True
        Run(lv, "OnDoubleClick", EventArgs.Empty)
        Return s.CurrentlySelectedObject
    End Function
    ' Answers the next modal box (message box, about box) with the result, or a file dialog
    ' with the file name typed in; gives its title.
    Private Shared Function Answer(result As DialogResult, Optional fileName As String = Nothing) As Func(Of String)
        Dim title As String = Nothing
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If f.Modal Then
                                       t.Stop()
                                       title = f.Text
                                       If fileName Is Nothing Then
                                           f.DialogResult = result
                                       Else
                                           f.Controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.Text = "").Text = fileName
                                           CType(f.AcceptButton, Button).PerformClick()
                                       End If
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        Return Function() title
    End Function
    Private Shared Sub Open(m As MainForm, file As String)
        Run(m, "CreateNewForm", file)
        m.ProjectModified = False
    End Sub
    ' A panel's window holding a button, a string and a list.
    Private Shared Function PanelDesign(m As MainForm) As Object
        Dim win = Place(m, "Panel")
        For Each w In {"PushButton", "String", "LIST"}
            Place(m, w, win)
        Next
        Return win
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

    <Fact>
    Public Sub PlacesWidgetsInOwnWindowOrSelectedPanel()
        Dim m = Main()
        Dim win As Control = PanelDesign(m)
        Dim panel = win.Controls.Cast(Of Control).Single()
        Assert.IsType(Of WidgetControl.ContainedForm)(win)
        Assert.Equal("Panel1", WidgetSharedLibrary.Attribute(panel, "TITLE"))
        Assert.Equal(3, panel.Controls.Count)
        Assert.Same(panel.Controls(2), F(m, "PropertyGrid1").SelectedObject)
        ' Enter on an item with nothing selected: the widget in its own window.
        Designer(m).Surface.CurrentlySelectedObject = Designer(m).Surface.DesignForm
        Dim lv = Toolbox(m)
        lv.Items.Cast(Of ListViewItem).First(Function(i) i.Text = "String").Selected = True
        Run(F(m, "BpToolbox1"), "m_ListView_KeyDown", lv, New KeyEventArgs(Keys.Enter))
        Assert.Equal(2, Designer(m).Surface.DesignForm.Controls.Count)
        Assert.True(m.ProjectModified)
        ' Dragged from the toolbox and dropped at a point of the design form.
        Dim form = Designer(m).Surface.DesignForm
        Designer(m).Surface.CurrentlySelectedObject = form
        Dim p = form.PointToScreen(New Point(150, 100))
        Dim data As New DataObject(lv.Items.Cast(Of ListViewItem).First(Function(i) i.Text = "LIST").Tag)
        Run(form, "OnDragDrop", New DragEventArgs(data, 0, p.X, p.Y, DragDropEffects.Copy, DragDropEffects.Copy))
        Assert.Equal(3, form.Controls.Count)
        Assert.Equal(New Point(150, 100), CType(Designer(m).Surface.CurrentlySelectedObject, Control).Location)
    End Sub

    <Fact>
    Public Sub NewAfterWidgetsWhoseDesignerMonoCannotStart()
        ' Mono's base designer stops part way for these two (their Text refuses the name).
        Dim m = Main()
        Place(m, "DateTimePicker")
        Place(m, "WebBrowser")
        m.ProjectModified = False
        m.DoNew()
        Assert.Empty(Designer(m).Surface.DesignForm.Controls)
    End Sub

    <Fact>
    Public Sub SavesAndReopensUnchanged()
        Dim m = Main()
        PanelDesign(m)
        Dim ws = Widgets(m)
        WidgetSharedLibrary.Attribute(ws(0), "TITLE") = "My Panel"
        WidgetSharedLibrary.Attribute(ws(2), "VALUE") = New StringOrStringArray("hello world")
        WidgetSharedLibrary.Attribute(ws(3), "ITEMS") = New String() {"one", "two", "three"}
        Dim file1 = IO.Path.GetTempFileName() & ".scr", file2 = IO.Path.GetTempFileName() & ".scr"
        Designer(m).Surface.ProjectFileName = file1
        Run(m, "SaveToolStripButton_Click", m, EventArgs.Empty)
        Assert.False(m.ProjectModified)
        Assert.False(CType(F(m, "SaveToolStripButton"), ToolStripItem).Enabled)
        ' Open with the Open button and its dialog; select the panel and save again.
        Answer(DialogResult.OK, file1)
        Run(m, "OpenToolStripButton_Click", m, EventArgs.Empty)
        Assert.Equal("Screen Builder - " & file1, m.Text)
        ws = Widgets(m)
        Assert.Equal({"Panel1", "PushButton1", "String1", "LIST1"}, ws.Select(Function(w) WidgetSharedLibrary.Attribute(w, "NAME")))
        Assert.All(ws.Skip(1), Sub(w) Assert.Same(ws(0), CType(w, Control).Parent))
        Designer(m).Surface.CurrentlySelectedObject = ws(0)
        Assert.Equal("My Panel", WidgetSharedLibrary.Attribute(ws(0), "TITLE"))
        Assert.Equal({"one", "two", "three"}, WidgetSharedLibrary.Attribute(ws(3), "ITEMS"))
        Assert.Equal("hello world", CType(WidgetSharedLibrary.Attribute(ws(2), "VALUE"), StringOrStringArray).s)
        Designer(m).Loader.Polute()
        Run(m, "SaveToolStripButton_Click", m, EventArgs.Empty)
        Answer(DialogResult.OK, file2)
        Run(m, "SaveAsToolStripMenuItem_Click", m, EventArgs.Empty)
        Assert.Equal("Screen Builder - " & file2, m.Text)
        Open(m, file2)
        Designer(m).Surface.ProjectFileName = file1
        Run(m, "SaveToolStripButton_Click", m, EventArgs.Empty)
        Assert.Equal(IO.File.ReadAllText(file2), IO.File.ReadAllText(file1))
        Assert.Contains("WIDGET 4:LIST 5:LIST1 0 ", IO.File.ReadAllText(file1))
    End Sub

    <Fact>
    Public Sub UnsavedChangesAskBeforeNewAndExit()
        Dim m = Main()
        Place(m, "Panel")
        Dim asked = Answer(DialogResult.Cancel)
        Run(m, "NewToolStripMenuItem_Click", m, EventArgs.Empty)
        Assert.Equal("BPlus Screen Builder", asked())
        Assert.Single(Widgets(m))
        Assert.True(m.ProjectModified)
        Answer(DialogResult.Cancel)
        Run(m, "ExitToolStripMenuItem_Click", m, EventArgs.Empty)
        Assert.False(m.IsDisposed)
        ' Save with no file name yet: its file dialog cancelled keeps the changes unsaved.
        Answer(DialogResult.Cancel)
        Run(m, "SaveToolStripButton_Click", m, EventArgs.Empty)
        Assert.True(m.ProjectModified)
        Answer(DialogResult.No)
        Run(m, "NewToolStripMenuItem_Click", m, EventArgs.Empty)
        Assert.Empty(Widgets(m))
        Assert.False(m.ProjectModified)
    End Sub

    <Fact>
    Public Sub EditCommands()
        Dim m = Main()
        Dim win = PanelDesign(m)
        Dim s = Designer(m).Surface
        Dim button = Widgets(m)(1)
        s.CurrentlySelectedObject = button
        m.PerformAction("Copy")
        m.PerformAction("Paste")
        Assert.Equal(5, Widgets(m).Count)
        s.CurrentlySelectedObject = button
        Run(m, "DeleteButton_Click", m, EventArgs.Empty)
        Assert.Equal(4, Widgets(m).Count)
        Run(m, "UndoToolStripMenuItem_Click", m, EventArgs.Empty)
        Assert.Equal(5, Widgets(m).Count)
        Dim back As Control = Widgets(m).First(Function(w) WidgetSharedLibrary.Attribute(w, "NAME") = "PushButton1")
        Assert.Same(Widgets(m)(0), back.Parent)
        Assert.Equal(New Point(8, 8), back.Location)
        Run(m, "RedoToolStripMenuItem_Click", m, EventArgs.Empty)
        Assert.Equal(4, Widgets(m).Count)
        s.CurrentlySelectedObject = Widgets(m)(2)
        CType(F(m, "Delete"), ToolStripItem).PerformClick()
        Assert.Equal(3, Widgets(m).Count)
        m.PerformAction("SelectAll")
        Assert.True(CType(s.GetService(GetType(System.ComponentModel.Design.ISelectionService)), System.ComponentModel.Design.ISelectionService).SelectionCount > 3)
    End Sub

    <Fact>
    Public Sub LayoutToolbarOnSelectedWidgets()
        Dim m = Main()
        PanelDesign(m)
        Dim ws = Widgets(m).Skip(1).Cast(Of Control).ToArray()
        ws(0).Location = New Point(10, 10) : ws(1).Location = New Point(40, 30) : ws(2).Location = New Point(100, 60)
        Dim sel = CType(Designer(m).Surface.GetService(GetType(System.ComponentModel.Design.ISelectionService)), System.ComponentModel.Design.ISelectionService)
        sel.SetSelectedComponents(ws)
        sel.SetSelectedComponents({ws(0)}, System.ComponentModel.Design.SelectionTypes.Primary)
        For Each b In {"AlignLeft", "AlignTop", "MakeSameWidth"}
            CType(F(m, b), ToolStripItem).PerformClick()
        Next
        Assert.All(ws, Sub(c) Assert.Equal(New Point(10, 10), c.Location))
        Assert.All(ws, Sub(c) Assert.Equal(ws(0).Width, c.Width))
        CType(F(m, "IncreaseVerticalSpacing"), ToolStripItem).PerformClick()
        Assert.Equal({10, 18, 26}, ws.Select(Function(c) c.Top).OrderBy(Function(v) v))
        CType(F(m, "SendToBackButton"), ToolStripItem).PerformClick()
        Assert.True(m.ProjectModified)
    End Sub

    <Fact>
    Public Sub PropertyGridAndWidgetCombo()
        Dim m = Main()
        Dim win As Control = Place(m, "Panel")
        Dim button = Place(m, "PushButton", win)
        Dim grid As PropertyGrid = F(m, "PropertyGrid1")
        Dim combo As ComboBox = F(m, "m_currentWidgetCombo")
        Assert.Same(button, grid.SelectedObject)
        Assert.Equal("PushButton1", combo.Text)
        m.ProjectModified = False
        ' An edit in the grid: the value set through its property, the grid's event raised.
        Dim edit = Sub(label As String, value As Object)
                       Dim root = grid.SelectedGridItem
                       While root.Parent IsNot Nothing : root = root.Parent : End While
                       Dim item = root.GridItems.Cast(Of GridItem).First(Function(i) i.Label = label)
                       Dim old = item.Value
                       item.PropertyDescriptor.SetValue(button, value)
                       Run(grid, "OnPropertyValueChanged", New PropertyValueChangedEventArgs(item, old))
                   End Sub
        edit("Label", "OK")
        Assert.Equal("OK", WidgetSharedLibrary.Attribute(button, "LABEL"))
        Assert.True(m.ProjectModified)
        edit("Name", "OkButton")
        Assert.Equal({"Panel1", "OkButton"}, combo.Items.Cast(Of Object).Select(Function(i) i.ToString()))
        Assert.Equal("OkButton", combo.Text)
        combo.SelectedIndex = 0
        Assert.Same(win.Controls(0), grid.SelectedObject)
        Assert.Same(win, Designer(m).Surface.CurrentlySelectedObject)
    End Sub

    <Fact>
    Public Sub ViewPanesAndHelpAbout()
        Dim m = Main()
        Dim toolbox As Control = F(m, "m_DockableToolboxContainer"), props As Control = F(m, "m_DockablePropertyContainer")
        Dim toolboxItem As ToolStripMenuItem = F(m, "ToolboxToolStripMenuItem"), propsItem As ToolStripMenuItem = F(m, "PropertiesWindowToolStripMenuItem")
        toolboxItem.PerformClick()
        Assert.False(toolbox.Visible)
        Assert.False(toolboxItem.Checked)
        toolboxItem.PerformClick()
        Assert.True(toolbox.Visible)
        ' The close button on the pane's bar.
        CType(F(m, "ToolStripButton1"), ToolStripItem).PerformClick()
        Assert.False(props.Visible)
        Assert.False(propsItem.Checked)
        propsItem.PerformClick()
        Assert.True(props.Visible)
        Dim shown = Answer(DialogResult.OK)
        CType(F(m, "AboutToolStripMenuItem"), ToolStripItem).PerformClick()
        Assert.Equal("About Screen Builder", shown())
        ' Help: Help.ShowHelp with the help file next to the exe, which does nothing on Mono.
        For Each h In {"HelpToolStripButton_Click", "ContentsToolStripMenuItem_Click", "IndexToolStripMenuItem_Click", "SearchToolStripMenuItem_Click"}
            Run(m, h, m, EventArgs.Empty)
        Next
    End Sub

    <Fact>
    Public Sub PullDownMenusOnAPanelSaveAndLoad()
        Dim m = Main()
        Dim win As Control = Place(m, "Panel")
        Dim menu As ToolStripMenuItem = Place(m, "PULLDOWN MENU", win)
        Assert.Same(win.Controls(0), menu.Owner.Parent)
        For Each w In {"MENU BUTTON", "MENU TOGGLE", "MENU SEPARATOR"}
            Place(m, w, menu)
        Next
        Dim names = Function() Widgets(m).Select(Function(w) WidgetSharedLibrary.Attribute(w, "NAME"))
        Dim expected = {"Panel1", "PullDownMenu1", "MENU BUTTON1", "MENU TOGGLE1", "MENU SEPARATOR1"}
        Assert.Equal(expected, names())
        Dim file = IO.Path.GetTempFileName()
        Designer(m).Surface.ProjectFileName = file
        Run(m, "SaveToolStripButton_Click", m, EventArgs.Empty)
        Open(m, file)
        Assert.Equal(expected, names())
        menu = Widgets(m)(1)
        Assert.Equal({"MENU BUTTON1", "MENU TOGGLE1", "MENU SEPARATOR1"}, menu.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text))
        Assert.IsType(Of CustomMenuStrip)(CType(Widgets(m)(0), Control).Controls(0))
        ' The SYSTEM widget loads the same file at run time.
        Dim sys As New WSystemWidget.WSystemWidget()
        sys.AddToParent(New Object())
        WidgetManagement.Report_Error(Errors.ERR_NO_ERROR)
        CType(sys, IBPlusBase).Attribute("*LOAD") = file
        Assert.Equal(Errors.ERR_NO_ERROR, WidgetManagement.GetLastError())
        Assert.Equal(5, sys.Widgets)
    End Sub

    <Fact>
    Public Sub DeleteUndoAndRedoLeaveNoRemovedWidgetInTheGrid()
        Dim m = Main()
        Dim grid As PropertyGrid = F(m, "PropertyGrid1")
        Dim sel = CType(Designer(m).Surface.GetService(GetType(System.ComponentModel.Design.ISelectionService)), System.ComponentModel.Design.ISelectionService)
        ' Undo gives a STRING and a COMBO their Dock before their window.
        For Each w In {"String", "Combo"}
            Place(m, w)
            Run(m, "DeleteButton_Click", m, EventArgs.Empty)
            Assert.Null(grid.SelectedObject)
            Run(m, "UndoToolStripMenuItem_Click", m, EventArgs.Empty)
            Assert.Single(Widgets(m))
            ' Ctrl held for Ctrl+Z: the restored window and widget were added to the selection.
            Dim widget As Control = Widgets(m)(0)
            sel.SetSelectedComponents(New Object() {Designer(m).Surface.DesignForm})
            sel.SetSelectedComponents(New Object() {widget.Parent}, System.ComponentModel.Design.SelectionTypes.Add)
            sel.SetSelectedComponents(New Object() {widget}, System.ComponentModel.Design.SelectionTypes.Add)
            Run(m, "RedoToolStripMenuItem_Click", m, EventArgs.Empty)
            Assert.Null(grid.SelectedObject)
        Next
    End Sub

    <Fact>
    Public Sub MenusWithNoPanelOrPullDownAreRefused()
        Dim m = Main()
        Dim box = CType(F(m, "BpToolbox1"), BPToolbox)
        Dim lv = Toolbox(m)
        Dim asked = Answer(DialogResult.OK)
        Place(m, "PULLDOWN MENU")
        Assert.Equal("Cannot Add Widget", asked())
        Assert.False(box.WillParentSupport(New MenuToolboxItem(), Designer(m).Surface.DesignerHost, False))
        ' Enter places without that check: the menu items refuse it themselves.
        For Each w In {"PULLDOWN MENU", "MENU BUTTON"}
            For Each i As ListViewItem In lv.Items
                i.Selected = (i.Text = w)
            Next
            Answer(DialogResult.OK)
            Run(box, "m_ListView_KeyDown", lv, New KeyEventArgs(Keys.Enter))
        Next
        Assert.Empty(Widgets(m))
    End Sub

    <Fact>
    Public Sub PastedStringAndComboKeepTheirValueAndUndoTakesThemAway()
        Dim m = Main()
        Place(m, "Combo", PanelDesign(m))
        WidgetSharedLibrary.Attribute(Widgets(m)(2), "VALUE") = New StringOrStringArray("hello")
        For Each i In {2, 4}
            Designer(m).Surface.CurrentlySelectedObject = Widgets(m)(i)
            Run(m, "CopyToolStripButton_Click", m, EventArgs.Empty)
            Run(m, "PasteToolStripMenuItem_Click", m, EventArgs.Empty)
            Dim copy As Control = Widgets(m)(5)
            Assert.NotNull(copy.Parent)
            If i = 2 Then
                Assert.Equal("hello", CType(WidgetSharedLibrary.Attribute(copy, "VALUE"), StringOrStringArray).s)
            End If
            Run(m, "UndoToolStripMenuItem_Click", m, EventArgs.Empty)
            Assert.Equal(5, Widgets(m).Count)
        Next
    End Sub

    <Fact>
    Public Sub PasteGoesIntoTheSelectedPanel()
        Dim m = Main()
        Dim win As Control = PanelDesign(m)
        Dim s = Designer(m).Surface
        s.CurrentlySelectedObject = Widgets(m)(1)
        Run(m, "CopyToolStripButton_Click", m, EventArgs.Empty)
        s.CurrentlySelectedObject = win
        Run(m, "PasteToolStripMenuItem_Click", m, EventArgs.Empty)
        Assert.Same(Widgets(m)(0), CType(Widgets(m)(4), Control).Parent)
        Assert.Equal(1, s.DesignForm.Controls.Count)
    End Sub

    <Fact>
    Public Sub DropWithAWindowSelectedMakesANewWindow()
        Dim m = Main()
        Dim win As Control = Place(m, "String")
        Dim at = win.Location
        Dim form = Designer(m).Surface.DesignForm
        Dim p = form.PointToScreen(New Point(150, 100))
        Dim tool As Object = Nothing
        For Each i As ListViewItem In Toolbox(m).Items
            If i.Text = "LIST" Then
                tool = i.Tag
            End If
        Next
        Run(form, "OnDragDrop", New DragEventArgs(New DataObject(tool), 0, p.X, p.Y, DragDropEffects.Copy, DragDropEffects.Copy))
        Assert.Equal(at, win.Location)
        Assert.Equal(1, win.Controls.Count)
        Assert.Equal(New Point(150, 100), CType(Designer(m).Surface.CurrentlySelectedObject, Control).Location)
    End Sub
End Class
