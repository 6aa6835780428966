' Logs the user out after the configured idle time. A one-second DispatcherTimer and WPF input
' preprocessing both drive Evaluate, which compares the clock against the last recorded activity.
' Session, settings and operation events raised by other services are marshalled onto the UI
' thread through Dispatch, so all state is touched only on that thread. If the limit is reached
' while a critical operation runs, the logout is marked pending and retried on later evaluations;
' otherwise the logout action runs once and the session is cleared. The service must be created
' and disposed on the dispatcher's thread.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports WPFLernenUI.Heimdall.Core

Namespace Services
	''' <summary>
	''' Erzwingt die konfigurierte Heimdall-Inaktivitätszeit.
	''' </summary>
	Public NotInheritable Class SessionTimeoutService
		Implements IDisposable

		Private ReadOnly _dispatcher As Dispatcher
		Private ReadOnly _timer As DispatcherTimer
		Private ReadOnly _logout As Action
		''' <summary>
		''' Millisecond tick source, injectable for tests; the default Environment.TickCount64 is
		''' unaffected by changes to the wall clock.
		''' </summary>
		Private ReadOnly _clock As Func(Of Long)
		Private _lastActivity As Long
		Private _timeoutMinutes As Integer
		Private _active As Boolean
		''' <summary>
		''' Set when the idle limit has passed but the logout is deferred; while it is set, new
		''' input does not reset the idle time.
		''' </summary>
		Private _pending As Boolean
		''' <summary>
		''' Re-entrancy gate while the logout action runs, so nested calls from that action return
		''' early.
		''' </summary>
		Private _loggingOut As Boolean
		Private _disposed As Boolean
		Private _lastMousePosition As Point?
		''' <summary>Erlaubt vorübergehend, die Sitzung über den konfigurierten Inaktivitäts-Timeout hinaus offen zu halten.</summary>
		Private _temporaryStayLoggedIn As Boolean

		''' <summary>True nur, wenn eine aktive Sitzung vorliegt und der 'Angemeldet bleiben'-Schalter eingeschaltet ist.</summary>
		Public ReadOnly Property TemporaryStayLoggedIn As Boolean
			Get
				Return _temporaryStayLoggedIn AndAlso _active AndAlso SessionManager.IsLoggedIn
			End Get
		End Property

		''' <summary>Schaltet den 'Angemeldet bleiben'-Schalter für die aktive Sitzung ein oder aus. Nur im UI-Thread aufrufen.</summary>
		Public Function SetTemporaryStayLoggedIn(enabled As Boolean) As Boolean
			_dispatcher.VerifyAccess()
			If _disposed OrElse _loggingOut Then Return False
			' Enabling is refused while a logout is pending, so the switch cannot cancel a logout
			' that is already due.
			If enabled AndAlso (Not _active OrElse Not SessionManager.IsLoggedIn OrElse _pending) Then Return False

			_temporaryStayLoggedIn = enabled
			' Resetting activity here means that switching off starts a fresh idle window instead
			' of logging out at once on stale idle time.
			_lastActivity = _clock.Invoke()
			If Not enabled Then Evaluate()
			Return True
		End Function

		Friend Sub New(dispatcher As Dispatcher, logout As Action, Optional clock As Func(Of Long) = Nothing)
			If dispatcher Is Nothing Then Throw New ArgumentNullException(NameOf(dispatcher))
			If logout Is Nothing Then Throw New ArgumentNullException(NameOf(logout))
			_dispatcher = dispatcher
			_dispatcher.VerifyAccess()
			_logout = logout
			_clock = If(clock, Function() Environment.TickCount64)
			' A value of 0 disables the timeout (see Evaluate).
			_timeoutMinutes = HeimdallSettingsService.Load().SessionTimeoutMinutes
			_active = SessionManager.IsLoggedIn
			_lastActivity = _clock.Invoke()
			_timer = New DispatcherTimer(DispatcherPriority.Normal, dispatcher) With {.Interval = TimeSpan.FromSeconds(1.0)}
			AddHandler _timer.Tick, AddressOf TimerTick
			AddHandler InputManager.Current.PreProcessInput, AddressOf OnInput
			AddHandler SessionManager.SessionStarted, AddressOf SessionStarted
			AddHandler SessionManager.SessionEnding, AddressOf SessionEnding
			AddHandler HeimdallSettingsService.SettingsSaved, AddressOf SettingsSaved
			AddHandler HeimdallOperationService.OperationsChanged, AddressOf OperationsChanged
			_timer.Start()
		End Sub

		Public ReadOnly Property State As SessionTimeoutState
			Get
				' Pending takes precedence, so the UI shows a deferred logout even while the
				' critical operation is still running.
				If _pending Then Return SessionTimeoutState.LogoutPending
				If HeimdallOperationService.IsCriticalOperationActive Then Return SessionTimeoutState.CriticalOperation
				Return SessionTimeoutState.Normal
			End Get
		End Property

		Private Sub Dispatch(action As Action)
			If _disposed Then Return
			' Runs inline on the UI thread; from other threads the action is queued, and it is
			' dropped once dispatcher shutdown has begun.
			If _dispatcher.CheckAccess() Then action() : Return
			If Not _dispatcher.HasShutdownStarted Then _dispatcher.BeginInvoke(DispatcherPriority.Normal, action)
		End Sub

		Private Sub SessionStarted()
			Dispatch(Sub()
						 If _disposed Then Return
						 _active = True
						 _temporaryStayLoggedIn = False
						 _pending = False
						 _lastActivity = _clock.Invoke()
					 End Sub)
		End Sub

		Private Sub SessionEnding(reason As SessionEndReason)
			Dispatch(Sub()
						 _active = False
						 _temporaryStayLoggedIn = False
						 _pending = False
					 End Sub)
		End Sub

		Private Sub SettingsSaved(minutes As Integer)
			Dispatch(Sub()
						 _timeoutMinutes = minutes
						 ' Disabling the timeout cancels a deferred logout.
						 If minutes = 0 Then _pending = False
						 ' Die neue Zahl darf bereits verstrichene Leerlaufzeit nicht unerlaubt verlängern.
						 Evaluate()
					 End Sub)
		End Sub

		Private Sub OperationsChanged()
			Dispatch(AddressOf Evaluate)
		End Sub

		Private Sub TimerTick(sender As Object, e As EventArgs)
			Evaluate()
		End Sub

		Private Sub OnInput(sender As Object, e As PreProcessInputEventArgs)
			' Captured before handling so that input which itself triggers the logout is cancelled
			' and does not reach the UI afterwards.
			Dim deliverable = _active
			Dim inputEvent = CType(e.StagingItem.Input, RoutedEventArgs).RoutedEvent
			If inputEvent Is Keyboard.PreviewKeyDownEvent OrElse inputEvent Is Mouse.PreviewMouseDownEvent OrElse inputEvent Is Mouse.PreviewMouseWheelEvent OrElse inputEvent Is Stylus.PreviewStylusDownEvent OrElse inputEvent Is Stylus.PreviewStylusMoveEvent Then
				NotifyActivity()
			ElseIf inputEvent Is Mouse.PreviewMouseMoveEvent Then
				Dim position = Mouse.GetPosition(Nothing)
				' Only a real change of position counts, so repeated move events without movement
				' do not keep the session alive.
				If Not _lastMousePosition.HasValue OrElse position <> _lastMousePosition.Value Then
					_lastMousePosition = position
					NotifyActivity()
				End If
			End If
			If deliverable AndAlso Not _active Then e.Cancel()
		End Sub

		Friend Sub NotifyActivity()
			If _disposed OrElse Not _active OrElse _loggingOut Then Return
			Evaluate()
			' Evaluate runs first so that an already expired limit is acted on before this input
			' refreshes the timestamp.
			If _active AndAlso Not _pending Then _lastActivity = _clock.Invoke()
		End Sub

		Friend Sub Evaluate()
			If _disposed OrElse _loggingOut OrElse Not _active Then Return
			If Not SessionManager.IsLoggedIn Then
				_active = False
				_pending = False
				_temporaryStayLoggedIn = False
				Return
			End If
			' Ein kurzfristig eingeschalteter 'Angemeldet bleiben'-Schalter verlängert die Sitzung unbefristet.
			If _temporaryStayLoggedIn OrElse _timeoutMinutes = 0 Then Return
			' Example: with 15 minutes the limit is 900000 ms; at 899999 ms idle this returns, and
			' at 900000 ms it proceeds. Once the logout is pending, the time check is skipped, so
			' each later tick or operation change retries the logout.
			If Not _pending AndAlso _clock.Invoke() - _lastActivity < _timeoutMinutes * 60000L Then Return

			_pending = True
			' Dasselbe Timeslice kann den Timer- und Raw-Input-Zweig parallel erreichen; der UI-Thread serialisiert,
			' und dieses Gate stellt sicher, dass maximal ein Logout ausgelöst wird.
			If HeimdallOperationService.IsCriticalOperationActive Then Return
			_loggingOut = True
			Try
				_logout.Invoke()
			Catch ex As Exception
			Finally
				' Whether the logout action succeeds, throws or leaves the session open, the
				' session is cleared with reason Timeout and the service becomes inactive.
				If SessionManager.IsLoggedIn Then SessionManager.Clear(SessionEndReason.Timeout)
				_active = False
				_pending = False
				_loggingOut = False
			End Try
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			' Static events hold references to this instance until they are removed here, and
			' InputManager.Current belongs to the calling thread, so this must run on the UI
			' thread.
			_dispatcher.VerifyAccess()
			If _disposed Then Return
			_disposed = True
			_timer.Stop()
			RemoveHandler _timer.Tick, AddressOf TimerTick
			RemoveHandler InputManager.Current.PreProcessInput, AddressOf OnInput
			RemoveHandler SessionManager.SessionStarted, AddressOf SessionStarted
			RemoveHandler SessionManager.SessionEnding, AddressOf SessionEnding
			RemoveHandler HeimdallSettingsService.SettingsSaved, AddressOf SettingsSaved
			RemoveHandler HeimdallOperationService.OperationsChanged, AddressOf OperationsChanged
		End Sub
	End Class
End Namespace
