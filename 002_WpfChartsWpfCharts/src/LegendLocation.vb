''' <summary>
''' The corner of the panel the legend sits in; the chart moves away from that side.
''' </summary>
Public Enum LegendLocation
    TopLeft
    TopRight
    BottomLeft
    BottomRight
End Enum
