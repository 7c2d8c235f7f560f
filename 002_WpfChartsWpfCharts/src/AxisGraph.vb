''' <summary>
''' One axis of a chart. Name is the label measured for the bar chart's label column, Value the
''' text in the axis circle, and Title and Description make its tooltip.
''' </summary>
Public Class AxisGraph
    Public Property Name As String
    Public Property Value As String
    Public Property Title As String
    Public Property Description As String
    ''' <summary>
    ''' The first axis decides whether the axis circles are drawn for all of them.
    ''' </summary>
    Public Property Visible As Boolean
    ''' <summary>
    ''' Transparent means no colour of its own; a bar chart then fills its bars with the line's
    ''' colour.
    ''' </summary>
    Public Property FillColor As Color = Colors.Transparent
End Class
