' Implements the widget's own properties and the layout of its bars. Per-bar properties such as
' Value, the limits, the pens and the label act on the bar chosen by CurrentBar, through
' internalCurrentBar. Range, colour and visibility settings are stored here and pushed to
' SingleBar's shared settings and to the m_Limits scale control. ResizeBars divides the container
' among the bars while AutoPosition is on. It runs again after changes to bar count, orientation
' or limits visibility, on load and on container resize. Initialize reloads the shared bar
' settings from this widget, rebuilds the container and selects the first bar.
#Const BSDesign = True
#Region "Options"

Option Explicit On
Option Strict On
#End Region

#Region "Imports"
Imports System.ComponentModel
Imports System.Windows.Forms.Design

Imports WidgetControl

Imports System.Drawing.Design

Imports System.ComponentModel.Design

#End Region

Partial Class WBars

#Region "Widget Attributes"
#Region "BarCount"
    ''' <summary>
    ''' The count stays between 1 and 2000. The list is never emptied because an out-of-range value
    ''' changes nothing after the error is reported.
    ''' </summary>
    <Category("Behavior")> _
    Property BarCount() As Integer
        Get
            Return m_bars.Count
        End Get
        Set(ByVal value As Integer)
            ' Can't handle an empty bars container.
            If value <= 0 Or value > 2000 Then WidgetManagement.Report_Error(Errors.DB_ED_RNGOVR)

            ' The range error is reported first. A count out of range then changes nothing,
            ' because the container needs at least one bar.
            If value > 0 And value <= 2000 Then
                ' Layout is suspended so each added or removed docked bar does not lay out the
                ' container by itself. ResumeLayout lays them all out once at the end.
                BarsContainer.SuspendLayout()

                If value > m_bars.Count Then
                    ' New bars will be added
                    Do While value > m_bars.Count
                        ' A new bar copies the widget's orientation and logarithmic mode. Colours,
                        ' widths and the range reach it through SingleBar's shared settings
                        ' instead.
                        Dim Bar As New SingleBar(Me)
                        m_bars.Add(Bar)
                        BarsContainer.Controls.Add(Bar)
                        Bar.Orientation = m_orientation
                        Bar.Logarithmic = m_logarithmic
                        Select Case Orientation
                            Case BarOrientation.Vertical
                                Bar.Dock = DockStyle.Top
                            Case BarOrientation.Horizontal
                                Bar.Dock = DockStyle.Left
                        End Select
                        ' BringToFront moves the bar to index 0 of the container's controls.
                        ' Docking is laid out from the highest index down, so the new bar goes
                        ' after every earlier one: below them for Top and to their right for Left.
                        Bar.BringToFront()
                    Loop
                ElseIf value < m_bars.Count Then
                    ' Bars will be removed.
                    Do While value < m_bars.Count
                        ' Bars are removed from the end. Example: with 3 bars and bar 3 current,
                        ' BarCount = 2 drops bar 3, and CurrentBar then reads 1.
                        Dim lastBar As Control = m_bars(m_bars.Count - 1)
                        ' A removed current bar gives way to the first bar.
                        If lastBar Is m_currentBar Then m_currentBar = Nothing
                        m_bars.RemoveAt(m_bars.Count - 1)
                        BarsContainer.Controls.Remove(lastBar)
                    Loop
                End If

                ' With manual positioning the remaining bars keep their sizes, so the container
                ' may show empty space or need more room.
                If AutoPosition Then ResizeBars()

                BarsContainer.ResumeLayout()
            End If
        End Set
    End Property
#End Region

#Region "CurrentBar"
    ''' <summary>
    ''' CurrentBar counts from 1. Reading it picks the first bar if none was chosen, and -1 appears
    ''' only for an empty list. Values outside 1 to BarCount are ignored without an error, so
    ''' CurrentBar = 0 leaves the selection unchanged.
    ''' </summary>
    <Category("Behavior")> _
    Public Property CurrentBar() As Integer
        Get
            If m_currentBar Is Nothing AndAlso m_bars.Count > 0 Then
                m_currentBar = m_bars(0)
            ElseIf m_bars.Count = 0 Then
                Return -1
            End If
            Return m_bars.IndexOf(m_currentBar) + 1
        End Get
        Set(ByVal value As Integer)
            If value > 0 AndAlso value <= m_bars.Count Then
                m_currentBar = m_bars(value - 1)
            End If
        End Set
    End Property
#End Region

#Region "Appearance"
    ''' <summary>
    ''' Appearance is set on the SingleBar type, so every bar shares it. Invalidate(True) redraws
    ''' the child controls as well.
    ''' </summary>
    <Category("Appearance")> _
    Public Property Appearance() As Appearance
        Get
            Return m_appearance
        End Get
        Set(ByVal value As Appearance)
            m_appearance = value
            SingleBar.Appearance = m_appearance
            Call Me.Invalidate(True)
        End Set
    End Property
#End Region

#Region "AlarmRanges"
    <Category("Behavior")> _
    Public Property AlarmRanges() As String
        Get
            ' An empty string stands in only when there is no current bar. Otherwise the current
            ' bar's stored string is returned.
            Return If(internalCurrentBar Is Nothing, String.Empty, internalCurrentBar.AlarmRanges)
        End Get
        Set(ByVal value As String)
            ' Tokens are separated by spaces or commas, and empty tokens from adjacent separators
            ' are skipped. Each token must be high, low or middle in any letter case. So "High,
            ' low" passes, while "high;low" is one token and is rejected.
            For Each m As String In value.Split(New Char() {" "c, ","c})
                If Not String.IsNullOrEmpty(m) Then
                    If m.ToLower <> "high" AndAlso m.ToLower <> "low" AndAlso m.ToLower <> "middle" Then
                        ' One bad token rejects the whole string, and the bar keeps its previous
                        ' ranges.
                        WidgetManagement.Report_Error(Errors.V_SYNTAX)
                        Exit Property
                    End If
                End If
            Next
            ' The string is stored as given, not rebuilt from the checked tokens.
            internalCurrentBar.AlarmRanges = value
        End Set
    End Property
#End Region

#Region "AlarmType"
    ''' <summary>
    ''' Like every property that goes through internalCurrentBar, this acts on the current bar only.
    ''' </summary>
    <Category("Behavior")> _
    Public Property AlarmType() As BarsAlarmType
        Get
            Return internalCurrentBar.AlarmType
        End Get
        Set(ByVal value As BarsAlarmType)
            internalCurrentBar.AlarmType = value
        End Set
    End Property
#End Region

#Region "HighLimit"
    <Category("Data")> _
    Public Property HighLimit() As Double
        Get
            Return internalCurrentBar.HighLimit
        End Get
        Set(ByVal value As Double)
            ' On a logarithmic scale only positive limits are accepted. Zero or less is reported
            ' and the old limit stays.
            If Logarithmic AndAlso value <= 0 Then
                WidgetManagement.Report_Error(Errors.LOG_NEGATIVE)
                Exit Property
            End If
            internalCurrentBar.HighLimit = value
            internalCurrentBar.Invalidate()
        End Set
    End Property
#End Region

#Region "HighPen"
    <Editor(GetType(PhysicalPenColorUITypeEditor), GetType(UITypeEditor)), Category("Appearance"), TypeConverter(GetType(ColorNameTypeConverter))> _
    Public Property HighPen() As System.Drawing.Color
        Get
            Return internalCurrentBar.HighPen
        End Get
        Set(ByVal value As System.Drawing.Color)
            ' Each pen change redraws only the current bar, not the whole widget.
            internalCurrentBar.HighPen = value
            internalCurrentBar.Invalidate()
        End Set
    End Property
#End Region

#Region "LowLimit"
    <Category("Data")> _
    Public Property LowLimit() As Double
        Get
            Return internalCurrentBar.LowLimit
        End Get
        Set(ByVal value As Double)
            ' Same positive-only rule as HighLimit.
            If Logarithmic AndAlso value <= 0 Then
                WidgetManagement.Report_Error(Errors.LOG_NEGATIVE)
                Exit Property
            End If
            internalCurrentBar.LowLimit = value
            internalCurrentBar.Invalidate()
        End Set
    End Property
#End Region

#Region "LowPen"
    <Editor(GetType(PhysicalPenColorUITypeEditor), GetType(UITypeEditor)), TypeConverter(GetType(ColorNameTypeConverter)), Category("Appearance")> _
    Public Property LowPen() As System.Drawing.Color
        Get
            Return internalCurrentBar.LowPen
        End Get
        Set(ByVal value As System.Drawing.Color)
            internalCurrentBar.LowPen = value
            internalCurrentBar.Invalidate()
        End Set
    End Property
#End Region

#Region "MiddlePen"

    <TypeConverter(GetType(ColorNameTypeConverter)), Editor(GetType(PhysicalPenColorUITypeEditor), GetType(UITypeEditor)), Category("Appearance")> _
    Public Property MiddlePen() As System.Drawing.Color
        Get
            Return internalCurrentBar.MiddlePen
        End Get
        Set(ByVal value As System.Drawing.Color)
            internalCurrentBar.MiddlePen = value
            internalCurrentBar.Invalidate()
        End Set
    End Property
#End Region

#Region "Origin"
    <Category("Data")> _
    Public Property Origin() As Double
        Get
            Return internalCurrentBar.Origin
        End Get
        Set(ByVal value As Double)
            ' Same positive-only rule as HighLimit, applied to the bar's origin.
            If Logarithmic AndAlso value <= 0 Then
                WidgetManagement.Report_Error(Errors.LOG_NEGATIVE)
                Exit Property
            End If
            internalCurrentBar.Origin = value
            internalCurrentBar.Invalidate()
        End Set
    End Property
#End Region

#Region "OriginPen"
    <Category("Appearance"), TypeConverter(GetType(ColorNameTypeConverter)), Editor(GetType(PhysicalPenColorUITypeEditor), GetType(UITypeEditor))> _
    Public Property OriginPen() As System.Drawing.Color
        Get
            Return internalCurrentBar.OriginPen
        End Get
        Set(ByVal value As System.Drawing.Color)
            internalCurrentBar.OriginPen = value
            internalCurrentBar.Invalidate()
        End Set
    End Property
#End Region

#Region "Value"
    <Category("Data")> _
    Public Property Value() As NumberOrString
        Get
            Return internalCurrentBar.Value
        End Get
        Set(ByVal value As NumberOrString)
            ' The logarithmic check looks at the numeric part only.
            If Logarithmic AndAlso value.n <= 0 Then
                WidgetManagement.Report_Error(Errors.LOG_NEGATIVE)
                Exit Property
            End If
            internalCurrentBar.Value = value
            ' AutoScale only widens the scale. With a range of 0 to 100, a value of 150 raises the
            ' maximum to 150, through the Maximum and Minimum setters so the drawn scale follows.
            If m_autoScale Then
                If value > m_maximum Then
                    Maximum = value
                ElseIf value < m_minimum Then
                    Minimum = value
                End If
            End If
            internalCurrentBar.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' RVALUE, SVALUE and IVALUE wrap the input and write the bar directly. Unlike Value, they do
    ''' not check for a logarithmic scale, do not apply AutoScale and do not invalidate the bar.
    ''' </summary>
    Public Property RVALUE() As Double
        Get
            Return internalCurrentBar.Value.n
        End Get
        Set(ByVal value As Double)
            internalCurrentBar.Value = New NumberOrString(value)
        End Set
    End Property

    Public Property SVALUE() As String
        Get
            Return internalCurrentBar.Value.s
        End Get
        Set(ByVal value As String)
            internalCurrentBar.Value = New NumberOrString(value)
        End Set
    End Property

    Public Property IVALUE() As Integer
        Get
            ' CInt rounds to the nearest integer and sends halves to the even one, so 2.5 reads as
            ' 2 and 3.5 as 4.
            Return CInt(internalCurrentBar.Value.n)
        End Get
        Set(ByVal value As Integer)
            internalCurrentBar.Value = New NumberOrString(value)
        End Set
    End Property
#End Region


#Region "AutoPosition"
    <Category("Behavior")> _
    Public Property AutoPosition() As Boolean
        Get
            Return m_autoPosition
        End Get
        Set(ByVal value As Boolean)
            ' Turning AutoPosition on switches scrolling off and fills the container at once.
            ' Turning it off leaves the current bar sizes as they are.
            m_autoPosition = value
            If value Then
                Scrollable = False
                Call ResizeBars()
            End If
        End Set
    End Property
#End Region

#Region "AutoScale"
    <Category("Behavior")> _
    Public Property AutoScale() As Boolean
        Get
            Return m_autoScale
        End Get
        Set(ByVal value As Boolean)
            ' Read only by the Value and Values setters. Setting it does not rescale values
            ' already shown.
            m_autoScale = value
        End Set
    End Property
#End Region

#Region "BarBackground"
    <Editor(GetType(PhysicalPenColorUITypeEditor), GetType(UITypeEditor)), Category("Appearance"), TypeConverter(GetType(ColorNameTypeConverter))> _
    Public Property BarBackground() As System.Drawing.Color
        Get
            Return m_barBackground
        End Get
        Set(ByVal value As System.Drawing.Color)
            ' The colour goes to both the container and SingleBar's shared background.
            m_barBackground = value
            BarsContainer.BackColor = value
            SingleBar.Background = value
            BarsContainer.Invalidate(True)
        End Set
    End Property
#End Region

#Region "BarSeparation"
    ' The property name is stylized for legacy Kscript compatibility
    <Category("Behavior")> _
    Public Property BarSeparation() As Integer
        Get
            Return m_barSeparation
        End Get
        Set(ByVal value As Integer)
            ' The total-extent check runs only with AutoPosition off. Example: 100 bars of width
            ' 20 with a separation of 400 need 100 * 420 = 42000 pixels, which is over 32767. The
            ' error is reported and nothing changes.
            If Not m_autoPosition And (m_bars.Count * (value + m_barWidth)) > c_MaxDisplayWidth Then
                WidgetManagement.Report_Error(Errors.DB_ED_RNGOVR)
                Exit Property
            End If

            ' Negative separations are ignored without an error.
            If value >= 0 Then
                ' A manual separation switches AutoPosition off, so a later container resize keeps
                ' these sizes.
                AutoPosition = False
                m_barSeparation = value
                ' Each slot's extent along the stacking axis becomes separation plus bar width:
                ' its height when vertical, its width when horizontal.
                If m_orientation = BarOrientation.Vertical Then
                    For Each bar As SingleBar In m_bars
                        bar.Height = m_barSeparation + m_barWidth
                    Next
                Else
                    For Each bar As SingleBar In m_bars
                        bar.Width = m_barSeparation + m_barWidth
                    Next
                End If
            End If
        End Set
    End Property
#End Region

#Region "BarWidth"
    ' The property name is stylized for legacy Kscript compatibility
    <Category("Appearance")> _
    Public Property BarWidth() As Integer
        Get
            Return m_barWidth
        End Get
        Set(ByVal value As Integer)
            ' Only positive widths are kept. The width goes to the SingleBar type for all bars,
            ' while slot sizes stay the same until the next ResizeBars or BarSeparation.
            If value > 0 Then
                m_barWidth = value
                SingleBar.SingleBarWidth = value
                BarsContainer.Invalidate(True)
            End If
        End Set
    End Property
#End Region

#Region "CurrentBar Code"

    ''' <summary>
    ''' Every per-bar property goes through here. The first bar stands in when none has been chosen.
    ''' </summary>
    Private ReadOnly Property internalCurrentBar() As SingleBar
        Get
            ' This is the default behavior.  The first bar is always selected.
            If m_currentBar Is Nothing Then m_currentBar = m_bars(0)
            Return m_currentBar
        End Get
    End Property

#End Region

#Region "FirstBar"
    <Category("Behavior")> _
    Public Property FirstBar() As Integer
        Get
            Return m_firstBar
        End Get
        Set(ByVal value As Integer)
            ' The value is stored even when out of range or when scrolling is off, and FirstBar
            ' returns it unchanged.
            m_firstBar = value
            ' FirstBar indexes m_bars from 0, unlike CurrentBar, which counts from 1. The value is
            ' always stored, but the view only scrolls when scrolling is on and 0 <= value <
            ' BarCount.
            If m_scrollable AndAlso value >= 0 AndAlso value < BarCount Then
                BarsContainer.ScrollControlIntoView(m_bars(value))
            End If

        End Set
    End Property
#End Region

#Region "LabelBackground"
    ' Updates all of the Label background color.
    <TypeConverter(GetType(ColorNameTypeConverter)), Editor(GetType(PhysicalPenColorUITypeEditor), GetType(UITypeEditor)), Category("Appearance")> _
    Public Property LabelBackground() As System.Drawing.Color
        Get
            Return m_labelBackground
        End Get
        Set(ByVal value As System.Drawing.Color)
            m_labelBackground = value
            ' Label colours are shared settings on the SingleBar type, as are ValueBackground and
            ' ValuePen below.
            SingleBar.LabelBackground = value
            Call MyBase.Invalidate(True)
        End Set
    End Property
#End Region

#Region "LabelPen"

    <TypeConverter(GetType(ColorNameTypeConverter)), Editor(GetType(PhysicalPenColorUITypeEditor), GetType(UITypeEditor)), Category("Appearance")> _
    Public Property LabelPen() As System.Drawing.Color
        Get
            Return m_LabelPen
        End Get
        Set(ByVal value As System.Drawing.Color)
            m_LabelPen = value
            SingleBar.LabelPen = value
            Call Me.Invalidate(True)
        End Set
    End Property
#End Region

#Region "LabelWidth"
    ' Property is added for backward compatibility and have no use.
    <Category("Appearance")> _
    Public Property LabelWidth() As Integer
        Get
            Return m_labelWidth
        End Get
        Set(ByVal value As Integer)
            m_labelWidth = value
        End Set
    End Property
#End Region

#Region "LimitsBackground"
    ' Change the background color of the m_limits control
    <Category("Appearance"), TypeConverter(GetType(ColorNameTypeConverter)), Editor(GetType(PhysicalPenColorUITypeEditor), GetType(UITypeEditor))> _
    Public Property LimitsBackground() As System.Drawing.Color
        Get
            Return m_limitsBackground
        End Get
        Set(ByVal value As System.Drawing.Color)
            m_limitsBackground = value
            ' The limits colours go only to the m_Limits scale control, and only that control is
            ' repainted.
            m_Limits.LimitsBackground = value
            m_Limits.Invalidate()
        End Set
    End Property
#End Region

#Region "LimitsLine"
    ' Property is added for backward compatibility and have no use.
    <Category("Behavior")> _
    Public Property LimitsLine() As Boolean
        Get
            Return m_limitsLine
        End Get
        Set(ByVal value As Boolean)
            m_limitsLine = value
        End Set
    End Property
#End Region

#Region "LimitsPen"
    ' Change the limits pen of the m_limits control
    <Category("Appearance"), TypeConverter(GetType(ColorNameTypeConverter)), Editor(GetType(PhysicalPenColorUITypeEditor), GetType(UITypeEditor))> _
    Public Property LimitsPen() As System.Drawing.Color
        Get
            Return m_limitsPen
        End Get
        Set(ByVal value As System.Drawing.Color)
            m_limitsPen = value
            m_Limits.LimitsPen = value
            m_Limits.Invalidate()
        End Set
    End Property
#End Region

#Region "LimitsWidth"
    ' Property is added for backward compatibility and have no use.
    <Category("Appearance")> _
    Public Property LimitsWidth() As Integer
        Get
            Return m_limitsWidth
        End Get
        Set(ByVal value As Integer)
            m_limitsWidth = value
        End Set
    End Property
#End Region

#Region "BarLabel"
    <Category("Appearance")> _
    Public Property BarLabel() As String
        Get
            Return internalCurrentBar.BarLabel
        End Get
        Set(ByVal value As String)
            internalCurrentBar.BarLabel = value
            internalCurrentBar.Invalidate()
        End Set
    End Property
#End Region

#Region "Logarithmic"
    <Category("Behavior")> _
    Public Property Logarithmic() As Boolean
        Get
            Return m_logarithmic
        End Get
        Set(ByVal value As Boolean)
            ' Existing bars are switched here, and new bars copy m_logarithmic when BarCount adds
            ' them. Limits, origins and values already set are not checked again for positivity.
            m_logarithmic = value
            For Each bar As SingleBar In m_bars
                bar.Logarithmic = value
            Next
            Invalidate(True)
        End Set
    End Property
#End Region

#Region "Maximum"
    <Category("Data")> _
    Public Property Maximum() As NumberOrString
        Get
            Return m_maximum
        End Get
        Set(ByVal value As NumberOrString)
            ' Rejected, as the per-bar limits are, when the scale is logarithmic and the number is
            ' not positive.
            If Logarithmic AndAlso value.n <= 0 Then
                WidgetManagement.Report_Error(Errors.LOG_NEGATIVE)
                Exit Property
            End If
            ' The range is kept in three places: this field, the scale control, and SingleBar's
            ' shared Max, which takes only the numeric part.
            m_maximum = value
            m_Limits.Max = value
            m_Limits.Invalidate()
            SingleBar.Max = value.n
            BarsContainer.Invalidate(True)
        End Set
    End Property

    ''' <summary>
    ''' RMAXIMUM, SMAXIMUM and IMAXIMUM wrap the input and go through Maximum, so they keep its
    ''' logarithmic check and redraw. Example: IMAXIMUM = 50 sets Maximum to a NumberOrString of 50.
    ''' </summary>
    Public Property RMAXIMUM() As Double
        Get
            Return m_maximum.n
        End Get
        Set(ByVal value As Double)
            Maximum = New NumberOrString(value)
        End Set
    End Property

    Public Property SMAXIMUM() As String
        Get
            Return m_maximum.s
        End Get
        Set(ByVal value As String)
            Maximum = New NumberOrString(value)
        End Set
    End Property

    Public Property IMAXIMUM() As Integer
        Get
            ' CInt rounds the stored number, so a maximum of 99.5 reads as 100.
            Return CInt(m_maximum.n)
        End Get
        Set(ByVal value As Integer)
            Maximum = New NumberOrString(value)
        End Set
    End Property
#End Region

#Region "Minimum"
    <Category("Data")> _
    Public Property Minimum() As NumberOrString
        Get
            Return m_minimum
        End Get
        Set(ByVal value As NumberOrString)
            If Logarithmic AndAlso value.n <= 0 Then
                WidgetManagement.Report_Error(Errors.LOG_NEGATIVE)
                Exit Property
            End If
            m_minimum = value
            m_Limits.Min = value
            m_Limits.Invalidate()
            SingleBar.Min = value.n
            BarsContainer.Invalidate(True)
        End Set
    End Property

    ''' <summary>
    ''' The Minimum variants go through Minimum in the same way, so its check and redraw apply.
    ''' </summary>
    Public Property RMINIMUM() As Double
        Get
            Return m_minimum.n
        End Get
        Set(ByVal value As Double)
            Minimum = New NumberOrString(value)
        End Set
    End Property

    Public Property SMINIMUM() As String
        Get
            Return m_minimum.s
        End Get
        Set(ByVal value As String)
            Minimum = New NumberOrString(value)
        End Set
    End Property

    Public Property IMINIMUM() As Integer
        Get
            Return CInt(m_minimum.n)
        End Get
        Set(ByVal value As Integer)
            Minimum = New NumberOrString(value)
        End Set
    End Property
#End Region

#Region "Orientation"
    <Category("Appearance"), Editor(GetType(AliasUITypeEditor), GetType(UITypeEditor))> _
    Public Property Orientation() As BarOrientation
        Get
            Return m_orientation
        End Get
        Set(ByVal value As BarOrientation)
            ' ChangeOrientation redocks every bar and the scale, then calls ResizeBars.
            m_orientation = value
            ChangeOrientation()
        End Set
    End Property
#End Region

#Region "ScrollIncrement"
    ' Property is added for backward compatibility and have no use.
    <Category("Behavior")> _
    Public Property ScrollIncrement() As BarsScrollIncrement
        Get
            Return m_scrollIncrement
        End Get
        Set(ByVal value As BarsScrollIncrement)
            m_scrollIncrement = value
        End Set
    End Property
#End Region

#Region "Scrollable"
    <Category("Behavior")> _
    Public Property Scrollable() As Boolean
        Get
            Return m_scrollable
        End Get
        Set(ByVal value As Boolean)
            ' Scrolling and AutoPosition exclude each other. Turning scrolling on here clears the
            ' AutoPosition field directly, and turning AutoPosition on sets scrolling off.
            m_scrollable = value
            If value Then
                BarsContainer.AutoScroll = True
                m_autoPosition = False
            Else
                BarsContainer.AutoScroll = False
            End If
        End Set
    End Property
#End Region

#Region "ShowLabels"
    <Category("Appearance")> _
    Public Property ShowLabels() As Boolean
        Get
            Return m_showLabels
        End Get
        Set(ByVal value As Boolean)
            m_showLabels = value
            ' Labels are switched on both the bars and the scale, so the two stay in step.
            SingleBar.ShowLabels = value
            m_Limits.ShowLabels = value
            Call Me.Invalidate(True)
        End Set
    End Property
#End Region

#Region "ShowLimits"
    'converts the Show_limits property to the limits control
    <Category("Appearance")> _
    Public Property ShowLimits() As Boolean
        Get
            Return m_showLimits
        End Get
        Set(ByVal value As Boolean)
            ' Showing or hiding the limits control changes the space left for the bars, which
            ' AutoPosition fills again; manual bar sizes are kept.
            m_showLimits = value
            m_Limits.Visible = value
            If AutoPosition Then ResizeBars()
        End Set
    End Property
#End Region

#Region "ShowValues"
    <Category("Appearance")> _
    Public Property ShowValues() As Boolean
        Get
            Return m_showValues
        End Get
        Set(ByVal value As Boolean)
            m_showValues = value
            SingleBar.ShowValues = value
            ' The scale strip leaves room for the values too, so it stays in line with the bars.
            m_Limits.ShowValues = value
            m_Limits.Invalidate()
            ' Refresh repaints the bars at once instead of waiting for the next paint.
            BarsContainer.Refresh()
        End Set
    End Property
#End Region

#Region "ValueBackground"
    ' Change the value background to all of the bars
    <TypeConverter(GetType(ColorNameTypeConverter)), Editor(GetType(PhysicalPenColorUITypeEditor), GetType(UITypeEditor)), Category("Appearance")> _
    Public Property ValueBackground() As System.Drawing.Color
        Get
            Return m_valueBackground
        End Get
        Set(ByVal value As System.Drawing.Color)
            m_valueBackground = value
            SingleBar.ValueBackground = value
            BarsContainer.Invalidate(True)

        End Set
    End Property
#End Region

#Region "ValuePen"
    ' Change the value pen of all of the bars
    <Editor(GetType(PhysicalPenColorUITypeEditor), GetType(UITypeEditor)), Category("Appearance"), TypeConverter(GetType(ColorNameTypeConverter))> _
    Public Property ValuePen() As System.Drawing.Color
        Get
            Return m_valuePen
        End Get
        Set(ByVal value As System.Drawing.Color)
            m_valuePen = value
            SingleBar.ValuePen = value
            BarsContainer.Invalidate(True)
        End Set
    End Property
#End Region

#Region "ValueWidth"
    ' Property is added for backward compatibility and have no use.
    <Category("Appearance")> _
    Public Property ValueWidth() As Integer
        Get
            Return m_valueWidth
        End Get
        Set(ByVal value As Integer)
            ' Widths of zero or less are ignored.
            If value > 0 Then m_valueWidth = value
        End Set
    End Property
#End Region

#Region "Values"
    <Category("Data")> _
    Public Property Values() As NumberOrString()
        Get
            Dim vals As New List(Of NumberOrString)

            ' One value per bar, in display order, so the array length always equals BarCount.
            For Each _b As SingleBar In m_bars
                vals.Add(_b.Value)
            Next
            Return vals.ToArray
        End Get

        Set(ByVal value As NumberOrString())
            Dim t As Integer

            'makes sure that the array is the right size
            If value.Length >= m_bars.Count Then
                ' Only the first min(values, bars) entries are used. Example: with 3 bars, 5
                ' values set bars 1 to 3 and drop the rest, while 2 values set bars 1 and 2 and
                ' bar 3 keeps its value. An empty array gives t = -1 and the loop does not run.
                t = m_bars.Count - 1
            Else
                t = value.Length - 1
            End If

            For i As Integer = 0 To t
                ' Each value is written straight to its bar, with AutoScale applied per entry as
                ' in Value, but without the logarithmic check.
                m_bars(i).Value = value(i)

                If m_autoScale Then
                    If value(i) > m_maximum Then
                        Maximum = value(i)
                    ElseIf value(i) < m_minimum Then
                        Minimum = value(i)
                    End If
                End If
            Next

            'Redraws the new values.
            BarsContainer.Refresh()
        End Set
    End Property

    Public Property RVALUES() As Double()
        Get
            Dim vals As New List(Of Double)

            For Each _b As SingleBar In m_bars
                vals.Add(_b.Value.n)
            Next
            Return vals.ToArray
        End Get
        Set(ByVal value As Double())
            ' The typed array forms convert each entry and go through Values, so they share its
            ' length and AutoScale rules.
            Dim newValues As New List(Of NumberOrString)
            For Each D As Double In value
                newValues.Add(New NumberOrString(D))
            Next
            Me.Values = newValues.ToArray
        End Set
    End Property

    Public Property SVALUES() As String()
        Get
            Dim vals As New List(Of String)

            For Each _b As SingleBar In m_bars
                vals.Add(_b.Value.s)
            Next
            Return vals.ToArray
        End Get
        Set(ByVal value As String())
            Dim newValues As New List(Of NumberOrString)
            For Each S As String In value
                newValues.Add(New NumberOrString(S))
            Next
            Me.Values = newValues.ToArray
        End Set
    End Property

    Public Property IVALUES() As Integer()
        Get
            Dim vals As New List(Of Integer)

            For Each _b As SingleBar In m_bars
                vals.Add(CInt(_b.Value.n))
            Next
            Return vals.ToArray
        End Get
        Set(ByVal value As Integer())
            Dim newValues As New List(Of NumberOrString)
            For Each I As Integer In value
                newValues.Add(New NumberOrString(I))
            Next
            Me.Values = newValues.ToArray
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Distributes the space of the bars container among the bars.
    ''' </summary>
    Private Sub ResizeBars()
        ' Only the extent along the stacking axis is set. Docking stretches each bar across the
        ' other axis.
        If Orientation = BarOrientation.Vertical Then
            ' calculates the height for the bars
            Dim spacePerBar As Integer = CInt((BarsContainer.ClientRectangle.Height - 2) / m_bars.Count)

            ' Example: a client height of 202 with 4 bars gives (202 - 2) / 4 = 50. With a bar
            ' width of 20, the separation becomes 30 and each bar is 50 high. CInt rounds the
            ' division to the nearest whole pixel.
            If spacePerBar > m_barWidth Then
                m_barSeparation = spacePerBar - m_barWidth

                ' calculates the new height for the bars
                For Each _sbar As SingleBar In m_bars
                    _sbar.Height = (m_barSeparation + m_barWidth)
                Next
            Else
                ' When the space is no more than one bar width, the separation drops to 0 and each
                ' bar shrinks to the space it has. Example: height 62 with 5 bars gives 12, which
                ' is below a width of 20, so each bar is 12 high.
                m_barSeparation = 0

                ' sets al the bars to the biggest posible height
                For Each _sbar As SingleBar In m_bars
                    _sbar.Height = spacePerBar
                Next
            End If
        Else
            ' calculates the width for the bars
            Dim spacePerBar As Integer = CInt((BarsContainer.ClientRectangle.Width - 2) / m_bars.Count)

            ' The same split as the vertical case, taken along the container's width.
            If spacePerBar > m_barWidth Then
                m_barSeparation = spacePerBar - m_barWidth

                ' calculates the new width for the bars
                For Each _sbar As SingleBar In m_bars
                    _sbar.Width = (m_barSeparation + m_barWidth)
                Next
            Else
                m_barSeparation = 0

                ' sets al the bars to the biggest posible width
                For Each _sbar As SingleBar In m_bars
                    _sbar.Width = spacePerBar
                Next
            End If
        End If
        Invalidate()
    End Sub

    ''' <summary>
    ''' Vertical bars stack from the top with the scale docked at the bottom. Horizontal bars stack
    ''' from the left with the scale docked left.
    ''' </summary>
    Private Sub ChangeOrientation()
        If Orientation = BarOrientation.Vertical Then
            For Each bar As SingleBar In m_bars
                bar.Dock = DockStyle.Top
                bar.Orientation = m_orientation
            Next
            m_Limits.Dock = DockStyle.Bottom

        Else
            For Each bar As SingleBar In m_bars
                bar.Dock = DockStyle.Left
                bar.Orientation = m_orientation
            Next
            m_Limits.Dock = DockStyle.Left

        End If
        ' ResizeBars runs whether or not AutoPosition is on, so a change of orientation replaces
        ' any separation set by hand.
        m_Limits.Orientation = m_orientation
        ResizeBars()
    End Sub

#End Region

#Region "Handles...."

    Private Sub WBars_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Help on F1 and on right-click shows only when WidgetManagement enables it, and both pass
        ' WidgetName.
        If e.KeyData = Keys.F1 AndAlso WidgetManagement.ShowContextHelpOnF1 Then
            WidgetSharedLibrary.ShowContextHelp(Me, WidgetName)
        End If
    End Sub

    Private Sub WBars_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If AutoPosition Then ResizeBars()
    End Sub

    Private Sub WBars_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        If e.Button = Windows.Forms.MouseButtons.Right AndAlso _
            WidgetManagement.ShowContextHelpOnRightClick Then
            WidgetSharedLibrary.ShowContextHelp(Me, WidgetName)
        End If
    End Sub

    Private Sub BarsContainer_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles BarsContainer.Resize
        ' Keeps an auto-positioned layout filling the container as it changes size.
        If AutoPosition Then ResizeBars()
    End Sub
#End Region

#Region "Initialize"

    ''' <summary>
    ''' Reloads SingleBar's shared settings from this widget's values, because they are held by the
    ''' type rather than by any one bar.
    ''' </summary>
    Public Sub Initialize() Implements IWidget.Initialize
        ' Selects the first bar, so per-bar properties start on bar 1.
        m_currentBar = m_bars(0)

        'Set essential properties whose values come from Widgetboard.
        Me.m_barSeparation = Me.BarsContainer.ClientRectangle.Width - Me.BarWidth

        ' Let SingleBar know about this values
        SingleBar.Max = Maximum.n
        SingleBar.Min = Minimum.n
        SingleBar.SingleBarWidth = BarWidth
        SingleBar.ShowLabels = ShowLabels
        SingleBar.ShowValues = ShowValues
        SingleBar.Background = BarBackground

        'Initialize the bars
        BarsContainer.BringToFront()
        BarsContainer.BackColor = BarBackground
        BarsContainer.BorderStyle = BorderStyle.FixedSingle

        ' The container is emptied and every bar is added again. Each bar then appears exactly
        ' once, after the bars before it as BarCount places them, and takes the dock for the
        ' current orientation.
        Me.BarsContainer.Controls.Clear()
        ' Add all bars
        For Each bar As SingleBar In m_bars
            ' Setting bar.Parent again after Controls.Add leaves the container as the parent,
            ' which the Add already made it.
            BarsContainer.Controls.Add(bar)
            bar.Parent = BarsContainer
            bar.Orientation = m_orientation
            Select Case Orientation
                Case BarOrientation.Vertical
                    bar.Dock = DockStyle.Top
                Case Else
                    bar.Dock = DockStyle.Left
            End Select
            bar.BringToFront()
        Next bar

        ' The separation set from the width a few steps above is replaced here when AutoPosition
        ' is on.
        If AutoPosition Then ResizeBars()
        ' The title is set to Bars on each call, replacing any earlier title.
        Title = "Bars"

    End Sub

#End Region

#Region "Name Property"

    ''' <summary>
    ''' The designer site name wins. Reading Name first copies a non-empty site name into the
    ''' control, and setting Name updates both.
    ''' </summary>
    <Browsable(False)> _
    Overloads Property Name() As String
        Get
            If Site IsNot Nothing AndAlso Not String.IsNullOrEmpty(Site.Name) Then
                MyBase.Name = Site.Name
            End If
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            MyBase.Name = value
            If Site IsNot Nothing Then Site.Name = value
        End Set
    End Property
#End Region

End Class
