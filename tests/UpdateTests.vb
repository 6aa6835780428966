Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.Json
Imports WPFLernenUI.Heimdall.Core
Imports Xunit

''' <summary>
''' The dashboard's update check and download against the stand-in update server that
''' tests/servers.sh starts (stubs/update-server, https://updates.example on 127.0.0.1).
''' </summary>
Public Class UpdateTests

    <Fact>
    Public Async Function CheckReadsTheServedManifestAndTheDownloadIsVerified() As Task
        ' Walks five directories up from the test binary's folder to the repository's stubs tree,
        ' so the expected manifest is exactly the file the server hands out; this depends on the
        ' build output depth.
        Dim servedPath = Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "update-server", "Heimdall", "Update", "update.json")
        Dim served = JsonDocument.Parse(File.ReadAllText(servedPath)).RootElement

        Dim check = Await UpdateCheckService.CheckAsync()

        Assert.True(check.Success, check.ErrorMessage)
        Assert.Equal(served.GetProperty("version").GetString(), check.AvailableVersion)
        ' The flag must agree with a System.Version comparison: a served 2.1.0 against an
        ' installed 2.0.5 gives True, and equal versions give False.
        Assert.Equal(System.Version.Parse(check.AvailableVersion) > System.Version.Parse(UpdateCheckService.GetInstalledVersionText()), check.IsUpdateAvailable)

        Dim download = Await UpdateDownloadService.DownloadAndVerifyAsync(check.Manifest)

        Assert.True(download.Success, download.ErrorMessage)
        ' Convert.ToHexString yields uppercase hex, so the comparison ignores case.
        Assert.Equal(check.Manifest.Sha256, Convert.ToHexString(SHA256.HashData(File.ReadAllBytes(download.InstallerPath))), ignoreCase:=True)

        ' Overwrites the expected hash and retries; the test expects refusal and that the
        ' installer verified just before is gone.
        check.Manifest.Sha256 = New String("0"c, 64)
        Dim refused = Await UpdateDownloadService.DownloadAndVerifyAsync(check.Manifest)

        Assert.False(refused.Success)
        Assert.False(File.Exists(download.InstallerPath))
    End Function

End Class
