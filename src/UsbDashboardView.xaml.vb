' Backs a dashboard view with four jobs: it lists USB key files found on removable drives and
' device key files as login entries, shows drive usage, keeps an ordered list of up to six
' quick-access favorites, and checks for and installs updates. The view is its own DataContext, so
' the XAML binds to the change-notifying properties and observable collections declared here.
' While the view is loaded and visible, a DispatcherTimer compares a quick fingerprint of
' removable drives and device key files every two seconds. Only when that fingerprint changes does
' it run the slower full probe in RefreshUsbKeys; between changes it rescans drive usage at most
' every five seconds. Favorites edited in the popup editor or reordered by drag-and-drop are both
' saved through DashboardQuickAccessService. The update check runs on Loaded and again from the
' update button, which can download, verify and launch an installer.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Dialogs

Public Class UsbDashboardView
    Inherits UserControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Folder name used in two places: on each removable drive's root, and under the roaming
    ''' ApplicationData folder for device key files.
    ''' </summary>
    Private Const HeimdallFolderName As String = "Heimdall"
    ''' <summary>
    ''' Default key file name. FindUsbKeyFiles looks for it first inside HeimdallFolderName on each
    ''' removable drive.
    ''' </summary>
    Private Const UsbKeyFileName As String = "heimdall_usbkey.huk"
    Private Const DeviceKeysFolderName As String = "DeviceKeys"

    Private _statusText As String = "Bereit."
    Private _emptyStateVisibility As Visibility = Visibility.Collapsed
    ''' <summary>
    ''' Created in the constructor but started only by StartUsbAutoRefresh. It is stopped whenever
    ''' the view unloads or is hidden, so no polling happens off screen.
    ''' </summary>
    Private ReadOnly _usbRefreshTimer As DispatcherTimer
    ''' <summary>
    ''' Last combined value from BuildDashboardFingerprint. A tick does the full refresh only when
    ''' the new value differs from this one.
    ''' </summary>
    Private _lastUsbFingerprint As String = String.Empty
    ''' <summary>
    ''' Reentrancy guard for RefreshUsbKeys. A second call made while a refresh is in progress
    ''' returns at once.
    ''' </summary>
    Private _isRefreshRunning As Boolean
    Private _installedVersionText As String = "Unbekannt"
    Private _availableVersionText As String = String.Empty
    Private _updateStatusText As String = "Prüfung läuft"
    ''' <summary>
    ''' Holds one of the strings assigned in the update code below: "Neutral", "Ready", "Attention"
    ''' or "Security".
    ''' </summary>
    Private _updateVisualState As String = "Neutral"
    Private _availableVersionVisibility As Visibility = Visibility.Collapsed
    Private _updateIconGlyph As String = "↻"
    ''' <summary>
    ''' Every settable property below uses the same pattern. It raises PropertyChanged only when the
    ''' value really changes, so assigning the same text each tick causes no rebinding.
    ''' </summary>
    Public Property StatusText As String
        Get
            Return _statusText
        End Get
        Set(value As String)
            If _statusText <> value Then
                _statusText = value
                OnPropertyChanged()
            End If
        End Set
    End Property


    Public Property InstalledVersionText As String
        Get
            Return _installedVersionText
        End Get
        Set(value As String)
            If _installedVersionText <> value Then
                _installedVersionText = value
                OnPropertyChanged()
            End If
        End Set
    End Property

    Public Property AvailableVersionText As String
        Get
            Return _availableVersionText
        End Get
        Set(value As String)
            If _availableVersionText <> value Then
                _availableVersionText = value
                OnPropertyChanged()
            End If
        End Set
    End Property

    Public Property UpdateStatusText As String
        Get
            Return _updateStatusText
        End Get
        Set(value As String)
            If _updateStatusText <> value Then
                _updateStatusText = value
                OnPropertyChanged()
            End If
        End Set
    End Property

    Public Property UpdateVisualState As String
        Get
            Return _updateVisualState
        End Get
        Set(value As String)
            If _updateVisualState <> value Then
                _updateVisualState = value
                OnPropertyChanged()
            End If
        End Set
    End Property

    Public Property AvailableVersionVisibility As Visibility
        Get
            Return _availableVersionVisibility
        End Get
        Set(value As Visibility)
            If _availableVersionVisibility <> value Then
                _availableVersionVisibility = value
                OnPropertyChanged()
            End If
        End Set
    End Property

    Public Property UpdateIconGlyph As String
        Get
            Return _updateIconGlyph
        End Get
        Set(value As String)
            If _updateIconGlyph <> value Then
                _updateIconGlyph = value
                OnPropertyChanged()
            End If
        End Set
    End Property
    Public Property EmptyStateVisibility As Visibility
        Get
            Return _emptyStateVisibility
        End Get
        Set(value As Visibility)
            If _emptyStateVisibility <> value Then
                _emptyStateVisibility = value
                OnPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Rebuilt from scratch on each RefreshUsbKeys. USB keys are added first, then valid device
    ''' keys.
    ''' </summary>
    Public ReadOnly Property Devices As New ObservableCollection(Of UsbDashboardDeviceItem)()
    Public ReadOnly Property QuickAccessItems As New ObservableCollection(Of DashboardQuickAccessItem)()
    Public ReadOnly Property QuickAccessOptions As New ObservableCollection(Of DashboardQuickAccessOption)()
    Public ReadOnly Property Drives As New ObservableCollection(Of DashboardDriveItem)()

    Private _driveEmptyVisibility As Visibility = Visibility.Collapsed
    Private _quickAccessEmptyVisibility As Visibility = Visibility.Collapsed
    ''' <summary>
    ''' The editor allows at most six favorites, a limit enforced by QuickAccessOption_Click and by
    ''' the Take(6) on save.
    ''' </summary>
    Private _quickAccessEditorHintText As String = "Bis zu 6 Favoriten auswählen."
    ''' <summary>
    ''' Joined FingerprintPart values from the last drive list shown. An unforced RefreshDriveUsage
    ''' skips rebuilding Drives when the new value equals this one.
    ''' </summary>
    Private _lastDriveFingerprint As String = String.Empty
    ''' <summary>
    ''' Starts at Date.MinValue so the first five-second check in the timer tick always passes.
    ''' </summary>
    Private _lastDriveRefreshUtc As Date = Date.MinValue

    Public Property DriveEmptyVisibility As Visibility
        Get
            Return _driveEmptyVisibility
        End Get
        Set(value As Visibility)
            If _driveEmptyVisibility <> value Then
                _driveEmptyVisibility = value
                OnPropertyChanged()
            End If
        End Set
    End Property

    Public Property QuickAccessEmptyVisibility As Visibility
        Get
            Return _quickAccessEmptyVisibility
        End Get
        Set(value As Visibility)
            If _quickAccessEmptyVisibility <> value Then
                _quickAccessEmptyVisibility = value
                OnPropertyChanged()
            End If
        End Set
    End Property

    Public Property QuickAccessEditorHintText As String
        Get
            Return _quickAccessEditorHintText
        End Get
        Set(value As String)
            If _quickAccessEditorHintText <> value Then
                _quickAccessEditorHintText = value
                OnPropertyChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Private data format for drag-and-drop. Drags carrying other data, such as files, fail
    ''' IsQuickAccessDrag and are refused.
    ''' </summary>
    Private Const QuickAccessDragDataFormat As String = "Heimdall.QuickAccess.ActionId"
    ''' <summary>
    ''' Mouse-down position relative to the view. A drag starts only once the pointer moves past the
    ''' system minimum drag distance from here.
    ''' </summary>
    Private _quickAccessDragStartPoint As Point
    Private _quickAccessDragSource As DashboardQuickAccessItem
    Private _quickAccessDragTargetButton As Button
    Private _isQuickAccessDragging As Boolean
    ''' <summary>
    ''' Set when a drag starts, so the Click that the button raises after the drag is swallowed
    ''' once. The next mouse-down resets it.
    ''' </summary>
    Private _suppressQuickAccessClick As Boolean

    Public Sub New()
        InitializeComponent()
        ' Bindings in the XAML resolve against this control's own properties and collections.
        DataContext = Me
        UpdateFooterVersion()
        ' Sets an immediate value; RefreshUpdateStatusAsync replaces it with the result of the
        ' update check.
        InstalledVersionText = UpdateCheckService.GetInstalledVersionText()
        LoadQuickAccessItems()

        ' Background priority puts ticks behind input and rendering. Because ticks run on the
        ' dispatcher thread, the handlers can change the bound collections directly.
        _usbRefreshTimer = New DispatcherTimer(DispatcherPriority.Background) With {
            .Interval = TimeSpan.FromSeconds(2)
        }
        AddHandler _usbRefreshTimer.Tick, AddressOf UsbRefreshTimer_Tick
    End Sub

    Private Sub UpdateFooterVersion()
        ' GetEntryAssembly can return Nothing, for example when the code is hosted by another
        ' process, hence the fallback to the executing assembly.
        Dim entryAssembly = Assembly.GetEntryAssembly()
        If entryAssembly Is Nothing Then
            entryAssembly = Assembly.GetExecutingAssembly()
        End If

        Dim version = entryAssembly.GetName().Version
        If version IsNot Nothing Then
            Dim versionText = $"{version.Major}.{version.Minor}"

            If version.Build > 0 OrElse version.Revision > 0 Then
                ' Math.Max guards against Build being -1, which Version uses for an undefined
                ' component.
                versionText &= $".{Math.Max(0, version.Build)}"
            End If

            If version.Revision > 0 Then
                versionText &= $".{version.Revision}"
            End If

            txtFooterVersion.Text = "Heimdall V" & versionText
        End If
    End Sub

    Private Sub UsbDashboardView_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        StopUsbAutoRefresh()
    End Sub

    Private Sub UsbDashboardView_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' IsVisibleChanged can fire before the control is loaded. In that case the Loaded handler
        ' starts the refresh instead.
        If IsVisible AndAlso IsLoaded Then
            StartUsbAutoRefresh()
        Else
            StopUsbAutoRefresh()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the tiles in the saved favorite order. Any saved id that no longer has a definition
    ''' is skipped quietly.
    ''' </summary>
    Private Sub LoadQuickAccessItems()
        QuickAccessItems.Clear()

        Dim definitions = DashboardQuickAccessService.GetDefinitions()
        ' Ids are matched ignoring case. Definitions must have unique ids under that comparison,
        ' because ToDictionary rejects duplicate keys.
        Dim definitionsById = definitions.ToDictionary(Function(d) d.ActionId, StringComparer.OrdinalIgnoreCase)

        For Each favoriteId In DashboardQuickAccessService.GetFavoriteIds()
            Dim definition As DashboardQuickAccessDefinition = Nothing
            If definitionsById.TryGetValue(favoriteId, definition) Then
                QuickAccessItems.Add(New DashboardQuickAccessItem() With {
                    .ActionId = definition.ActionId,
                    .Title = definition.Title,
                    .Category = definition.Category,
                    .IconGlyph = GetQuickAccessIconGlyph(definition.ActionId)
                })
            End If
        Next

        ' The empty hint is shown when no saved favorite resolved to a definition.
        QuickAccessEmptyVisibility = If(QuickAccessItems.Count = 0, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Shared Function GetQuickAccessIconGlyph(actionId As String) As String
        ' Null becomes an empty string, and the id is trimmed and lowercased before matching, so "
        ' Encrypt-File" selects the same glyph as "encrypt-file".
        Select Case If(actionId, String.Empty).Trim().ToLowerInvariant()
            Case "encrypt-file"
                Return ChrW(&HE72E)
            Case "decrypt-file"
                Return ChrW(&HE785)
            Case "browse-files"
                Return ChrW(&HE8B7)
            Case "file-information"
                Return ChrW(&HE946)
            Case "archive"
                Return ChrW(&HE8B7)
            Case "rewrap-file", "rewrap-archive"
                Return ChrW(&HE70F)
            Case "password-create"
                Return ChrW(&HE710)
            Case "password-manager"
                Return ChrW(&HE72E)
            Case "password-analysis"
                Return ChrW(&HE721)
            Case "notes"
                Return ChrW(&HE70B)
            Case "urls"
                Return ChrW(&HE71B)
            Case "text-encryption"
                Return ChrW(&HE8D2)
            Case "help-using-heimdall", "help-understanding-heimdall"
                Return ChrW(&HE897)
            Case "usb-key", "usb-manage"
                Return ChrW(&HE70C)
            Case "device-key"
                Return ChrW(&HE703)
            Case "profiles"
                Return ChrW(&HE716)
            Case "profile-password"
                Return ChrW(&HE72E)
            Case Else
                ' Ids not listed above get a shared settings glyph if they start with "settings-"
                ' (checked ignoring case), or a generic default glyph otherwise.
                If actionId IsNot Nothing AndAlso actionId.StartsWith("settings-", StringComparison.OrdinalIgnoreCase) Then
                    Return ChrW(&HE713)
                End If

                Return ChrW(&HE729)
        End Select
    End Function
    ''' <summary>
    ''' Builds one checkbox option per definition and pre-checks the current favorites, ignoring
    ''' case, before opening the popup.
    ''' </summary>
    Private Sub btnEditQuickAccess_Click(sender As Object, e As RoutedEventArgs)
        QuickAccessOptions.Clear()

        Dim selectedIds As New HashSet(Of String)(DashboardQuickAccessService.GetFavoriteIds(), StringComparer.OrdinalIgnoreCase)

        For Each definition In DashboardQuickAccessService.GetDefinitions()
            QuickAccessOptions.Add(New DashboardQuickAccessOption() With {
                .ActionId = definition.ActionId,
                .Title = definition.Title,
                .Category = definition.Category,
                .IsSelected = selectedIds.Contains(definition.ActionId)
            })
        Next

        UpdateQuickAccessEditorHint()
        popupQuickAccessEditor.IsOpen = True
    End Sub

    Private Sub QuickAccessOption_Click(sender As Object, e As RoutedEventArgs)
        Dim optionCheckBox = TryCast(sender, CheckBox)
        Dim [option] = TryCast(optionCheckBox?.DataContext, DashboardQuickAccessOption)

        If [option] IsNot Nothing Then
            ' The checkbox binding has already applied the new state when Click fires. Checking a
            ' seventh option therefore makes the count 7, and that option is unchecked again.
            If QuickAccessOptions.Where(Function(x) x.IsSelected).Count > 6 Then
                [option].IsSelected = False
                QuickAccessEditorHintText = "Maximal 6 Favoriten möglich."
            Else
                UpdateQuickAccessEditorHint()
            End If
        End If
    End Sub

    Private Sub UpdateQuickAccessEditorHint()
        Dim selectedCount = QuickAccessOptions.Where(Function(x) x.IsSelected).Count
        QuickAccessEditorHintText = selectedCount.ToString() & " von " & 6.ToString() & " Favoriten ausgewählt."
    End Sub
    Private Sub btnSaveQuickAccess_Click(sender As Object, e As RoutedEventArgs)
        ' Case-insensitive set of the ids checked in the editor. It is used to keep existing tiles
        ' that are still selected.
        Dim selectedIds As New HashSet(Of String)(
        QuickAccessOptions.Where(Function(x) x.IsSelected).Select(Function(x) x.ActionId),
        StringComparer.OrdinalIgnoreCase)

        Dim ids As New List(Of String)()

        ' 1. Vorhandene Reihenfolge bewahren
        For Each existingItem In QuickAccessItems
            If selectedIds.Contains(existingItem.ActionId) Then
                ids.Add(existingItem.ActionId)
            End If
        Next

        ' 2. Neue Favoriten ans Ende ergänzen
        For Each [option] In QuickAccessOptions
            ' New selections are appended in definition order. For example, existing [X, Y, Z]
            ' with Y unchecked and W checked saves as [X, Z, W].
            If [option].IsSelected AndAlso Not ids.Any(Function(id) String.Equals(id, [option].ActionId, StringComparison.OrdinalIgnoreCase)) Then
                ids.Add([option].ActionId)
            End If
        Next

        ' Take(6) caps the saved list even if more options were checked.
        DashboardQuickAccessService.SaveFavoriteIds(ids.Take(6))

        popupQuickAccessEditor.IsOpen = False
        ' Reloading from the service, rather than from the local list, makes the tiles show
        ' exactly what was persisted.
        LoadQuickAccessItems()
    End Sub
    ''' <summary>
    ''' Only closes the popup. Option changes are discarded because the next edit rebuilds
    ''' QuickAccessOptions from the saved favorites.
    ''' </summary>
    Private Sub btnCancelQuickAccess_Click(sender As Object, e As RoutedEventArgs)
        popupQuickAccessEditor.IsOpen = False
    End Sub

    Private Sub QuickAccessItem_Click(sender As Object, e As RoutedEventArgs)
        ' This is the Click that follows a drag. It is consumed once so that reordering a tile
        ' does not also run its action.
        If _suppressQuickAccessClick Then
            _suppressQuickAccessClick = False
            e.Handled = True
            Return
        End If

        Dim tileButton = TryCast(sender, Button)
        ' Each tile carries its action id in Tag. Navigation is delegated to the host MainWindow,
        ' and nothing happens if the view is hosted elsewhere.
        Dim actionId = TryCast(tileButton?.Tag, String)
        If String.IsNullOrWhiteSpace(actionId) Then Return

        Dim hostWindow = TryCast(Window.GetWindow(Me), MainWindow)
        If hostWindow IsNot Nothing Then
            hostWindow.NavigateFromDashboardQuickAccess(actionId)
        End If
    End Sub

    Private Sub QuickAccessItem_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim tileButton = TryCast(sender, Button)
        ' Records the potential drag source and start point. It also clears any leftover click
        ' suppression from an earlier drag.
        _quickAccessDragSource = TryCast(tileButton?.DataContext, DashboardQuickAccessItem)
        _quickAccessDragStartPoint = e.GetPosition(Me)
        _suppressQuickAccessClick = False
    End Sub

    Private Sub QuickAccessItem_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        If e.LeftButton <> MouseButtonState.Pressed OrElse _quickAccessDragSource Is Nothing OrElse _isQuickAccessDragging Then
            Return
        End If

        Dim currentPoint = e.GetPosition(Me)
        ' No drag starts until the pointer moves past the system drag threshold on at least one
        ' axis. Ordinary clicks stay clicks.
        If Math.Abs(currentPoint.X - _quickAccessDragStartPoint.X) < SystemParameters.MinimumHorizontalDragDistance AndAlso Math.Abs(currentPoint.Y - _quickAccessDragStartPoint.Y) < SystemParameters.MinimumVerticalDragDistance Then
            Return
        End If

        Dim tileButton = TryCast(sender, Button)
        If tileButton Is Nothing OrElse String.IsNullOrWhiteSpace(_quickAccessDragSource.ActionId) Then
            Return
        End If

        _isQuickAccessDragging = True
        _suppressQuickAccessClick = True
        ' Dims the dragged tile. The Finally block restores full opacity when the drag ends.
        tileButton.Opacity = 0.55

        Try
            Dim dragData As New DataObject()
            dragData.SetData(QuickAccessDragDataFormat, _quickAccessDragSource.ActionId)
            ' DoDragDrop blocks until the drop completes or is cancelled. The Finally block then
            ' resets all drag state, including the source and the highlight.
            DragDrop.DoDragDrop(tileButton, dragData, DragDropEffects.Move)
        Finally
            tileButton.Opacity = 1
            _isQuickAccessDragging = False
            _quickAccessDragSource = Nothing
            ClearQuickAccessDropHighlight()
        End Try
    End Sub

    Private Sub QuickAccessItem_DragOver(sender As Object, e As DragEventArgs)
        ' Refuses data that is not a quick-access drag, for example files dragged in from outside.
        If Not IsQuickAccessDrag(e.Data) Then
            e.Effects = DragDropEffects.None
            e.Handled = True
            Return
        End If

        Dim tileButton = TryCast(sender, Button)
        Dim targetItem = TryCast(tileButton?.DataContext, DashboardQuickAccessItem)
        Dim sourceActionId = TryCast(e.Data.GetData(QuickAccessDragDataFormat), String)

        ' A tile cannot be a drop target for itself. The comparison ignores case like the rest of
        ' the id handling.
        If targetItem Is Nothing OrElse String.Equals(targetItem.ActionId, sourceActionId, StringComparison.OrdinalIgnoreCase) Then
            ClearQuickAccessDropHighlight()
            e.Effects = DragDropEffects.None
            e.Handled = True
            Return
        End If

        ' The drop side is chosen by cursor half. On a 120-pixel-wide tile, X = 70 means insert
        ' after and X = 40 means insert before.
        Dim insertAfter = e.GetPosition(tileButton).X >= (tileButton.ActualWidth / 2)
        HighlightQuickAccessDropTarget(tileButton, insertAfter)

        e.Effects = DragDropEffects.Move
        e.Handled = True
    End Sub

    Private Sub QuickAccessItem_DragLeave(sender As Object, e As DragEventArgs)
        Dim tileButton = TryCast(sender, Button)
        ' Clears the highlight only when the pointer leaves the tile that is currently
        ' highlighted, so leaving some other element does not erase it.
        If tileButton IsNot Nothing AndAlso ReferenceEquals(tileButton, _quickAccessDragTargetButton) Then
            ClearQuickAccessDropHighlight()
        End If
    End Sub

    Private Sub QuickAccessItem_Drop(sender As Object, e As DragEventArgs)
        Dim tileButton = TryCast(sender, Button)
        Dim targetItem = TryCast(tileButton?.DataContext, DashboardQuickAccessItem)
        Dim sourceActionId = GetQuickAccessDragActionId(e.Data)

        ' Drops without a usable target or payload are marked handled and ignored.
        If tileButton Is Nothing OrElse targetItem Is Nothing OrElse String.IsNullOrWhiteSpace(sourceActionId) Then
            ClearQuickAccessDropHighlight()
            e.Handled = True
            Return
        End If

        ' Recomputes the side with the same half-width rule as DragOver, so the drop matches the
        ' highlight the user saw.
        Dim insertAfter = e.GetPosition(tileButton).X >= (tileButton.ActualWidth / 2)
        MoveQuickAccessItem(sourceActionId, targetItem, insertAfter)
        ClearQuickAccessDropHighlight()

        e.Effects = DragDropEffects.Move
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Accepting the drag over the panel area lets QuickAccessPanel_Drop receive drops that are not
    ''' on a tile.
    ''' </summary>
    Private Sub QuickAccessPanel_DragOver(sender As Object, e As DragEventArgs)
        If IsQuickAccessDrag(e.Data) Then
            e.Effects = DragDropEffects.Move
            e.Handled = True
        End If
    End Sub

    Private Sub QuickAccessPanel_Drop(sender As Object, e As DragEventArgs)
        Dim sourceActionId = GetQuickAccessDragActionId(e.Data)
        If String.IsNullOrWhiteSpace(sourceActionId) Then Return

        Dim sourceItem = QuickAccessItems.FirstOrDefault(Function(item) String.Equals(item.ActionId, sourceActionId, StringComparison.OrdinalIgnoreCase))
        If sourceItem Is Nothing Then Return

        ' Removing and re-adding moves the dragged favorite to the end of the list.
        QuickAccessItems.Remove(sourceItem)
        QuickAccessItems.Add(sourceItem)
        SaveQuickAccessOrder()
        ClearQuickAccessDropHighlight()

        e.Effects = DragDropEffects.Move
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Reorders within QuickAccessItems and then persists the new order. The source is removed
    ''' first, so the target index is read from the shortened list.
    ''' </summary>
    Private Sub MoveQuickAccessItem(sourceActionId As String, targetItem As DashboardQuickAccessItem, insertAfter As Boolean)
        Dim sourceItem = QuickAccessItems.FirstOrDefault(Function(item) String.Equals(item.ActionId, sourceActionId, StringComparison.OrdinalIgnoreCase))
        If sourceItem Is Nothing OrElse targetItem Is Nothing OrElse ReferenceEquals(sourceItem, targetItem) Then Return

        QuickAccessItems.Remove(sourceItem)

        Dim targetIndex = QuickAccessItems.IndexOf(targetItem)
        If targetIndex < 0 Then
            ' If the target vanished from the list, the source is appended rather than lost.
            QuickAccessItems.Add(sourceItem)
        Else
            ' Example: with [A, B, C, D], dropping A on the right half of C gives [B, C, D] after
            ' the removal. C is then at index 1, A is inserted at 2, and the result is [B, C, A,
            ' D].
            Dim insertIndex = targetIndex + If(insertAfter, 1, 0)
            ' Clamps the index to the valid insert range of 0 to Count.
            insertIndex = Math.Max(0, Math.Min(insertIndex, QuickAccessItems.Count))
            QuickAccessItems.Insert(insertIndex, sourceItem)
        End If

        SaveQuickAccessOrder()
    End Sub

    Private Sub SaveQuickAccessOrder()
        ' Saves the current tile order as the favorite id order, so the reordering survives a
        ' reload.
        DashboardQuickAccessService.SaveFavoriteIds(
            QuickAccessItems.Select(Function(item As DashboardQuickAccessItem) item.ActionId))
    End Sub

    Private Shared Function IsQuickAccessDrag(data As IDataObject) As Boolean
        Return data IsNot Nothing AndAlso data.GetDataPresent(QuickAccessDragDataFormat)
    End Function

    Private Shared Function GetQuickAccessDragActionId(data As IDataObject) As String
        If Not IsQuickAccessDrag(data) Then Return Nothing
        Return TryCast(data.GetData(QuickAccessDragDataFormat), String)
    End Function

    Private Sub HighlightQuickAccessDropTarget(targetButton As Button, insertAfter As Boolean)
        If targetButton Is Nothing Then Return

        ' Switching to a different tile clears the previous one first, so at most one tile is
        ' highlighted.
        If Not ReferenceEquals(targetButton, _quickAccessDragTargetButton) Then
            ClearQuickAccessDropHighlight()
            _quickAccessDragTargetButton = targetButton
        End If

        targetButton.BorderBrush = New SolidColorBrush(Color.FromRgb(108, 152, 200))
        ' The thicker edge marks where the item will land: a 3-pixel right edge for insert after,
        ' a 3-pixel left edge for insert before.
        targetButton.BorderThickness = If(insertAfter, New Thickness(1, 1, 3, 1), New Thickness(3, 1, 1, 1))
    End Sub

    Private Sub ClearQuickAccessDropHighlight()
        If _quickAccessDragTargetButton Is Nothing Then Return

        ' ClearValue removes the local values, so the border falls back to the style or template
        ' value instead of a fixed one.
        _quickAccessDragTargetButton.ClearValue(Control.BorderBrushProperty)
        _quickAccessDragTargetButton.ClearValue(Control.BorderThicknessProperty)
        _quickAccessDragTargetButton = Nothing
    End Sub

    Private Sub StartUsbAutoRefresh()
        If Not IsVisible Then Return

        ' The baseline fingerprint is taken before the refresh, so the first tick does not see a
        ' change and probe everything again.
        _lastUsbFingerprint = BuildDashboardFingerprint()
        RefreshUsbKeys()

        If Not _usbRefreshTimer.IsEnabled Then
            _usbRefreshTimer.Start()
        End If
    End Sub

    Private Sub StopUsbAutoRefresh()
        If _usbRefreshTimer IsNot Nothing AndAlso _usbRefreshTimer.IsEnabled Then
            _usbRefreshTimer.Stop()
        End If
    End Sub

    Private Sub UsbRefreshTimer_Tick(sender As Object, e As EventArgs)
        ' Stops polling if the view became hidden or unloaded without the matching event stopping
        ' the timer.
        If Not IsVisible OrElse Not IsLoaded Then
            StopUsbAutoRefresh()
            Return
        End If

        Dim currentFingerprint = BuildDashboardFingerprint()
        ' A changed set of removable drives or device key files triggers the full probe. That
        ' probe also forces a drive rescan, so the tick ends there.
        If Not String.Equals(currentFingerprint, _lastUsbFingerprint, StringComparison.Ordinal) Then
            _lastUsbFingerprint = currentFingerprint
            RefreshUsbKeys()
            Return
        End If

        ' With a two-second interval and no changes, this usually rescans drives on every third
        ' tick: at about 6 seconds after the previous scan, the first tick at 5 seconds or more.
        If (Date.UtcNow - _lastDriveRefreshUtc).TotalSeconds >= 5 Then
            RefreshDriveUsage()
        End If
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        ' Resets the baseline so the next tick does not repeat this manual refresh.
        _lastUsbFingerprint = BuildDashboardFingerprint()
        RefreshUsbKeys()
    End Sub

    Private Sub RefreshUsbKeys()
        If _isRefreshRunning Then Return

        _isRefreshRunning = True
        ' The list is rebuilt completely. If an exception is thrown partway through, only the
        ' items added before it remain.
        Devices.Clear()
        EmptyStateVisibility = Visibility.Collapsed

        Try
            Mouse.OverrideCursor = Cursors.Wait

            Dim usbKeyFiles = FindUsbKeyFiles()
            For Each keyFile In usbKeyFiles
                ' Every USB key file found becomes an item whatever the probe reports. Its
                ' CanLogin value decides whether the login command is enabled.
                Dim probe = AuthenticationService.ProbeUsbKey(keyFile)

                Dim item As New UsbDashboardDeviceItem(probe)
                ' The closure captures this particular item, so each entry's command logs in with
                ' its own key file.
                item.LoginCommand = New RelayCommand(Sub() LoginWithUsbKey(item), Function() item.CanLogin)

                Devices.Add(item)
            Next

            For Each keyFile In AuthenticationService.FindDeviceKeyFiles()
                Dim probe = AuthenticationService.ProbeDeviceKey(keyFile)
                ' Device key files are listed only when the probe returns a result and reports a
                ' valid key file.
                If probe Is Nothing OrElse Not probe.IsKeyFileValid Then Continue For

                Dim item As New UsbDashboardDeviceItem(probe)
                item.LoginCommand = New RelayCommand(Sub() LoginWithDeviceKey(item), Function() item.CanLogin)

                Devices.Add(item)
            Next

            EmptyStateVisibility = If(Devices.Count = 0, Visibility.Visible, Visibility.Collapsed)

            If Devices.Count = 0 Then
                StatusText = "Keine Heimdall-USB-Keys oder Geräte-Logins gefunden."
            Else
                Dim usbCount = Devices.Where(Function(d) Not d.IsDeviceLogin).Count
                Dim deviceLoginCount = Devices.Where(Function(d) d.IsDeviceLogin).Count
                Dim readyCount = Devices.Where(Function(d) d.CanLogin).Count
                Dim warningCount = Devices.Where(Function(d) d.HasSecurityWarning).Count
                ' Items neither ready nor warned count as unavailable, and that part of the text
                ' appears only when the number is positive. Example: 2 USB keys and 1 device
                ' login, with 2 ready and 1 warning, give "2 USB-Keys · 1 Geräte-Login · 2 bereit
                ' · 1 Sicherheitswarnung".
                Dim notReadyCount = Devices.Count - readyCount - warningCount

                Dim parts As New List(Of String)()

                If usbCount > 0 Then
                    parts.Add(If(usbCount = 1, "1 USB-Key", usbCount.ToString & " USB-Keys"))
                End If

                If deviceLoginCount > 0 Then
                    parts.Add(If(deviceLoginCount = 1, "1 Geräte-Login", deviceLoginCount.ToString & " Geräte-Logins"))
                End If

                parts.Add(readyCount.ToString & " bereit")

                If notReadyCount > 0 Then
                    parts.Add(notReadyCount.ToString & " nicht verfügbar")
                End If

                If warningCount > 0 Then
                    parts.Add(warningCount.ToString & " Sicherheitswarnung" & If(warningCount = 1, "", "en"))
                End If

                StatusText = String.Join(" · ", parts)
            End If

            ' Forced because the Heimdall-USB marking of each drive depends on the Devices list
            ' that was just rebuilt, even when the drive fingerprint is unchanged.
            RefreshDriveUsage(force:=True)
        Catch ex As Exception
            StatusText = "Dashboard konnte nicht aktualisiert werden."
            EmptyStateVisibility = If(Devices.Count = 0, Visibility.Visible, Visibility.Collapsed)
        Finally
            ' Always restores the normal cursor and releases the reentrancy guard, even after a
            ' failure.
            Mouse.OverrideCursor = Nothing
            _isRefreshRunning = False
        End Try
    End Sub

    Private Sub RefreshDriveUsage(Optional force As Boolean = False)
        Dim driveItems As New List(Of DashboardDriveItem)()

        Try
            For Each drive As DriveInfo In DriveInfo.GetDrives()
                ' Any drive that throws while being read, such as one removed mid-scan, is
                ' skipped. The rest are still listed.
                Try
                    If Not drive.IsReady Then Continue For
                    If drive.DriveType = DriveType.CDRom Then Continue For
                    ' Unready drives, optical drives and drives reporting no size are left out of
                    ' the usage list.
                    If drive.TotalSize <= 0 Then Continue For

                    Dim driveRoot = drive.RootDirectory.FullName
                    ' A drive is marked when it is removable and its root matches the DriveRoot of
                    ' a listed USB key whose key file is valid.
                    Dim isHeimdallUsb = drive.DriveType = DriveType.Removable AndAlso
                    Devices.Any(Function(item) Not item.IsDeviceLogin AndAlso
                    item.IsKeyFileValid AndAlso
                    String.Equals(item.DriveRoot, driveRoot, StringComparison.OrdinalIgnoreCase))

                    driveItems.Add(New DashboardDriveItem(drive, isHeimdallUsb))

                Catch
                End Try
            Next

            ' Sorting by name, ignoring case, makes both the displayed order and the fingerprint
            ' independent of enumeration order.
            driveItems = driveItems.OrderBy(Function(item) item.DriveName, StringComparer.OrdinalIgnoreCase).ToList()

            Dim fingerprint = String.Join(";", driveItems.[Select](Function(item) item.FingerprintPart))
            ' The time is stamped even when nothing changed, so the five-second throttle in the
            ' tick counts from the last scan, not the last change.
            _lastDriveRefreshUtc = Date.UtcNow

            If Not force AndAlso String.Equals(fingerprint, _lastDriveFingerprint, StringComparison.Ordinal) Then
                Return
            End If

            _lastDriveFingerprint = fingerprint
            Drives.Clear()

            For Each item In driveItems
                Drives.Add(item)
            Next

            DriveEmptyVisibility = If(Drives.Count = 0, Visibility.Visible, Visibility.Collapsed)
        Catch
            ' If drive enumeration itself fails, the list is cleared and the empty hint shown. The
            ' timestamp still moves so the tick does not retry immediately.
            _lastDriveRefreshUtc = Date.UtcNow
            Drives.Clear()
            DriveEmptyVisibility = Visibility.Visible
        End Try
    End Sub

    Private Function BuildDashboardFingerprint() As String
        ' The separator keeps the two parts apart, so a change in either one changes the combined
        ' string.
        Return BuildUsbFingerprint() & "||" & BuildDeviceKeyFingerprint()
    End Function

    Private Function BuildDeviceKeyFingerprint() As String
        Try
            ' Scans ApplicationData, then HeimdallFolderName, then DeviceKeysFolderName, including
            ' subfolders, for *.hdk files.
            Dim deviceKeyFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), HeimdallFolderName, DeviceKeysFolderName)
            If Not Directory.Exists(deviceKeyFolder) Then Return String.Empty

            Dim parts = Directory.GetFiles(deviceKeyFolder, "*.hdk", SearchOption.AllDirectories).
                        [Select](Function(filePath)
                                     Try
                                         Dim info As New FileInfo(filePath)
                                         ' Path, length and last-write ticks are combined, so
                                         ' rewriting a file in place also changes the fingerprint.
                                         ' A file that cannot be read contributes only its path.
                                         Return filePath & "|" & info.Length.ToString() & "|" & info.LastWriteTimeUtc.Ticks.ToString()
                                     Catch
                                         Return filePath
                                     End Try
                                 End Function).
                        OrderBy(Function(x) x).ToList()

            Return String.Join(";", parts)
        Catch
            Return String.Empty
        End Try
    End Function

    Private Function BuildUsbFingerprint() As String
        Try
            Dim parts = DriveInfo.GetDrives().
                Where(Function(d)
                          Try
                              ' Only removable drives that report ready are included. A drive that
                              ' throws while being queried is treated as absent.
                              Return d.DriveType = DriveType.Removable AndAlso d.IsReady
                          Catch
                              Return False
                          End Try
                      End Function).
                [Select](Function(d)
                             Dim rootDirectory = String.Empty
                             Dim volumeLabel = String.Empty
                             Dim totalSize = String.Empty

                             ' Each field is read separately, so a drive whose label or size
                             ' cannot be read still contributes what it can, for example "E:\||"
                             ' when only the root is readable.
                             Try
                                 rootDirectory = d.RootDirectory.FullName
                             Catch
                             End Try

                             Try
                                 volumeLabel = d.VolumeLabel
                             Catch
                             End Try

                             Try
                                 totalSize = d.TotalSize.ToString()
                             Catch
                             End Try

                             Return rootDirectory & "|" & volumeLabel & "|" & totalSize
                         End Function).
                OrderBy(Function(x) x).ToList()

            Return String.Join(";", parts)
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' The default key file comes first, then other *.huk files in the Heimdall folder, then *.huk
    ''' files in the drive root. The default file also matches *.huk, so paths are checked for
    ''' duplicates with case-insensitive comparison. With a three-letter pattern, GetFiles also
    ''' matches longer extensions that start with "huk".
    ''' </summary>
    Private Function FindUsbKeyFiles() As List(Of String)
        Dim result As New List(Of String)()

        Dim usbDrives = DriveInfo.GetDrives().
            Where(Function(d)
                      Try
                          Return d.IsReady AndAlso d.DriveType = DriveType.Removable
                      Catch
                          Return False
                      End Try
                  End Function).ToList()

        For Each drive In usbDrives
            ' Failures on one drive, such as a removal during the scan, skip only that drive.
            Try
                Dim heimdallFolder = Path.Combine(drive.RootDirectory.FullName, HeimdallFolderName)
                Dim primaryKeyPath = Path.Combine(heimdallFolder, UsbKeyFileName)

                If File.Exists(primaryKeyPath) Then
                    result.Add(primaryKeyPath)
                End If

                If Directory.Exists(heimdallFolder) Then
                    For Each keyFilePath In Directory.GetFiles(heimdallFolder, "*.huk", SearchOption.TopDirectoryOnly)
                        ' This is LINQ's Contains with a comparer. It skips paths already added,
                        ' ignoring case, so the default file found in the earlier step is not
                        ' listed twice.
                        If Not result.Contains(keyFilePath, StringComparer.OrdinalIgnoreCase) Then
                            result.Add(keyFilePath)
                        End If
                    Next
                End If

                ' Loose key files in the drive root are found as well, after those in the
                ' HeimdallFolderName folder.
                For Each keyFilePath In Directory.GetFiles(drive.RootDirectory.FullName, "*.huk", SearchOption.TopDirectoryOnly)
                    If Not result.Contains(keyFilePath, StringComparer.OrdinalIgnoreCase) Then
                        result.Add(keyFilePath)
                    End If
                Next
            Catch
            End Try
        Next

        Return result
    End Function

    Private Sub LoginWithUsbKey(item As UsbDashboardDeviceItem)
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.KeyFilePath) Then Return

        Dim errorMessage As String = Nothing

        Try
            ' Den Dashboard-Cursor sofort wegnehmen, damit kein Spinner über
            ' der Anmeldemaske hängen bleibt. Die Wait-Cursor der UI-Dialoge
            ' regeln ihren Cursor selbst an- und ab.
            Mouse.OverrideCursor = Nothing

            ' On success, the host window refreshes its login display before the list is probed
            ' again to show the new state.
            If AuthenticationService.LoginWithUsbKey(item.KeyFilePath, errorMessage) Then
                StatusText = "Anmeldung mit USB-Key erfolgreich."
                Dim hostWindow = TryCast(Window.GetWindow(Me), MainWindow)
                If hostWindow IsNot Nothing Then
                    hostWindow.RefreshLoginDisplay()
                End If
                RefreshUsbKeys()
            Else
                StatusText = "Anmeldung mit USB-Key nicht möglich: " & If(errorMessage, "Unbekannter Fehler")
                ' Cleared again before the modal warning, in case a cursor override was set during
                ' the login attempt.
                Mouse.OverrideCursor = Nothing

                HeimdallDialogService.ShowWarning(
                    "Heimdall USB-Login",
                    StatusText,
                    Nothing)
                ' The list is re-probed after a failed login as well, so the state of each entry
                ' is current.
                RefreshUsbKeys()
            End If
        Catch ex As Exception
            ' After an exception the list is not refreshed. Only the status text and an error
            ' dialog report the failure.
            StatusText = "Anmeldung mit USB-Key konnte nicht abgeschlossen werden."
            Mouse.OverrideCursor = Nothing
            HeimdallDialogService.ShowError(
                "Heimdall USB-Login",
                StatusText,
                Nothing)
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    Private Sub LoginWithDeviceKey(item As UsbDashboardDeviceItem)
        ' Same flow as LoginWithUsbKey, except that it calls the device key login and does not
        ' check for a blank key path first.
        If item Is Nothing Then Return

        Dim errorMessage As String = Nothing

        Try
            ' Analog zum USB-Key-Pendant: Vorab den Cursor wegnehmen.
            Mouse.OverrideCursor = Nothing

            If AuthenticationService.LoginWithDeviceKey(item.KeyFilePath, errorMessage) Then
                StatusText = "Anmeldung mit Geräte-Login erfolgreich."
                Dim hostWindow = TryCast(Window.GetWindow(Me), MainWindow)
                If hostWindow IsNot Nothing Then
                    hostWindow.RefreshLoginDisplay()
                End If
                RefreshUsbKeys()
            Else
                StatusText = "Anmeldung mit Geräte-Login nicht möglich: " & If(errorMessage, "Unbekannter Fehler")
                Mouse.OverrideCursor = Nothing

                HeimdallDialogService.ShowWarning(
                    "Heimdall Geräte-Login",
                    StatusText,
                    Nothing)
                RefreshUsbKeys()
            End If
        Catch ex As Exception
            StatusText = "Anmeldung mit Geräte-Login konnte nicht abgeschlossen werden."
            Mouse.OverrideCursor = Nothing
            HeimdallDialogService.ShowError(
                "Heimdall Geräte-Login",
                StatusText,
                Nothing)
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName fills in the calling property's name, so each setter raises the event for
    ''' itself without repeating the string.
    ''' </summary>
    Private Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Async Sub is used because this is an event handler. Exceptions after an Await are caught by
    ''' the Try block below and are not rethrown.
    ''' </summary>
    Private Async Sub btnUpdateNow_Click(sender As Object, e As RoutedEventArgs)
        Dim updateButton = TryCast(sender, Button)

        Try
            ' Disabled for the whole flow so repeated clicks cannot start overlapping checks or
            ' downloads. The Finally block re-enables it.
            If updateButton IsNot Nothing Then updateButton.IsEnabled = False

            UpdateStatusText = "Update wird vorbereitet"
            UpdateVisualState = "Neutral"
            UpdateIconGlyph = "↓"

            Dim result = Await UpdateCheckService.CheckAsync()

            If Not result.Success Then
                HeimdallDialogService.ShowWarning(
                    "Update-Prüfung nicht möglich",
                    "Die Update-Informationen konnten nicht geladen werden.",
                    If(result.ErrorMessage, String.Empty))

                ' Runs the normal status check again so the footer shows a consistent state after
                ' the warning.
                Await RefreshUpdateStatusAsync()
                Return
            End If

            ' A successful check without an update, or without a manifest, cannot continue to the
            ' download step.
            If Not result.IsUpdateAvailable OrElse result.Manifest Is Nothing Then
                HeimdallDialogService.ShowInformation(
                    "Heimdall-Update",
                    "Es ist keine neuere Heimdall-Version verfügbar.",
                    Nothing,
                    0)

                Await RefreshUpdateStatusAsync()
                Return
            End If

            UpdateStatusText = "Download läuft"
            UpdateVisualState = "Neutral"
            UpdateIconGlyph = "↓"

            Dim downloadResult = Await UpdateDownloadService.DownloadAndVerifyAsync(result.Manifest)

            ' If the download fails or cannot be verified, the flow stops before any installer is
            ' started.
            If Not downloadResult.Success Then
                UpdateStatusText = "Update fehlgeschlagen"
                UpdateVisualState = "Security"
                UpdateIconGlyph = "!"

                HeimdallDialogService.ShowError(
                    "Update konnte nicht vorbereitet werden",
                    "Das Update konnte nicht sicher vorbereitet werden. Die Update-Datei wird nicht ausgeführt.",
                    If(downloadResult.ErrorMessage, String.Empty))

                Return
            End If

            UpdateStatusText = "Update geprüft"
            UpdateVisualState = "Ready"
            UpdateIconGlyph = "✓"

            Dim installMessage =
        "Heimdall Security Suite " & result.AvailableVersion & " wurde erfolgreich heruntergeladen und überprüft." & Environment.NewLine & Environment.NewLine &
        "Für die Installation wird Heimdall beendet." & Environment.NewLine & Environment.NewLine &
        "Möchten Sie das Update jetzt installieren?"

            Dim installResult = HeimdallDialogService.Show(
        New HeimdallDialogOptions() With {
            .Title = "Update bereit zur Installation",
            .Message = installMessage,
            .DialogType = HeimdallDialogType.Question,
            .CustomButtons = New List(Of HeimdallDialogButtonDefinition)() From {
                New HeimdallDialogButtonDefinition("Später", HeimdallDialogResult.No),
                New HeimdallDialogButtonDefinition("Jetzt installieren", HeimdallDialogResult.Yes)
            },
            .DefaultResult = HeimdallDialogResult.Yes,
            .CancelResult = HeimdallDialogResult.No,
            .MinDialogWidth = 600,
            .MaxDialogWidth = 760
        })

            ' Anything other than an explicit Yes, including closing the dialog (mapped to No),
            ' postpones the install and keeps the downloaded state noted.
            If installResult.Result <> HeimdallDialogResult.Yes Then
                UpdateStatusText = "Installation verschoben"
                UpdateVisualState = "Attention"
                UpdateIconGlyph = "↓"
                Return
            End If

            ' UseShellExecute lets the operating system open the downloaded installer path with
            ' its associated handler.
            Process.Start(New ProcessStartInfo() With {
        .FileName = downloadResult.InstallerPath,
        .UseShellExecute = True
    })

            ' Shuts the application down after the installer starts.
            Application.Current.Shutdown()

        Catch ex As Exception
            UpdateStatusText = "Update fehlgeschlagen"
            UpdateVisualState = "Security"
            UpdateIconGlyph = "!"

            HeimdallDialogService.ShowError(
                "Heimdall-Update",
                "Das Heimdall-Update konnte nicht gestartet werden.",
                ex.Message)
        Finally
            If updateButton IsNot Nothing Then updateButton.IsEnabled = True
        End Try
    End Sub
    ''' <summary>
    ''' The auto refresh starts before the update check is awaited, so device listing does not wait
    ''' on the network check.
    ''' </summary>
    Private Async Sub UsbDashboardView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        StartUsbAutoRefresh()
        Await RefreshUpdateStatusAsync()
    End Sub
    Private Async Function RefreshUpdateStatusAsync() As Task
        ' Resets every update field to a "checking" state before the await, so values from a
        ' previous check are not shown while the new one runs.
        InstalledVersionText = UpdateCheckService.GetInstalledVersionText()
        AvailableVersionText = String.Empty
        AvailableVersionVisibility = Visibility.Collapsed

        UpdateStatusText = "Prüfung läuft"
        UpdateVisualState = "Neutral"
        UpdateIconGlyph = "↻"

        Dim result = Await UpdateCheckService.CheckAsync()
        ' The installed version reported by the check replaces the locally read text.
        InstalledVersionText = result.InstalledVersion

        If Not result.Success Then
            UpdateStatusText = "Prüfung nicht möglich"
            UpdateVisualState = "Neutral"
            UpdateIconGlyph = "?"
            AvailableVersionVisibility = Visibility.Collapsed
        ElseIf result.IsUpdateAvailable Then
            AvailableVersionText = result.AvailableVersion
            AvailableVersionVisibility = Visibility.Visible
            UpdateStatusText = "Update verfügbar"
            UpdateVisualState = "Attention"
            UpdateIconGlyph = "↓"
        Else
            UpdateStatusText = "Aktuell"
            UpdateVisualState = "Ready"
            UpdateIconGlyph = "✓"
            AvailableVersionVisibility = Visibility.Collapsed
        End If
    End Function

End Class
