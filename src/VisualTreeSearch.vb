''' <summary>
''' Depth-first search of the visual tree; the views use it to reach the ScrollViewer inside a list.
''' </summary>
Public Module VisualTreeSearch

    Public Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        If parent Is Nothing Then Return Nothing

        Dim childCount As Integer = VisualTreeHelper.GetChildrenCount(parent)

        For i As Integer = 0 To childCount - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)

            If TypeOf child Is T Then
                Return DirectCast(child, T)
            End If

            Dim result = FindVisualChild(Of T)(child)

            If result IsNot Nothing Then
                Return result
            End If
        Next

        Return Nothing
    End Function

End Module
