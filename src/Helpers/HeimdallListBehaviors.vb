Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Threading

Namespace Helpers
''' <summary>
''' Keeps a log list at its newest entry: every added item is scrolled into view. Acts on a
''' ListBox only.
''' </summary>
Public NotInheritable Class HeimdallScrollEndIntegration
    Public Shared ReadOnly EnabledProperty As DependencyProperty = DependencyProperty.RegisterAttached(
        "Enabled", GetType(Boolean), GetType(HeimdallScrollEndIntegration), New PropertyMetadata(False, AddressOf OnEnabledChanged))

    Private Sub New()
    End Sub

    Public Shared Sub SetEnabled(element As DependencyObject, value As Boolean)
        element.SetValue(EnabledProperty, value)
    End Sub

    Public Shared Function GetEnabled(element As DependencyObject) As Boolean
        Return CBool(element.GetValue(EnabledProperty))
    End Function

    ''' <summary>
    ''' The handler is added once, when the property first turns on; it checks the property on
    ''' each change, so turning it off later stops the scrolling.
    ''' </summary>
    Private Shared Sub OnEnabledChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim list = TryCast(d, ListBox)
        If list Is Nothing OrElse Not CBool(e.NewValue) OrElse CBool(e.OldValue) Then Return

        AddHandler CType(list.Items, INotifyCollectionChanged).CollectionChanged,
            Sub(sender, args)
                If GetEnabled(list) AndAlso args.Action = NotifyCollectionChangedAction.Add AndAlso list.Items.Count > 0 Then
                    list.ScrollIntoView(list.Items(list.Items.Count - 1))
                End If
            End Sub
    End Sub
End Class

''' <summary>
''' Fades each newly added list item in (0.25 s). Acts on a ListBox only.
''' </summary>
Public NotInheritable Class HeimdallListAnimation
    Public Shared ReadOnly EnabledProperty As DependencyProperty = DependencyProperty.RegisterAttached(
        "Enabled", GetType(Boolean), GetType(HeimdallListAnimation), New PropertyMetadata(False, AddressOf OnEnabledChanged))

    Private Sub New()
    End Sub

    Public Shared Sub SetEnabled(element As DependencyObject, value As Boolean)
        element.SetValue(EnabledProperty, value)
    End Sub

    Public Shared Function GetEnabled(element As DependencyObject) As Boolean
        Return CBool(element.GetValue(EnabledProperty))
    End Function

    ''' <summary>
    ''' The container of a new item exists only after layout, so the fade starts at Loaded priority.
    ''' </summary>
    Private Shared Sub OnEnabledChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim list = TryCast(d, ListBox)
        If list Is Nothing OrElse Not CBool(e.NewValue) OrElse CBool(e.OldValue) Then Return

        AddHandler CType(list.Items, INotifyCollectionChanged).CollectionChanged,
            Sub(sender, args)
                If Not GetEnabled(list) OrElse args.Action <> NotifyCollectionChangedAction.Add OrElse args.NewItems Is Nothing Then Return
                For Each item In args.NewItems
                    Dim added = item
                    list.Dispatcher.BeginInvoke(
                        Sub()
                            Dim container = TryCast(list.ItemContainerGenerator.ContainerFromItem(added), UIElement)
                            container?.BeginAnimation(UIElement.OpacityProperty, New DoubleAnimation(0, 1, TimeSpan.FromMilliseconds(250)))
                        End Sub,
                        DispatcherPriority.Loaded)
                Next
            End Sub
    End Sub
End Class

''' <summary>
''' Removes the fade animations of a log list's items when the list is unloaded, so no animation
''' clock keeps holding an item container.
''' </summary>
Public NotInheritable Class HeimdallLogListAnimationCleanup
    Public Shared ReadOnly EnabledProperty As DependencyProperty = DependencyProperty.RegisterAttached(
        "Enabled", GetType(Boolean), GetType(HeimdallLogListAnimationCleanup), New PropertyMetadata(False, AddressOf OnEnabledChanged))

    Private Sub New()
    End Sub

    Public Shared Sub SetEnabled(element As DependencyObject, value As Boolean)
        element.SetValue(EnabledProperty, value)
    End Sub

    Public Shared Function GetEnabled(element As DependencyObject) As Boolean
        Return CBool(element.GetValue(EnabledProperty))
    End Function

    Private Shared Sub OnEnabledChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim list = TryCast(d, ItemsControl)
        If list Is Nothing Then Return

        If CBool(e.NewValue) Then
            AddHandler list.Unloaded, AddressOf List_Unloaded
        Else
            RemoveHandler list.Unloaded, AddressOf List_Unloaded
        End If
    End Sub

    ''' <summary>
    ''' BeginAnimation with Nothing drops the clock and leaves the item at its base opacity.
    ''' </summary>
    Private Shared Sub List_Unloaded(sender As Object, e As RoutedEventArgs)
        Dim list = CType(sender, ItemsControl)
        For Each item In list.Items
            TryCast(list.ItemContainerGenerator.ContainerFromItem(item), UIElement)?.BeginAnimation(UIElement.OpacityProperty, Nothing)
        Next
    End Sub
End Class
End Namespace
