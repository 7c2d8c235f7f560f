''' <summary>
''' One data line of a chart, with one point per axis.
''' </summary>
Public Class ChartLine
    Public Property PointDataSource As New List(Of ChartPoint)
    Public Property LineColor As Color
    ''' <summary>
    ''' Transparent means the line's areas are not filled.
    ''' </summary>
    Public Property FillColor As Color = Colors.Transparent
    Public Property LineThickness As Double
End Class
