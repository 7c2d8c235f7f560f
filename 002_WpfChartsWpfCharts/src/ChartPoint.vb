''' <summary>
''' One value of a ChartLine. A point with a Description shows a tooltip headed by its Title.
''' </summary>
Public Class ChartPoint
    Public Property Value As Double
    Public Property Title As String
    Public Property Description As String
End Class
