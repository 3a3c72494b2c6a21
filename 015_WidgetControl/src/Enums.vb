''' <summary>
''' The errors that widgets report through WidgetManagement.Report_Error.
''' </summary>
Public Enum Errors
    ERR_NO_ERROR = 0
    ''' <summary>
    ''' Returned by AddToParent when the widget leaves attaching to its caller, which then adds the
    ''' control to the parent itself. The names below it are the same value.
    ''' </summary>
    ERR_BPLUS_NOTIMPLEMENTED = 1
    NoParentBeforeChild = ERR_BPLUS_NOTIMPLEMENTED
    AUTOCAD = ERR_BPLUS_NOTIMPLEMENTED
    UNABLE_TO_ADD = ERR_BPLUS_NOTIMPLEMENTED
    W_CANT_HAVE_PARENT = ERR_BPLUS_NOTIMPLEMENTED
    BPW_INVALID_ADDTOPARENT = ERR_BPLUS_NOTIMPLEMENTED
    E__INVALID_PARENT = ERR_BPLUS_NOTIMPLEMENTED
    Application_Specific_Error = ERR_BPLUS_NOTIMPLEMENTED
    THEN_CW_STATUS_NOT_SUPPORTED = ERR_BPLUS_NOTIMPLEMENTED
    SPAWN_NOT_CREATED = ERR_BPLUS_NOTIMPLEMENTED
    METHOD_NOT_SUPPORTED = ERR_BPLUS_NOTIMPLEMENTED
    DB_V_DIALOG = ERR_BPLUS_NOTIMPLEMENTED
    ERR_WIDGETCANNOTADDTOPARENT = ERR_BPLUS_NOTIMPLEMENTED
    ERR_BPLUS_BADATTRIBUTE = 2
    ERR_BPLUS_BADVALUE = 3
    ERR_BPLUS_BADPARENT = 4
    ERR_BPLUS_BADWIDGET = 5
    ERR_BPLUS_BADOCXFILE = 6
    ERR_BPLUS_IOERROR = 7
    ERR_BPLUS_NOFREEMEM = 8
    ERR_WIDGET_EXISTS = 9
    ERR_INVALID_ARGUMENT = 10
    VALUE_OUT_OF_RANGE = 11
    BPW_OUT_OF_RANGE = 12
    INDEX_OUT_OF_RANGE = 13
    Index_Range_Error = 14
    DB_ED_RNGOVR = 15
    STRING_VALUE_ERROR = 16
    STRING_TOO_LONG = 17
    LOG_NEGATIVE = 18
    IMPROPER_ATTRIBUTE_USE = 19
    AttributeNotAvailableToChild = 20
    WrongParamterType = 21
    NValueRequired = 22
    W_BAD_FILENAME = 23
    BPW_FILE_NOT_FOUND = 24
    Panels_Not_Layered_Screen = 25
    V_SYNTAX = 26
    INVALID_SELECTION = 27
    INVALID_POINT_SYMBOL = 28
    INVALID_GRAPH_ORIGIN = 29
End Enum

''' <summary>
''' How a common dialog places its prompt. Each place has the several names its callers use.
''' </summary>
Public Enum DialogJustification
    Centered = 0
    Center = Centered
    LeftJustified = 1
    Left = LeftJustified
    LeftJust = LeftJustified
End Enum

''' <summary>
''' The drawing style of a widget that draws itself.
''' </summary>
Public Enum Appearance
    Standard = 0
    Custom = 1
End Enum
