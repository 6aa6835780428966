Imports System.Threading

Class Application

    ' A second start finds the mutex taken, sets the event and exits; the running instance waits
    ' on that event and brings its main window to the front.
    Private Const InstanceName As String = "Local\HeimdallSingleInstance"
    Private _instanceMutex As Mutex
    Private _secondStartSignal As EventWaitHandle

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Dim isFirstInstance As Boolean
        _instanceMutex = New Mutex(True, InstanceName, isFirstInstance)
        _secondStartSignal = New EventWaitHandle(False, EventResetMode.AutoReset, InstanceName & "_Show")
        If Not isFirstInstance Then
            _secondStartSignal.Set()
            Shutdown()
            Return
        End If

        Dim window As New Global.WPFLernenUI.Heimdall.MainWindow()
        MainWindow = window
        window.Show()
        ThreadPool.RegisterWaitForSingleObject(_secondStartSignal,
                                               Sub(state, timedOut) window.RestoreFromSecondInstance(),
                                               Nothing, Timeout.Infinite, False)
    End Sub

End Class
