Imports System.IO
Imports System.Net
Imports System.Web.Http
Imports Mono.Data.Sqlite
Imports Newtonsoft.Json.Linq
Imports R_Web.API

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program as Application_Start joins it, in memory: a fresh stand-in database made from
''' every part's schema, the app's own WebApiConfig on an HttpServer, and the application state.
''' </summary>
Public Class TestApp
    Implements IDisposable

    ''' <summary>
    ''' PublicToken inserts this id, customer and secret into PUBLIC_API_CLIENT, and Post sends the
    ''' id and customer as headers.
    ''' </summary>
    Public Const CLIENT_ID As String = "test-client"
    Public Const CUSTOMER_ID As String = "CUST01"
    Public Const CLIENT_SECRET As String = "test-secret"

    Public ReadOnly Property Client As HttpClient
    Public ReadOnly Property Folder As String

    Public Sub New()
        ' A new GUID folder per instance means no two instances share a database file.
        Folder = Path.Combine(Path.GetTempPath(), "galtelio-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        ' Connection strings that use |DataDirectory| resolve to this folder.
        AppDomain.CurrentDomain.SetData("DataDirectory", Folder)
        ' Every schema.sql inside a "db" directory anywhere under the repository runs against the
        ' new database, in the order GetFiles returns them.
        For Each lcSchema In Directory.GetFiles(RepoRoot(), "schema.sql", SearchOption.AllDirectories).Where(Function(f) f.Contains(Path.DirectorySeparatorChar & "db" & Path.DirectorySeparatorChar))
            Exec(File.ReadAllText(lcSchema))
        Next

        ' What Application_Start keeps in the application state.
        ' Mono's System.Web swaps in its web configuration system, which needs a hosted
        ' application; the test keeps the App.config one.
        Dim loConfigField = GetType(System.Configuration.ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' Reading the field before HttpContext is created and writing it back just after keeps the
        ' App.config settings in force, so these three steps must stay in this order.
        Dim loConfigSystem = loConfigField.GetValue(Nothing)
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(TextWriter.Null))
        loConfigField.SetValue(Nothing, loConfigSystem)
        ' One-minute expiry with one minute of tolerance. Tests change ExpiredValue on this same
        ' object before asking for a token.
        HttpContext.Current.Application("R_PUBLIC_TOKEN_PARAMETER") = New R_WebAPIUtility.R_TokenGeneratorParameter With {
            .ExpiredMode = R_ExpiredMode.MINUTE, .ExpiredValue = 1, .ExpiredToleranceValueInMinutes = 1,
            .SecretCode = "YOUR_TOKEN_SECRET_CODE", .TokenAudience = "mobile", .TokenIssuer = "issuer.example"}

        Dim loConfig As New HttpConfiguration()
        WebApiConfig.Register(loConfig)
        ' Full error details let tests find server messages in failing responses with
        ' Assert.Contains.
        loConfig.IncludeErrorDetailPolicy = IncludeErrorDetailPolicy.Always
        ' Finishes route and filter setup before the first request arrives.
        loConfig.EnsureInitialized()
        ' With HttpServer as the handler, requests are served in memory without a socket, and
        ' BaseAddress lets tests pass relative paths.
        Client = New HttpClient(New HttpServer(loConfig)) With {.BaseAddress = New Uri("http://localhost/")}
    End Sub

    ''' <summary>
    ''' Walks up from the test binary folder until a directory containing "GalteLio" is found. At
    ''' the filesystem root GetDirectoryName yields Nothing and Path.Combine throws.
    ''' </summary>
    Public Shared Function RepoRoot() As String
        Dim lcDir = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(lcDir, "GalteLio"))
            lcDir = Path.GetDirectoryName(lcDir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return lcDir
    End Function

    ''' <summary>Runs SQL on the stand-in database (fills procedure tables, reads R_SP_LOG).</summary>
    Public Function Exec(pcSql As String) As DataTable
        ' Each call opens its own connection to galtelio.db in Folder, so nothing stays open
        ' between calls.
        Using loConn As New SqliteConnection("Data Source=" & Path.Combine(Folder, "galtelio.db") & ";Version=3")
            loConn.Open()
            Using loCmd = loConn.CreateCommand()
                loCmd.CommandText = pcSql
                ' Loading into a DataTable gives an empty table for statements without rows, and
                ' callers read counts from Rows(0)(0).
                Dim loTable As New DataTable()
                Using loReader = loCmd.ExecuteReader()
                    loTable.Load(loReader)
                End Using
                Return loTable
            End Using
        End Using
    End Function

    ''' <summary>Registers the test client and fetches a public token through PublicTokenService.</summary>
    Public Function PublicToken() As String
        ' INSERT OR IGNORE lets PublicToken run several times in one test: later calls find the
        ' row and leave it as it is.
        Exec(String.Format("INSERT OR IGNORE INTO PUBLIC_API_CLIENT (CCLIENT_ID, CCUSTOMER_ID, CCLIENT_SECRET, CAPPLICATION_ID, LACTIVE) VALUES ('{0}', '{1}', '{2}', 'APP01', 1)", CLIENT_ID, CUSTOMER_ID, CLIENT_SECRET))
        ' The anonymous members take their names from the constants, so the JSON carries
        ' CLIENT_ID, CLIENT_SECRET and CCUSTOMER_ID.
        Dim loResp = Post("api/PublicTokenManagement/PublicTokenService", New With {CLIENT_ID, CLIENT_SECRET, .CCUSTOMER_ID = CUSTOMER_ID}, Nothing)
        ' The token sits at data.CTOKEN, and a refusal body without "data" makes this indexing
        ' throw.
        Return JObject.Parse(loResp.Content.ReadAsStringAsync().Result)("data")("CTOKEN").ToString()
    End Function

    ''' <summary>Posts JSON; with a token, the headers the public authorization filter asks for.</summary>
    Public Function Post(pcPath As String, poBody As Object, pcToken As String) As HttpResponseMessage
        Dim loReq As New HttpRequestMessage(HttpMethod.Post, pcPath) With {
            .Content = New StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(poBody), Encoding.UTF8, "application/json")}
        If pcToken IsNot Nothing Then
            ' The client and customer headers are only added along with a token; CallProtected
            ' covers the combinations this skips.
            loReq.Headers.Authorization = New Headers.AuthenticationHeaderValue("Bearer", pcToken)
            loReq.Headers.Add("CLIENT_ID", CLIENT_ID)
            loReq.Headers.Add("CCUSTOMER_ID", CUSTOMER_ID)
        End If
        Return Client.SendAsync(loReq).Result
    End Function

    ''' <summary>
    ''' Fetches a new public token for every call, posts the body, and asserts success with the
    ''' response body as the failure message. The result is the parsed JSON, or Nothing when the
    ''' body is empty.
    ''' </summary>
    Public Function PostJson(pcPath As String, poBody As Object) As JToken
        Dim loResp = Post(pcPath, poBody, PublicToken())
        Dim lcBody = If(loResp.Content Is Nothing, "", loResp.Content.ReadAsStringAsync().Result)
        Assert.True(loResp.IsSuccessStatusCode, lcBody)
        Return If(String.IsNullOrEmpty(lcBody), Nothing, JToken.Parse(lcBody))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Dispose()
        ' Clearing HttpContext.Current keeps one test's application state from reaching the next,
        ' and the assembly attribute runs tests one at a time.
        HttpContext.Current = Nothing
    End Sub
End Class
