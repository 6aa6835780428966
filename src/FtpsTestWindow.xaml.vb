' Checks an FTPS account end to end: it connects and lists a remote folder, uploads a small
' timestamped text file, then deletes that file again. The button handler runs these three steps
' on a worker thread, and each step runs only if the one before succeeded; the first failure logs
' details and ends the run. Every FTP call goes through one request factory that applies the fixed
' host, credentials and TLS settings, after paths are made absolute and slash-separated. Log lines
' are passed back to the UI thread and added to the list with a local timestamp.
Imports System.Globalization
Imports System.IO
Imports System.Net

Public Class FtpsTestWindow

    ' ==========================================================
    ' BEKANNTE / GETESTETE FTP-ZUGANGSDATEN
    ' ==========================================================
    Private Const TestHost As String = "ftp.testserver.example"
    Private Const TestPort As Integer = 21

    Private Const TestUserName As String = "ftp_testuser"
    Private Const TestPassword As String = "<FTP_PASSWORD>"

    Private Const TestRemoteFolder As String = ""

    ' Verbindung = FTPS / FTP mit TLS.
    Private Const UseTls As Boolean = True
    ''' <summary>
    ''' Computed once when the window is created, so repeated runs in the same window reuse this
    ''' name; the timestamp is UTC, to the second.
    ''' </summary>
    Private ReadOnly TestFileName As String =
        "_heimdall_ftps_test_" & Date.UtcNow.ToString("yyyyMMdd_HHmmss") & ".txt"

    Public Sub New()
        InitializeComponent()
        ' Fills the display fields from the constants; the password is not copied into any field.
        FillInfo()
    End Sub

    Private Sub FillInfo()
        txtHost.Text = TestHost
        txtPort.Text = TestPort.ToString(CultureInfo.InvariantCulture)
        txtUser.Text = TestUserName
        txtTls.Text = "Ja, FTPS / SSL-TLS"
        txtRemoteFolder.Text = TestRemoteFolder
        txtTestFile.Text = TestFileName
    End Sub

    ' ==========================================================
    ' EVENTS
    ' ==========================================================
    Private Sub btnClearLog_Click(sender As Object, e As RoutedEventArgs)
        lstLog.Items.Clear()
    End Sub

    Private Async Sub btnRunTest_Click(sender As Object, e As RoutedEventArgs)
        ' Both buttons stay disabled while the worker runs, so a second test or a clear cannot
        ' overlap with logging; the Finally block enables them again even if the worker throws.
        btnRunTest.IsEnabled = False
        btnClearLog.IsEnabled = False
        lstLog.Items.Clear()

        Try
            ' The FTP calls block for up to their timeouts, so they run on a thread pool thread;
            ' the await resumes on the UI thread for the Finally block.
            Await Threading.Tasks.Task.Run(AddressOf RunFullFtpsTest)
        Finally
            btnRunTest.IsEnabled = True
            btnClearLog.IsEnabled = True
        End Try
    End Sub

    ' ==========================================================
    ' HAUPTTEST
    ' ==========================================================
    Private Sub RunFullFtpsTest()
        Log("FTPS-Test gestartet.")
        Log("Host: " & TestHost)
        Log("Port: " & TestPort)
        Log("Benutzer: " & TestUserName)
        Log("Remote-Ordner: " & TestRemoteFolder)
        Log("TLS: aktiv")
        Log("")

        ' Only a null, empty or whitespace password is rejected here; nothing else is checked
        ' before connecting.
        If String.IsNullOrWhiteSpace(TestPassword) Then
            LogFail("Kein Passwort eingetragen. Bitte TestPassword im VB-Code setzen.")
            Exit Sub
        End If

        ' Both paths are built once and reused, so the upload and the delete target the same
        ' remote file.
        Dim remoteFolder = NormalizeRemoteFolder(TestRemoteFolder)
        Dim remoteTestPath = CombineRemotePath(remoteFolder, TestFileName)

        ' ------------------------------------------------------
        ' Schritt 1: Anmelden + Remote-Ordner lesen
        ' ------------------------------------------------------
        LogStep("1", "Verbinden und Remote-Ordner lesen")

        Try
            ' The listing also serves as the login check: a login, TLS or path error throws here
            ' and ends the test before anything is written.
            Dim entries = ListDirectory(remoteFolder)

            LogOk("Verbindung erfolgreich. Remote-Ordner konnte gelesen werden.")
            Log("Einträge gefunden: " & entries.Count.ToString(CultureInfo.InvariantCulture))
        Catch ex As Exception
            LogFail("Verbinden fehlgeschlagen.")
            LogException(ex)
            Log("")
            Log("Hinweise:")
            Log("- Prüfen: Benutzername und FTP/FTPS-Passwort.")
            Log("- Prüfen: Port 21 und TLS aktiv.")
            Log("- Prüfen: Remote-Ordner existiert exakt so: " & remoteFolder)
            Exit Sub
        End Try


        Log("")
        ' ------------------------------------------------------
        ' Schritt 2: Testdatei schreiben
        ' ------------------------------------------------------
        LogStep("2", "Testdatei schreiben")

        Try
            Dim fileContent =
                "Heimdall FTPS Test" & Environment.NewLine &
                "UTC: " & Date.UtcNow.ToString("O") & Environment.NewLine &
                "Diese Datei sollte nach dem Test automatisch gelöscht werden." & Environment.NewLine

            UploadTextFile(remoteTestPath, fileContent)

            LogOk("Testdatei geschrieben: " & remoteTestPath)
        Catch ex As Exception
            LogFail("Schreiben fehlgeschlagen.")
            LogException(ex)
            Exit Sub
        End Try

        Log("")

        ' ------------------------------------------------------
        ' Schritt 3: Testdatei löschen
        ' ------------------------------------------------------
        LogStep("3", "Testdatei löschen")

        Try
            ' Runs only after a successful upload; if it fails, the file stays on the server,
            ' which is why the full path is logged below.
            DeleteFile(remoteTestPath)

            LogOk("Testdatei gelöscht.")
        Catch ex As Exception
            LogFail("Löschen fehlgeschlagen.")
            LogException(ex)
            Log("Bitte ggf. manuell löschen: " & remoteTestPath)
            Exit Sub
        End Try

        Log("")
        LogOk("FTPS-Test vollständig erfolgreich.")
    End Sub

    ' ==========================================================
    ' FTP-OPERATIONEN
    ' ==========================================================
    Private Function ListDirectory(remoteFolder As String) As List(Of String)
        Dim uri = BuildFtpUri(remoteFolder)

        Using response = CType(CreateFtpRequest(uri, WebRequestMethods.Ftp.ListDirectory).GetResponse(), FtpWebResponse)

            Using stream = response.GetResponseStream()
                Using reader As New StreamReader(stream, System.Text.Encoding.UTF8)

                    Dim items As New List(Of String)

                    ' Reads until the end of the stream, so an empty folder gives an empty list
                    ' and a logged count of 0.
                    While Not reader.EndOfStream
                        items.Add(reader.ReadLine())
                    End While

                    Return items
                End Using
            End Using
        End Using
    End Function

    Private Sub UploadTextFile(remoteFilePath As String, content As String)
        Dim bytes = System.Text.Encoding.UTF8.GetBytes(content)

        Dim uri = BuildFtpUri(remoteFilePath)

        Dim request = CreateFtpRequest(uri, WebRequestMethods.Ftp.UploadFile)
        ' This is the UTF-8 byte count, not the character count: "ö" is one character but two
        ' bytes.
        request.ContentLength = bytes.Length

        ' The body has to be written and the stream closed before GetResponse below, which
        ' finishes the transfer.
        Using stream = request.GetRequestStream()
            stream.Write(bytes, 0, bytes.Length)
        End Using

        Using response = CType(request.GetResponse(), FtpWebResponse)
            ' Nur Response verwenden, damit Exceptions bereits hier auftreten.
        End Using
    End Sub

    Private Sub DeleteFile(remoteFilePath As String)
        Dim uri = BuildFtpUri(remoteFilePath)

        Using response = CType(CreateFtpRequest(uri, WebRequestMethods.Ftp.DeleteFile).GetResponse(), FtpWebResponse)
            ' Nur Response verwenden, damit Exceptions bereits hier auftreten.
        End Using
    End Sub

    Private Function CreateFtpRequest(uri As Uri, method As String) As FtpWebRequest
        Dim request = CType(WebRequest.Create(uri), FtpWebRequest)

        request.Method = method
        request.Credentials = New NetworkCredential(TestUserName, TestPassword)

        ' With EnableSsl, FtpWebRequest asks the server for TLS on the normal control connection.
        request.EnableSsl = UseTls
        request.UsePassive = True
        request.UseBinary = True
        ' Without keep-alive, each request opens its own connection and closes it after the
        ' response, so the three steps share no session.
        request.KeepAlive = False

        ' Both values are in milliseconds (20 seconds): one for getting the response, one for each
        ' read or write on the data stream.
        request.Timeout = 20000
        request.ReadWriteTimeout = 20000

        Return request
    End Function

    Private Function BuildFtpUri(remotePath As String) As Uri
        Dim path = NormalizeRemotePath(remotePath)

        ' The normalized path already starts with "/", so the URI path is absolute on the host.
        Dim builder As New UriBuilder("ftp", TestHost, TestPort, path)
        Return builder.Uri
    End Function

    Private Function NormalizeRemoteFolder(path As String) As String
        ' A blank or whitespace folder maps to the server root.
        If String.IsNullOrWhiteSpace(path) Then Return "/"

        Dim p = path.Trim().Replace("\", "/")

        If Not p.StartsWith("/") Then
            p = "/" & p
        End If

        ' Example: " data\in/ " becomes "data/in/", then "/data/in/", then "/data/in"; a lone "/"
        ' keeps its slash because of the length check.
        If p.Length > 1 AndAlso p.EndsWith("/") Then
            p = p.TrimEnd("/"c)
        End If

        Return p
    End Function

    Private Function NormalizeRemotePath(path As String) As String
        ' Unlike NormalizeRemoteFolder, this keeps a trailing slash, so file paths pass through
        ' unchanged apart from separators and the leading slash.
        If String.IsNullOrWhiteSpace(path) Then Return "/"

        Dim p = path.Trim().Replace("\", "/")

        If Not p.StartsWith("/") Then
            p = "/" & p
        End If

        Return p
    End Function

    Private Function CombineRemotePath(folder As String, fileName As String) As String
        ' Example: folder "/" gives "" and then "/name.txt"; folder "data\" gives "/data" and then
        ' "/data/name.txt".
        Return NormalizeRemoteFolder(folder).TrimEnd("/"c) & "/" & fileName.TrimStart("/"c)
    End Function

    ' ==========================================================
    ' LOGGING
    ' ==========================================================
    Private Sub LogStep(stepNo As String, text As String)
        Log("[" & stepNo & "] " & text)
    End Sub

    Private Sub LogOk(text As String)
        Log("OK  " & text)
    End Sub

    Private Sub LogFail(text As String)
        Log("FEHLER  " & text)
    End Sub

    Private Sub LogException(ex As Exception)
        Dim current = ex

        ' Walks the whole InnerException chain, so wrapped causes such as TLS errors are logged
        ' too.
        While current IsNot Nothing
            Log(current.GetType().Name & ": " & current.Message)

            Dim webEx = TryCast(current, WebException)
            If webEx IsNot Nothing Then
                ' The response is present only if the server replied; its numeric code and text
                ' show why the server refused the request.
                Dim resp = TryCast(webEx.Response, FtpWebResponse)
                If resp IsNot Nothing Then
                    Log("FTP Status: " &
                        CInt(resp.StatusCode).ToString(CultureInfo.InvariantCulture) &
                        " / " &
                        resp.StatusDescription.Trim())
                End If
            End If

            current = current.InnerException
        End While
    End Sub

    Private Sub Log(message As String)
        ' Invoke waits until the UI thread has added the line, so log lines from the worker keep
        ' their order.
        Dispatcher.Invoke(Sub()
                              lstLog.Items.Add(Date.Now.ToString("HH:mm:ss") & "  " & message)
                              ' Scrolls to the newest entry so the latest step stays visible.
                              lstLog.ScrollIntoView(lstLog.Items(lstLog.Items.Count - 1))
                          End Sub)
    End Sub
End Class
