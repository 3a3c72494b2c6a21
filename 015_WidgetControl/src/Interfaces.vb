''' <summary>
''' Attributes read and written by name. The BASIC interpreter, the SYSTEM widget and the Screen
''' Builder's loader all reach a widget through these members.
''' </summary>
Public Interface IBPlusBase
    Property Attribute(ByVal name As String) As Object
    ReadOnly Property AttributeType(ByVal name As String) As Type
    ReadOnly Property HasAttribute(ByVal name As String) As Boolean
End Interface

''' <summary>
''' A widget: ID is its runtime ID, SysID the ID of the SYSTEM widget that created it.
''' </summary>
Public Interface IWidget
    Inherits IBPlusBase
    Property ID As Short
    Property SysID As Short
    ReadOnly Property PropertyNames As String()
    Function AddToParent(ByVal parent As Object) As Errors
    Sub Initialize()
End Interface

''' <summary>
''' The attributes of the window that holds a level-0 widget or a dialog.
''' </summary>
Public Interface IDialogAttributes
    Inherits IBPlusBase
    Property Background As Color
    Property Border As Boolean
    Property Width As Integer
    Property Height As Integer
    Property X As Integer
    Property Y As Integer
    Property Maximizable As Boolean
    Property Minimizable As Boolean
    Property Movable As Boolean
    Property Resizable As Boolean
    Property SystemMenu As String()
    Property S_SYS_MENU As String
    Property A_SYS_MENU As String()
    Property Title As String
    ReadOnly Property SystemMenuCount As Integer
    ReadOnly Property SystemMenuEvent As Integer
End Interface

''' <summary>
''' The attributes every widget control shares.
''' </summary>
Public Interface IGenericAttributes
    Inherits IWidget, IDialogAttributes
    Property Focus As Boolean
    Property RestoreScreen As Boolean
    Property Visible As Boolean
    Property HelpFile As String
    Property HelpTopic As String
    Property UserData As String
    Property StackingOrder As Integer
    ReadOnly Property InsideHeight As Integer
    ReadOnly Property InsideWidth As Integer
    ReadOnly Property Version As String
End Interface

''' <summary>
''' The body of a common dialog shown in a WidgetDialog: a prompt, an input widget and buttons.
''' </summary>
Public Interface IDialog
    Inherits IDialogAttributes
    Property Closeable As Boolean
    Property Columns As Integer
    Property Rows As Integer
    Property DefaultButton As Integer
    Property DialogButtons As String()
    ReadOnly Property DefaultButtons As String()
    Sub FinalizeLayout()
    Property Justification As DialogJustification
    Property Pen As Color
    Property PromptString As String
End Interface
