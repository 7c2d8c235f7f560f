''' <summary>
''' Helpers for walking the WPF visual tree.
''' </summary>
Public Module UIHelper

    ''' <summary>
    ''' Searches the visual tree below Parent depth first and returns the first element of type T,
    ''' or Nothing when there is none.
    ''' </summary>
    Public Function FindVisualChild(Of T As DependencyObject)(Parent As DependencyObject) As T
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(Parent) - 1
            Dim Child As DependencyObject = VisualTreeHelper.GetChild(Parent, i)
            If TypeOf Child Is T Then
                Return DirectCast(Child, T)
            End If
            Dim Found As T = FindVisualChild(Of T)(Child)
            If Found IsNot Nothing Then
                Return Found
            End If
        Next
        Return Nothing
    End Function

End Module
