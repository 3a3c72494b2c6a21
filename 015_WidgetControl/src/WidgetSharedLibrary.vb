Option Explicit On
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security

Public NotInheritable Class WidgetSharedLibrary
    ''' <summary>
    ''' A cache per type, mapping case-insensitive property names to their declared casing. Entries
    ''' are only added, never removed.
    ''' </summary>
    Private Shared s_attributeLookup As New Generic.Dictionary(Of System.Type, Generic.Dictionary(Of String, String))
    ''' <summary>
    ''' Counts one pending marshal of IsLevel0Widget to the UI thread. It is shared by every caller
    ''' of the class.
    ''' </summary>
    Private Shared recursionStack As Integer ' value should only ever be 0 or 1 but since it is shared we need to ensure all instances catch this.
    ''' <summary>
    ''' The padding in pixels added to a widget size to estimate a dialog border.
    ''' </summary>
    Private Const m_WHPad As Integer = 2
    Private Const HELP_CONTENTS As UInt32 = &H3
    ''' <summary>
    ''' Win32 WinHelp command codes, passed as the command argument of WinHelp.
    ''' </summary>
    Private Const HELP_COMMAND As UInt32 = &H102
    Private Const HELP_POPUPID As UInt32 = &H104
    ''' <summary>
    ''' The pen number is the list index, and each entry is "R,G,B" in decimal, sometimes padded
    ''' with spaces. Some colours occur twice, which matters for ScreenBuilderGetPen.
    ''' </summary>
    Private Shared m_colorStrList As New Collections.Generic.List(Of String)(New String() { _
        "0,0,0", "255,255,255", "255,0,0", "255,255,0", "0,255,0", "0,255,255", "0,0,255", "255,0,255", _
        "0,0,0", "204,187,51", "51,170,119", "136,102,170", "204,68,102", "255,102,51", "255,119,0", "221,136,68", _
        "63,63,63", "191,191,191", _
        "255,212,255", "255,170,255", "255,127,255", "255, 85,255", "255, 42,255", _
        "212,255,255", "212,212,255", "212,170,255", "212,127,255", "212, 85,255", "212, 42,255", "212,0,255", _
        "170,255,255", "170,212,255", "170,170,255", "170,127,255", "170, 85,255", "170, 42,255", "170,0,255", _
        "127,255,255", "127,212,255", "127,170,255", "127,127,255", "127, 85,255", "127, 42,255", "127,0,255", _
        "85,255,255", "85,212,255", "85,170,255", "85,127,255", "85,85,255", "85,42,255", "85,0,255", _
        "42,255,255", "42,212,255", "42,170,255", "42,127,255", "42, 85,255", "42,42,255", "42,0,255", _
        "0,212,255", "0,170,255", "0,127,255", "0, 85,255", "0, 42,255", _
        "255,255,191", "255,212,191", "255,170,191", "255,127,191", "255, 85,191", "255,42,191", "255,0,191", _
        "212,255,191", "212,212,191", "212,170,191", "212,127,191", "212,85,191", "212, 42,191", "212,0,191", _
        "170,255,191", "170,212,191", "170,170,191", "170,127,191", "170,85,191", "170,42,191", "170,0,191", _
        "127,255,191", "127,212,191", "127,170,191", "127,127,191", "127,85,191", "127,42,191", "127,0,191", _
        "85,255,191", "85,212,191", "85,170,191", "85,127,191", "85, 85,191", "85,42,191", "85,0,191", _
        "42,255,191", "42,212,191", "42,170,191", "42,127,191", "42, 85,191", "42, 42,191", "42,0,191", _
        "0,255,191", "0,212,191", "0,170,191", "0,127,191", "0,85,191", "0,42,191", "0,0,191", _
        "255,255,127", "255,212,127", "255,170,127", "255,127,127", "255,85,127", "255,42,127", "255,0,127", _
        "212,255,127", "212,212,127", "212,170,127", "212,127,127", "212, 85,127", "212, 42,127", "212,  0,127", _
        "170,255,127", "170,212,127", "170,170,127", "170,127,127", "170, 85,127", "170, 42,127", "170,0,127", _
        "127,255,127", "127,212,127", "127,170,127", "127,127,127", "127,85,127", "127,42,127", "127,0,127", _
        "85,255,127", "85,212,127", "85,170,127", "85,127,127", "85,85,127", "85,42,127", "85,0,127", _
        "42,255,127", "42,212,127", "42,170,127", "42,127,127", "42, 85,127", "42,42,127", "42,0,127", _
        "0,255,127", "0,212,127", "0,170,127", "0,127,127", "0, 85,127", "0, 42,127", "0,0,127", _
        "255,255,63", "255,212,63", "255,170,63", "255,127,63", "255,85,63", "255,42,63", "255,0,63", _
        "212,255,63", "212,212,63", "212,170,63", "212,127,63", "212,85,63", "212,42,63", "212,0,63", _
        "170,255,63", "170,212,63", "170,170,63", "170,127,63", "170,85,63", "170,42,63", "170,0,63", _
        "127,255,63", "127,212,63", "127,170,63", "127,127,63", "127,85,63", "127,42,63", "127,  0, 63", _
        "85,255, 63", "85,212, 63", "85,170, 63", "85, 127, 63", "85, 85, 63", "85, 42, 63", "85, 0, 63", _
        "42, 255, 63", "42, 212, 63", "42, 170, 63", "42, 127, 63", "42, 85, 63", "42, 42, 63", "42, 0, 63", _
        "0, 255, 63", "0, 212, 63", "0, 170, 63", "0, 127, 63", "0, 85, 63", "0, 42, 63", "0, 0, 63", _
        "255, 212, 0", "255, 170, 0", "255, 127, 0", "255, 85, 0", "255, 42, 0", _
        "212, 255, 0", "212, 212, 0", "212, 170, 0", "212, 127, 0", "212, 85, 0", "212, 42, 0", "212, 0, 0", _
        "170, 255, 0", "170, 212, 0", "170, 170, 0", "170, 127, 0", "170, 85, 0", "170, 42, 0", "170, 0, 0", _
        "127, 255, 0", "127, 212, 0", "127, 170, 0", "127, 127, 0", "127, 85, 0", "127, 42, 0", "127, 0, 0", _
        "85, 255, 0", "85, 212, 0", "85, 170, 0", "85, 127, 0", "85, 85, 0", "85, 42, 0", "85, 0, 0", _
        "42, 255, 0", "42, 212, 0", "42, 170, 0", "42, 127, 0", "42, 85, 0", "42, 42, 0", "42, 0, 0", _
        "0, 212, 0", "0, 170, 0", "0, 127, 0", "0, 85, 0", "0, 42, 0", _
        "255, 255, 255"})

    ''' <summary>
    ''' All members are Shared, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Maps a requested name to the declared casing of a public property on the type. Keys are
    ''' case-insensitive, so "height" maps to "Height". The list of names is built once per type and
    ''' reused.
    ''' </summary>
    Private Shared ReadOnly Property Lookup(ByVal type As Type, ByVal name As String) As String
        Get
            Dim NewName As String
            Dim propNames As Generic.Dictionary(Of String, String)
            Dim propName As String
            Dim prop As PropertyInfo
            NewName = name

            'look in case of name
            'If the first character is an astrisk (*), then we need to make name readonly.
            'We need to strip the * to get to the name.

            'First check to see if the type is in the dictionary. If it is, then just look up to see if name exists. That way,
            'the name lookup is only done once per type.
            If NewName.StartsWith("*", StringComparison.Ordinal) Then
                ' Only one leading asterisk is removed. The lookup itself never marks anything
                ' read-only.
                NewName = NewName.Remove(0, 1)
            End If
            If s_attributeLookup.ContainsKey(type) Then
                If s_attributeLookup(type).ContainsKey(NewName) Then
                    Return s_attributeLookup(type)(NewName)
                End If
            Else
                'lookup does not contain key
                propNames = New Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                ' The new dictionary is registered before it is filled. It is the same object that
                ' gets filled below, so the cache ends up complete.
                s_attributeLookup.Add(type, propNames)

                For Each prop In type.GetProperties
                    propName = prop.Name
                    ' GetProperties can return one name more than once, for example when a derived
                    ' class shadows a property. Only the first is kept, because Dictionary.Add
                    ' would throw on a duplicate key.
                    If Not propNames.ContainsKey(propName) Then propNames.Add(propName, propName)
                Next

                If s_attributeLookup(type).ContainsKey(NewName) Then
                    Return s_attributeLookup(type)(NewName)
                End If

            End If

            ' When nothing matches, the original name comes back unchanged, including any
            ' asterisk. The caller's GetProperty then does an exact-case search.
            Return name
        End Get
    End Property
    'This procedure will obtain the PropertyInfo class for a name so we don't have to have the code to look on the widget
    ' class and all of the inherited control classes.
    Public Shared ReadOnly Property GetProp(ByVal widg As Object, ByVal name As String) As System.Reflection.PropertyInfo
        Get
            Dim objProp As System.Reflection.PropertyInfo = Nothing
            Dim objWidgType As Type

            objWidgType = widg.GetType()

            Try
                ' Spaces are removed before lookup, so "HELP FILE" matches a property named
                ' HelpFile.
                objProp = objWidgType.GetProperty(Lookup(objWidgType, name.Replace(" ", String.Empty)))
            Catch ex As AmbiguousMatchException
                ' AmbiguousMatchException arises when the runtime type and a base type both
                ' declare the name. The retry looks only at members declared on the runtime type
                ' itself. A property that exists only on a base type yields Nothing here.
                objProp = objWidgType.GetProperty( _
                    Lookup(objWidgType, name.Replace(" ", String.Empty)), _
                    Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
            End Try

            ' Nothing means the widget has no such property. HasAttribute, Attribute and
            ' AttributeType all treat that as "not present".
            Return (objProp)
        End Get

    End Property

    'This routine used to set/get the property passed in.
    Public Shared Property Attribute(ByVal widg As Object, ByVal name As String) As Object
        Get
            Dim objProp As System.Reflection.PropertyInfo = GetProp(widg, name)

            If (Not objProp Is Nothing) Then
                Return objProp.GetValue(widg, Nothing)
            End If
            Return Nothing
        End Get
        Set(ByVal value As Object)
            Dim objProp As System.Reflection.PropertyInfo = GetProp(widg, name)

            If (Not objProp Is Nothing) Then
                ' No conversion is done. The value must already be assignable to the property
                ' type, and a missing property makes the set a silent no-op.
                objProp.SetValue(widg, value, Nothing)
            End If
        End Set
    End Property
    Public Shared ReadOnly Property AttributeType(ByVal widg As Object, ByVal name As String) As Type
        Get
            Dim objProp As System.Reflection.PropertyInfo = GetProp(widg, name)

            If (Not objProp Is Nothing) Then
                Return objProp.PropertyType
            End If
            Return Nothing
        End Get
    End Property


    Public Shared ReadOnly Property HasAttribute(ByVal widg As Object, ByVal name As String) As Boolean
        Get
            Return (Not GetProp(widg, name) Is Nothing)
        End Get
    End Property
    ''' <summary>
    ''' aType is the type of the value to be assigned. Property names are compared case-sensitively,
    ''' and a property that is not StringOrStringArray accepts any type.
    ''' </summary>
    Public Shared Function IsValidTypeForAttribute(ByVal aType As System.Type, ByVal Attr As PropertyInfo) As Boolean
        'this routine will check the type for all attributes.
        'First check for X,Y, WIDTH, and HEIGHT. These properties are of type STRING, but must be int or double.
        'The other attributes that are of type STRING must either be a STRING or STRING array
        Select Case Attr.Name
            Case "X", "Y", "Width", "Height"
                'just need to check for int or double
                If Not IsNumericType(aType) Then Return False
            Case Else
                'check and see if the type is STRINGORSTRINGARRAY.
                If (Attr.PropertyType Is GetType(StringOrStringArray)) Then
                    ' Only exactly String or String() is accepted.
                    If Not (aType Is GetType(String) OrElse aType Is GetType(String())) Then Return False
                End If
        End Select

        Return True
    End Function
    ''' <summary>
    ''' Decimal, Byte and the unsigned types are not treated as numeric here.
    ''' </summary>
    Public Shared Function IsNumericType(ByVal attrType As System.Type) As Boolean
        If (attrType Is GetType(System.Int32)) Then Return True
        If (attrType Is GetType(System.Int16)) Then Return True
        If (attrType Is GetType(System.Int64)) Then Return True
        If (attrType Is GetType(System.Double)) Then Return True
        If (attrType Is GetType(System.Single)) Then Return True
        Return False
    End Function


    ''' <summary>
    ''' True only for a Control whose parent is exactly a ContainedForm or WidgetForm, which is not
    ''' a menu item type and is docked Fill. Nothing and non-Control objects give False.
    ''' </summary>
    Public Shared Function IsLevel0Widget(ByVal widg As Object) As Boolean
        If widg Is Nothing Then Return False

        Dim theControl As System.Windows.Forms.Control = TryCast(widg, System.Windows.Forms.Control)
        If theControl IsNot Nothing Then
            ' Off the UI thread the check re-runs itself on the control's thread, but only while
            ' the shared counter is 0. The counter is raised here and lowered at the next step by
            ' the marshalled call, which sees InvokeRequired as False. If the counter is already
            ' above 0, the check goes on in the calling thread.
            If theControl.InvokeRequired AndAlso recursionStack = 0 Then
                ' recursion causes stack overload, so only do this once and allow the stack (recursionStack) to count the number of instances.
                recursionStack += 1
                ' Control.Invoke blocks the calling thread until the UI thread has run the check
                ' and returned its Boolean.
                Return DirectCast(theControl.Invoke(New IsLevel0WidgetDelegate(AddressOf IsLevel0Widget), New Object() {widg}), Boolean)
            End If
            If recursionStack > 0 Then recursionStack -= 1
            If theControl.Parent Is Nothing Then Return False
            ' GetType with IsNot compares exact types, so a parent of a class derived from
            ' ContainedForm or WidgetForm does not count as a container here.
            If theControl.Parent.GetType IsNot GetType(ContainedForm) And theControl.Parent.GetType IsNot GetType(WidgetForm) Then Return False ' if the parent is not a container then it cannot be a level 0 widget.
            ' The widget must implement ICustomTypeDescriptor at this point, or DirectCast throws
            ' InvalidCastException.
            If WidgetManagement.IsMenuItemType(DirectCast(widg, System.ComponentModel.ICustomTypeDescriptor).GetClassName()) Then
                Return False
            End If
            ' A level 0 widget must fill its dialog. Any other Dock value makes it an ordinary
            ' child widget.
            If theControl.Dock <> Windows.Forms.DockStyle.Fill Then
                Return False
            End If
            Return True
        End If
        Return False
    End Function
    'The following attributes require accessing the form.
    'Title (DIALOG TITLE or DECLARED_BORDER)
    Public Shared Property DialogTitle(ByVal widg As Object) As String
        Get
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                ' The parent was checked to be a ContainedForm or a WidgetForm, and this cast
                ' requires it to be a WidgetForm at run time.
                If IsLevel0Widget(widg) Then Return WidgetSharedLibrary.GetTitle(DirectCast(theControl.Parent, WidgetForm))      'if the parent is not a container or the widget type is not a child widget type then the title is not available
            End If
            Return String.Empty
        End Get
        Set(ByVal value As String)
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                If IsLevel0Widget(widg) Then
                    WidgetSharedLibrary.SetTitle(DirectCast(theControl.Parent, WidgetForm), value)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Each form get or set re-runs itself on the form's UI thread through Invoke when called from
    ''' another thread, and blocks until it is done.
    ''' </summary>
    Public Shared Function GetTitle(ByVal form As WidgetForm) As String
        If form.InvokeRequired Then
            Return DirectCast(form.Invoke(New GetTitleDelegate(AddressOf GetTitle), New Object() {form}), String)
        End If
        Return form.Title
    End Function
    Public Shared Sub SetTitle(ByVal form As WidgetForm, ByVal value As String)

        If form.InvokeRequired Then
            form.Invoke(New SetTitleDelegate(AddressOf SetTitle), New Object() {form, value})
        Else
            ' Here determine if the title is empty or not. If the title is empty then turn off the control box "ControlBox".
            'First, get the original width and height.
            If value = "" Then
                ' The outer size is captured before ControlBox and Title change and is written
                ' back afterwards. This keeps Width and Height as they were whatever those two
                ' changes do to the form. The non-empty branch does not restore the size.
                Dim wid As Integer = GetWidth(form)
                Dim hgt As Integer = GetHeight(form)

                form.ControlBox = False
                form.Title = value
                SetWidth(form, wid)
                SetHeight(form, hgt)

            Else
                form.ControlBox = True
                form.Title = value


            End If
        End If
    End Sub

    Public Shared Property DialogWidth(ByVal widg As Object) As Integer
        Get
            Dim theControl As System.Windows.Forms.Control
            If widg Is Nothing Then Return 0
            theControl = DirectCast(widg, System.Windows.Forms.Control)
            ' A child widget reports its own width, not a dialog's.
            If IsLevel0Widget(widg) Then Return WidgetSharedLibrary.GetWidth(DirectCast(theControl.Parent, WidgetForm))      'if the parent is not a container or the widget type is not a child widget type then the width is the width of the widget?
            Return theControl.Width
        End Get
        Set(ByVal value As Integer)
            Dim theControl As System.Windows.Forms.Control
            If widg Is Nothing Then Return
            theControl = DirectCast(widg, System.Windows.Forms.Control)
            If IsLevel0Widget(widg) Then
                WidgetSharedLibrary.SetWidth(DirectCast(theControl.Parent, WidgetForm), value)
            End If
            ' The control's width is set in both cases, after the dialog's width.
            theControl.Width = value
        End Set
    End Property
    Public Shared Sub SetWidth(ByVal form As WidgetForm, ByVal value As Integer)
        If form.InvokeRequired Then
            form.Invoke(New SetWidthDelegate(AddressOf SetWidth), New Object() {form, value})
        Else
            form.Width = value
        End If
    End Sub

    Public Shared Function GetWidth(ByVal form As WidgetForm) As Integer
        If form.InvokeRequired Then
            Return DirectCast(form.Invoke(New GetWidthDelegate(AddressOf GetWidth), New Object() {form}), Integer)
        End If
        Return form.Width
    End Function

    Public Shared Property DialogHeight(ByVal widg As Object) As Integer
        Get
            Dim theControl As System.Windows.Forms.Control
            If widg Is Nothing Then Return 0
            theControl = DirectCast(widg, System.Windows.Forms.Control)
            If IsLevel0Widget(widg) Then Return WidgetSharedLibrary.GetHeight(DirectCast(theControl.Parent, WidgetForm))      'if the parent is not a container or the widget type is not a child widget type then the height is the height of the widget?
            Return theControl.Height
        End Get
        Set(ByVal value As Integer)
            Dim theControl As System.Windows.Forms.Control
            If widg Is Nothing Then Return
            theControl = DirectCast(widg, System.Windows.Forms.Control)
            If IsLevel0Widget(widg) Then
                WidgetSharedLibrary.SetHeight(DirectCast(theControl.Parent, WidgetForm), value)
            End If
            theControl.Height = value
        End Set
    End Property
    Public Shared Sub SetHeight(ByVal form As WidgetForm, ByVal value As Integer)
        If form.InvokeRequired Then
            form.Invoke(New SetHeightDelegate(AddressOf SetHeight), New Object() {form, value})
        Else
            form.Height = value
        End If
    End Sub
    Public Shared Function GetHeight(ByVal form As WidgetForm) As Integer
        If form.InvokeRequired Then
            Return DirectCast(form.Invoke(New GetHeightDelegate(AddressOf GetHeight), New Object() {form}), Integer)
        End If
        Return form.Height
    End Function

    Public Shared Property DialogRows(ByVal widg As Object) As Integer
        Get
            'Return the number of rows that fit within the widget
            'We need to figure out how many rows fit within the height of the Control
            Dim theControl As System.Windows.Forms.Control
            If widg Is Nothing Then Return 0
            theControl = DirectCast(widg, System.Windows.Forms.Control)
            If IsLevel0Widget(widg) Then Return WidgetSharedLibrary.GetRows(DirectCast(theControl.Parent, WidgetForm), theControl)
            ' if the parent is not a container then 
            'calculate from control's font
            Dim fh As Integer = CustomDrawing.FontHeight(theControl, theControl.Font) + _
                CustomDrawing.FontExternalLeading(theControl, theControl.Font)
            ' The font height plus external leading gives one row. One row's worth is held back,
            ' and CInt rounds to nearest even. Example: Height 100 and fh 16 give (100 - 16) / 16
            ' = 5.25, so 5. The result is never below 1.
            Dim rows As Integer = CInt(((theControl.Height - fh) / fh))
            If rows < 1 Then rows = 1
            Return rows
        End Get
        Set(ByVal value As Integer)
            'Set the number of rows within the control. This will be done 
            'by setting the height of the control.
            'go here to get widgets height.
            'we will do the whole sha-bang here because we need to set both the height and width at the same time
            Dim theControl As System.Windows.Forms.Control
            If widg Is Nothing Then Return
            theControl = DirectCast(widg, System.Windows.Forms.Control)
            'Calculate the height we need from the Font
            Dim newHgt As Integer = (value + 1) * (CustomDrawing.FontHeight(theControl, theControl.Font) + CustomDrawing.FontExternalLeading(theControl, theControl.Font))
            If IsLevel0Widget(widg) Then
                WidgetSharedLibrary.SetRows(DirectCast(theControl.Parent, WidgetForm), value, newHgt)
            End If
            ' The control's own height is set in both cases, after the dialog height.
            theControl.Height = newHgt

        End Set
    End Property
    ''' <summary>
    ''' The value is only forwarded when marshalled. The form height comes from widgetHeight alone.
    ''' </summary>
    Public Shared Sub SetRows(ByVal form As WidgetForm, ByVal value As Integer, ByVal widgetHeight As Integer)
        'Set the number of Rows within the form. This will be done 
        'by setting the height of the form.
        Dim formHgt, formClientHgt, formTitlebarHgt As Integer
        Dim TotalHgt, whPad As Integer
        If form.InvokeRequired Then
            form.Invoke(New SetRowsDelegate(AddressOf SetRows), New Object() {form, value, widgetHeight})
        Else
            'Calculate the height we need from the Font
            If form.Title.Length > 0 Then
                formClientHgt = form.ClientSize.Height
                formHgt = form.Height
                ' The non-client height is the form height minus the client height. Example: form
                ' 300 and client 270 give 30, so a widget of 96 makes the form 126.
                formTitlebarHgt = formHgt - formClientHgt
                TotalHgt = widgetHeight + formTitlebarHgt
                form.Height = TotalHgt
            Else
                ' The pad is 2 pixels, tripled to 6 when there is no control box or in design
                ' mode.
                whPad = m_WHPad
                ' The pad grows when there is no control box or in design mode.
                If form.ControlBox = False OrElse form.InDesignMode Then
                    'In runtime the form will have a border. We need to account for that here.
                    'The border width cannot be determined without creating a form; so we will estimate.
                    'The border required for borderstyle "Fixed" or "None" will be smaller than the "NotFixed" Borderstyle.
                    'Normally we would multiply the border pad by 3 to approximate the NotFixed border needed.
                    whPad *= 3
                End If
                form.Height = widgetHeight + whPad
            End If

        End If
    End Sub
    ''' <summary>
    ''' With a non-blank title, or outside design mode, the rows come from the control's own height.
    ''' </summary>
    Public Shared Function GetRows(ByVal form As WidgetForm, ByVal widgCont As System.Windows.Forms.Control) As Integer
        'We need to figure out how many rows fit within the height of the Control
        Dim wfh, numRows, widgetHgt, whPad As Integer

        If form.InvokeRequired Then
            Return DirectCast(form.Invoke(New GetRowsDelegate(AddressOf GetRows), New Object() {form, widgCont}), Integer)
        End If
        'calculate from control's font
        wfh = CustomDrawing.FontHeight(widgCont, widgCont.Font) + _
                CustomDrawing.FontExternalLeading(widgCont, widgCont.Font)
        'when the title is blank the control actually takes up the form space.
        widgetHgt = widgCont.Height
        ' Only a blank title in design mode derives the height from the form. Inside this branch
        ' InDesignMode is already True, so the pad is always 6.
        If form.Title.Length <= 0 AndAlso form.InDesignMode Then
            whPad = m_WHPad
            If form.ControlBox = False OrElse form.InDesignMode Then
                'In runtime the form will have a border. We need to account for that here.
                'The border width cannot be determined without creating a form; so we will estimate.
                'The border required for borderstyle "Fixed" or "None" will be smaller than the "NotFixed" Borderstyle.
                'Normally we would multiply the border pad by 3 to approximate the NotFixed border needed.
                whPad *= 3
            End If
            widgetHgt = form.Height - whPad
        End If
        ' This rounds up after dropping one row. Example: 100 / 16 = 6.25, minus 1, gives 6. The
        ' non-level-0 path in DialogRows rounds to nearest instead, giving 5 for the same numbers.
        ' The result is never below 1.
        numRows = CInt(Math.Ceiling((widgetHgt / wfh) - 1))
        If numRows < 1 Then numRows = 1
        Return numRows
    End Function
    Public Shared Property DialogColumns(ByVal widg As Object) As Integer
        Get
            'Return the number of columns (characters) that fit within the widget
            'We need to figure out how many columns fit within the width of the Control

            Dim theControl As System.Windows.Forms.Control
            Dim fw As Integer
            If widg Is Nothing Then Return 0
            theControl = DirectCast(widg, System.Windows.Forms.Control)

            fw = CustomDrawing.FontWidth(theControl, theControl.Font)
            ' The getter never consults the dialog and has no lower bound. Example: Width 100 and
            ' fw 8 give Ceiling(12.5 - 1) = 12. A width of 0 gives -1.
            Return CInt(Math.Ceiling((theControl.Width / fw) - 1))
        End Get
        Set(ByVal value As Integer)
            'Set the number of columns (characters) within the control. This will be done 
            'by setting the width of the control.
            'go here to get widgets height.
            'we will do the whole sha-bang here because we need to set both the height and width at the same time
            Dim newWid As Integer
            Dim theControl As System.Windows.Forms.Control
            If widg Is Nothing Then Return
            theControl = DirectCast(widg, System.Windows.Forms.Control)
            'Calculate the width we need from the Font
            newWid = (value + 1) * CustomDrawing.FontWidth(theControl, theControl.Font)
            If IsLevel0Widget(widg) Then
                WidgetSharedLibrary.SetColumns(DirectCast(theControl.Parent, WidgetForm), value, newWid)
            End If
            theControl.Width = newWid
        End Set
    End Property
    Public Shared Sub SetColumns(ByVal form As WidgetForm, ByVal value As Integer, ByVal widgetWidth As Integer)
        'Set the number of columns within the form. This will be done 
        'by setting the width of the form.
        Dim whPad As Integer
        If form.InvokeRequired Then
            form.Invoke(New SetColumnsDelegate(AddressOf SetColumns), New Object() {form, value, widgetWidth})
        Else
            ' The same 2-pixel pad as in SetRows, tripled to 6 under the same conditions.
            whPad = m_WHPad
            If form.ControlBox = False OrElse form.InDesignMode Then
                'In runtime the form will have a border. We need to account for that here.
                'The border width cannot be determined without creating a form; so we will estimate.
                'The border required for borderstyle "Fixed" or "None" will be smaller than the "NotFixed" Borderstyle.
                'Normally we would multiply the border pad by 3 to approximate the NotFixed border needed.
                whPad *= 3
            End If
            form.Width = widgetWidth + whPad
        End If
    End Sub

    ''' <summary>
    ''' Shifts %control coordinates by the origin of WidgetManagement.ClientRectangle. Example: (10,
    ''' 20) with origin (4, 30) gives (14, 50).
    ''' </summary>
    Public Shared Function ReconcileCoordinates(ByVal X As Integer, ByVal Y As Integer) As Point
        'this is used to reconcile coordinates passed in %control to the client window's coordinates.
        Dim newPoint As New Point()

        newPoint.X = X + WidgetManagement.ClientRectangle.X
        newPoint.Y = Y + WidgetManagement.ClientRectangle.Y

        Return newPoint

    End Function
    ''' <summary>
    ''' The point goes from client-window coordinates to screen coordinates and then to the client
    ''' coordinates of ctrl.Parent. Both ctrl.Parent and its own parent must exist, because both are
    ''' dereferenced.
    ''' </summary>
    Public Shared Function ClientPointToControl(ByVal clientPoint As Point, ByVal ctrl As System.Windows.Forms.Control) As Point
        'this is used to convert a point in the client window's coordinates to the coordinates of the control's parent.
        Dim parent As System.Windows.Forms.Control = ctrl.Parent
        Dim grandparent As System.Windows.Forms.Control = parent.Parent
        Dim clientWindow As WidgetClientWindow = WidgetManagement.GetClientWindow()
        Dim parentLocation As Point = grandparent.PointToScreen(parent.Bounds.Location)
        Dim screenPoint As Point = clientWindow.PointToScreen(clientPoint)
        Return parent.PointToClient(screenPoint)
    End Function
    Public Shared Property DialogX(ByVal widg As Object) As Integer
        Get
            Dim theControl As System.Windows.Forms.Control
            If widg Is Nothing Then Return 0
            theControl = DirectCast(widg, System.Windows.Forms.Control)
            ' A level 0 widget reports its dialog's location instead of its own.
            If IsLevel0Widget(widg) Then Return WidgetSharedLibrary.GetX(DirectCast(theControl.Parent, System.Windows.Forms.Form))      'if the parent is not a container or the widget type is not a child widget type then the left  is the left  of the widget?
            Return theControl.Location.X
        End Get
        Set(ByVal value As Integer)
            Dim theControl As System.Windows.Forms.Control
            If widg Is Nothing Then Return
            theControl = DirectCast(widg, System.Windows.Forms.Control)
            If IsLevel0Widget(widg) Then
                WidgetSharedLibrary.SetX(DirectCast(theControl.Parent, System.Windows.Forms.Form), value)
            Else
                ' For a child widget only the control moves. For a level 0 widget only the dialog
                ' moves, and the control keeps its location.
                theControl.Location = New Point(value, theControl.Location.Y)
            End If
        End Set
    End Property
    Public Shared Sub SetX(ByVal form As System.Windows.Forms.Form, ByVal value As Integer)
        If form.InvokeRequired Then
            form.Invoke(New SetXDelegate(AddressOf SetX), New Object() {form, value})
        Else
            form.Location = New Point(value, form.Location.Y)
        End If
    End Sub
    Public Shared Function GetX(ByVal form As System.Windows.Forms.Form) As Integer
        If form.InvokeRequired Then
            Return DirectCast(form.Invoke(New GetXDelegate(AddressOf GetX), New Object() {form}), Integer)
        End If
        Return form.Location.X
    End Function

    Public Shared Property DialogY(ByVal widg As Object) As Integer
        Get
            Dim theControl As System.Windows.Forms.Control
            If widg Is Nothing Then Return 0
            theControl = DirectCast(widg, System.Windows.Forms.Control)
            If IsLevel0Widget(widg) Then Return WidgetSharedLibrary.GetY(DirectCast(theControl.Parent, System.Windows.Forms.Form))      'if the parent is not a container or the widget type is not a child widget type then the left  is the left  of the widget?
            ' For a child widget, the setter adds the height of the first MenuStrip found among
            ' the parent's controls and the getter takes it off. Only the exact type MenuStrip
            ' counts, not derived types.
            Dim res As Integer = theControl.Location.Y
            If (theControl.Parent IsNot Nothing) Then
                For Each ctrl As System.Windows.Forms.Control In theControl.Parent.Controls
                    If ctrl.GetType Is GetType(System.Windows.Forms.MenuStrip) Then
                        Return (res - ctrl.Height)
                    End If
                Next
            End If
            Return res
        End Get
        Set(ByVal value As Integer)
            Dim theControl As System.Windows.Forms.Control
            If widg Is Nothing Then Return
            theControl = DirectCast(widg, System.Windows.Forms.Control)
            If IsLevel0Widget(widg) Then
                WidgetSharedLibrary.SetY(DirectCast(theControl.Parent, System.Windows.Forms.Form), value)
            Else
                Dim FinalPosition As Integer = value
                If (theControl.Parent IsNot Nothing) Then
                    For Each ctrl As System.Windows.Forms.Control In theControl.Parent.Controls
                        If ctrl.GetType Is GetType(System.Windows.Forms.MenuStrip) Then
                            FinalPosition += ctrl.Height
                            Exit For
                        End If
                    Next
                End If
                theControl.Location = New Point(theControl.Location.X, FinalPosition)
            End If
        End Set
    End Property
    Public Shared Sub SetY(ByVal form As System.Windows.Forms.Form, ByVal value As Integer)
        If form.InvokeRequired Then
            form.Invoke(New SetYDelegate(AddressOf SetY), New Object() {form, value})
        Else
            form.Location = New Point(form.Location.X, value)
        End If
    End Sub
    Public Shared Function GetY(ByVal form As System.Windows.Forms.Form) As Integer
        If form.InvokeRequired Then
            Return DirectCast(form.Invoke(New GetYDelegate(AddressOf GetY), New Object() {form}), Integer)
        End If
        Return form.Location.Y
    End Function

    Public Shared Property Maximizable(ByVal widg As Object) As Boolean
        Get
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                If IsLevel0Widget(widg) Then Return WidgetSharedLibrary.GetMaximizable(DirectCast(theControl.Parent, WidgetForm))
            End If
            ' Defaults when no dialog applies: Maximizable True, Minimizable False, Movable True
            ' and Resizable True.
            Return True
        End Get
        Set(ByVal value As Boolean)
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                If IsLevel0Widget(widg) Then
                    WidgetSharedLibrary.SetMaximizable(DirectCast(theControl.Parent, WidgetForm), value)
                End If
            End If
        End Set
    End Property
    Public Shared Sub SetMaximizable(ByVal form As WidgetForm, ByVal value As Boolean)
        If form.InvokeRequired Then
            form.Invoke(New SetMaximizableDelegate(AddressOf SetMaximizable), New Object() {form, value})
        Else
            form.Maximizable = value
        End If
    End Sub
    Public Shared Function GetMaximizable(ByVal form As WidgetForm) As Boolean
        If form.InvokeRequired Then
            Return DirectCast(form.Invoke(New GetMaximizableDelegate(AddressOf GetMaximizable), New Object() {form}), Boolean)
        End If
        Return form.Maximizable
    End Function

    Public Shared Property Minimizable(ByVal widg As Object) As Boolean
        Get
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                If IsLevel0Widget(widg) Then Return WidgetSharedLibrary.GetMinimizable(DirectCast(theControl.Parent, WidgetForm))
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                If IsLevel0Widget(widg) Then
                    WidgetSharedLibrary.SetMinimizable(DirectCast(theControl.Parent, WidgetForm), value)
                End If
            End If
        End Set
    End Property
    Public Shared Sub SetMinimizable(ByVal form As WidgetForm, ByVal value As Boolean)
        If form.InvokeRequired Then
            form.Invoke(New SetMinimizableDelegate(AddressOf SetMinimizable), New Object() {form, value})
        Else
            form.Minimizable = value
        End If
    End Sub
    Public Shared Function GetMinimizable(ByVal form As WidgetForm) As Boolean
        If form.InvokeRequired Then
            Return DirectCast(form.Invoke(New GetMinimizableDelegate(AddressOf GetMinimizable), New Object() {form}), Boolean)
        End If
        Return form.Minimizable
    End Function

    Public Shared Property Movable(ByVal widg As Object) As Boolean
        Get
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                If IsLevel0Widget(widg) Then Return WidgetSharedLibrary.GetMovable(DirectCast(theControl.Parent, WidgetForm))
            End If
            Return True
        End Get
        Set(ByVal value As Boolean)
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                If IsLevel0Widget(widg) Then
                    WidgetSharedLibrary.SetMovable(DirectCast(theControl.Parent, WidgetForm), value)
                End If
            End If
        End Set
    End Property
    Public Shared Sub SetMovable(ByVal form As WidgetForm, ByVal value As Boolean)
        If form.InvokeRequired Then
            form.Invoke(New SetMovableDelegate(AddressOf SetMovable), New Object() {form, value})
        Else
            form.Movable = value
        End If
    End Sub
    Public Shared Function GetMovable(ByVal form As WidgetForm) As Boolean
        If form.InvokeRequired Then
            Return DirectCast(form.Invoke(New GetMovableDelegate(AddressOf GetMovable), New Object() {form}), Boolean)
        End If
        Return form.Movable
    End Function

    Public Shared Property Resizable(ByVal widg As Object) As Boolean
        Get
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                If IsLevel0Widget(widg) Then Return WidgetSharedLibrary.GetResizable(DirectCast(theControl.Parent, WidgetForm))
            End If
            Return True
        End Get
        Set(ByVal value As Boolean)
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                If IsLevel0Widget(widg) Then
                    WidgetSharedLibrary.SetResizable(DirectCast(theControl.Parent, WidgetForm), value)
                End If
            End If
        End Set
    End Property
    Public Shared Sub SetResizable(ByVal form As WidgetForm, ByVal value As Boolean)
        If form.InvokeRequired Then
            form.Invoke(New SetResizableDelegate(AddressOf SetResizable), New Object() {form, value})
        Else
            form.Resizable = value
        End If
    End Sub
    Public Shared Function GetResizable(ByVal form As WidgetForm) As Boolean
        If form.InvokeRequired Then
            Return DirectCast(form.Invoke(New GetResizableDelegate(AddressOf GetResizable), New Object() {form}), Boolean)
        End If
        Return form.Resizable
    End Function

    Public Shared Property Visible(ByVal widg As Object) As Boolean
        Get
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                ' The getter reads only the control, never the dialog, and is not marshalled to
                ' the UI thread.
                Return theControl.Visible
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                If IsLevel0Widget(widg) Then
                    ' The dialog is shown or hidden through WidgetManagement.ShowDialog before the
                    ' control's own Visible is set.
                    WidgetSharedLibrary.SetVisible(DirectCast(theControl.Parent, WidgetForm), value)
                End If
                SetWidgetVisible(theControl, value)
            End If
        End Set
    End Property
    Public Shared Sub SetVisible(ByVal form As WidgetForm, ByVal value As Boolean)
        WidgetManagement.ShowDialog(form, value)
    End Sub
    Private Shared Sub SetWidgetVisible(ByVal cont As System.Windows.Forms.Control, ByVal value As Boolean)
        ' Any exception from the marshalled or direct assignment is ignored, so this call never
        ' throws to its caller.
        Try
            If cont.InvokeRequired Then
                cont.Invoke(New SetWidgetVisibleDelegate(AddressOf SetWidgetVisible), New Object() {cont, value})
            Else
                cont.Visible = value
            End If
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    Public Shared Property SystemMenu(ByVal widg As Object) As String()
        Get
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                If IsLevel0Widget(widg) Then Return WidgetSharedLibrary.GetSystemMenu(DirectCast(theControl.Parent, WidgetForm))
                ' A child widget reports AttributeNotAvailableToChild and receives an empty array.
                ' A Nothing widget gets the empty array with no error.
                WidgetManagement.Report_Error(Errors.AttributeNotAvailableToChild)
            End If
            Return New String() {}
        End Get
        Set(ByVal value As String())
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                If IsLevel0Widget(widg) Then
                    WidgetSharedLibrary.SetSystemMenu(DirectCast(theControl.Parent, WidgetForm), value)
                Else
                    WidgetManagement.Report_Error(Errors.AttributeNotAvailableToChild)
                End If
            End If
        End Set
    End Property
    Public Shared Sub SetSystemMenu(ByVal form As WidgetForm, ByVal value As String())
        If form.InvokeRequired Then
            form.Invoke(New SetSystemMenuDelegate(AddressOf SetSystemMenu), New Object() {form, value})
        Else
            form.SystemMenu = value
        End If
    End Sub
    Public Shared Function GetSystemMenu(ByVal form As WidgetForm) As String()
        If form.InvokeRequired Then
            Return DirectCast(form.Invoke(New GetSystemMenuDelegate(AddressOf GetSystemMenu), New Object() {form}), String())
        End If
        Return form.SystemMenu
    End Function

    Public Shared ReadOnly Property SystemMenuCount(ByVal widg As Object) As Integer
        Get
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                ' Unlike SystemMenu, a child widget gets 0 here with no error reported.
                If IsLevel0Widget(widg) Then Return WidgetSharedLibrary.GetSystemMenuCount(DirectCast(theControl.Parent, WidgetForm))
            End If
            Return 0
        End Get
    End Property
    Public Shared Function GetSystemMenuCount(ByVal form As WidgetForm) As Integer
        If form.InvokeRequired Then
            Return DirectCast(form.Invoke(New GetSystemMenuCountDelegate(AddressOf GetSystemMenuCount), New Object() {form}), Integer)
        End If
        Return form.SystemMenuCount
    End Function

    Public Shared ReadOnly Property SystemMenuEvent(ByVal widg As Object) As Integer
        Get
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                If IsLevel0Widget(widg) Then Return WidgetSharedLibrary.GetSystemMenuEvent(DirectCast(theControl.Parent, WidgetForm))
            End If
            Return 0
        End Get
    End Property
    Public Shared Function GetSystemMenuEvent(ByVal form As WidgetForm) As Integer
        If form.InvokeRequired Then
            Return DirectCast(form.Invoke(New GetSystemMenuEventDelegate(AddressOf GetSystemMenuEvent), New Object() {form}), Integer)
        End If
        Return form.SystemMenuEvent
    End Function

    Public Shared Property Closable(ByVal widg As Object) As Boolean
        Get
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                ' When widg is Nothing or not level 0, the getter ends without Return and so
                ' yields False, the Boolean default.
                If IsLevel0Widget(widg) Then Return WidgetSharedLibrary.GetCloseable(DirectCast(theControl.Parent, WidgetForm))
            End If
        End Get
        Set(ByVal value As Boolean)
            If widg IsNot Nothing Then
                Dim theControl As System.Windows.Forms.Control = DirectCast(widg, System.Windows.Forms.Control)
                If IsLevel0Widget(widg) Then WidgetSharedLibrary.SetCloseable(DirectCast(theControl.Parent, WidgetForm), value)
            End If
        End Set
    End Property

    Public Shared Function GetCloseable(ByVal f As WidgetForm) As Boolean
        If f.InvokeRequired Then
            Return DirectCast(f.Invoke(New GetCloseableDelegate(AddressOf GetCloseable), New Object() {f}), Boolean)
        End If
        Return f.Closeable
    End Function
    Public Shared Sub SetCloseable(ByVal f As WidgetForm, ByVal value As Boolean)
        If f.InvokeRequired Then
            f.Invoke(New SetCloseableDelegate(AddressOf SetCloseable), New Object() {f, value})
        Else
            f.Closeable = value
        End If
    End Sub
    Public Shared Function GetBorderWidth(ByVal f As System.Windows.Forms.Form) As Integer
        If f.InvokeRequired Then
            Return DirectCast(f.Invoke(New GetBorderWidthDelegate(AddressOf GetBorderWidth), New Object() {f}), Integer)
        End If
        ' Half the horizontal non-client size, rounded by CInt to nearest even. Example: Width 816
        ' and client 800 give 8, and a difference of 17 gives 8.5, which rounds to 8.
        Return CInt((f.Width - f.ClientSize.Width) / 2)
    End Function
    Public Shared Function GetTitlebarHeight(ByVal f As System.Windows.Forms.Form) As Integer
        If f.InvokeRequired Then
            Return DirectCast(f.Invoke(New GetTitlebarHeightDelegate(AddressOf GetTitlebarHeight), New Object() {f}), Integer)
        End If
        ' This is the whole vertical non-client size, so the borders are included, not only the
        ' title bar.
        Return f.Height - f.ClientSize.Height
    End Function
    Public Shared Sub ShowContextHelp( _
        ByVal widg As Object, _
        ByVal widgetName As String)
        Dim Helpfile As String = "HTBasic Help.chm"
        Dim HelpTopic As String = widgetName
        Dim HelpFileProp, HelpTopicProp As Object
        Dim cref As String
        Dim helpfile_specified As Boolean = False

        Try
            ' Help is offered only when the widget has both HELP FILE and HELP TOPIC properties.
            ' Otherwise nothing happens.
            If HasAttribute(widg, "HELP FILE") AndAlso HasAttribute(widg, "HELP TOPIC") Then
                HelpFileProp = Attribute(widg, "HELP FILE")
                HelpTopicProp = Attribute(widg, "HELP TOPIC")

                If Not HelpFileProp Is Nothing Then
                    Helpfile = HelpFileProp.ToString
                    helpfile_specified = True
                End If

                ' A Nothing topic property leaves the widget name as the topic.
                If Not HelpTopicProp Is Nothing Then
                    HelpTopic = HelpTopicProp.ToString()
                End If
                Dim navType As HelpNavigator = HelpNavigator.Topic

                ' The default help file name is relative, so FileExists resolves it against the
                ' current directory. A missing default file shows nothing, while a missing file
                ' named by the widget shows a message.
                If My.Computer.FileSystem.FileExists(Helpfile) Then
                    Help.ShowHelp(DirectCast(widg, System.Windows.Forms.Control).FindForm(), Helpfile, navType, HelpTopic)
                Else
                    If helpfile_specified Then
                        MessageBox.Show(String.Format("Cannot find the {0} help file.", Helpfile), "Help file not found.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If
            End If
        Catch ex As System.ArgumentException
            'this error happen when trying to show a web help file.
            Try
                ' This builds the WinHelp JumpId macro from the file and topic, sent after the
                ' popup request. Any failure in this fallback is ignored, as is any other
                ' exception from the whole routine.
                cref = String.Format("JumpId(""{0}"",""{1}"")", Helpfile, HelpTopic)
                WinHelp(DirectCast(widg, System.Windows.Forms.Control).FindForm().Handle,
                        Helpfile,
                        HELP_POPUPID,
                        HelpTopic)

                WinHelp(DirectCast(widg, System.Windows.Forms.Control).FindForm().Handle,
                        Helpfile,
                        HELP_COMMAND,
                        cref)

            Catch ex1 As Exception

            End Try

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Linear search in which the first match wins, so a colour listed twice maps to its lowest
    ''' index. Example: black gives 0, not 8, and white gives 1. Alpha is ignored, and -1 means no
    ''' pen has that colour.
    ''' </summary>
    Public Shared Function ScreenBuilderGetPen(ByVal clr As Color) As Integer
        Dim res As Integer = -1
        Dim rgb As String
        Dim rgbArray() As String
        Dim i As Integer

        For i = 0 To m_colorStrList.Count - 1
            rgb = m_colorStrList.Item(i)
            rgbArray = rgb.Split(","c)
            ' Convert.ToByte accepts leading and trailing white space, so padded entries such as
            ' "255, 85,255" parse.
            If (Convert.ToByte(rgbArray(0)) = clr.R) AndAlso
                    (Convert.ToByte(rgbArray(1)) = clr.G) AndAlso
                    (Convert.ToByte(rgbArray(2)) = clr.B) Then
                res = i
                Exit For
            End If
        Next
        Return res
    End Function

    Public Shared Function ScreenBuilderGetColor(ByVal pen As Integer) As Color
        Dim rgb As String
        Dim rgbArray() As String

        ' The pen must be from 0 to Count - 1, or List.Item throws ArgumentOutOfRangeException.
        ' The returned colour is fully opaque.
        rgb = m_colorStrList.Item(pen)
        rgbArray = rgb.Split(","c)

        Return Color.FromArgb(Convert.ToByte(rgbArray(0)), _
                              Convert.ToByte(rgbArray(1)), _
                              Convert.ToByte(rgbArray(2)))
    End Function

    ''' <summary>
    ''' "E" gives six decimals and "F" gives the current culture's decimal digits, both
    ''' culture-formatted. Examples with two decimal digits: 12345.678 gives "12345.68", 100000
    ''' gives "1.000000E+005", 0.05 gives "5.000000E-002" and 0 gives "0.00". NaN fails both tests
    ''' and takes "F".
    ''' </summary>
    Public Shared Sub FormatDouble(ByVal value As Double,
                                   ByRef rstr As String)
        ' This routine takes the double 'value' and formats it for display
        ' in the control.
        ' if the value is <0.1 and not zero it is displayed in exponent notation
        ' (else it would get rounded to zero in the display).
        ' in the exponent notation we show 6 decimals by default (out of 16 available)
        ' if the value is >99999 it is displayed in exponent notation
        If (Math.Abs(value) >= 100000) Or
           ((Math.Abs(value) < 0.1) And (value <> 0)) Then
            rstr = value.ToString("E")
        Else
            rstr = value.ToString("F")
        End If
    End Sub


    Public Shared Sub FormatComplex(ByVal cvalue As Complex_Number,
                                    ByRef rstr As String)
        Dim rbuf As String = ""
        Dim ibuf As String = ""

        FormatDouble(cvalue.r, rbuf)
        FormatDouble(cvalue.i, ibuf)

        ' The real and imaginary parts are joined by a single space.
        rstr = rbuf + " " + ibuf
    End Sub

    ''' <summary>
    ''' Strings are marshalled as ANSI by default. SuppressUnmanagedCodeSecurity skips the runtime's
    ''' stack walk for the unmanaged code permission on each call.
    ''' </summary>
    <DllImport("user32", EntryPoint:="WinHelp")> _
    <SuppressUnmanagedCodeSecurity()> _
    Private Shared Function WinHelp(ByVal hWnd As IntPtr, ByVal helpFile As String, ByVal command As UInt32, ByVal data As String) As Boolean
    End Function

    ''' <summary>
    ''' Each delegate matches the method it marshals, so Control.Invoke can call it with the object
    ''' array as its arguments.
    ''' </summary>
    Private Delegate Function GetBorderWidthDelegate(ByVal f As System.Windows.Forms.Form) As Integer
    Private Delegate Function GetTitlebarHeightDelegate(ByVal f As System.Windows.Forms.Form) As Integer
    Public Delegate Function GetCloseableDelegate(ByVal f As WidgetForm) As Boolean
    Private Delegate Sub SetCloseableDelegate(ByVal f As WidgetForm, ByVal value As Boolean)
    Private Delegate Function IsLevel0WidgetDelegate(ByVal widg As Object) As Boolean
    Private Delegate Function GetWidthDelegate(ByVal form As WidgetForm) As Integer
    Private Delegate Sub SetWidthDelegate(ByVal form As WidgetForm, ByVal value As Integer)
    Private Delegate Function GetHeightDelegate(ByVal form As WidgetForm) As Integer
    Private Delegate Sub SetHeightDelegate(ByVal form As WidgetForm, ByVal value As Integer)
    Private Delegate Function GetRowsDelegate(ByVal form As WidgetForm, ByVal widgCont As System.Windows.Forms.Control) As Integer
    Private Delegate Sub SetRowsDelegate(ByVal form As WidgetForm, ByVal value As Integer, ByVal widgetHeight As Integer)
    Private Delegate Sub SetColumnsDelegate(ByVal form As WidgetForm, ByVal value As Integer, ByVal widgetWidth As Integer)
    Private Delegate Sub SetWidgetVisibleDelegate(ByVal cont As System.Windows.Forms.Control, ByVal value As Boolean)
    Private Delegate Function GetXDelegate(ByVal form As System.Windows.Forms.Form) As Integer
    Private Delegate Sub SetXDelegate(ByVal form As System.Windows.Forms.Form, ByVal value As Integer)
    Private Delegate Function GetYDelegate(ByVal form As System.Windows.Forms.Form) As Integer
    Private Delegate Sub SetYDelegate(ByVal form As System.Windows.Forms.Form, ByVal value As Integer)
    Private Delegate Function GetMaximizableDelegate(ByVal form As WidgetForm) As Boolean
    Private Delegate Sub SetMaximizableDelegate(ByVal form As WidgetForm, ByVal value As Boolean)
    Private Delegate Function GetMinimizableDelegate(ByVal form As WidgetForm) As Boolean
    Private Delegate Sub SetMinimizableDelegate(ByVal form As WidgetForm, ByVal value As Boolean)
    Private Delegate Function GetMovableDelegate(ByVal form As WidgetForm) As Boolean
    Private Delegate Sub SetMovableDelegate(ByVal form As WidgetForm, ByVal value As Boolean)
    Private Delegate Function GetResizableDelegate(ByVal form As WidgetForm) As Boolean
    Private Delegate Sub SetResizableDelegate(ByVal form As WidgetForm, ByVal value As Boolean)
    Private Delegate Function GetSystemMenuDelegate(ByVal form As WidgetForm) As String()
    Private Delegate Sub SetSystemMenuDelegate(ByVal form As WidgetForm, ByVal value As String())
    Private Delegate Function GetSystemMenuCountDelegate(ByVal form As WidgetForm) As Integer
    Private Delegate Function GetSystemMenuEventDelegate(ByVal form As WidgetForm) As Integer
    Private Delegate Function GetTitleDelegate(ByVal form As WidgetForm) As String
    Private Delegate Sub SetTitleDelegate(ByVal form As WidgetForm, ByVal value As String)

End Class
