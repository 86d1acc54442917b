Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json.Linq

''' <summary>
''' Starts stubs/ExternalServices on a free port with a fresh data folder, and points the settings
''' that name it (SENDGRID_HOST, CURL_BASE_REQUEST, CURL_ROOT) at that port for the test.
''' </summary>
Public Class ExternalStandIn
    Implements IDisposable

    Public ReadOnly Property BaseUrl As String
    Public ReadOnly Property DataDir As String
    Private ReadOnly loProcess As Process

    Public Sub New()
        Dim loListener As New TcpListener(IPAddress.Loopback, 0)
        loListener.Start()
        Dim liPort = CType(loListener.LocalEndpoint, IPEndPoint).Port
        loListener.Stop()

        DataDir = Path.Combine(Path.GetTempPath(), "galtelio-tests", "external-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(DataDir)
        Dim lcExe = Path.Combine(TestApp.RepoRoot(), "stubs", "ExternalServices", "bin", "Debug", "net48", "ExternalServices.exe")
        loProcess = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}""", lcExe, liPort, DataDir)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        BaseUrl = "http://127.0.0.1:" & liPort

        Using loClient As New HttpClient()
            For liTry = 1 To 100
                Try
                    If loClient.GetAsync(BaseUrl & "/_health").Result.IsSuccessStatusCode Then Exit For
                Catch ex As Exception
                End Try
                Threading.Thread.Sleep(100)
            Next
        End Using

        SetSetting("SENDGRID_HOST", BaseUrl)
        SetSetting("CURL_BASE_REQUEST", BaseUrl)
        SetSetting("CURL_ROOT", BaseUrl & "/partner/")
    End Sub

    Public Shared Sub SetSetting(pcKey As String, pcValue As String)
        ' Mono makes a fresh AppSettings collection on every read: the value goes into the cached section.
        Dim loSystem = GetType(System.Configuration.ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        Dim loConfig = CType(loSystem.GetType().GetProperty("Configuration", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(loSystem), System.Configuration.Configuration)
        CType(loConfig.GetSection("appSettings"), System.Configuration.AppSettingsSection).Settings(pcKey).Value = pcValue
    End Sub

    ''' <summary>Every request the stand-in received, oldest first.</summary>
    Public Function Requests() As List(Of JObject)
        Dim lcFile = Path.Combine(DataDir, "requests.jsonl")
        If Not File.Exists(lcFile) Then Return New List(Of JObject)
        Return File.ReadAllLines(lcFile).Where(Function(l) l.Trim() <> "").Select(Function(l) JObject.Parse(l)).ToList()
    End Function

    ''' <summary>Writes a data file of the stand-in (clients.json, api/*.json).</summary>
    Public Sub WriteData(pcName As String, pcJson As String)
        Dim lcFile = Path.Combine(DataDir, pcName)
        Directory.CreateDirectory(Path.GetDirectoryName(lcFile))
        File.WriteAllText(lcFile, pcJson)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not loProcess.HasExited Then loProcess.Kill()
        loProcess.Dispose()
    End Sub
End Class
