''' <summary>
''' The kinds of chart that SpiderChartPanel draws.
''' </summary>
Public Enum ChartTypeConstants
    SpiderChart
    PieChart
    SeltavelChart
    StrategyHouseChart
    BarChart
End Enum
