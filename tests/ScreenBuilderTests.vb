' The Screen Builder driven as a user drives it: its default MainForm (the one its classes reach
' by name), the handlers its clicks reach, its toolbox, design surface and loader.
Public Class ScreenBuilderTests
    Implements IClassFixture(Of ScreenBuilderTests.Closer)
    ''' <summary>
    ''' Public and non-public instance members, so F and Run reach the program's Friend and Private
    ''' members.
    ''' </summary>
    Private Const All = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance
    ' A member of the program's classes, Friend or Private, by name.
    Private Shared Function F(o As Object, name As String) As Object
        ' A property of that name is tried first, then a field.
        Dim p = o.GetType().GetProperty(name, All)
        If p IsNot Nothing Then Return p.GetValue(o)
        ' A name that is neither makes GetField return Nothing, and GetValue then throws, failing
        ' the test.
        Return o.GetType().GetField(name, All).GetValue(o)
    End Function
    ' Runs a handler the way its click or key reaches it.
    Private Shared Sub Run(o As Object, name As String, ParamArray args As Object())
        ' Found by name alone, so the name must not be overloaded or GetMethod throws an
        ' ambiguous-match error.
        o.GetType().GetMethod(name, All).Invoke(o, args)
    End Sub
    ' My.Forms.MainForm of the program, showing a blank design.
    Private Shared Function Main() As MainForm
        Dim my = GetType(MainForm).Assembly.GetType("ScreenBuilderDotNet.My.MyProject")
        ' MyProject's Forms property is Friend and shared, so it is read by reflection.
        Dim forms = my.GetProperty("Forms", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        ' The default MainForm is one instance shared by every test until it is disposed, so each
        ' test starts by resetting it.
        Dim m As MainForm = forms.GetType().GetProperty("MainForm").GetValue(forms)
        m.Show()
        ' Cleared before DoNew, so what the previous test left counts as saved and the new blank
        ' design starts unmodified.
        m.ProjectModified = False
        m.DoNew()
        Return m
    End Function
    ' Closes the window after the tests: Mono unloads a design surface left open from the
    ' finalizer thread, which hangs the end of the test run.
    Public Class Closer
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Main returns the same default form, which is then disposed.
            Main().Dispose()
        End Sub
    End Class
    Private Shared Function Toolbox(m As MainForm) As ListView
        ' The toolbox control keeps its ListView in the m_listView field.
        Return F(F(m, "BpToolbox1"), "m_listView")
    End Function
    Private Shared Function Designer(m As MainForm) As DesignerForm
        Return F(m, "m_designerForm")
    End Function
    Private Shared Function Widgets(m As MainForm) As List(Of IWidget)
        ' The loader lists the design's widgets; in these tests a panel comes before the widgets
        ' placed into it, in placement order.
        Return Designer(m).Loader.GetWidgets()
    End Function
    ' The NAME of each widget.
    Private Shared Function Names(ws As List(Of IWidget)) As List(Of String)
        Dim n As New List(Of String)
        For Each w In ws
            n.Add(WidgetSharedLibrary.Attribute(w, "NAME"))
        Next
        Return n
    End Function
    ' The toolbox item with the text.
    Private Shared Function Item(lv As ListView, text As String) As ListViewItem
        For Each i As ListViewItem In lv.Items
            If i.Text = text Then Return i
        Next
        Return Nothing
    End Function
    ' Double-clicks the toolbox item of a widget type, with the given selection on the surface.
    Private Shared Function Place(m As MainForm, widgetName As String, Optional selected As Object = Nothing) As Object
        Dim s = Designer(m).Surface
        ' Nothing given means the design form, so the widget goes into a window of its own.
        If selected Is Nothing Then selected = s.DesignForm
        ' The selection decides where the double-click places the widget: in the selected panel's
        ' window, in a selected menu, or in a new window.
        s.CurrentlySelectedObject = selected
        Dim lv = Toolbox(m)
        ' Cleared so only the wanted tool is selected.
        lv.SelectedItems.Clear()
        Item(lv, widgetName).Selected = True
        Run(lv, "OnDoubleClick", EventArgs.Empty)
        ' The new selection is what was placed: for a widget in a new window the window, for one
        ' placed into a panel the widget itself.
        Return s.CurrentlySelectedObject
    End Function
    ' Answers the next modal box (message box, about box) with the result, or a file dialog
    ' with the file name typed in; gives its title.
    Private Shared Function Answer(result As DialogResult, Optional fileName As String = Nothing) As Func(Of String)
        ' The timer is started before the call that opens the box; the box's modal loop keeps
        ' handling messages, so Tick runs while it is open.
        Dim a As New Answerer()
        a.result = result
        a.fileName = fileName
        AddHandler a.timer.Tick, AddressOf a.Tick
        a.timer.Start()
        ' The returned function gives the title only after the box has been answered.
        Return AddressOf a.Title
    End Function
    Private Class Answerer
        Public result As DialogResult, fileName As String, m_title As String
        Public timer As New Timer With {.Interval = 50}
        Public Sub Tick(sender As Object, e As EventArgs)
            For Each f As Form In Application.OpenForms
                ' The first open modal form is taken as the box to answer.
                If f.Modal Then
                    ' Stopped at once so only one box is answered per call.
                    timer.Stop()
                    m_title = f.Text
                    If fileName Is Nothing Then
                        ' Setting DialogResult on a modal form closes it with that result.
                        f.DialogResult = result
                    Else
                        For Each c As Control In f.Controls
                            ' The first empty ComboBox is taken as the file dialog's file name
                            ' box.
                            If c.GetType() Is GetType(ComboBox) AndAlso c.Text = "" Then
                                c.Text = fileName
                                Exit For
                            End If
                        Next
                        ' The dialog's accept button is clicked as the user would after typing the
                        ' name.
                        CType(f.AcceptButton, Button).PerformClick()
                    End If
                    Exit For
                End If
            Next
        End Sub
        Public Function Title() As String
            Return m_title
        End Function
    End Class
    Private Shared Sub Open(m As MainForm, file As String)
        ' CreateNewForm loads the file without any dialog.
        Run(m, "CreateNewForm", file)
        ' Cleared so a later New or Open does not stop to ask about unsaved changes.
        m.ProjectModified = False
    End Sub
    ' A panel's window holding a button, a string and a list.
    Private Shared Function PanelDesign(m As MainForm) As Object
        Dim win = Place(m, "Panel")
        ' Each is placed with the panel's window selected, so Widgets gives the panel, then the
        ' button, string and list.
        For Each w In {"PushButton", "String", "LIST"}
            Place(m, w, win)
        Next
        Return win
    End Function

    <Fact>
    Public Sub ToolboxEnterClickAndLevelZero()
        Dim m = Main()
        Dim box = CType(F(m, "BpToolbox1"), BPToolbox)
        Dim lv = Toolbox(m)
        Dim s = Designer(m).Surface
        ' Enter with no tool selected places nothing.
        lv.SelectedItems.Clear()
        Run(box, "m_ListView_KeyDown", lv, New KeyEventArgs(Keys.Enter))
        ' With no tool selected Enter places nothing.
        Assert.Empty(Widgets(m))
        ' A tool placed by a click on the design form is not left selected for the next click.
        Dim d As Object = s.DesignerHost.GetDesigner(s.DesignForm)
        Dim p = s.DesignForm.PointToScreen(New Point(100, 100))
        Item(lv, "String").Selected = True
        For i = 1 To 2
            Run(d, "OnMouseDragBegin", p.X, p.Y)
            Run(d, "OnMouseDragEnd", False)
        Next
        ' Two clicks placed one widget: the first click used the tool and left none selected for
        ' the second.
        Assert.Equal({"String1"}, Names(Widgets(m)))
        ' Add As Level Zero Widget, a panel's window selected: the widget in a window of its own.
        Dim win As Control = Place(m, "Panel")
        Item(lv, "LIST").Selected = True
        ' With the panel's window selected, Add As Level Zero puts LIST in a third window, not in
        ' the panel.
        Run(box, "m_addLevelZeroMenuItem_Click", Nothing, EventArgs.Empty)
        ' Messages queued by the menu click are handled before the counts are checked.
        Application.DoEvents()
        Assert.Equal(3, s.DesignForm.Controls.Count)
        Assert.Empty(win.Controls(0).Controls)
    End Sub

    <Fact>
    Public Sub NewWidgetNotNamedAsAWidgetOfAnotherType()
        Dim m = Main()
        Dim button = Place(m, "PushButton", Place(m, "Panel"))
        ' The button takes the name String1, which a string widget would otherwise get.
        Edit(F(m, "PropertyGrid1"), button, "Name", "String1")
        Place(m, "String")
        ' The new string does not reuse String1 and becomes String2.
        Assert.Equal({"Panel1", "String1", "String2"}, Names(Widgets(m)))
    End Sub

    <Fact>
    Public Sub StartsWithToolboxAndBlankDesignForm()
        Dim m = Main()
        Dim found As New List(Of String), listed As New List(Of String)
        ' Every tool type but SYSTEM should have a toolbox item; both lists are sorted as their
        ' orders differ.
        For Each k As String In CType(F(m, "BpToolbox1"), BPToolbox).ControlToolTypes.Keys
            If k <> "SYSTEM" Then found.Add(k)
        Next
        For Each i As ListViewItem In Toolbox(m).Items
            listed.Add(i.Text)
        Next
        found.Sort()
        listed.Sort()
        Assert.Equal(found, listed)
        Assert.Contains("Panel", listed)
        Assert.Contains("PULLDOWN MENU", listed)
        Assert.Contains("MENU TOGGLE", listed)
        Dim d = Designer(m)
        ' The design form is the designer host's root component.
        Assert.Same(d.Surface.DesignerHost.RootComponent, d.Surface.DesignForm)
        Assert.Empty(d.Loader.GetWidgets())
        Assert.Empty(d.Surface.DesignForm.Controls)
        ' A blank design has no file name after the title's dash.
        Assert.Equal("Screen Builder - ", m.Text)
    End Sub

    <Fact>
    Public Sub PlacesWidgetsInOwnWindowOrSelectedPanel()
        Dim m = Main()
        Dim win As Control = PanelDesign(m)
        Assert.Single(win.Controls)
        Dim panel = win.Controls(0)
        Assert.IsType(Of WidgetControl.ContainedForm)(win)
        Assert.Equal("Panel1", WidgetSharedLibrary.Attribute(panel, "TITLE"))
        Assert.Equal(3, panel.Controls.Count)
        ' The grid shows the widget placed last, the list.
        Assert.Same(panel.Controls(2), F(m, "PropertyGrid1").SelectedObject)
        ' Enter on an item with nothing selected: the widget in its own window.
        Designer(m).Surface.CurrentlySelectedObject = Designer(m).Surface.DesignForm
        Dim lv = Toolbox(m)
        Item(lv, "String").Selected = True
        Run(F(m, "BpToolbox1"), "m_ListView_KeyDown", lv, New KeyEventArgs(Keys.Enter))
        ' Enter with the design form selected gives the string a second window.
        Assert.Equal(2, Designer(m).Surface.DesignForm.Controls.Count)
        Assert.True(m.ProjectModified)
        ' Dragged from the toolbox and dropped at a point of the design form.
        Dim form = Designer(m).Surface.DesignForm
        Designer(m).Surface.CurrentlySelectedObject = form
        Dim p = form.PointToScreen(New Point(150, 100))
        Dim data As New DataObject(Item(lv, "LIST").Tag)
        ' The drop point is in screen coordinates, as a real drop gives it; the data is the tool
        ' stored in the toolbox item's Tag.
        Run(form, "OnDragDrop", New DragEventArgs(data, 0, p.X, p.Y, DragDropEffects.Copy, DragDropEffects.Copy))
        Assert.Equal(3, form.Controls.Count)
        ' The new window sits at the drop point in the design form's own coordinates.
        Assert.Equal(New Point(150, 100), CType(Designer(m).Surface.CurrentlySelectedObject, Control).Location)
    End Sub

    <Fact>
    Public Sub NewAfterWidgetsWhoseDesignerMonoCannotStart()
        ' Mono's base designer stops part way for these two (their Text refuses the name).
        Dim m = Main()
        Place(m, "DateTimePicker")
        Place(m, "WebBrowser")
        ' Cleared so DoNew clears the design without asking.
        m.ProjectModified = False
        m.DoNew()
        Assert.Empty(Designer(m).Surface.DesignForm.Controls)
    End Sub

    <Fact>
    Public Sub SavesAndReopensUnchanged()
        Dim m = Main()
        PanelDesign(m)
        Dim ws = Widgets(m)
        ' In placement order: 0 the panel, 2 the string, 3 the list.
        WidgetSharedLibrary.Attribute(ws(0), "TITLE") = "My Panel"
        WidgetSharedLibrary.Attribute(ws(2), "VALUE") = New StringOrStringArray("hello world")
        WidgetSharedLibrary.Attribute(ws(3), "ITEMS") = New String() {"one", "two", "three"}
        ' GetTempFileName creates an empty file; adding ".scr" gives a name not yet in use.
        Dim file1 = IO.Path.GetTempFileName() & ".scr", file2 = IO.Path.GetTempFileName() & ".scr"
        ' With a file name set, Save writes without a file dialog.
        Designer(m).Surface.ProjectFileName = file1
        Run(m, "SaveToolStripButton_Click", m, EventArgs.Empty)
        Assert.False(m.ProjectModified)
        ' The Save button stays disabled until the design changes again.
        Assert.False(CType(F(m, "SaveToolStripButton"), ToolStripItem).Enabled)
        ' Open with the Open button and its dialog; select the panel and save again.
        Answer(DialogResult.OK, file1)
        Run(m, "OpenToolStripButton_Click", m, EventArgs.Empty)
        Assert.Equal("Screen Builder - " & file1, m.Text)
        ws = Widgets(m)
        Assert.Equal({"Panel1", "PushButton1", "String1", "LIST1"}, Names(ws))
        For i = 1 To ws.Count - 1
            ' Reopened, every other widget is again a child of the panel.
            Assert.Same(ws(0), CType(ws(i), Control).Parent)
        Next
        Designer(m).Surface.CurrentlySelectedObject = ws(0)
        Assert.Equal("My Panel", WidgetSharedLibrary.Attribute(ws(0), "TITLE"))
        Assert.Equal({"one", "two", "three"}, WidgetSharedLibrary.Attribute(ws(3), "ITEMS"))
        Assert.Equal("hello world", CType(WidgetSharedLibrary.Attribute(ws(2), "VALUE"), StringOrStringArray).s)
        Designer(m).Loader.Polute()
        Run(m, "SaveToolStripButton_Click", m, EventArgs.Empty)
        Answer(DialogResult.OK, file2)
        ' Save As writes to the file typed into its dialog and renames the design after it.
        Run(m, "SaveAsToolStripMenuItem_Click", m, EventArgs.Empty)
        Assert.Equal("Screen Builder - " & file2, m.Text)
        Open(m, file2)
        Designer(m).Surface.ProjectFileName = file1
        Run(m, "SaveToolStripButton_Click", m, EventArgs.Empty)
        ' The file reopened and saved again comes out identical, so a load and a save change
        ' nothing.
        Assert.Equal(IO.File.ReadAllText(file2), IO.File.ReadAllText(file1))
        ' Each string is written after its length and a colon: "4:LIST", "5:LIST1".
        Assert.Contains("WIDGET 4:LIST 5:LIST1 0 ", IO.File.ReadAllText(file1))
    End Sub

    <Fact>
    Public Sub UnsavedChangesAskBeforeNewAndExit()
        Dim m = Main()
        Place(m, "Panel")
        Dim asked = Answer(DialogResult.Cancel)
        Run(m, "NewToolStripMenuItem_Click", m, EventArgs.Empty)
        ' The unsaved panel made New ask first; Cancel stopped it.
        Assert.Equal("BPlus Screen Builder", asked())
        ' After the cancel the panel is still there and still unsaved.
        Assert.Single(Widgets(m))
        Assert.True(m.ProjectModified)
        Answer(DialogResult.Cancel)
        Run(m, "ExitToolStripMenuItem_Click", m, EventArgs.Empty)
        ' Exit cancelled the same way leaves the window open.
        Assert.False(m.IsDisposed)
        ' Save with no file name yet: its file dialog cancelled keeps the changes unsaved.
        Answer(DialogResult.Cancel)
        Run(m, "SaveToolStripButton_Click", m, EventArgs.Empty)
        Assert.True(m.ProjectModified)
        Answer(DialogResult.No)
        ' No discards the changes and New goes ahead.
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
        ' Copy and paste of the button add one, so 5.
        Assert.Equal(5, Widgets(m).Count)
        s.CurrentlySelectedObject = button
        Run(m, "DeleteButton_Click", m, EventArgs.Empty)
        Assert.Equal(4, Widgets(m).Count)
        Run(m, "UndoToolStripMenuItem_Click", m, EventArgs.Empty)
        ' Undo restores the deleted button.
        Assert.Equal(5, Widgets(m).Count)
        Dim back As Control = Widgets(m)(Names(Widgets(m)).IndexOf("PushButton1"))
        Assert.Same(Widgets(m)(0), back.Parent)
        ' The restored button is back in the panel at (8, 8).
        Assert.Equal(New Point(8, 8), back.Location)
        Run(m, "RedoToolStripMenuItem_Click", m, EventArgs.Empty)
        Assert.Equal(4, Widgets(m).Count)
        s.CurrentlySelectedObject = Widgets(m)(2)
        ' The Delete menu item deletes like the Delete button.
        CType(F(m, "Delete"), ToolStripItem).PerformClick()
        Assert.Equal(3, Widgets(m).Count)
        m.PerformAction("SelectAll")
        ' Select All selects more than the three remaining widgets.
        Assert.True(CType(s.GetService(GetType(System.ComponentModel.Design.ISelectionService)), System.ComponentModel.Design.ISelectionService).SelectionCount > 3)
    End Sub

    <Fact>
    Public Sub LayoutToolbarOnSelectedWidgets()
        Dim m = Main()
        PanelDesign(m)
        Dim placed = Widgets(m)
        Dim ws As Control() = {placed(1), placed(2), placed(3)}
        ws(0).Location = New Point(10, 10) : ws(1).Location = New Point(40, 30) : ws(2).Location = New Point(100, 60)
        Dim sel = CType(Designer(m).Surface.GetService(GetType(System.ComponentModel.Design.ISelectionService)), System.ComponentModel.Design.ISelectionService)
        sel.SetSelectedComponents(ws)
        ' The first widget is primary, so the left edge, top and width of the others follow it.
        sel.SetSelectedComponents({ws(0)}, System.ComponentModel.Design.SelectionTypes.Primary)
        For Each b In {"AlignLeft", "AlignTop", "MakeSameWidth"}
            CType(F(m, b), ToolStripItem).PerformClick()
        Next
        For Each c In ws
            Assert.Equal(New Point(10, 10), c.Location)
            Assert.Equal(ws(0).Width, c.Width)
        Next
        CType(F(m, "IncreaseVerticalSpacing"), ToolStripItem).PerformClick()
        Dim tops As New List(Of Integer)
        For Each c In ws
            tops.Add(c.Top)
        Next
        tops.Sort()
        ' All three start at top 10; wider vertical spacing spreads them 8 pixels apart, whatever
        ' their order.
        Assert.Equal({10, 18, 26}, tops)
        CType(F(m, "SendToBackButton"), ToolStripItem).PerformClick()
        ' Changing the z-order marks the project modified.
        Assert.True(m.ProjectModified)
    End Sub

    ' An edit in the grid: the value set through its property, the grid's event raised.
    Private Shared Sub Edit(grid As PropertyGrid, component As Object, label As String, value As Object)
        Dim root = grid.SelectedGridItem
        ' The top of the grid's item tree, whose items are searched by label.
        While root.Parent IsNot Nothing : root = root.Parent : End While
        Dim item As GridItem = Nothing
        For Each i As GridItem In root.GridItems
            If i.Label = label Then
                item = i
                Exit For
            End If
        Next
        Dim old = item.Value
        item.PropertyDescriptor.SetValue(component, value)
        ' The grid's change event is raised as a real edit raises it, so the form's handlers mark
        ' the change and update the widget combo.
        Run(grid, "OnPropertyValueChanged", New PropertyValueChangedEventArgs(item, old))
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
        Edit(grid, button, "Label", "OK")
        Assert.Equal("OK", WidgetSharedLibrary.Attribute(button, "LABEL"))
        ' An edit in the grid marks the project modified.
        Assert.True(m.ProjectModified)
        Edit(grid, button, "Name", "OkButton")
        Dim shown As New List(Of String)
        For Each i In combo.Items
            shown.Add(i.ToString())
        Next
        ' The combo follows the renamed button.
        Assert.Equal({"Panel1", "OkButton"}, shown)
        Assert.Equal("OkButton", combo.Text)
        ' Choosing Panel1 in the combo selects the panel in the grid and its window on the
        ' surface.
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
        ' The Toolbox menu item hides and unchecks the toolbox pane, and a second click shows it
        ' again.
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
        ' The About box was answered with OK and its title checked.
        Assert.Equal("About Screen Builder", shown())
    End Sub

    <Fact>
    Public Sub PullDownMenusOnAPanelSaveAndLoad()
        Dim m = Main()
        Dim win As Control = Place(m, "Panel")
        Dim menu As ToolStripMenuItem = Place(m, "PULLDOWN MENU", win)
        ' The pull-down menu's strip sits inside the panel.
        Assert.Same(win.Controls(0), menu.Owner.Parent)
        For Each w In {"MENU BUTTON", "MENU TOGGLE", "MENU SEPARATOR"}
            ' With the menu selected, each item is placed into its drop-down.
            Place(m, w, menu)
        Next
        Dim expected = {"Panel1", "PullDownMenu1", "MENU BUTTON1", "MENU TOGGLE1", "MENU SEPARATOR1"}
        Assert.Equal(expected, Names(Widgets(m)))
        Dim file = IO.Path.GetTempFileName()
        Designer(m).Surface.ProjectFileName = file
        Run(m, "SaveToolStripButton_Click", m, EventArgs.Empty)
        Open(m, file)
        Assert.Equal(expected, Names(Widgets(m)))
        menu = Widgets(m)(1)
        Dim texts As New List(Of String)
        For Each i As ToolStripItem In menu.DropDownItems
            texts.Add(i.Text)
        Next
        Assert.Equal({"MENU BUTTON1", "MENU TOGGLE1", "MENU SEPARATOR1"}, texts)
        ' Reopened, the panel's first control is a CustomMenuStrip.
        Assert.IsType(Of CustomMenuStrip)(CType(Widgets(m)(0), Control).Controls(0))
        ' The SYSTEM widget loads the same file at run time.
        Dim sys As New WSystemWidget.WSystemWidget()
        sys.AddToParent(New Object())
        WidgetManagement.Report_Error(Errors.ERR_NO_ERROR)
        CType(sys, IBPlusBase).Attribute("*LOAD") = file
        Assert.Equal(Errors.ERR_NO_ERROR, WidgetManagement.GetLastError())
        ' The SYSTEM widget loaded all 5 widgets from the file.
        Assert.Equal(5, sys.Widgets)
    End Sub

    <Fact>
    Public Sub AddToCurrentWidgetFromTheToolboxMenu()
        Dim m = Main()
        Dim win As Control = Place(m, "Panel")
        Designer(m).Surface.CurrentlySelectedObject = win
        For Each i As ListViewItem In Toolbox(m).Items
            ' Only the String item is left selected.
            i.Selected = i.Text = "String"
        Next
        ' Add To Current Widget places it into the selected panel's window.
        Run(F(m, "BpToolbox1"), "m_addWidgetMenuItem_Click", Nothing, EventArgs.Empty)
        Application.DoEvents()
        Assert.Equal("String1", WidgetSharedLibrary.Attribute(win.Controls(0).Controls(0), "NAME"))
    End Sub

    <Fact>
    Public Sub LayoutOfWindowsAfterSelectAllAndZOrderOfSeveral()
        Dim m = Main()
        Dim win1 As Control = Place(m, "String"), win2 As Control = Place(m, "LIST")
        win1.Location = New Point(40, 100)
        win2.Location = New Point(120, 60)
        m.PerformAction("SelectAll")
        CType(F(m, "AlignLeft"), ToolStripItem).PerformClick()
        ' Align Left on two windows moves only their left edges; their tops stay 100 and 60.
        Assert.Equal({100, 60}, {win1.Top, win2.Top})
        Assert.Equal(win1.Left, win2.Left)
        ' Three widgets of a panel, the front-most on the right: the order among them is kept.
        Dim panel As Control = PanelDesign(m).Controls(0)
        Dim ws As Control() = {panel.Controls(0), panel.Controls(1), panel.Controls(2)}
        For i = 0 To 2
            ' Left edges at 100, 60 and 20, so ws(0) is right-most and front-most.
            ws(i).Location = New Point(100 - 40 * i, 10)
        Next
        Dim sel = CType(Designer(m).Surface.GetService(GetType(System.ComponentModel.Design.ISelectionService)), System.ComponentModel.Design.ISelectionService)
        sel.SetSelectedComponents(ws)
        For Each b In {"SendToBackButton", "BringToFrontButton"}
            CType(F(m, b), ToolStripItem).PerformClick()
            For i = 0 To 2
                ' Sending all three to the back, or bringing all to the front, keeps their order
                ' among themselves.
                Assert.Same(ws(i), panel.Controls(i))
            Next
        Next
        ' One step: each selected widget moves once, and the selected keep their order.
        sel.SetSelectedComponents({ws(1), ws(2)})
        ' Index 0 is the front; each selected widget moves forward once, giving ws(1), ws(2),
        ' ws(0).
        CType(F(m, "BringForward"), ToolStripItem).PerformClick()
        Assert.Equal({ws(1), ws(2), ws(0)}, {panel.Controls(0), panel.Controls(1), panel.Controls(2)})
        For i = 0 To 2
            ' The order is reset to ws(0), ws(1), ws(2) before the next step.
            panel.Controls.SetChildIndex(ws(i), i)
        Next
        sel.SetSelectedComponents({ws(0), ws(1)})
        CType(F(m, "SendBackward"), ToolStripItem).PerformClick()
        ' Each selected widget moves back once, giving ws(2), ws(0), ws(1).
        Assert.Equal({ws(2), ws(0), ws(1)}, {panel.Controls(0), panel.Controls(1), panel.Controls(2)})
    End Sub

    <Fact>
    Public Sub PenShownAndTypedAsItsNumberInTheGrid()
        Dim m = Main()
        Dim button As Control = Place(m, "PushButton", Place(m, "Panel"))
        Dim grid As PropertyGrid = F(m, "PropertyGrid1")
        Dim root = grid.SelectedGridItem
        While root.Parent IsNot Nothing
            root = root.Parent
        End While
        Dim pen As GridItem = Nothing
        For Each item As GridItem In root.GridItems
            If item.Label = "Pen" Then pen = item
        Next
        ' As the pen editor gives it: the swatch colour of pen 2.
        pen.PropertyDescriptor.SetValue(button, Color.FromArgb(255, 0, 0))
        ' The pure red swatch colour is shown as pen number 2.
        Assert.Equal("2", F(pen, "ValueText"))
        ' Typing 4 into the grid sets the pen to pure green.
        Run(pen, "SetValue", "4", Nothing)
        Assert.Equal(Color.FromArgb(0, 255, 0), button.ForeColor)
    End Sub

    <Fact>
    Public Sub ClickOnAComboLeavesTheMouseFree()
        Dim m = Main()
        Dim combo As ComboBox = Place(m, "Combo").Controls(0)
        ' The press reaches the combo's text box, which hands it to the combo.
        Dim text As Control = GetType(ComboBox).GetField("textbox_ctrl", All).GetValue(combo)
        Run(text, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        ' The press handed from the text box to the combo leaves the combo holding no mouse
        ' capture.
        Assert.False(combo.Capture)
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
            ' Deleting the widget clears the grid.
            Assert.Null(grid.SelectedObject)
            Run(m, "UndoToolStripMenuItem_Click", m, EventArgs.Empty)
            ' Undo brings back one widget.
            Assert.Single(Widgets(m))
            ' Ctrl held for Ctrl+Z: the restored window and widget were added to the selection.
            Dim widget As Control = Widgets(m)(0)
            sel.SetSelectedComponents(New Object() {Designer(m).Surface.DesignForm})
            sel.SetSelectedComponents(New Object() {widget.Parent}, System.ComponentModel.Design.SelectionTypes.Add)
            sel.SetSelectedComponents(New Object() {widget}, System.ComponentModel.Design.SelectionTypes.Add)
            Run(m, "RedoToolStripMenuItem_Click", m, EventArgs.Empty)
            ' The redone delete leaves nothing in the grid.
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
        ' A pull-down menu with nothing but the design form selected is refused with a message
        ' box.
        Assert.Equal("Cannot Add Widget", asked())
        ' The design host cannot hold a menu item.
        Assert.False(box.WillParentSupport(New MenuToolboxItem(), Designer(m).Surface.DesignerHost, False))
        ' Enter places without that check: the menu items refuse it themselves.
        For Each w In {"PULLDOWN MENU", "MENU BUTTON"}
            For Each i As ListViewItem In lv.Items
                i.Selected = (i.Text = w)
            Next
            Answer(DialogResult.OK)
            Run(box, "m_ListView_KeyDown", lv, New KeyEventArgs(Keys.Enter))
        Next
        ' Neither menu item was placed.
        Assert.Empty(Widgets(m))
    End Sub

    <Fact>
    Public Sub PastedStringAndComboKeepTheirValueAndUndoTakesThemAway()
        Dim m = Main()
        ' A combo joins the panel, making it widget 4 after the panel, button, string and list.
        Place(m, "Combo", PanelDesign(m))
        ' The string, widget 2, gets a value the copy should keep.
        WidgetSharedLibrary.Attribute(Widgets(m)(2), "VALUE") = New StringOrStringArray("hello")
        For Each i In {2, 4}
            Designer(m).Surface.CurrentlySelectedObject = Widgets(m)(i)
            Run(m, "CopyToolStripButton_Click", m, EventArgs.Empty)
            Run(m, "PasteToolStripMenuItem_Click", m, EventArgs.Empty)
            ' The pasted copy is always widget 5, as undo removes each one again.
            Dim copy As Control = Widgets(m)(5)
            Assert.NotNull(copy.Parent)
            If i = 2 Then
                Assert.Equal("hello", CType(WidgetSharedLibrary.Attribute(copy, "VALUE"), StringOrStringArray).s)
            End If
            Run(m, "UndoToolStripMenuItem_Click", m, EventArgs.Empty)
            ' Undo takes the copy away, leaving 5 widgets.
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
        ' The pasted button, widget 4, lands in the selected panel, not in a new window.
        Assert.Same(Widgets(m)(0), CType(Widgets(m)(4), Control).Parent)
        ' The design form still holds only the panel's window.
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
        ' The selected window neither moves nor gains the list; it still holds only the string.
        Assert.Equal(at, win.Location)
        Assert.Equal(1, win.Controls.Count)
        ' The list is in a new window at the drop point.
        Assert.Equal(New Point(150, 100), CType(Designer(m).Surface.CurrentlySelectedObject, Control).Location)
    End Sub

    <Fact>
    Public Sub LoaderKeepsMenusWithTheirPanelAndReadsValueArrays()
        Dim m = Main()
        ' Two widgets at the top of the first panel, placed before and after a menu on the second.
        Dim win1 As Control = Place(m, "Panel"), win2 As Control = Place(m, "Panel")
        ' Both strings are put at top 0 of the first panel.
        CType(Place(m, "String", win1), Control).Location = New Point(10, 0)
        Place(m, "PULLDOWN MENU", win2)
        CType(Place(m, "String", win1), Control).Location = New Point(60, 0)
        Dim file = IO.Path.GetTempFileName()
        Designer(m).Surface.ProjectFileName = file
        Run(m, "SaveToolStripButton_Click", m, EventArgs.Empty)
        Open(m, file)
        Dim ws = Widgets(m)
        Assert.Same(ws(1), CType(ws(3), ToolStripItem).Owner.Parent)
        ' Reopened, the menu is in the second panel and both strings still share a top.
        Assert.Equal(CType(ws(2), Control).Top, CType(ws(4), Control).Top)
        ' The SYSTEM widget loads the same file at run time.
        Dim sys As IBPlusBase = New WSystemWidget.WSystemWidget()
        CType(sys, IWidget).AddToParent(New Object())
        sys.Attribute("*LOAD") = file
        ' *NAME picks a widget by its panel name and widget name, split by "/".
        sys.Attribute("*NAME") = "Panel1/String1"
        Dim y = sys.Attribute("Y")
        sys.Attribute("*NAME") = "Panel1/String2"
        ' Loaded at run time, both strings have the same Y.
        Assert.Equal(y, sys.Attribute("Y"))
        ' A NumberOrString array written by its own name.
        IO.File.WriteAllText(file, vbCrLf & "1" & vbCrLf & "WIDGET 4:BARS 5:Bars1 -1 20 40 200 100 1" & vbCrLf &
            "8:BARCOUNT 2" & vbCrLf & "6:VALUES 2 1:5 1:7" & vbCrLf & "4::END" & vbCrLf, Text.Encoding.UTF7)
        Open(m, file)
        Dim values As NumberOrString() = WidgetSharedLibrary.Attribute(Widgets(m)(0), "VALUES")
        ' The two values of the hand-written file are read as numbers, 5 and 7.
        Assert.Equal({5.0, 7.0}, {values(0).n, values(1).n})
    End Sub
End Class
