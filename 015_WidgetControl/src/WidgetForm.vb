Option Explicit On
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Resources
Imports System.Security
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
''' <summary>
''' Creates a generic form for use as a dialog or non-model window for a widget
''' </summary>
Partial Public Class WidgetForm : Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Native declarations used to rebuild the system menu and to adjust sizing messages; the
    ''' structure layouts follow the Win32 definitions they are marshalled from.
    ''' </summary>
    Private Class Win32
        Public Const SC_SIZE As UInt32 = &HF000
        Public Const SC_MOVE As UInt32 = &HF010
        Public Const SC_MINIMIZE As UInt32 = &HF020
        Public Const SC_MAXIMIZE As UInt32 = &HF030
        Public Const SC_CLOSE As UInt32 = &HF060
        Public Const SC_RESTORE As UInt32 = &HF120
        Public Structure MEASUREITEMSTRUCT
            Dim CtlType As UInt32
            Dim CtlID As UInt32
            Dim itemID As UInt32
            Dim itemWidth As UInt32
            Dim itemHeight As UInt32
            Dim itemData As IntPtr
        End Structure
        Public Enum Msgs
            WM_MEASUREITEM = &H2C
            WM_SYSCOMMAND = &H112
            WM_GETMINMAXINFO = &H24
            WM_WINDOWPOSCHANGING = &H46
        End Enum

        Public Structure MINMAXINFO
            Public ptReserved As POINTAPI
            Public ptMaxSize As POINTAPI
            Public ptMaxPosition As POINTAPI
            Public ptMinTrackSize As POINTAPI
            Public ptMaxTrackSize As POINTAPI
        End Structure
        <StructLayout(LayoutKind.Sequential)>
        Public Structure POINTAPI
            Dim x As Integer
            Dim y As Integer
        End Structure
        <StructLayout(LayoutKind.Sequential)>
        Public Structure WINDOWPOS
            Dim hwnd As IntPtr, hwndInsertAfter As IntPtr, x As Integer, y As Integer, cx As Integer, cy As Integer, flags As UInt32
        End Structure
        <DllImport("User32.Dll", EntryPoint:="GetSystemMenu"), SuppressUnmanagedCodeSecurity()>
        Public Shared Function GetSystemMenu(ByVal hWnd As IntPtr, ByVal revert As Integer) As IntPtr
        End Function
        <DllImport("user32.dll", EntryPoint:="AppendMenu"), SuppressUnmanagedCodeSecurity()>
        Public Shared Function AppendMenu(ByVal hMenu As IntPtr, ByVal uFlags As System.UInt32, ByVal uIDNewItem As System.UInt32, ByVal lpNewItem As String) As Boolean
        End Function
        Public Const MF_BYPOSITION As UInt32 = &H400
        Public Const MF_ENABLED As UInt32 = &H0
        Public Const MF_GRAYED As UInt32 = &H1
        Public Const MF_DISABLED As UInt32 = &H2
        Public Const MF_STRING As UInt32 = &H0
        Public Const MF_OWNERDRAW As UInt32 = &H100
        <DllImport("User32.Dll", EntryPoint:="DeleteMenu"), SuppressUnmanagedCodeSecurity()>
        Public Shared Function DeleteMenu(ByVal hMenu As IntPtr, ByVal uPosition As UInt32, ByVal uFlags As UInt32) As Boolean
        End Function
        <DllImport("User32.Dll", EntryPoint:="DrawMenuBar"), SuppressUnmanagedCodeSecurity()>
        Public Shared Function DrawMenuBar(ByVal hWnd As IntPtr) As Boolean
        End Function
    End Class
    ''' <summary>
    ''' This is the last size requested through Width, Height or Size, starting at the designer's
    ''' 292x266. The WM_WINDOWPOSCHANGING handler uses it to keep a window narrower or shorter than
    ''' the frame minimums below.
    ''' </summary>
    Private m_NewWidth As Integer = 292
    Private m_NewHeight As Integer = 266
    Const SWP_NOSIZE As UInt32 = &H1

    ''' <summary>
    ''' The sizing handler treats these as frame-imposed minimums. When one of them arrives while
    ''' the requested size is smaller, the requested size is put back.
    ''' </summary>
    Const MIN_WIDTH_FRAME = 123
    Const MIN_WIDTH_FRAME_W7 = 132
    Const MIN_WIDTH_FRAME_W10 = 136
    Const MIN_HEIGHT_FRAME = 34

    ''' <summary>
    ''' This raised when a menu item is selected
    ''' </summary>
    ''' <param name="widg">The widget from which an event was raised</param>
    ''' <remarks>All control messages are considered Widget messages to provide consistency</remarks>

    Public Event SystemMenuClicked(ByVal widg As IWidget)

    Private m_MinTrackWidth As Integer = 20
    Private m_MinTrackHeight As Integer = 20
    ''' <summary>
    ''' Zero-based index of the last custom system menu item chosen; -1 until one is chosen.
    ''' </summary>
    Private m_selectedMenuItem As Integer = -1
    ''' <summary>
    ''' The constructor sets the default by type, so a value assigned before the form loads stays.
    ''' </summary>
    Private m_Closeable As Boolean = False
    Private m_Maximizable As Boolean = True
    Private m_Minimizable As Boolean
    Private m_Movable As Boolean = True
    Private m_Resizable As Boolean = True
    Private SysMenuStrings As New List(Of String)


    ''' <summary>
    ''' DeleteMenu at position 0 fails once the menu is empty, which ends the loop. The standard
    ''' items are removed too, not only the custom ones.
    ''' </summary>
    Private Sub EmptySystemMenu(hmenu As IntPtr)
        'Needed in case we want to start over with the system menu list
        While Win32.DeleteMenu(hmenu, 0, Win32.MF_BYPOSITION)
        End While
    End Sub
    ''' <summary>
    ''' Rebuilds the whole system menu from SysMenuStrings and the flags. Every property setter
    ''' calls it, so the menu always reflects the current settings.
    ''' </summary>
    Private Sub RefreshSystemMenu()
        Dim hSysMenu As IntPtr = Win32.GetSystemMenu(Handle, 0)
        EmptySystemMenu(hSysMenu)

        ' Custom items get command IDs 1 to Count, all below &HF000. WM_SYSCOMMAND relies on this
        ' to tell them apart from system commands and to recover the index as ID - 1.
        For intCount = 0 To SysMenuStrings.Count - 1
            Win32.AppendMenu(hSysMenu, Win32.MF_STRING, (intCount + 1), SysMenuStrings(intCount))
        Next
        ' Standard commands go back in as owner-drawn items that WM_MEASUREITEM sizes to 0x0, so
        ' their IDs are in the menu without taking visible space.
        If m_Minimizable OrElse m_Maximizable Then Win32.AppendMenu(hSysMenu, Win32.MF_OWNERDRAW Or Win32.MF_GRAYED Or Win32.MF_DISABLED, Win32.SC_RESTORE, vbNullString)
        If m_Movable Then
            Win32.AppendMenu(hSysMenu, Win32.MF_OWNERDRAW Or Win32.MF_GRAYED Or Win32.MF_DISABLED, Win32.SC_MOVE, vbNullString)
        End If
        If m_Resizable Then
            Win32.AppendMenu(hSysMenu, Win32.MF_OWNERDRAW Or Win32.MF_GRAYED Or Win32.MF_DISABLED, Win32.SC_SIZE, vbNullString)
            ' The border style follows Resizable. Changing it can change the outer size, which is
            ' why the Resizable setter reapplies the requested size. It is set only when it changes:
            ' Mono drops a contained form's caption each time it is set.
            If FormBorderStyle <> Windows.Forms.FormBorderStyle.Sizable Then FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
        Else
            If FormBorderStyle <> Windows.Forms.FormBorderStyle.FixedSingle Then FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
        End If

        If m_Minimizable Then Win32.AppendMenu(hSysMenu, Win32.MF_OWNERDRAW Or Win32.MF_GRAYED Or Win32.MF_DISABLED, Win32.SC_MINIMIZE, vbNullString)
        MinimizeBox = m_Minimizable
        If m_Maximizable Then Win32.AppendMenu(hSysMenu, Win32.MF_OWNERDRAW Or Win32.MF_GRAYED Or Win32.MF_DISABLED, Win32.SC_MAXIMIZE, vbNullString)
        MaximizeBox = m_Maximizable
        ' Unlike the other standard items this one is not grayed. Without SC_CLOSE in the system
        ' menu, Windows disables the caption close button.
        If m_Closeable Then Win32.AppendMenu(hSysMenu, Win32.MF_OWNERDRAW, Win32.SC_CLOSE, vbNullString)
        ' Redraws the frame so the caption buttons match the rebuilt menu.
        Win32.DrawMenuBar(Handle)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Select Case m.Msg
            Case Win32.Msgs.WM_GETMINMAXINFO
                Dim MINMAXINFO As Win32.MINMAXINFO
                MINMAXINFO = CType(m.GetLParam(GetType(Win32.MINMAXINFO)), Win32.MINMAXINFO)
                ' Only the minimum tracking size is replaced; with the defaults the user can drag
                ' the window down to 20x20.
                MINMAXINFO.ptMinTrackSize.x = m_MinTrackWidth
                MINMAXINFO.ptMinTrackSize.y = m_MinTrackHeight

                ' The structure is written back in place. Exit Select still reaches MyBase.WndProc
                ' at the end, so the base form also processes the message.
                Runtime.InteropServices.Marshal.StructureToPtr(MINMAXINFO, m.LParam, True)
                m.Result = New IntPtr(0)
                Exit Select
            Case Win32.Msgs.WM_WINDOWPOSCHANGING
                If DesignMode Then
                    Exit Select
                End If
                Dim WINDOWPOS As Win32.WINDOWPOS = CType(m.GetLParam(GetType(Win32.WINDOWPOS)), Win32.WINDOWPOS)
                ' Acts only when the change includes a resize: SWP_NOSIZE is not set and flags is
                ' not zero.
                If (WINDOWPOS.flags And SWP_NOSIZE) <> SWP_NOSIZE AndAlso WINDOWPOS.flags <> 0 Then
                    ' Example: Width was set to 100 and the system asks for 123, so cx is put back
                    ' to 100. A requested width at or above these values is never altered.
                    If m_NewWidth < WINDOWPOS.cx Then
                        If (m_NewWidth < MIN_WIDTH_FRAME AndAlso WINDOWPOS.cx = MIN_WIDTH_FRAME) OrElse (m_NewWidth < MIN_WIDTH_FRAME_W7 AndAlso WINDOWPOS.cx = MIN_WIDTH_FRAME_W7) OrElse (m_NewWidth < MIN_WIDTH_FRAME_W10 AndAlso WINDOWPOS.cx = MIN_WIDTH_FRAME_W10) Then
                            'We can end up here on restoring from a dialog with a system menu and the override is making the window too narrow
                            WINDOWPOS.cx = m_NewWidth
                        End If
                    End If
                    ' Same rule for height: a requested height under 34 replaces a cy of exactly
                    ' 34.
                    If m_NewHeight < WINDOWPOS.cy AndAlso m_NewHeight < MIN_HEIGHT_FRAME AndAlso WINDOWPOS.cy = MIN_HEIGHT_FRAME Then
                        WINDOWPOS.cy = m_NewHeight
                    End If
                End If

                Runtime.InteropServices.Marshal.StructureToPtr(WINDOWPOS, m.LParam, True)
                m.Result = New IntPtr(0)
                Exit Select
            Case Win32.Msgs.WM_MEASUREITEM
                ' A zero wParam means the item belongs to a menu. The owner-drawn system items get
                ' a 0x0 size, and the result 1 marks the message handled. Any other wParam goes to
                ' the base form.
                If m.WParam = IntPtr.Zero Then
                    Dim MEASUREITEMSTRUCT As Win32.MEASUREITEMSTRUCT
                    MEASUREITEMSTRUCT = CType(m.GetLParam(GetType(Win32.MEASUREITEMSTRUCT)), Win32.MEASUREITEMSTRUCT)
                    MEASUREITEMSTRUCT.itemWidth = 0
                    MEASUREITEMSTRUCT.itemHeight = 0
                    Runtime.InteropServices.Marshal.StructureToPtr(MEASUREITEMSTRUCT, m.LParam, True)
                    m.Result = New IntPtr(1)
                    Exit Select
                End If
            Case Win32.Msgs.WM_SYSCOMMAND
                If m.WParam <> IntPtr.Zero Then
                    ' Custom IDs have no bits in &HF000, so the mask is zero only for them.
                    ' Example: wParam 3 gives 0 and item index 2, while SC_CLOSE (&HF060) gives
                    ' &HF000.
                    Dim rslt As UInt32 = &HF000UI And UInt32.Parse(m.WParam.ToInt32)
                    If rslt = Nothing Then
                        m_selectedMenuItem = m.WParam.ToInt32 - 1
                        ' The first child control is reported as the widget, so the form needs at
                        ' least one child when a custom item is clicked.
                        RaiseEvent SystemMenuClicked(Me.Controls(0))
                        m.Result = New IntPtr(0)
                        Exit Select
                    End If

                    ' &HFFF0 clears the low four bits, which Windows uses internally in system
                    ' command values, so the result can be compared against the SC_ constants.
                    rslt = ((65520) And (UInt32.Parse(m.WParam.ToInt32)))

                    Select Case rslt
                        Case Win32.SC_CLOSE
                            WidgetManagement.SystemCloseEvent(Me)
                            m.Result = New IntPtr(0)
                            Exit Select
                        Case Win32.SC_MAXIMIZE
                        Case Win32.SC_MINIMIZE
                        Case Win32.SC_SIZE
                        Case Win32.SC_MOVE
                            If Not m_Movable Then
                                m.Result = New IntPtr(0)
                                Return
                            End If
                    End Select
                End If
            Case &HA1
        End Select
        MyBase.WndProc(m)
    End Sub

    Public Overridable Property Closeable As Boolean
        Get
            Return m_Closeable
        End Get
        Set(value As Boolean)
            m_Closeable = value
            RefreshSystemMenu()
        End Set

    End Property
    Public Property Maximizable As Boolean
        Get
            Return m_Maximizable
        End Get
        Set(value As Boolean)
            m_Maximizable = value
            RefreshSystemMenu()
        End Set
    End Property
    Public Property Minimizable As Boolean
        Get
            Return m_Minimizable
        End Get
        Set(value As Boolean)
            m_Minimizable = value
            RefreshSystemMenu()
        End Set
    End Property
    Public Property Movable As Boolean
        Get
            Return m_Movable
        End Get
        Set(value As Boolean)
            m_Movable = value
            RefreshSystemMenu()
        End Set
    End Property
    Public Property Resizable As Boolean
        Get
            Return m_Resizable
        End Get
        Set(value As Boolean)
            m_Resizable = value
            ' The size is captured before the border style changes. If it still equals the last
            ' requested size, it is assigned again after the switch to a fixed border. Example: a
            ' Width set to 300 stays 300 after Resizable = False.
            Dim intH As Integer = Height
            Dim intW As Integer = Width
            RefreshSystemMenu()
            If Not value Then
                If intW = m_NewWidth Then Width = intW
                If intH = m_NewHeight Then Height = intH
            End If
        End Set
    End Property
    ''' <summary>
    ''' The getter returns a copy, so changing the returned array does not change the menu. The
    ''' setter replaces the whole list, drops null and empty entries, and treats Nothing as an empty
    ''' list.
    ''' </summary>
    Public Property SystemMenu As String()
        ''' <summary>
        ''' The list of additional submenus to append to a new form's system menu
        ''' </summary>
        ''' <value>A string array containing a list of system menu items</value>
        ''' <returns>A string array containing the current system menu item list</returns>
        ''' <remarks>Used when system menu items are required</remarks>
        Get
            Dim str As New List(Of String)
            For Each mnu In SysMenuStrings
                str.Add(mnu)
            Next
            Return str.ToArray
        End Get
        Set(value As String())
            SysMenuStrings.Clear()
            If value IsNot Nothing Then
                For Each mnu As String In value
                    If Not String.IsNullOrEmpty(mnu) Then
                        SysMenuStrings.Add(mnu)
                    End If
                Next
            End If
            RefreshSystemMenu()
        End Set
    End Property
    ''' <summary>
    ''' Setting replaces the whole list with this single item, so Nothing or an empty string leaves
    ''' no custom items. The getter returns an empty string when there are none.
    ''' </summary>
    Public Property S_SYS_MENU As String
        ''' <summary>
        ''' Defines the first additional submenu item(s) for a new form
        ''' </summary>
        ''' <value>A string containing the first menu items</value>
        ''' <returns>A string containing the current first menu item</returns>
        Get
            If SystemMenu.Length = 0 Then Return String.Empty
            Return SystemMenu(0)
        End Get
        Set(ByVal value As String)
            Dim x As New List(Of String)
            x.Add(value)
            SystemMenu = x.ToArray
        End Set
    End Property
    Public Property A_SYS_MENU As String()
        ''' <summary>
        ''' Defines the the list of additional submenu items for a new form's system menu
        ''' </summary>
        ''' <value>A string array containing the list of system menu items</value>
        ''' <returns>A string array containing the current system menu item list</returns>
        ''' <remarks>Set to show an additional menu option on a form's system menu</remarks>
        Get
            Return SystemMenu
        End Get
        Set(ByVal value As String())
            SystemMenu = value
        End Set
    End Property

    Public ReadOnly Property SystemMenuCount As Integer
        Get
            Return SysMenuStrings.Count
        End Get
    End Property
    Public ReadOnly Property SystemMenuEvent As Integer
        ''' <summary>
        ''' Returns the value of the last system menu item selected
        ''' </summary>
        ''' <value>An integer value between -1 and SystemMenuCount - 1</value>
        ''' <remarks>-1 indicates that no additional system menu item has been selected</remarks>
        Get
            Return m_selectedMenuItem
        End Get
    End Property

    Public Shadows Property Title As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            MyBase.Text = value

        End Set
    End Property
    ''' <summary>
    ''' Recording m_NewWidth lets the sizing handler restore this width when the frame tries to
    ''' widen the window.
    ''' </summary>
    Public Shadows Property Width As Integer
        ''' <summary>
        ''' Assign a width value to the window 
        ''' </summary>

        Get
            Return MyBase.Width
        End Get
        Set(value As Integer)
            m_NewWidth = value
            MyBase.Width = value

        End Set
    End Property
    Public Shadows Property Height As Integer
        ''' <summary>
        ''' Assign a height value to the window 
        ''' </summary>

        Get
            Return MyBase.Height
        End Get
        Set(value As Integer)
            m_NewHeight = value
            MyBase.Height = value

        End Set
    End Property
    ''' <summary>
    ''' Keeps m_NewWidth and m_NewHeight in step with the size set, in the same way as the Width and
    ''' Height setters.
    ''' </summary>
    Public Shadows Property Size As Size
        ''' <summary>
        ''' Gets or sets the size of a Widget form
        ''' </summary>
        ''' <value>A Size structure representing the size of a form</value>
        ''' <returns>Returns a Size structure that represents the current form size</returns>
        Get
            Return MyBase.Size
        End Get
        Set(value As Size)
            m_NewWidth = value.Width
            m_NewHeight = value.Height
            MyBase.Size = value

        End Set
    End Property
    Private m_TopControl As Control
    Public Overloads Property TopControl As Control
        Get
            Return m_TopControl
        End Get

        Set(value As Control)
            m_TopControl = value
        End Set
    End Property
    Public Sub RefreshMenuBar()
        If m_MenuStrip IsNot Nothing Then
            m_MenuStrip.Refresh()
        End If
    End Sub
    Dim m_MenuStrip As MenuStrip
    Public Sub CreateMenuStrip()
        PDMenu = New CustomMenuStrip
    End Sub
    Public Property PDMenu As MenuStrip

        Get
            Return m_MenuStrip
        End Get
        Set(value As MenuStrip)
            ' Nothing removes the current strip from Controls. Otherwise layout is suspended on
            ' both the form and the strip while adding, so the strip is laid out once.
            If value Is Nothing Then
                Controls.Remove(m_MenuStrip)
            Else
                SuspendLayout()
                value.SuspendLayout()
                Controls.Add(value)
                ResumeLayout(False)
                PerformLayout()
                value.ResumeLayout(False)
                value.PerformLayout()
            End If
            m_MenuStrip = value

            ' Set in both cases, so assigning Nothing also clears the form's main menu strip.
            MainMenuStrip = value
        End Set
    End Property
    Private Sub WidgetForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        RefreshSystemMenu()
    End Sub

    Public Sub New()
        InitializeComponent()
        ' This is an exact type test. Only a WidgetDialog itself is closeable by default; a
        ' subclass of WidgetDialog and every other WidgetForm start non-closeable.
        If GetType(WidgetDialog) Is Me.GetType Then
            m_Closeable = True
        Else
            m_Closeable = False
        End If
        ' Matches m_MinTrackWidth and m_MinTrackHeight, the minimum tracking size applied in
        ' WndProc.
        MinimumSize = New Size(20, 20)

    End Sub
    Public ReadOnly Property InDesignMode As Boolean
        Get
            Return DesignMode
        End Get
    End Property
End Class
