' Draws radial charts (spider, pie, Seltavel and StrategyHouse types) and horizontal bar charts
' straight into the panel's DrawingContext from the Lines data, while the panel's child elements
' act as axis labels that ArrangeOverride places around the circle or down the bar label column.
' Nearly every size, from font sizes to circle radii and stroke width, is derived from MaxSize,
' the smaller of the rendered width and height, so the chart rescales on each resize and render.
' OnRender draws the grid through OnRender_IntervalSteps either under or over the data, depending
' on ValueAreasUnderGrid, then the data, then numbered axis circles, and refills DrawItems with
' hit rectangles as it goes. Mouse handlers attached at Loaded test the pointer against DrawItems
' and open one shared ToolTip. GetJpgImage and BitmapOfUIElement render an element to a JPEG byte
' array or a bitmap.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.IO

Public Class SpiderChartPanel
    Inherits Panel

    ''' <summary>
    ''' The one ToolTip instance shared by every hit area. ShowTooltip replaces its content and
    ''' opens it, and the mouse handlers close it before testing again, so at most one tooltip is
    ''' visible at a time.
    ''' </summary>
    Dim ChartToolTip As New ToolTip

#Region "Properties"

    ''' <summary>
    ''' A new pen is built on every read, one unit thick whatever the panel size, with a two-on,
    ''' two-off dash pattern. OnRender_IntervalSteps uses it for the spider rings and the bar
    ''' chart's vertical grid lines. Because it is rebuilt on each read, a changed ForeColor shows
    ''' up at the next render.
    ''' </summary>
    Private ReadOnly Property DashedPen As Pen
        Get
            Return New Pen(Me.ForeColor, 1) With {.DashStyle = New DashStyle() With {.Dashes = New DoubleCollection() From {2, 2}}}
        End Get
    End Property

    ''' <summary>
    ''' Round-capped pen whose thickness follows StrokeWidth, so the circular tick rings thicken as
    ''' the panel grows.
    ''' </summary>
    Private ReadOnly Property SolidPen As Pen
        Get
            Return New Pen(Me.ForeColor, Me.StrokeWidth) With {.EndLineCap = PenLineCap.Round}
        End Get
    End Property

    ''' <summary>
    ''' Same settings as SolidPen; used for the spokes, the bar chart's frame and its small row
    ''' ticks.
    ''' </summary>
    Private ReadOnly Property Pen As Pen
        Get
            Return New Pen(Me.ForeColor, Me.StrokeWidth) With {.EndLineCap = PenLineCap.Round}
        End Get
    End Property

    Private _ForeColor As Brush = Nothing
    ''' <summary>
    ''' Read lazily: the first read, or the first read after Nothing is assigned, creates an opaque
    ''' dark gray brush and keeps it. All three pens take their colour from here, as do the spot
    ''' outlines for opaque fills.
    ''' </summary>
    Public Property ForeColor As Brush
        Get
            If _ForeColor Is Nothing Then
                _ForeColor = New SolidColorBrush(Color.FromArgb(255, 88, 88, 88))
            End If
            Return _ForeColor
        End Get
        Set(value As Brush)
            _ForeColor = value
        End Set
    End Property

    ''' <summary>
    ''' Shared by every instance, so assigning it changes the tick labels on all charts at their
    ''' next render.
    ''' </summary>
    Public Shared Property LabelFont As Typeface = New Typeface(
                New FontFamily("Segoe UI"),
                FontStyles.Normal,
                FontWeights.Regular,
                FontStretches.Normal)

    Private _LabelFontSize As Double = 10
    ''' <summary>
    ''' With AutoLabelFontSize on, which is the default, the stored value is ignored and the size is
    ''' MaxSize / 50, so a 400 by 300 panel gets 6. The setter only has an effect once
    ''' AutoLabelFontSize is turned off. MaxRadius subtracts two of these sizes, so the label size
    ''' also shrinks the chart.
    ''' </summary>
    Public Property LabelFontSize As Double
        Get
            If AutoLabelFontSize Then
                Return MaxSize / 50
            Else
                Return _LabelFontSize
            End If
        End Get
        Set(value As Double)
            _LabelFontSize = value
        End Set
    End Property

    Private Shared _AxisFont As Typeface
    ''' <summary>
    ''' Shared across instances and created on first read when nothing has been assigned; it
    ''' measures and draws the axis names and the axis numbers.
    ''' </summary>
    Public Shared Property AxisFont As Typeface
        Get
            If _AxisFont Is Nothing Then
                _AxisFont = New Typeface(
                    New FontFamily("Segoe UI"),
                    FontStyles.Normal,
                    FontWeights.Regular,
                    FontStretches.Normal)
            End If
            Return _AxisFont
        End Get
        Set(value As Typeface)
            _AxisFont = value
        End Set
    End Property

    Private _AxisFontSize As Double = 20
    ''' <summary>
    ''' Under the automatic rule the size is MaxSize / 35, cut to 80 percent for bar charts: a 350
    ''' pixel panel gives 10 for radial charts and 8 for bars. AxisValueRadius and the label column
    ''' width in GetChartVerticalAxisRectWidth both depend on it.
    ''' </summary>
    Public Property AxisFontSize As Double
        Get
            If AutoLabelFontSize Then
                If ChartType = ChartTypeConstants.BarChart Then
                    Return (MaxSize / 35) * 0.8
                Else
                    Return MaxSize / 35
                End If
            Else
                Return _AxisFontSize
            End If
        End Get
        Set(value As Double)
            _AxisFontSize = value
        End Set
    End Property

    Public Property AutoLabelFontSize As Boolean = True

    Private _AxisValuesRadius As Double = 0
    ''' <summary>
    ''' Distance from the centre at which the numbered axis circles are drawn and the child labels
    ''' are arranged. Zero means automatic, MaxSize / 2.15, so a 430 pixel panel puts them 200
    ''' pixels out. Assigning zero again restores the automatic value.
    ''' </summary>
    Public Property AxisValuesRadius As Double
        Get
            If _AxisValuesRadius = 0 Then
                Return MaxSize / 2.15
            Else
                Return _AxisValuesRadius
            End If
        End Get
        Set(value As Double)
            _AxisValuesRadius = value
        End Set
    End Property

    Private _AxisValueRadius As Double = 0
    ''' <summary>
    ''' Radius of each numbered axis circle. Zero falls back to AxisFontSize, and bar charts take 80
    ''' percent of that again. Under automatic font sizing a bar chart therefore gets 0.64 of
    ''' MaxSize / 35, which is 6.4 for a 350 pixel panel, while radial charts get the full 10.
    ''' </summary>
    Public Property AxisValueRadius As Double
        Get
            If _AxisValueRadius = 0 Then
                If ChartType = ChartTypeConstants.BarChart Then
                    Return AxisFontSize * 0.8
                Else
                    Return AxisFontSize
                End If
            Else
                Return _AxisValueRadius
            End If
        End Get
        Set(value As Double)
            _AxisValueRadius = value
        End Set
    End Property

    Private _SpotValueRadius As Double = 0
    ''' <summary>
    ''' Radius of the dots drawn at data points and of their hit squares; zero gives MaxSize / 150,
    ''' so 2 pixels on a 300 pixel panel.
    ''' </summary>
    Public Property SpotValueRadius As Double
        Get
            If _SpotValueRadius = 0 Then
                Return MaxSize / 150
            Else
                Return _SpotValueRadius
            End If
        End Get
        Set(value As Double)
            _SpotValueRadius = value
        End Set
    End Property

    ''' <summary>
    ''' Zero before the first layout pass, which OnRender checks before drawing anything. Using the
    ''' smaller side keeps the circles inside a wide or tall panel.
    ''' </summary>
    Public ReadOnly Property MaxSize As Double
        Get
            Return Math.Min(RenderSize.Width, RenderSize.Height)
        End Get
    End Property

    ''' <summary>
    ''' Half of MaxSize after reserving one label font size at each edge, then cut to 80 percent
    ''' when ShowAxis is on to make room for the axis labels. With MaxSize 400 and an automatic
    ''' label size of 8 this is (400 - 16) / 2 = 192, or 153.6 with axes shown. The value Maximum
    ''' maps to this radius.
    ''' </summary>
    Public ReadOnly Property MaxRadius As Double
        Get
            Dim rv As Double = (MaxSize - (2 * LabelFontSize)) / 2
            If Me.ShowAxis Then
                rv = rv * 0.8
            End If
            Return rv
        End Get
    End Property

    ''' <summary>
    ''' Scales the solid pens with the panel: 300 pixels give a width of 1, and 600 give 2.
    ''' </summary>
    Public ReadOnly Property StrokeWidth As Double
        Get
            Return MaxSize / 300
        End Get
    End Property

    Private _CenterPoint As New Point
    ''' <summary>
    ''' A stored value of (0, 0) means the centre is worked out on every read; the result is not
    ''' stored, and assigning (0, 0) goes back to working it out. An empty PanelSize means the
    ''' current RenderSize. The circle is sized from half the height and moved away from the legend
    ''' side, but never past the middle. An 800 by 400 panel with a left legend gives x = 800 - 200
    ''' = 600, then 600 - 100 = 500, which is right of the middle at 400, so the centre is (500,
    ''' 200). A 400 by 400 panel stays at (200, 200).
    ''' </summary>
    Public Property CenterPoint(Optional ByVal PanelSize As Size = Nothing) As Point
        Get
            If _CenterPoint = New Point Then
                If PanelSize = Nothing Then
                    PanelSize = RenderSize
                End If
                Dim CircleRadius As Double = PanelSize.Height / 2
                Select Case LegendLocation
                    Case LegendLocation.TopLeft, LegendLocation.BottomLeft
                        Dim x As Double = PanelSize.Width - CircleRadius
                        If (x - (CircleRadius / 2)) < PanelSize.Width / 2 Then
                            x = PanelSize.Width / 2
                        Else
                            x = x - CircleRadius / 2
                        End If
                        Return New Point(x, PanelSize.Height / 2)
                    Case LegendLocation.TopRight, LegendLocation.BottomRight
                        Dim x As Double = CircleRadius
                        If (x + (CircleRadius / 2)) > PanelSize.Width / 2 Then
                            x = PanelSize.Width / 2
                        Else
                            x = x + CircleRadius / 2
                        End If
                        Return New Point(x, PanelSize.Height / 2)
                    Case Else
                        Return New Point(PanelSize.Width / 2, PanelSize.Height / 2)
                End Select
            Else
                Return _CenterPoint
            End If
        End Get
        Set(value As Point)
            _CenterPoint = value
        End Set
    End Property

    Private _ChartRect As New Rect
    ''' <summary>
    ''' A stored empty Rect means the rectangle is computed on every read. It keeps a 5 percent
    ''' margin on each side, widened to 20 percent on the legend's side: left legends take the extra
    ''' room on the left, right legends on the right. For a 1000 by 500 panel with the default
    ''' BottomRight legend, it runs from (50, 25) to (800, 475).
    ''' </summary>
    Public Property ChartRect(Optional ByVal PanelSize As Size = Nothing) As Rect
        Get
            If _ChartRect = New Rect Then
                If PanelSize = Nothing Then
                    PanelSize = RenderSize
                End If
                Dim ChartStartPoint As Point
                Dim ChartEndPoint As Point
                Dim ChartRectMarginX As Single = 0.05
                Dim ChartRectMarginY As Single = 0.2
                Select Case LegendLocation
                    Case LegendLocation.TopLeft, LegendLocation.BottomLeft
                        ChartStartPoint = New Point(PanelSize.Width * ChartRectMarginY, PanelSize.Height * ChartRectMarginX)
                        ChartEndPoint = New Point(PanelSize.Width * (1 - ChartRectMarginX), PanelSize.Height * (1 - ChartRectMarginX))
                    Case LegendLocation.TopRight, LegendLocation.BottomRight
                        ChartStartPoint = New Point(PanelSize.Width * ChartRectMarginX, PanelSize.Height * ChartRectMarginX)
                        ChartEndPoint = New Point(PanelSize.Width * (1 - ChartRectMarginY), PanelSize.Height * (1 - ChartRectMarginX))
                    Case Else
                        ChartStartPoint = New Point(PanelSize.Width * ChartRectMarginX, PanelSize.Height * ChartRectMarginX)
                        ChartEndPoint = New Point(PanelSize.Width * (1 - ChartRectMarginX), PanelSize.Height * (1 - ChartRectMarginX))
                End Select
                Return New Rect(ChartStartPoint, ChartEndPoint)
            Else
                Return _ChartRect
            End If
        End Get
        Set(value As Rect)
            _ChartRect = value
        End Set
    End Property

    Private _ChartGridRect As New Rect
    ''' <summary>
    ''' Plotting area for bars. It runs from the top-right corner of the label column to the
    ''' top-right corner of the value strip, that is from the right edge of the labels at the top of
    ''' ChartRect to ChartRect's right edge at 90 percent of its height. Its parts read ChartRect
    ''' without PanelSize, so they follow RenderSize.
    ''' </summary>
    Public Property ChartGridRect(Optional ByVal PanelSize As Size = Nothing) As Rect
        Get
            If _ChartGridRect = New Rect Then
                If PanelSize = Nothing Then
                    PanelSize = RenderSize
                End If
                Dim ChartGridStartPoint As Point = ChartVerticalAxisRect.TopRight
                Dim ChartGridEndPoint As Point = ChartHorizontalAxisRect.TopRight
                Return New Rect(ChartGridStartPoint, ChartGridEndPoint)
            Else
                Return _ChartGridRect
            End If
        End Get
        Set(value As Rect)
            _ChartGridRect = value
        End Set
    End Property

    Private _ChartVerticalAxisRect As New Rect
    ''' <summary>
    ''' Left column that holds the axis labels. It starts at ChartRect's top-left, is as wide as
    ''' GetChartVerticalAxisRectWidth reports and covers the upper 90 percent of ChartRect, leaving
    ''' the bottom tenth to the value strip.
    ''' </summary>
    Public Property ChartVerticalAxisRect(Optional ByVal PanelSize As Size = Nothing) As Rect
        Get
            If _ChartVerticalAxisRect = New Rect Then
                If PanelSize = Nothing Then
                    PanelSize = RenderSize
                End If
                Dim VerticalAxisStartPoint As Point = ChartRect.TopLeft
                Dim VerticalAxisEndPoint As New Point(ChartRect.Left + GetChartVerticalAxisRectWidth(PanelSize), ChartRect.Top + ChartRect.Height * 0.9)
                Return New Rect(VerticalAxisStartPoint, VerticalAxisEndPoint)
            Else
                Return _ChartVerticalAxisRect
            End If
        End Get
        Set(value As Rect)
            _ChartVerticalAxisRect = value
        End Set
    End Property

    ''' <summary>
    ''' Starts from 10 percent of ChartRect's width, grows to the widest Axis name measured with
    ''' AxisFont and AxisFontSize, adds two circle diameters when the first axis is visible, and is
    ''' capped at half of ChartRect's width. For an 800 wide rect, a widest name of 120 and a circle
    ''' radius of 6.4, this gives 120 + 25.6 = 145.6. It returns 0 once a ChartVerticalAxisRect has
    ''' been assigned.
    ''' </summary>
    Private Function GetChartVerticalAxisRectWidth(Optional ByVal PanelSize As Size = Nothing) As Double
        If _ChartVerticalAxisRect = New Rect Then
            If PanelSize = Nothing Then
                PanelSize = RenderSize
            End If
            Dim VerticalAxisStartPoint = ChartRect.TopLeft

            Dim AxisIndex As Integer = -1
            Dim rvWidth As Double = ChartRect.Width * 0.1

            Dim UseVisualChild As Boolean = True
            If UseVisualChild Then
                ' A zero font size skips measuring and leaves the 10 percent start width.
                If Not AxisFontSize = 0 Then
                    For Each CurrentElement As UIElement In Me.Children
                        AxisIndex += 1
                        ' Axis is read by the child's position, so Axis needs at least as many
                        ' entries as there are children. The brush passed to FormattedText plays
                        ' no part in the measurement.
                        Dim tb = Axis(AxisIndex).Name
                        Dim ft As New FormattedText(tb, Globalization.CultureInfo.GetCultureInfo("en-us"), FlowDirection.LeftToRight, AxisFont, AxisFontSize, Brushes.White)
                        If ft.Width > rvWidth Then
                            rvWidth = ft.Width
                        End If
                    Next
                End If
            Else
                For Each CurrentElement As UIElement In Me.Children
                    Dim PartTextBlock As TextBlock
                    PartTextBlock = UIHelper.FindVisualChild(Of TextBlock)(CurrentElement)
                    If PartTextBlock.ActualWidth > rvWidth Then
                        rvWidth = PartTextBlock.ActualWidth
                    End If
                    PartTextBlock = Nothing
                Next
            End If

            ' Axis(0).Visible acts as the switch for all axis circles, here as in OnRender and
            ' ArrangeOverride.
            If Axis(0).Visible Then
                rvWidth = rvWidth + (AxisValueRadius * 4)
            End If

            ' The cap keeps at least half of the chart width for the bars, even with very long
            ' names.
            If rvWidth > ChartRect.Width * 0.5 Then
                rvWidth = ChartRect.Width * 0.5
            End If

            Return rvWidth
        Else
            Return 0
        End If
    End Function

    Private _ChartHorizontalAxisRect As New Rect
    Public Property ChartHorizontalAxisRect(Optional ByVal PanelSize As Size = Nothing) As Rect
        Get
            If _ChartHorizontalAxisRect = New Rect Then
                If PanelSize = Nothing Then
                    PanelSize = RenderSize
                End If
                ' Strip for the numeric value labels under the bars: the bottom tenth of
                ' ChartRect, starting 20 percent in from its left edge. OnRender_IntervalSteps
                ' centres the labels vertically within its height.
                Dim HorizontalAxisStartPoint As New Point(ChartRect.Left + ChartRect.Width * 0.2, ChartRect.Top + ChartRect.Height * 0.9)
                Dim HorizontalAxisEndPoint As Point = ChartRect.BottomRight
                Return New Rect(HorizontalAxisStartPoint, HorizontalAxisEndPoint)
            Else
                Return _ChartHorizontalAxisRect
            End If
        End Get
        Set(value As Rect)
            _ChartHorizontalAxisRect = value
        End Set
    End Property

    ''' <summary>
    ''' Selects the drawing branch in OnRender, OnRender_IntervalSteps and ArrangeOverride, and also
    ''' changes the automatic font sizes. As with the other properties below, its shared change
    ''' callback casts the panel and passes the old and new values to an overridable instance method
    ''' that subclasses can fill in.
    ''' </summary>
    Public Property ChartType As ChartTypeConstants
        Get
            Return GetValue(ChartTypeProperty)
        End Get
        Set(ByVal value As ChartTypeConstants)
            SetValue(ChartTypeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Registered with no render or arrange options, so changing the type does not by itself
    ''' invalidate the panel. The default type is SpiderChart.
    ''' </summary>
    Public Shared ReadOnly ChartTypeProperty As DependencyProperty = _
                           DependencyProperty.Register("ChartType", _
                           GetType(ChartTypeConstants), GetType(SpiderChartPanel), _
                           New FrameworkPropertyMetadata(ChartTypeConstants.SpiderChart, _
                           New PropertyChangedCallback(AddressOf OnChartTypeChanged)))

    Private Shared Sub OnChartTypeChanged(ByVal d As DependencyObject, _
                                      ByVal e As DependencyPropertyChangedEventArgs)
        Dim ch As SpiderChartPanel = CType(d, SpiderChartPanel)
        ch.OnChartTypeChanged(CType(e.OldValue, ChartTypeConstants), ch.ChartType)
    End Sub
    Protected Overridable Sub OnChartTypeChanged(ByVal oldChartType As ChartTypeConstants, _
                                             ByVal newChartType As ChartTypeConstants)
    End Sub

    ''' <summary>
    ''' Turns on the dots at data points in radial charts; spot hit areas are added to DrawItems
    ''' only while it is on.
    ''' </summary>
    Public Property ShowSpots As Boolean
        Get
            Return CBool(GetValue(ShowSpotsProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowSpotsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowSpotsProperty As DependencyProperty = _
                           DependencyProperty.Register("ShowSpots", _
                           GetType(Boolean), GetType(SpiderChartPanel), _
                           New FrameworkPropertyMetadata(False, _
                           New PropertyChangedCallback(AddressOf OnShowSpotsChanged)))

    Private Shared Sub OnShowSpotsChanged(ByVal d As DependencyObject, _
                                      ByVal e As DependencyPropertyChangedEventArgs)
        Dim ch As SpiderChartPanel = CType(d, SpiderChartPanel)
        ch.OnShowSpotsChanged(CBool(e.OldValue), ch.ShowSpots)
    End Sub
    Protected Overridable Sub OnShowSpotsChanged(ByVal oldShowSpots As Boolean, _
                                             ByVal newShowSpots As Boolean)
    End Sub

    ''' <summary>
    ''' In radial charts, replaces each point's value with the mean of its line. Pie-style types
    ''' then draw one wedge per line, and spider charts draw a regular polygon at the mean radius.
    ''' </summary>
    Public Property ShowAverage As Boolean
        Get
            Return CBool(GetValue(ShowAverageProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowAverageProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowAverageProperty As DependencyProperty = _
                           DependencyProperty.Register("ShowAverage", _
                           GetType(Boolean), GetType(SpiderChartPanel), _
                           New FrameworkPropertyMetadata(False, _
                           New PropertyChangedCallback(AddressOf OnShowAverageChanged)))

    Private Shared Sub OnShowAverageChanged(ByVal d As DependencyObject,
                                     ByVal e As DependencyPropertyChangedEventArgs)
        Dim ch As SpiderChartPanel = CType(d, SpiderChartPanel)
        ch.OnShowAverageChanged(CBool(e.OldValue), ch.ShowAverage)
    End Sub
    Protected Overridable Sub OnShowAverageChanged(oldShowAverage As Boolean,
                                            newShowAverage As Boolean)
    End Sub

    Public Property ValueAreasUnderGrid As Boolean
        Get
            ' A stored False compares equal to Nothing, so whenever the value is False the getter
            ' works it out again and writes it back. It becomes True for Seltavel and
            ' StrategyHouse charts with ShowAverage on, and False otherwise. An explicit True is
            ' kept; an explicit False gives way to this rule.
            If Me.GetValue(ValueAreasUnderGridProperty) = Nothing Then
                Select Case ChartType
                    Case ChartTypeConstants.SeltavelChart, ChartTypeConstants.StrategyHouseChart
                        If ShowAverage Then
                            SetValue(ValueAreasUnderGridProperty, True)
                        Else
                            SetValue(ValueAreasUnderGridProperty, False)
                        End If
                    Case Else
                        SetValue(ValueAreasUnderGridProperty, False)
                End Select
            End If
            Return CBool(GetValue(ValueAreasUnderGridProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(ValueAreasUnderGridProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default is False, which the getter treats as unset, so the getter's rule applies until
    ''' True is stored. The callback reads the value back through the getter, which writes again
    ''' only when the stored value is False.
    ''' </summary>
    Public Shared ReadOnly ValueAreasUnderGridProperty As DependencyProperty = _
                           DependencyProperty.Register("ValueAreasUnderGrid", _
                           GetType(Boolean), GetType(SpiderChartPanel), _
                           New FrameworkPropertyMetadata(False, _
                           New PropertyChangedCallback(AddressOf OnValueAreasUnderGridChanged)))

    Private Shared Sub OnValueAreasUnderGridChanged(ByVal d As DependencyObject,
                                     ByVal e As DependencyPropertyChangedEventArgs)
        Dim ch As SpiderChartPanel = CType(d, SpiderChartPanel)
        ch.OnValueAreasUnderGridChanged(CBool(e.OldValue), ch.ValueAreasUnderGrid)
    End Sub
    Protected Overridable Sub OnValueAreasUnderGridChanged(oldValueAreasUnderGrid As Boolean,
                                            newValueAreasUnderGrid As Boolean)
    End Sub

    ''' <summary>
    ''' Value mapped to the centre. Radii and bar widths are (value - Minimum) scaled by the range
    ''' Maximum - Minimum. Values are not clamped, so a value above Maximum reaches past the outer
    ''' ring or the grid edge.
    ''' </summary>
    Public Property Minimum As Double
        Get
            Return GetValue(MinimumProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(MinimumProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Default 0. With the default Maximum of 1, a value of 0.5 lands halfway to the outer ring.
    ''' </summary>
    Public Shared ReadOnly MinimumProperty As DependencyProperty = _
                           DependencyProperty.Register("Minimum", _
                           GetType(Double), GetType(SpiderChartPanel), _
                           New FrameworkPropertyMetadata(0.0, _
                           New PropertyChangedCallback(AddressOf OnMinimumChanged)))

    Private Shared Sub OnMinimumChanged(ByVal d As DependencyObject, _
                                      ByVal e As DependencyPropertyChangedEventArgs)
        Dim ch As SpiderChartPanel = CType(d, SpiderChartPanel)
        ch.OnMinimumChanged(CType(e.OldValue, Double), ch.Minimum)
    End Sub
    Protected Overridable Sub OnMinimumChanged(ByVal oldMinimum As Double, _
                                             ByVal newMinimum As Double)
    End Sub

    ''' <summary>
    ''' Value mapped to MaxRadius for radial charts and to the grid's right edge for bars. When it
    ''' is not above Minimum, OnRender draws the grid and stops before touching DrawItems.
    ''' </summary>
    Public Property Maximum As Double
        Get
            Return GetValue(MaximumProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(MaximumProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MaximumProperty As DependencyProperty = _
                           DependencyProperty.Register("Maximum", _
                           GetType(Double), GetType(SpiderChartPanel), _
                           New FrameworkPropertyMetadata(1.0, _
                           New PropertyChangedCallback(AddressOf OnMaximumChanged)))

    Private Shared Sub OnMaximumChanged(ByVal d As DependencyObject, _
                                      ByVal e As DependencyPropertyChangedEventArgs)
        Dim ch As SpiderChartPanel = CType(d, SpiderChartPanel)
        ch.OnMaximumChanged(CType(e.OldValue, Double), ch.Maximum)
    End Sub
    Protected Overridable Sub OnMaximumChanged(ByVal oldMaximum As Double, _
                                             ByVal newMaximum As Double)
    End Sub

    ''' <summary>
    ''' Number of grid rings or value steps; OnRender draws nothing when it is negative. Tick labels
    ''' read Minimum plus i / Ticks of the range.
    ''' </summary>
    Public Property Ticks As Integer
        Get
            Return GetValue(TicksProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(TicksProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TicksProperty As DependencyProperty = _
                           DependencyProperty.Register("Ticks", _
                           GetType(Integer), GetType(SpiderChartPanel), _
                           New FrameworkPropertyMetadata(10, _
                           New PropertyChangedCallback(AddressOf OnTicksChanged)))

    Private Shared Sub OnTicksChanged(ByVal d As DependencyObject, _
                                      ByVal e As DependencyPropertyChangedEventArgs)
        Dim ch As SpiderChartPanel = CType(d, SpiderChartPanel)
        ch.OnTicksChanged(CType(e.OldValue, Integer), ch.Ticks)
    End Sub
    Protected Overridable Sub OnTicksChanged(ByVal oldTicks As Double, _
                                             ByVal newTicks As Double)
    End Sub

    ''' <summary>
    ''' Metadata for each axis. Its Name sizes the bar label column, and Value is printed in the
    ''' numbered circle. Title and Description feed the tooltips. Visible on the first entry
    ''' switches all the circles, and FillColor on the first entry enables per-axis bar colours.
    ''' Entries are matched to children by position.
    ''' </summary>
    Public Property Axis As ObservableCollection(Of AxisGraph)
        Get
            Return GetValue(AxisProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of AxisGraph))
            SetValue(AxisProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' AffectsRender makes replacing the collection redraw the panel; no handler watches items
    ''' added to or removed from it.
    ''' </summary>
    Public Shared ReadOnly AxisProperty As DependencyProperty = _
                           DependencyProperty.Register("Axis", _
                           GetType(ObservableCollection(Of AxisGraph)), GetType(SpiderChartPanel), _
                           New FrameworkPropertyMetadata(Nothing, _
                           FrameworkPropertyMetadataOptions.AffectsRender, _
                           New PropertyChangedCallback(AddressOf OnAxisChanged)))

    Private Shared Sub OnAxisChanged(ByVal d As DependencyObject, _
                                      ByVal e As DependencyPropertyChangedEventArgs)
        Dim ch As SpiderChartPanel = CType(d, SpiderChartPanel)
        ch.OnAxisChanged(CType(e.OldValue, ObservableCollection(Of AxisGraph)), ch.Axis)
    End Sub
    Protected Overridable Sub OnAxisChanged(ByVal oldAxis As ObservableCollection(Of AxisGraph), _
                                             ByVal newAxis As ObservableCollection(Of AxisGraph))
    End Sub

    ''' <summary>
    ''' The data series. Each ChartLine supplies PointDataSource values plus LineColor,
    ''' LineThickness and FillColor. Replacing the collection triggers both render and arrange.
    ''' </summary>
    Public Property Lines As IEnumerable(Of ChartLine)
        Get
            Return GetValue(LinesProperty)
        End Get
        Set(ByVal value As IEnumerable(Of ChartLine))
            SetValue(LinesProperty, value)
        End Set
    End Property

    Public Shared ReadOnly LinesProperty As DependencyProperty = _
                           DependencyProperty.Register("Lines", _
                           GetType(IEnumerable(Of ChartLine)), GetType(SpiderChartPanel), _
                           New FrameworkPropertyMetadata(Nothing, _
                           FrameworkPropertyMetadataOptions.AffectsRender Or FrameworkPropertyMetadataOptions.AffectsArrange, _
                           New PropertyChangedCallback(AddressOf OnLinesChanged)))

    Private Shared Sub OnLinesChanged(ByVal d As DependencyObject, _
                                      ByVal e As DependencyPropertyChangedEventArgs)
        Dim ch As SpiderChartPanel = CType(d, SpiderChartPanel)

        ' The double TryCast yields Nothing for any value that does not raise CollectionChanged,
        ' so plain arrays and lists get no handler. The handler is removed from the old collection
        ' before it is added to the new one, so a replaced collection no longer reaches this
        ' panel.
        Dim OldLines = TryCast(TryCast(e.OldValue, System.Collections.IEnumerable), INotifyCollectionChanged)
        If Not OldLines Is Nothing Then
            RemoveHandler OldLines.CollectionChanged, AddressOf ch.LinesCollectionChanged
        End If

        Dim NewLines = TryCast(TryCast(e.NewValue, System.Collections.IEnumerable), INotifyCollectionChanged)
        If Not NewLines Is Nothing Then
            AddHandler NewLines.CollectionChanged, AddressOf ch.LinesCollectionChanged
        End If

        ch.OnLinesChanged(CType(e.OldValue, IEnumerable(Of ChartLine)), ch.Lines)
    End Sub

    ''' <summary>
    ''' Target of the CollectionChanged subscription managed in OnLinesChanged.
    ''' </summary>
    Private Sub LinesCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
    End Sub

    Protected Overridable Sub OnLinesChanged(ByVal oldLines As IEnumerable(Of ChartLine), _
                                             ByVal newLines As IEnumerable(Of ChartLine))
    End Sub

    ''' <summary>
    ''' Default True. Every angle is negated, and because GetPoint measures angles clockwise from
    ''' twelve o'clock, negative angles lay the slices, axes and labels out counterclockwise.
    ''' </summary>
    Public Property Counterclockwise As Boolean
        Get
            Return GetValue(CounterclockwiseProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(CounterclockwiseProperty, value)
        End Set
    End Property

    Public Shared ReadOnly CounterclockwiseProperty As DependencyProperty = _
                           DependencyProperty.Register("Counterclockwise", _
                           GetType(Boolean), GetType(SpiderChartPanel), _
                           New FrameworkPropertyMetadata(True, _
                           New PropertyChangedCallback(AddressOf OnCounterclockwiseChanged)))

    Private Shared Sub OnCounterclockwiseChanged(ByVal d As DependencyObject, _
                                      ByVal e As DependencyPropertyChangedEventArgs)
        Dim ch As SpiderChartPanel = CType(d, SpiderChartPanel)
        ch.OnCounterclockwiseChanged(CType(e.OldValue, Boolean), ch.Counterclockwise)
    End Sub
    Protected Overridable Sub OnCounterclockwiseChanged(ByVal oldCounterclockwise As Boolean, _
                                             ByVal newCounterclockwise As Boolean)
    End Sub

    ''' <summary>
    ''' The setter clears the stored centre so that CenterPoint recomputes for the new legend side.
    ''' Assignments that go through SetValue directly, as bindings and styles do, skip that reset.
    ''' </summary>
    Public Property LegendLocation As LegendLocation
        Get
            Return DirectCast(GetValue(LegendLocationProperty), LegendLocation)
        End Get
        Set(ByVal value As LegendLocation)
            SetValue(LegendLocationProperty, value)
            _CenterPoint = New Point
        End Set
    End Property

    Public Shared ReadOnly LegendLocationProperty As DependencyProperty = _
                           DependencyProperty.Register("LegendLocation", _
                           GetType(LegendLocation), GetType(SpiderChartPanel), _
                           New FrameworkPropertyMetadata(LegendLocation.BottomRight, _
                           New PropertyChangedCallback(AddressOf OnLegendLocationChanged)))

    Private Shared Sub OnLegendLocationChanged(ByVal d As DependencyObject, _
                                      ByVal e As DependencyPropertyChangedEventArgs)
        Dim ch As SpiderChartPanel = CType(d, SpiderChartPanel)
        ch.OnLegendLocationChanged(DirectCast(e.OldValue, LegendLocation), ch.LegendLocation)
    End Sub
    Protected Overridable Sub OnLegendLocationChanged(ByVal oldLegendLocation As LegendLocation, _
                                             ByVal newLegendLocation As LegendLocation)
    End Sub

    ''' <summary>
    ''' Shrinks MaxRadius to 80 percent and lets ArrangeOverride place the children; when False,
    ''' they are not arranged here. The setter clears the stored centre, as LegendLocation's does.
    ''' </summary>
    Public Property ShowAxis As Boolean
        Get
            Return DirectCast(GetValue(ShowAxisProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowAxisProperty, value)
            _CenterPoint = New Point
        End Set
    End Property

    Public Shared ReadOnly ShowAxisProperty As DependencyProperty = _
                           DependencyProperty.Register("ShowAxis", _
                           GetType(Boolean), GetType(SpiderChartPanel), _
                           New FrameworkPropertyMetadata(False, _
                           FrameworkPropertyMetadataOptions.AffectsRender Or FrameworkPropertyMetadataOptions.AffectsArrange, _
                           New PropertyChangedCallback(AddressOf OnShowAxisChanged)))

    Private Shared Sub OnShowAxisChanged(ByVal d As DependencyObject, _
                                      ByVal e As DependencyPropertyChangedEventArgs)
        Dim ch As SpiderChartPanel = CType(d, SpiderChartPanel)
        ch.OnShowAxisChanged(DirectCast(e.OldValue, Boolean), ch.ShowAxis)
    End Sub
    Protected Overridable Sub OnShowAxisChanged(ByVal oldShowAxis As Boolean, _
                                             ByVal newShowAxis As Boolean)
    End Sub

#End Region

    ''' <summary>
    ''' Draws one frame. It stops when there are no children, when Ticks is negative, or before
    ''' layout has given the panel a size. The slice angle is 360 over the child count for spider
    ''' and bar charts, and 360 over the line count for the other radial types. The grid comes first
    ''' unless ValueAreasUnderGrid asks for it on top of the data. The chosen type then draws its
    ''' data and records hit areas in DrawItems, and finally numbered circles mark each axis.
    ''' </summary>
    Protected Overrides Sub OnRender(ByVal dc As DrawingContext)
        If Children.Count < 1 OrElse Ticks < 0 Then Exit Sub
        If MaxSize = Nothing Then Exit Sub

        Dim LineCount As Integer = 0
        If Not Lines Is Nothing Then
            For Each line In Lines
                LineCount += 1
            Next
        End If

        Dim AxisCount = Children.Count
        ' Six children give 60 degrees per axis. The pie-style types replace this with 360 / line
        ' count, so four lines give 90, and Counterclockwise flips the sign.
        Dim primaryAxisAngleInDegrees = 360 / AxisCount
        Select Case ChartType
            Case ChartTypeConstants.SeltavelChart, ChartTypeConstants.StrategyHouseChart, ChartTypeConstants.PieChart
                ' An Integer in an If is true for any nonzero value, so this reads as "there is at
                ' least one line".
                If LineCount Then
                    primaryAxisAngleInDegrees = 360 / LineCount
                End If
            Case ChartTypeConstants.SpiderChart
                ' primaryAxisAngleInDegrees
            Case ChartTypeConstants.BarChart
                ' primaryAxisAngleInDegrees
        End Select
        If Counterclockwise Then primaryAxisAngleInDegrees = -primaryAxisAngleInDegrees

        Dim CircleCenter As Point = CenterPoint
        Dim ChartMaxRadius = MaxRadius

        Dim TickRadiusDistance As Double = ChartMaxRadius / Ticks ' Radius between center and first tick

        Dim TickRadiusStart = ChartMaxRadius - TickRadiusDistance
        Dim TickRadiusInterval = TickRadiusStart / (Ticks - 1) ' Distance between ticks back to center

        Dim TickRadiusLastDistance As Double = ChartMaxRadius

        ' Draw as SpiderLine
        If Not ValueAreasUnderGrid Then
            ' Drawn first so that the data areas paint over the rings and spokes.
            OnRender_IntervalSteps(dc)
        End If

        Select Case Me.ChartType
            Case ChartTypeConstants.BarChart
                ' Left and bottom edges of the bar grid, drawn whatever ValueAreasUnderGrid says.
                dc.DrawLine(Pen, ChartGridRect.TopLeft, ChartGridRect.BottomLeft)
                dc.DrawLine(Pen, ChartGridRect.BottomLeft, ChartGridRect.BottomRight)
        End Select

        Dim range As Double = Maximum - Minimum
        ' Leaving here skips DrawItems.Clear, so hit areas from the last complete render stay
        ' active.
        If range <= 0 Then Exit Sub

        ' Rebuilt on every render so that the hit areas match the current layout and data.
        DrawItems.Clear()

        Select Case Me.ChartType
            Case ChartTypeConstants.SeltavelChart, ChartTypeConstants.PieChart, ChartTypeConstants.StrategyHouseChart
                If LineCount Then
                    Dim j As Integer = 0
                    For Each line In Lines
                        Dim PathAngleOfCurrentItem As Double = 360 / line.PointDataSource.Count / LineCount
                        Dim CurrentAxisAngledegrees = j * primaryAxisAngleInDegrees
                        Dim AxisValueForCurrentItem As Double = 0

                        ' Mean of the line's values, which stays 0 for an empty source: values 4,
                        ' 6 and 8 give 6.
                        If line.PointDataSource.Count Then
                            For index As Integer = 0 To (line.PointDataSource.Count - 1)
                                AxisValueForCurrentItem += line.PointDataSource(index).Value
                            Next
                            AxisValueForCurrentItem = AxisValueForCurrentItem / line.PointDataSource.Count
                        End If

                        ' With Minimum 0, Maximum 10 and MaxRadius 150, a mean of 6 maps to a
                        ' radius of 90.
                        Dim axisRadiusForCurrentItem = ((AxisValueForCurrentItem - Minimum) * ChartMaxRadius) / range
                        Dim LineDesign = New Pen(New SolidColorBrush(line.LineColor), line.LineThickness)
                        ' A transparent fill means no brush, so only the outline is drawn.
                        Dim FillDesign = If(line.FillColor = Colors.Transparent, Nothing, New SolidColorBrush(line.FillColor))
                        Dim PointOnLineForCurrentItem As Point = GetPoint(CircleCenter, axisRadiusForCurrentItem, CurrentAxisAngledegrees)
                        If ShowAverage Then
                            ' With averages on, each line gets one wedge covering its whole slice
                            ' at the mean radius. GetArcGeometry orders the two angles itself, so
                            ' negative counterclockwise slices still draw.
                            Dim pg = GetArcGeometry(CircleCenter, axisRadiusForCurrentItem, CurrentAxisAngledegrees, CurrentAxisAngledegrees + primaryAxisAngleInDegrees, SweepDirection.Clockwise, 0, line.LineThickness)
                            dc.DrawGeometry(FillDesign, LineDesign, pg)
                        Else
                            ' Otherwise the slice is split evenly among the points: a 90 degree
                            ' slice with three points gives 30 degree wedges. Points of zero or
                            ' less get no wedge, but the angle still advances, so every other
                            ' point keeps its place.
                            Dim PathAngleOfEachPointDataOfLine = primaryAxisAngleInDegrees / line.PointDataSource.Count
                            For k = 0 To line.PointDataSource.Count - 1
                                If line.PointDataSource(k).Value > 0 Then
                                    axisRadiusForCurrentItem = (CDbl((line.PointDataSource(k).Value) - Minimum) * ChartMaxRadius) / range
                                    Dim pg = GetArcGeometry(CircleCenter, axisRadiusForCurrentItem, CurrentAxisAngledegrees, CurrentAxisAngledegrees + PathAngleOfEachPointDataOfLine, SweepDirection.Clockwise, 0, line.LineThickness)
                                    dc.DrawGeometry(FillDesign, LineDesign, pg)

                                    Dim p = line.PointDataSource(k)
                                    If Not String.IsNullOrEmpty(p.Description) Then
                                        ' Geometry items store the wedge's bounding rectangle, so
                                        ' the hit area is the box around the wedge. The header
                                        ' shows the title and the value divided by 10, so a value
                                        ' of 45 reads 4.5, and the description becomes the body
                                        ' text. Points without a description are not hit-tested.
                                        DrawItems.Add(New DrawItem(pg, p.Description, String.Format("{0}: {1}", p.Title, p.Value / 10), DrawType:="PieChart"))
                                    End If
                                    p = Nothing
                                End If
                                CurrentAxisAngledegrees += PathAngleOfEachPointDataOfLine
                            Next
                        End If
                        j += 1
                    Next
                End If

                ' Drawn after the data so that the rings and spokes stay visible on top of the
                ' wedges.
                If Me.ValueAreasUnderGrid Then
                    OnRender_IntervalSteps(dc)
                End If

                If LineCount Then
                    If Me.ShowSpots Then
                        Dim SpotRadius = Me.SpotValueRadius
                        Dim j As Integer = 0
                        For Each line In Lines
                            ' Each point's angular step, 360 / point count / line count, equals
                            ' the wedge width above: four lines of three points give 30 degrees,
                            ' negated when counterclockwise.
                            Dim PathAngleOfCurrentItem As Double = 360 / line.PointDataSource.Count / LineCount
                            If Counterclockwise Then PathAngleOfCurrentItem = -PathAngleOfCurrentItem
                            Dim CurrentAxisAngledegrees = j * primaryAxisAngleInDegrees

                            Dim AxisValueForCurrentItem As Double = 0
                            If line.PointDataSource.Count Then
                                For index As Integer = 0 To (line.PointDataSource.Count - 1)
                                    AxisValueForCurrentItem += line.PointDataSource(index).Value
                                Next
                                AxisValueForCurrentItem = AxisValueForCurrentItem / line.PointDataSource.Count
                            End If
                            Dim axisRadiusForCurrentItem = ((AxisValueForCurrentItem - Minimum) * ChartMaxRadius) / range

                            Dim FillColor = line.FillColor
                            Dim lineBrush As Brush = New SolidColorBrush(line.FillColor)
                            Dim fillBrush As Brush = If(line.FillColor = Colors.Transparent, Nothing, New SolidColorBrush(FillColor))
                            ' An opaque fill colour switches the dot's outline to ForeColor; other
                            ' fills are outlined in the fill colour itself.
                            If line.FillColor.A = 255 Then
                                FillColor.A = 128
                                lineBrush = ForeColor
                            End If
                            Dim LineDesign As Pen = New Pen(lineBrush, line.LineThickness)

                            Dim PointOnLineForCurrentItem As Point = GetPoint(CircleCenter, axisRadiusForCurrentItem, CurrentAxisAngledegrees)

                            Dim lastPoint As Point
                            Dim newPoints As Int32 = 0
                            For k = 0 To line.PointDataSource.Count - 1
                                ' Counts the positive values, which are the only ones that get a
                                ' dot.
                                If line.PointDataSource(k).Value > 0 Then
                                    newPoints += 1
                                End If
                            Next
                            CurrentAxisAngledegrees = j * primaryAxisAngleInDegrees

                            Dim pathGeometry As PathGeometry
                            Dim pathFigure As New PathFigure()
                            Dim newPointCollection As New PointCollection(newPoints)
                            pathFigure.StartPoint = PointOnLineForCurrentItem
                            pathFigure.Segments = New PathSegmentCollection()
                            For k = 0 To line.PointDataSource.Count - 1
                                If line.PointDataSource(k).Value > 0 Then
                                    ' The start of the line's slice, plus k steps, plus half a
                                    ' step puts the dot in the middle of point k's wedge, at the
                                    ' same radius. A slice start of 90, a step of 30 and k = 1
                                    ' give 135 degrees.
                                    Dim TemporaryAxisAngleInDegrees = CurrentAxisAngledegrees + (k * PathAngleOfCurrentItem)
                                    TemporaryAxisAngleInDegrees += PathAngleOfCurrentItem / 2

                                    axisRadiusForCurrentItem = ((CDbl((line.PointDataSource(k).Value) - Minimum)) * ChartMaxRadius) / range
                                    lastPoint = GetPoint(CircleCenter, axisRadiusForCurrentItem, TemporaryAxisAngleInDegrees)

                                    Dim lineSegment As New LineSegment()
                                    lineSegment.Point = lastPoint

                                    pathFigure.Segments.Add(lineSegment)
                                    newPointCollection.Add(lastPoint)

                                    Dim p = line.PointDataSource(k)
                                    If Not String.IsNullOrEmpty(p.Description) Then
                                        ' The hit area is the square around the dot.
                                        Dim bounds As Rect = GetRectOfCircle(lastPoint, SpotRadius)
                                        DrawItems.Add(New DrawItem(bounds, p.Description, String.Format("{0}: {1}", p.Title, p.Value / 10), DrawType:="ShowSpots"))
                                    End If
                                    p = Nothing
                                End If
                            Next
                            Dim closingLineSegment As New LineSegment() ' Close line
                            closingLineSegment.Point = PointOnLineForCurrentItem
                            pathFigure.Segments.Add(closingLineSegment)

                            pathGeometry = New PathGeometry()
                            pathGeometry.Figures = New PathFigureCollection() From {pathFigure}

                            ' Only the collected positive points get dots; each uses the line's
                            ' fill brush and the pen chosen above.
                            For Each point In newPointCollection
                                dc.DrawEllipse(fillBrush, LineDesign, point, SpotRadius, SpotRadius)
                            Next

                            j += 1
                        Next
                    End If
                End If
            ' Spider charts draw each line as one closed polygon, with point k lying on axis k.
            Case ChartTypeConstants.SpiderChart
                If LineCount Then
                    For Each line In Lines
                        Dim PointCount = line.PointDataSource.Count

                        Dim AxisValueForCurrentItem As Double = 0
                        If line.PointDataSource.Count Then
                            For index As Integer = 0 To (line.PointDataSource.Count - 1)
                                AxisValueForCurrentItem += line.PointDataSource(index).Value
                            Next
                            AxisValueForCurrentItem = AxisValueForCurrentItem / line.PointDataSource.Count
                        End If

                        ' Angle 0 is twelve o'clock, so the first axis always points straight up.
                        Dim CurrentAxisAngleInDegrees As Double = 0
                        Dim axisRadiusForCurrentItem As Double
                        If ShowAverage Then
                            axisRadiusForCurrentItem = ((AxisValueForCurrentItem - Minimum) * ChartMaxRadius) / range
                        Else
                            axisRadiusForCurrentItem = ((CDbl((line.PointDataSource(0).Value) - Minimum) * ChartMaxRadius) / range)
                        End If

                        Dim PointOnLineForCurrentItem As Point = GetPoint(CircleCenter, axisRadiusForCurrentItem, CurrentAxisAngleInDegrees)

                        Dim lastPoint As Point
                        Dim newPointCollection As New PointCollection(PointCount)
                        Dim averagePointCollection As New PointCollection(PointCount)
                        Dim pathFigure As New PathFigure()
                        pathFigure.StartPoint = PointOnLineForCurrentItem
                        pathFigure.Segments = New PathSegmentCollection()
                        For k = 0 To line.PointDataSource.Count - 1
                            ' Five children give steps of 72 degrees; a line with more points than
                            ' children wraps back past the first axis.
                            Dim TemporaryAxisAngleInDegrees = CurrentAxisAngleInDegrees + (k * primaryAxisAngleInDegrees)

                            ' Both the real point and the point at the mean radius are computed
                            ' for every axis. ShowAverage picks which one the polygon follows, so
                            ' averaging yields a regular polygon.
                            axisRadiusForCurrentItem = ((CDbl((line.PointDataSource(k).Value) - Minimum)) * ChartMaxRadius) / range
                            lastPoint = GetPoint(CircleCenter, axisRadiusForCurrentItem, TemporaryAxisAngleInDegrees)

                            axisRadiusForCurrentItem = ((AxisValueForCurrentItem - Minimum) * ChartMaxRadius) / range
                            Dim averagePoint As Point = GetPoint(CircleCenter, axisRadiusForCurrentItem, TemporaryAxisAngleInDegrees)

                            If ShowAverage Then
                                Dim lineSegment As New LineSegment()
                                lineSegment.Point = averagePoint
                                pathFigure.Segments.Add(lineSegment)
                            Else
                                Dim lineSegment As New LineSegment()
                                lineSegment.Point = lastPoint
                                pathFigure.Segments.Add(lineSegment)
                            End If

                            newPointCollection.Add(lastPoint)
                            averagePointCollection.Add(averagePoint)

                            ' Spot hit areas are registered only when spots are shown, and always
                            ' at the real value, even when the polygon follows the mean.
                            If Me.ShowSpots Then
                                Dim p = line.PointDataSource(k)
                                If Not String.IsNullOrEmpty(p.Description) Then
                                    Dim bounds As Rect = GetRectOfCircle(lastPoint, SpotValueRadius)
                                    DrawItems.Add(New DrawItem(bounds, p.Description, String.Format("{0}: {1}", p.Title, p.Value / 10), DrawType:="ShowSpots"))
                                End If
                                p = Nothing
                            End If
                        Next
                        ' Returning to the start point closes the polygon so that the fill covers
                        ' it.
                        Dim closingLineSegment As New LineSegment() ' Close line
                        closingLineSegment.Point = PointOnLineForCurrentItem
                        pathFigure.Segments.Add(closingLineSegment)

                        Dim pathGeometry As New PathGeometry()
                        pathGeometry.Figures = New PathFigureCollection() From {pathFigure}
                        Dim LineDesign = New Pen(New SolidColorBrush(line.LineColor), line.LineThickness)

                        ' The fill and the outline come from the line's FillColor and LineColor,
                        ' again with no brush for a transparent fill.
                        dc.DrawGeometry(If(line.FillColor = Colors.Transparent, Nothing, New SolidColorBrush(line.FillColor)), LineDesign, pathGeometry)

                        ' Dots mark the real values, filled with the line's FillColor and outlined
                        ' with the line pen.
                        If Me.ShowSpots Then
                            Dim spotBrush = New SolidColorBrush(line.FillColor)
                            Dim spotRadius = Me.SpotValueRadius
                            For Each point In newPointCollection
                                dc.DrawEllipse(spotBrush, LineDesign, point, spotRadius, spotRadius)
                            Next
                        End If

                    Next
                End If

                ' Puts the grid on top of the data when requested, as for the other types.
                If ValueAreasUnderGrid Then
                    OnRender_IntervalSteps(dc)
                End If

            Case ChartTypeConstants.BarChart

                If LineCount Then
                    ' Each child owns one row of the grid. A single line fills 40 percent of the
                    ' row, centred with 30 percent above and below: a 60 pixel row gives a 24
                    ' pixel bar with an 18 pixel margin.
                    Dim cellHeight = ChartGridRect.Height / AxisCount
                    Dim barHeight As Double = cellHeight * 0.4
                    Dim barVertMargin As Double = (cellHeight - barHeight) / 2

                    ' Several lines split the row into equal bands, with each bar taking 80
                    ' percent of its band after a 10 percent margin. A 60 pixel row with three
                    ' lines gives 20 pixel bands and 16 pixel bars at offsets 2, 22 and 42; the
                    ' offset grows by one band per line at the end of the loop.
                    If LineCount > 1 Then
                        barHeight = ((cellHeight / LineCount) * 0.8)
                        barVertMargin = ((cellHeight / LineCount) * 0.1)
                    End If

                    Dim drawAxisAsGroup As Boolean = False

                    For Each line In Lines
                        ' A line with exactly one point per axis colours its bars by axis when the
                        ' first axis has a non-transparent fill. The flag is only reassigned for
                        ' such lines, so a later line with a different point count keeps the
                        ' previous choice.
                        If line.PointDataSource.Count = Me.Axis.Count Then
                            drawAxisAsGroup = Axis(0).FillColor <> Colors.Transparent
                        End If

                        For i = 0 To line.PointDataSource.Count - 1
                            ' The width is the value's share of the range times the grid width:
                            ' Minimum 0, Maximum 100, a 500 pixel grid and a value of 40 give 200
                            ' pixels.
                            Dim axisWidth = ((CDbl((line.PointDataSource(i).Value) - Minimum) * ChartGridRect.Width) / range)
                            Dim barPen = New Pen(New SolidColorBrush(line.LineColor), line.LineThickness)
                            ' Point i goes in row i, shifted by the current line's band offset.
                            Dim barRect = New Rect(ChartGridRect.X, ChartGridRect.Y + barVertMargin + (i * cellHeight), axisWidth, barHeight)
                            If drawAxisAsGroup Then
                                dc.DrawRectangle(New SolidColorBrush(Axis(i).FillColor), barPen, barRect)
                            Else
                                Dim FillColor = If(line.FillColor = Colors.Transparent, Nothing, New SolidColorBrush(line.FillColor))
                                dc.DrawRectangle(FillColor, barPen, barRect)
                            End If

                            ' Save Rect for Tooltip
                            Dim p = line.PointDataSource(i)
                            ' Bars without a description get no hit area; the header again shows
                            ' the value divided by 10.
                            If Not String.IsNullOrEmpty(p.Description) Then
                                DrawItems.Add(New DrawItem(barRect, p.Description, String.Format("{0}: {1}", p.Title, p.Value / 10), DrawType:="Bar"))
                            End If
                            p = Nothing
                        Next
                        barVertMargin += (cellHeight / LineCount)
                    Next
                End If

                If ValueAreasUnderGrid Then
                    OnRender_IntervalSteps(dc)
                End If

        End Select

        Dim drawAxisName As Boolean = False
        ' Axis circles are drawn only when Axis is set and its first entry is visible.
        If Axis IsNot Nothing Then
            drawAxisName = Axis(0).Visible
        End If
        Select Case Me.ChartType
            Case ChartTypeConstants.BarChart
            Case Else
        End Select

        If drawAxisName Then
            Dim grayBrush As New SolidColorBrush(Colors.Gray)
            Dim grayPen As New Pen(New SolidColorBrush(Colors.Gray), 1)

            'Get the angle for each point
            Dim AxisAngleInRadians As Double = ((360 / Children.Count) * (Math.PI / 180))
            ' These positions run the same way as the data, counterclockwise when Counterclockwise
            ' is set. Charts other than spider are offset half a step to centre each circle in its
            ' slice.
            If Counterclockwise Then AxisAngleInRadians = -AxisAngleInRadians
            Dim AxisAngleInRadiansOfCurrentItem As Double = 0
            Select Case ChartType
                Case ChartTypeConstants.SpiderChart
                Case Else
                    AxisAngleInRadiansOfCurrentItem += AxisAngleInRadians / 2
            End Select

            Dim AxisIndex As Integer = -1
            If Me.ChartType = ChartTypeConstants.BarChart Then
                ' For bars, the circles sit one diameter inside the right edge of the label
                ' column, centred vertically in each row, and get no hit areas.
                Dim CellHeight As Double = ChartVerticalAxisRect.Height / AxisCount

                For Each CurrentElement As UIElement In Me.Children
                    AxisIndex += 1

                    Dim location = New Point(ChartVerticalAxisRect.Right - (AxisValueRadius * 2), ChartVerticalAxisRect.Top + (CellHeight / 2) + (AxisIndex * CellHeight))
                    dc.DrawEllipse(grayBrush, grayPen, location, AxisValueRadius, AxisValueRadius)

                    ' The axis Value, in bold white, is limited to the circle's square and centred
                    ' on the circle's centre.
                    Dim tb As String = Axis(AxisIndex).Value
                    Dim ft As New FormattedText(tb, Globalization.CultureInfo.GetCultureInfo("en-us"), FlowDirection.LeftToRight, AxisFont, AxisFontSize, Brushes.White)
                    ft.MaxTextWidth = (AxisValueRadius * 2)
                    ft.MaxTextHeight = (AxisValueRadius * 2)
                    ft.SetFontWeight(FontWeights.Bold)
                    location = New Point(location.X - (ft.Width / 2), location.Y - (ft.Height / 2))

                    dc.DrawText(ft, location)
                    AxisAngleInRadiansOfCurrentItem += AxisAngleInRadians
                Next
            Else
                'Get the angle for each point
                For Each CurrentElement As UIElement In Me.Children
                    AxisIndex += 1

                    ' Uses the same trigonometry as GetPoint, but in radians. With
                    ' AxisValuesRadius 200, a quarter turn clockwise lands 200 pixels right of the
                    ' centre; counterclockwise, it lands 200 pixels left.
                    Dim PointOnCircle As New Point(Math.Sin(AxisAngleInRadiansOfCurrentItem) * AxisValuesRadius, -Math.Cos(AxisAngleInRadiansOfCurrentItem) * AxisValuesRadius)
                    Dim Location As New Point(CircleCenter.X + PointOnCircle.X, CircleCenter.Y + PointOnCircle.Y)
                    dc.DrawEllipse(grayBrush, grayPen, Location, AxisValueRadius, AxisValueRadius)

                    ' Save Rect for Tooltip
                    Dim axisItem = Axis(AxisIndex)
                    ' Axis tooltips show Title and Value unscaled, unlike the data points, whose
                    ' value is divided by 10.
                    If Not String.IsNullOrEmpty(axisItem.Description) Then
                        Dim bounds = GetRectOfCircle(Location, AxisValueRadius)
                        DrawItems.Add(New DrawItem(bounds, axisItem.Description, String.Format("{0}: {1}", axisItem.Title, axisItem.Value), DrawType:="AxisValue"))
                    End If
                    axisItem = Nothing

                    Dim text As String = Axis(AxisIndex).Value
                    Dim ft As New FormattedText(text, Globalization.CultureInfo.GetCultureInfo("en-us"), FlowDirection.LeftToRight, AxisFont, AxisFontSize, Brushes.White)
                    ft.MaxTextWidth = (AxisValueRadius * 2)
                    ft.MaxTextHeight = (AxisValueRadius * 2)
                    ft.SetFontWeight(FontWeights.Bold)
                    Location = New Point(Location.X - (ft.Width / 2), Location.Y - (ft.Height / 2))
                    dc.DrawText(ft, Location)

                    AxisAngleInRadiansOfCurrentItem += AxisAngleInRadians

                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the grid for the current type: tick rings or polygons with their value labels, then
    ''' the spokes or row ticks. It recomputes the line count, slice angle, centre and radius
    ''' itself, so OnRender can call it before or after the data. The first ring lies at MaxRadius /
    ''' Ticks, and the rest follow at steps of (MaxRadius - MaxRadius / Ticks) / (Ticks - 1), which
    ''' is the same distance. With a radius of 150 and 10 ticks, the rings sit at 15, 30 and so on
    ''' up to 150.
    ''' </summary>
    Public Sub OnRender_IntervalSteps(dc As DrawingContext)
        Dim LineCount As Integer = 0
        If Not Lines Is Nothing Then
            For Each line In Lines
                LineCount += 1
            Next
        End If

        Dim AxisCount = Children.Count
        Dim primaryAxisAngleInDegrees = 360 / AxisCount
        Select Case ChartType
            Case ChartTypeConstants.SeltavelChart, ChartTypeConstants.StrategyHouseChart, ChartTypeConstants.PieChart
                If LineCount Then
                    primaryAxisAngleInDegrees = 360 / LineCount
                End If
            Case ChartTypeConstants.SpiderChart
                ' primaryAxisAngleInDegrees
            Case ChartTypeConstants.BarChart
                ' primaryAxisAngleInDegrees
        End Select

        Dim CircleCenter As Point = CenterPoint
        Dim ChartMaxRadius = MaxRadius

        Dim TickRadiusDistance As Double = ChartMaxRadius / Ticks ' Radius between center and first tick

        Dim TickRadiusStart = ChartMaxRadius - TickRadiusDistance
        Dim TickRadiusInterval = TickRadiusStart / (Ticks - 1) ' Distance between ticks back to center

        Dim TickRadiusLastDistance As Double = ChartMaxRadius

        Select Case Me.ChartType
            Case ChartTypeConstants.SeltavelChart, ChartTypeConstants.PieChart, ChartTypeConstants.StrategyHouseChart
                ' Circular rings for the pie-style types; each label sits 1.2 font sizes above the
                ' ring's top point.
                For i = 0 To Ticks - 1
                    Dim TickRadius As Double = TickRadiusDistance + (i * TickRadiusInterval)
                    Dim TickAngleInDegrees As Double = 0
                    Dim TickPoint As Point = GetPoint(CircleCenter, TickRadius, TickAngleInDegrees)
                    dc.DrawEllipse(Nothing, SolidPen, CircleCenter, TickRadius, TickRadius)
                    TickPoint = New Point(TickPoint.X, TickPoint.Y - (LabelFontSize * 1.2))
                    ' The label is Minimum plus the tick's share of the range. With Minimum 20,
                    ' Maximum 120 and 10 ticks, the first ring reads 30. CInt rounds halves to
                    ' even: Minimum 0 and Maximum 25 over 10 ticks give 2 (2.5), 5, 8 (7.5), 10.
                    dc.DrawText(New FormattedText(" " & CInt(Minimum + (Maximum - Minimum) / Ticks * (i + 1)).ToString(System.Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.GetCultureInfo("en-us"), FlowDirection.LeftToRight, LabelFont, LabelFontSize, Brushes.Black), TickPoint)
                Next
            Case ChartTypeConstants.SpiderChart
                ' Each ring is a polygon through every axis at the tick radius. It starts at the
                ' top and steps to (axisIndex + 1) times the slice angle, so the last step reaches
                ' 360 degrees and closes on the start, where the label is then drawn.
                For i = 0 To Ticks - 1
                    Dim TickRadius As Double = TickRadiusDistance + (i * TickRadiusInterval)
                    Dim TickAngleInDegrees As Double = 0
                    Dim TickPoint As Point = GetPoint(CircleCenter, TickRadius, TickAngleInDegrees)

                    For axisIndex = 0 To AxisCount - 1
                        TickAngleInDegrees = (axisIndex + 1) * primaryAxisAngleInDegrees
                        Dim LastPoint As Point = GetPoint(CircleCenter, TickRadius, TickAngleInDegrees)
                        dc.DrawLine(DashedPen, TickPoint, LastPoint)
                        TickPoint = LastPoint
                    Next
                    TickPoint = New Point(TickPoint.X, TickPoint.Y - (LabelFontSize * 1.2))
                    dc.DrawText(New FormattedText(" " & CInt(Minimum + (Maximum - Minimum) / Ticks * (i + 1)).ToString(System.Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.GetCultureInfo("en-us"), FlowDirection.LeftToRight, LabelFont, LabelFontSize, Brushes.Black), TickPoint)
                Next
            Case ChartTypeConstants.BarChart
                ' There are Ticks+1 lines, counting both edges. A 500 px grid with 10 ticks gives
                ' 50 px steps labelled Minimum up to Maximum.
                Dim raster = ChartGridRect.Width / Ticks
                ' Centres the labels vertically in the value strip: a 40 pixel strip with an 8
                ' pixel font gives 16.
                Dim textAdjustY As Single = (ChartHorizontalAxisRect.Height - LabelFontSize) / 2

                For i = 0 To Ticks
                    Dim locX, locY As Double
                    locX = ChartGridRect.X + (i * raster)
                    locY = ChartGridRect.Y
                    Dim linePointStart = New Point(locX, locY)
                    locY = ChartGridRect.Bottom
                    Dim linePointEnd = New Point(locX, locY)
                    dc.DrawLine(DashedPen, linePointStart, linePointEnd)

                    linePointStart = New Point(locX, locY + textAdjustY)
                    ' Unlike the rings, the labels here start at i = 0, so the left edge reads
                    ' Minimum. Centre alignment puts the middle of each label on its grid line.
                    Dim axesLabelText As New FormattedText(CInt(Minimum + (Maximum - Minimum) / Ticks * (i)).ToString(System.Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.GetCultureInfo("en-us"), FlowDirection.LeftToRight, LabelFont, LabelFontSize, Brushes.Black)
                    axesLabelText.TextAlignment = TextAlignment.Center
                    dc.DrawText(axesLabelText, linePointStart)
                Next
            Case Else
        End Select

        Select Case Me.ChartType
            ' Draws one spoke per line from the centre to the outer ring, at the start of each
            ' line's slice.
            Case ChartTypeConstants.SeltavelChart, ChartTypeConstants.PieChart, ChartTypeConstants.StrategyHouseChart
                For i = 0 To LineCount - 1
                    Dim PrimaryAxisAngleInDegreesOfCurrentItem As Double = i * primaryAxisAngleInDegrees
                    Dim point As Point = GetPoint(CircleCenter, TickRadiusLastDistance, PrimaryAxisAngleInDegreesOfCurrentItem)
                    dc.DrawLine(Pen, CircleCenter, point)
                Next
            Case ChartTypeConstants.SpiderChart
                ' Draws one spoke per axis, ending at the outer ring.
                For i = 0 To AxisCount - 1
                    Dim PrimaryAxisAngleInDegreesOfCurrentItem As Double = i * primaryAxisAngleInDegrees
                    Dim point As Point = GetPoint(CircleCenter, TickRadiusLastDistance, PrimaryAxisAngleInDegreesOfCurrentItem)
                    dc.DrawLine(Pen, CircleCenter, point)
                Next
            Case ChartTypeConstants.BarChart
                Dim startX, endX As Double
                ' Short ticks cross the grid's left edge at the top of each row, reaching 1
                ' percent of the grid width to either side: 5 pixels for a 500 pixel grid.
                startX = ChartGridRect.X - (ChartGridRect.Width * 0.01)
                endX = ChartGridRect.X + (ChartGridRect.Width * 0.01)
                Dim barHeight As Double = ChartGridRect.Height / AxisCount

                For i = 0 To AxisCount - 1
                    Dim locY As Double = ChartGridRect.Y + (i * barHeight)
                    Dim point1 = New Point(startX, locY)
                    Dim point2 = New Point(endX, locY)
                    dc.DrawLine(Pen, point1, point2)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Builds a closed wedge: from the centre out to the point at the smaller angle, then an arc to
    ''' the point at the larger angle, then back to the centre. Taking the minimum and maximum means
    ''' the order in which the caller passes the angles does not matter. The arc is marked large
    ''' when it spans more than 180 degrees. The arc radius is reduced by half the stroke, never
    ''' below 0, and the whole shape is shifted by half the stroke down and to the right: radius 90
    ''' and stroke 2 give an arc of radius 89, moved by 1 pixel.
    ''' </summary>
    Private Function GetArcGeometry(ByVal CenterPoint As Point, ByVal Radius As Double, ByVal StartAngle As Double, ByVal EndAngle As Double, ByVal Direction As SweepDirection, ByVal OriginRotationDegrees As Double, ByVal StrokeThickness As Double) As Geometry
        Dim CirclePointStart As Point = GetPoint(CenterPoint, Radius, Math.Min(StartAngle, EndAngle))
        Dim CirclePointEnd As Point = GetPoint(CenterPoint, Radius, Math.Max(StartAngle, EndAngle))
        Dim newSize As New Size(Math.Max(0, Radius - (StrokeThickness / 2)), Math.Max(0, Radius - (StrokeThickness / 2)))
        Dim isLargeArc As Boolean = Math.Abs(EndAngle - StartAngle) > 180.0
        Dim myStreamGeometry As New StreamGeometry

        Dim context As StreamGeometryContext = myStreamGeometry.Open()
        Using context
            context.BeginFigure(CenterPoint, True, True)
            context.LineTo(CirclePointStart, True, True)
            context.ArcTo(CirclePointEnd, newSize, 0, isLargeArc, Direction, True, True)
        End Using

        myStreamGeometry.Transform = New TranslateTransform(StrokeThickness / 2, StrokeThickness / 2)

        Return myStreamGeometry
    End Function

    ''' <summary>
    ''' Empty text leaves the tooltip unchanged. With a header, the content is a StackPanel holding
    ''' a bold header above the wrapped text; without one, it is the plain string. StaysOpen keeps
    ''' the tooltip visible until a mouse handler closes it, and its width is capped at 330.
    ''' </summary>
    Private Function ShowTooltip(ByVal ToolTipText As String, Optional ToolTipHeader As String = Nothing) As Boolean
        If Not String.IsNullOrEmpty(ToolTipText) Then
            If Not String.IsNullOrEmpty(ToolTipHeader) Then
                Dim Sp As New StackPanel

                Dim Tb As New TextBlock
                Tb.FontWeight = FontWeights.Bold
                Tb.Text = ToolTipHeader
                Tb.TextWrapping = TextWrapping.Wrap
                Sp.Children.Add(Tb)

                Tb = New TextBlock
                Tb.Text = ToolTipText
                Tb.TextWrapping = TextWrapping.Wrap
                Sp.Children.Add(Tb)

                ChartToolTip.Content = Sp
            Else
                ChartToolTip.Content = ToolTipText
            End If

            ChartToolTip.StaysOpen = True
            ChartToolTip.MaxWidth = 330
            ChartToolTip.IsOpen = True
        End If
    End Function

    ''' <summary>
    ''' Even-odd ray test: for each edge whose ends straddle the point's X, the edge's Y at that X
    ''' is compared with the point's Y, and each edge above the point flips the result. The straddle
    ''' test ensures the two X values differ, so the division never divides by zero. An empty array
    ''' gives False. A point inside the square from (0,0) to (10,10) crosses one edge and gives
    ''' True.
    ''' </summary>
    Private Function pointInPolygon(Point As Point, Polygon() As Point) As Boolean
        Dim j As Integer = Polygon.Length - 1
        Dim IsInPolygon As Boolean = False
        For i = 0 To Polygon.Length - 1
            If Polygon(i).X < Point.X AndAlso Polygon(j).X >= Point.X OrElse Polygon(j).X < Point.X AndAlso Polygon(i).X >= Point.X Then
                If (Polygon(i).Y + (Point.X - Polygon(i).X) / (Polygon(j).X - Polygon(i).X) * (Polygon(j).Y - Polygon(i).Y) < Point.Y) Then
                    IsInPolygon = Not IsInPolygon
                End If
            End If
            j = i
        Next
        Return IsInPolygon
    End Function

    ''' <summary>
    ''' Inclusive test with 2.2 pixels of slack on each side: a rect at X 10 with width 20 accepts X
    ''' from 7.8 to 32.2.
    ''' </summary>
    Private Function pointInRect(Point As Point, Rect As Rect) As Boolean
        Dim AreaMargin As Double = 2.2
        Dim ToleranceLevelX = Point.X
        If ToleranceLevelX >= (Rect.X - AreaMargin) AndAlso ToleranceLevelX <= (Rect.X + Rect.Width + AreaMargin) Then
            ' In X Axis in, check Y-Axis
            Dim ToleranceLevelY = Point.Y
            If ToleranceLevelY >= (Rect.Y - AreaMargin) AndAlso ToleranceLevelY <= (Rect.Y + Rect.Height + AreaMargin) Then
                ' X and Y-Axis is in Area
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Applies the same widened box test to the circle's bounding rectangle rather than measuring
    ''' the distance from the centre.
    ''' </summary>
    Private Function pointInCircle(Point As Point, Rect As Rect) As Boolean
        Dim AreaMargin As Double = 2.2
        Dim ToleranceLevelX = Point.X
        If ToleranceLevelX >= (Rect.X - AreaMargin) AndAlso ToleranceLevelX <= (Rect.X + Rect.Width + AreaMargin) Then
            ' In X Axis in, check Y-Axis
            Dim ToleranceLevelY = Point.Y
            If ToleranceLevelY >= (Rect.Y - AreaMargin) AndAlso ToleranceLevelY <= (Rect.Y + Rect.Height + AreaMargin) Then
                ' X and Y-Axis is in Area
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Square around a circle: centre (50, 50) and radius 4 give a rect at (46, 46), 8 by 8.
    ''' </summary>
    Private Function GetRectOfCircle(ByVal center As Point, ByVal radius As Double) As Rect
        Return New Rect() With {
                .X = center.X - radius,
                .Y = center.Y - radius,
                .Width = radius * 2,
                .Height = radius * 2
            }
    End Function

    ''' <summary>
    ''' Angles are in degrees, measured clockwise from twelve o'clock because screen Y grows
    ''' downward. Centre (100, 100) and radius 50 give (100, 50) at 0, (150, 100) at 90 and (50,
    ''' 100) at -90.
    ''' </summary>
    Private Shared Function GetPoint(ByVal center As Point, ByVal radius As Double, ByVal angle As Double) As Point
        Dim rvPoint As Point
        Dim radian As Double = angle * Math.PI / 180
        Dim x As Double = center.X + (radius * Math.Sin(radian))
        Dim y As Double = center.Y - (radius * Math.Cos(radian))
        rvPoint = New Point(x, y)
        Return rvPoint
    End Function

    ''' <summary>
    ''' Children are measured with unlimited space, so DesiredSize holds their natural size, which
    ''' ArrangeOverride uses to centre or offset them. Every measure pass also schedules a redraw.
    ''' </summary>
    Protected Overrides Function MeasureOverride(ByVal availableSize As Size) As Size
        For Each CurrentElement As UIElement In Me.Children
            CurrentElement.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        Next
        Me.InvalidateVisual()
        Return MyBase.MeasureOverride(availableSize)
    End Function

    ''' <summary>
    ''' Places the children, one per axis, only when ShowAxis is on. Positions use CenterPoint of
    ''' the final size and AxisValuesRadius, the same values OnRender uses for the axis circles.
    ''' </summary>
    Protected Overrides Function ArrangeOverride(ByVal finalSize As Size) As Size
        If Children.Count = 0 OrElse ShowAxis = False Then Return finalSize

        Dim radian As Double = 0
        Dim LineCount As Integer = 0
        If Not Lines Is Nothing Then
            For Each line In Lines
                LineCount += 1
            Next
        End If

        Dim AxisCount = Children.Count
        ' The angle per child around the whole circle in radians, e.g. 4 children give pi/2,
        ' negative when counterclockwise. With no lines the pie loop below does not run.
        Dim primaryAxisAngleInRadian = 360 / Children.Count * (Math.PI / 180)
        If Counterclockwise Then primaryAxisAngleInRadian = -primaryAxisAngleInRadian
        ' Computed from finalSize, the size this arrange pass hands out.
        Dim CenterPoint2 As Point = CenterPoint(finalSize)
        Select Case Me.ChartType
            Case ChartTypeConstants.PieChart
                For i = 0 To LineCount - 1
                    radian = primaryAxisAngleInRadian / 2

                    ' Each child is arranged once per line, each time in the same place: half a
                    ' step into its own slice around CenterPoint, where OnRender draws its axis
                    ' circle.
                    For Each CurrentElement As UIElement In Me.Children
                        Dim PointOnCircle As New Point(Math.Sin(radian) * AxisValuesRadius, -Math.Cos(radian) * AxisValuesRadius)

                        Dim X = CenterPoint2.X + PointOnCircle.X
                        Dim Y = CenterPoint2.Y + PointOnCircle.Y
                        Dim point As Point
                        point = New Point(X - (CurrentElement.DesiredSize.Width / 2), Y - (CurrentElement.DesiredSize.Height / 2))
                        CurrentElement.Arrange(New Rect(point.X, point.Y, CurrentElement.DesiredSize.Width, CurrentElement.DesiredSize.Height))
                        radian += primaryAxisAngleInRadian
                    Next
                Next
            Case ChartTypeConstants.SeltavelChart, ChartTypeConstants.SpiderChart, ChartTypeConstants.StrategyHouseChart
                ' Spider labels start at the top; the other types start half a slice in, matching
                ' OnRender's circle positions.
                If Not ChartType = ChartTypeConstants.SpiderChart Then
                    radian += primaryAxisAngleInRadian / 2
                End If
                For Each CurrentElement As UIElement In Me.Children
                    Dim PointOnCircle As New Point(Math.Sin(radian) * AxisValuesRadius, -Math.Cos(radian) * AxisValuesRadius)
                    Dim point As Point
                    Dim ShouldDisplayCircle = Axis(0).Visible
                    Dim DrawPartiallyHidden As Boolean = False
                    Select Case ChartType
                        Case ChartTypeConstants.SeltavelChart, ChartTypeConstants.StrategyHouseChart
                            DrawPartiallyHidden = True
                        Case Else
                            DrawPartiallyHidden = ShouldDisplayCircle
                    End Select

                    ' Labels are pushed sideways off the circle: always for Seltavel and
                    ' StrategyHouse, and for spider charts when axis circles are shown. A label
                    ' left of the centre ends 1.8 circle radii before its point, and one on the
                    ' right begins 1.8 radii after it. Centre x 200, point x 120, radius 10 and a
                    ' 60 pixel wide label give a left edge at 120 - 18 - 60 = 42.
                    If DrawPartiallyHidden Then
                        Dim CurrentX = CenterPoint2.X + PointOnCircle.X
                        If CurrentX < CenterPoint2.X Then
                            CurrentX -= (AxisValueRadius * 1.8) + CurrentElement.DesiredSize.Width
                        Else
                            CurrentX += AxisValueRadius * 1.8
                        End If
                        point = New Point(CurrentX, CenterPoint2.Y + PointOnCircle.Y - (CurrentElement.DesiredSize.Height / 2))
                    Else
                        ' Without the offset, the label is centred on the point.
                        point = New Point(CenterPoint2.X + PointOnCircle.X - (CurrentElement.DesiredSize.Width / 2), CenterPoint2.Y + PointOnCircle.Y - (CurrentElement.DesiredSize.Height / 2))
                    End If

                    CurrentElement.Arrange(New Rect(point.X, point.Y, CurrentElement.DesiredSize.Width, CurrentElement.DesiredSize.Height))

                    radian += primaryAxisAngleInRadian
                Next
            Case ChartTypeConstants.BarChart
                ' Here radian holds a vertical offset: half a row first, then one row per child,
                ' so each label is centred in its row. Its right edge sits left of the column's
                ' right edge by the child's own height plus one circle diameter.
                Dim LinevCenterMargin As Double = ChartVerticalAxisRect.Height / Children.Count
                radian += LinevCenterMargin / 2
                For Each CurrentElement As UIElement In Me.Children
                    Dim point As New Point((ChartVerticalAxisRect.Right - CurrentElement.DesiredSize.Height) - (AxisValueRadius * 2), ChartVerticalAxisRect.Top + radian)
                    CurrentElement.Arrange(New Rect(point.X - CurrentElement.DesiredSize.Width, point.Y - (CurrentElement.DesiredSize.Height / 2), CurrentElement.DesiredSize.Width, CurrentElement.DesiredSize.Height))
                    radian += LinevCenterMargin
                Next
        End Select

        Return finalSize
    End Function

    ''' <summary>
    ''' Every size derives from RenderSize, so any resize triggers a full redraw.
    ''' </summary>
    Private Sub SpiderChart_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs) Handles Me.SizeChanged
        Me.InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Records one rectangle with the given pen and fill into a new DrawingVisual, then closes the
    ''' context so the visual can be shown.
    ''' </summary>
    Public Function GetToolTipRectangle(ByVal Rect As Rect, Pen As Pen, Fill As Brush, ToolTipText As String) As DrawingVisual
        Dim dv As New DrawingVisual()
        Dim dc As DrawingContext = dv.RenderOpen()
        dc.DrawRectangle(Fill, Pen, Rect)
        dc.Close()
        Return dv
    End Function

    ''' <summary>
    ''' Builds a Polygon shape through the rectangle's four corners. Without a pen, the stroke is
    ''' white with zero thickness. A non-empty text gets a ToolTip reading "Tooltip: " followed by
    ''' the text.
    ''' </summary>
    Public Function CreateToolTipRectangle(ByVal Rect As Rect, Pen As Pen, Fill As Brush, ToolTipText As String) As UIElement

        Dim rectanglePolygon As New System.Windows.Shapes.Polygon()

        ' Setting the "Stroke" and "Fill" properties of the polygon
        rectanglePolygon.Stroke = If(Pen IsNot Nothing, Pen.Brush, Brushes.White)
        rectanglePolygon.StrokeThickness = If(Pen IsNot Nothing, Pen.Thickness, 0)
        rectanglePolygon.Fill = Fill

        ' Setting the "HorizontalAlignment" and "VerticalAlignment" properties of the polygon
        rectanglePolygon.HorizontalAlignment = HorizontalAlignment.Center
        rectanglePolygon.VerticalAlignment = VerticalAlignment.Center

        ' Setting the "Width" and "Height" of the polygon
        rectanglePolygon.Width = Rect.Width
        rectanglePolygon.Height = Rect.Height

        ' Setting the "Points" property of the polygon
        Dim newPoints As New PointCollection() From {
            Rect.TopLeft,
            Rect.TopRight,
            Rect.BottomRight,
            Rect.BottomLeft
        }
        rectanglePolygon.Points = newPoints

        If Not String.IsNullOrEmpty(ToolTipText) Then
            Dim tb As New ToolTip()
            tb.Content = "Tooltip: " & ToolTipText
            rectanglePolygon.ToolTip = tb
        End If

        rectanglePolygon.Visibility = Windows.Visibility.Visible

        Return rectanglePolygon
    End Function

    ''' <summary>
    ''' Returns a visual holding a fixed light blue 320 by 80 rectangle at (160, 100).
    ''' </summary>
    Private Function CreateDrawingVisualRectangle(ByVal ToolTipText As String) As DrawingVisual
        Dim drawingVisual As New DrawingVisual()
        Dim drawingContext As DrawingContext = drawingVisual.RenderOpen()
        Dim rect As New Rect(New Point(160, 100), New Size(320, 80))
        drawingContext.DrawRectangle(Brushes.LightBlue, Nothing, rect)
        drawingContext.Close()
        Return drawingVisual
    End Function

    ''' <summary>
    ''' Mouse handlers are attached when the panel loads. MouseMove shares the MouseEnter handler,
    ''' so hit-testing repeats on every move.
    ''' </summary>
    Private Sub SpiderChartPanel_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        AddHandler MouseLeftButtonUp, AddressOf Chart_MouseLeftButtonUp
        AddHandler MouseEnter, AddressOf Chart_MouseEnter
        AddHandler MouseMove, AddressOf Chart_MouseEnter
        AddHandler MouseLeave, AddressOf Chart_MouseLeave
    End Sub

    ''' <summary>
    ''' One hit area recorded during rendering, carrying the tooltip's header and text plus a
    ''' DrawType tag naming what produced it. The rectangle and geometry constructors fill Rect,
    ''' while the polygon one leaves Rect at its default, and the mouse handler skips items whose
    ''' Rect is the default.
    ''' </summary>
    Public Class DrawItem
        Public DrawType As String = Nothing
        Public Rect As Rect = Nothing
        Public Polygon() As Point = Nothing
        Public TooltipHeader As String = Nothing
        Public TooltipText As String = Nothing

        Public Sub New(ByVal Rect As Rect, ByVal TooltipText As String, Optional ByVal TooltipHeader As String = Nothing, Optional DrawType As String = Nothing)
            Me.Rect = Rect
            Me.TooltipHeader = TooltipHeader
            Me.TooltipText = TooltipText
            Me.DrawType = DrawType
        End Sub

        Public Sub New(ByVal Polygon() As Point, ByVal TooltipText As String, Optional ByVal TooltipHeader As String = Nothing, Optional DrawType As String = Nothing)
            Me.Polygon = Polygon
            Me.TooltipHeader = TooltipHeader
            Me.TooltipText = TooltipText
            Me.DrawType = DrawType
        End Sub

        Public Sub New(ByVal Geometry As Geometry, ByVal TooltipText As String, Optional ByVal TooltipHeader As String = Nothing, Optional DrawType As String = Nothing)
            Me.Rect = Geometry.Bounds
            Me.TooltipHeader = TooltipHeader
            Me.TooltipText = TooltipText
            Me.DrawType = DrawType
        End Sub

    End Class
    ''' <summary>
    ''' Filled by OnRender and read by the mouse handler; all coordinates are in the panel's own
    ''' space.
    ''' </summary>
    Dim DrawItems As New List(Of DrawItem)
    Private Sub Chart_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

        ' StaysOpen keeps the tooltip up, so a left click is one way to dismiss it.
        If ChartToolTip.IsOpen Then
            ChartToolTip.IsOpen = False
        End If
    End Sub
    Private Sub Chart_MouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Relative to the panel, the same space in which OnRender stored the hit areas.
        Dim pos As Point = e.GetPosition(CType(sender, UIElement))

        ' Closing first means that moving off every hit area leaves no tooltip.
        If ChartToolTip.IsOpen Then
            ChartToolTip.IsOpen = False
        End If

        ' Hit-testing runs when the pointer enters the panel and again as it moves. All items are
        ' checked against the current position. Every match reopens the one shared tooltip, so the
        ' last matching item decides its content.
        For Each drawItem1 In DrawItems
            If Not drawItem1.Rect = Nothing Then
                If pointInRect(pos, drawItem1.Rect) Then
                    ShowTooltip(drawItem1.TooltipText, drawItem1.TooltipHeader)
                End If
            End If
        Next
    End Sub
    Private Sub Chart_MouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Leaving the panel always hides the tooltip.
        If ChartToolTip.IsOpen Then
            ChartToolTip.IsOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Paints the element through a VisualBrush into a DrawingVisual and renders that at 96 DPI.
    ''' The size falls back to Width and Height when ActualWidth is 0, and Nothing is returned when
    ''' the width is still not positive.
    ''' </summary>
    Private Function BitmapOfUIElement(ByVal VisualElement As FrameworkElement) As RenderTargetBitmap
        Dim bounds As Rect = New Rect(0, 0, VisualElement.ActualWidth, VisualElement.ActualHeight)
        If VisualElement.ActualWidth = 0 Then bounds = New Rect(0, 0, VisualElement.Width, VisualElement.Height)

        Dim drawingVisual As DrawingVisual = New DrawingVisual()
        Using drawingContext As DrawingContext = drawingVisual.RenderOpen()
            Dim visualBrush As VisualBrush = New VisualBrush(VisualElement)
            drawingContext.DrawRectangle(visualBrush, Nothing, New Rect(New Point(0, 0), bounds.Size))
        End Using

        If bounds.Width > 0 Then
            ' CType rounds the fractional width and height to whole pixels.
            Dim bmp As RenderTargetBitmap = New RenderTargetBitmap(CType(bounds.Width, Integer), CType(bounds.Height, Integer), 96, 96, PixelFormats.[Default])
            bmp.Render(drawingVisual)
            Return bmp
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Renders the element's current RenderSize at the given scale and encodes it as JPEG: a 400 by
    ''' 300 element at scale 2 becomes 800 by 600 pixels. The visual is drawn at its own size under
    ''' a scale transform so that it fills the larger bitmap. Quality goes straight to the encoder's
    ''' QualityLevel, which accepts 1 to 100.
    ''' </summary>
    Public Function GetJpgImage(ByVal source As UIElement, Optional ByVal scale As Double = 1, Optional ByVal quality As Integer = 100) As Byte()
        Dim actualHeight As Double = source.RenderSize.Height
        Dim actualWidth As Double = source.RenderSize.Width

        Dim renderHeight As Double = actualHeight * scale
        Dim renderWidth As Double = actualWidth * scale

        ' CInt rounds the scaled size to the nearest whole pixel.
        Dim renderTarget As New RenderTargetBitmap(CInt(renderWidth), CInt(renderHeight), 96, 96, PixelFormats.Pbgra32)
        Dim sourceBrush As New VisualBrush(source)

        Dim drawingVisual As New DrawingVisual()
        Dim drawingContext As DrawingContext = drawingVisual.RenderOpen()

        Using drawingContext
            drawingContext.PushTransform(New ScaleTransform(scale, scale))
            drawingContext.DrawRectangle(sourceBrush, Nothing, New Rect(New Point(0, 0), New Point(actualWidth, actualHeight)))
        End Using
        renderTarget.Render(drawingVisual)

        Dim jpgEncoder As New JpegBitmapEncoder()
        jpgEncoder.QualityLevel = quality
        jpgEncoder.Frames.Add(BitmapFrame.Create(renderTarget))

        Dim imageArray As Byte()
        ' The encoded bytes are copied out before the stream is disposed.
        Using outputStream As New MemoryStream()
            jpgEncoder.Save(outputStream)
            imageArray = outputStream.ToArray()
        End Using
        Return imageArray
    End Function
End Class
