' Adds an attached Boolean property that makes a ScrollViewer scroll itself from the tunnelling
' preview mouse-wheel event, before inner elements see the wheel.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Helpers
Public Class ScrollViewerHelper
    Public Shared ReadOnly EnableMouseWheelFixProperty As DependencyProperty = DependencyProperty.RegisterAttached(
        "EnableMouseWheelFix",
        GetType(Boolean),
        GetType(ScrollViewerHelper),
        New PropertyMetadata(False, AddressOf OnEnableMouseWheelFixChanged))

    Public Shared Sub SetEnableMouseWheelFix(element As DependencyObject, value As Boolean)
        element.SetValue(EnableMouseWheelFixProperty, value)
    End Sub

    Public Shared Function GetEnableMouseWheelFix(element As DependencyObject) As Boolean
        Return CBool(element.GetValue(EnableMouseWheelFixProperty))
    End Function

    ''' <summary>
    ''' On elements that are not ScrollViewers, the value is stored but has no effect. Setting it
    ''' back to false detaches the handler.
    ''' </summary>
    Private Shared Sub OnEnableMouseWheelFixChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim scrollViewer = TryCast(d, ScrollViewer)
        If scrollViewer IsNot Nothing Then
            If CBool(e.NewValue) Then
                AddHandler scrollViewer.PreviewMouseWheel, AddressOf ScrollViewer_PreviewMouseWheel
            Else
                RemoveHandler scrollViewer.PreviewMouseWheel, AddressOf ScrollViewer_PreviewMouseWheel
            End If
        End If
    End Sub

    ''' <summary>
    ''' An event that is already handled is left alone, so only the first enabled viewer the
    ''' tunnelling event reaches will scroll. For example, a Delta of 120 lowers VerticalOffset by
    ''' 120. Marking the event handled also stops the later bubbling wheel event.
    ''' </summary>
    Private Shared Sub ScrollViewer_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        If Not e.Handled Then
            Dim scrollViewer = TryCast(sender, ScrollViewer)
            If scrollViewer IsNot Nothing Then
                scrollViewer.ScrollToVerticalOffset(scrollViewer.VerticalOffset - e.Delta)
                e.Handled = True
            End If
        End If
    End Sub
End Class
End Namespace
