''' <summary>
''' Shows a spider chart of five axes and two lines in a window, and writes it to chart.jpg once
''' it has been drawn. WPF runs on Windows only.
''' </summary>
Module Program

    ''' <summary>
    ''' WPF needs its UI thread in a single-threaded apartment, so without STAThread creating the
    ''' window or running the Application would fail.
    ''' </summary>
    <STAThread>
    Sub Main()
        ' Maximum 100 fits the values given to NewLine below, which all lie between 0 and 100.
        Dim Chart As New SpiderChartPanel With {.ChartType = ChartTypeConstants.SpiderChart, .Maximum = 100, .Ticks = 5, .ShowSpots = True}

        Dim Axis As New ObservableCollection(Of AxisGraph)
        For Each Name As String In {"Speed", "Quality", "Price", "Service", "Range"}
            Chart.Children.Add(New TextBlock With {.Text = Name})
            ' Value takes the name's first letter, so Speed and Service both show S in their
            ' circles.
            Axis.Add(New AxisGraph With {.Name = Name, .Value = Name.Substring(0, 1), .Title = Name, .Description = "How the products rate for " & Name, .Visible = True})
        Next
        Chart.Axis = Axis

        Chart.Lines = New List(Of ChartLine) From {
            NewLine("Ours", Colors.SteelBlue, {80, 65, 40, 90, 70}),
            NewLine("Theirs", Colors.OrangeRed, {60, 75, 70, 50, 45})
        }

        Dim Window As New Window With {.Title = "Spider chart", .Width = 600, .Height = 600, .Content = Chart}
        ' ContentRendered is raised after the window first draws, so the JPEG holds the finished
        ' chart; the file lands in the working directory.
        AddHandler Window.ContentRendered, Sub() IO.File.WriteAllBytes("chart.jpg", Chart.GetJpgImage(Chart))
        Call New Application().Run(Window)
    End Sub

    Private Function NewLine(Title As String, LineColor As Color, Values As Double()) As ChartLine
        ' The fill is the line colour at alpha 64 of 255, so the areas are translucent.
        Dim Line As New ChartLine With {.LineColor = LineColor, .FillColor = Color.FromArgb(64, LineColor.R, LineColor.G, LineColor.B), .LineThickness = 2}
        For Each Value As Double In Values
            ' The values go in axis order, so the first value belongs to Speed and the fifth to
            ' Range.
            Line.PointDataSource.Add(New ChartPoint With {.Value = Value, .Title = Title, .Description = Title & " scores " & Value})
        Next
        Return Line
    End Function

End Module
