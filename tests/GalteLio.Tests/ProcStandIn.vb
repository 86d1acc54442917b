Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>The stand-in's procedures for a test: their rows, their logged calls, their errors.</summary>
Public Module ProcStandIn

    ''' <summary>The procedure (or table-valued function) answers the rows of this SELECT.</summary>
    Public Sub Answers(poApp As TestApp, pcProc As String, pcSelect As String)
        poApp.Exec("CREATE VIEW " & pcProc & " AS " & pcSelect)
    End Sub

    ''' <summary>The last logged call of the procedure had exactly these arguments.</summary>
    Public Sub AssertLogged(poApp As TestApp, pcProc As String, ParamArray paArgs As Object())
        Dim loRows = poApp.Exec("SELECT CARGS FROM R_SP_LOG WHERE CPROC_NAME = '" & pcProc & "' ORDER BY IID DESC LIMIT 1").Rows
        Assert.True(loRows.Count = 1, pcProc & " was not called")
        Assert.Equal(JArray.FromObject(paArgs).ToString(Formatting.None), loRows(0)(0).ToString())
    End Sub

    ''' <summary>Posts to an action that answers nothing (a Sub): 204, no content.</summary>
    Public Sub PostVoid(poApp As TestApp, pcPath As String, poBody As Object)
        Assert.Equal(Net.HttpStatusCode.NoContent, poApp.Post(pcPath, poBody, poApp.PublicToken()).StatusCode)
    End Sub

    ''' <summary>Every call of the procedure raises this error through R_SP_ERROR.</summary>
    Public Sub Refuses(poApp As TestApp, pcProc As String, pcErrNo As String, pcErrDesc As String)
        ' R_Db makes its log and error tables on connect.
        Using loConn = New R_BackEnd.R_Db().GetConnection()
        End Using
        poApp.Exec(String.Format("CREATE TRIGGER T_{0} AFTER INSERT ON R_SP_LOG WHEN NEW.CPROC_NAME = '{0}' " &
                                 "BEGIN INSERT INTO R_SP_ERROR VALUES ('{1}', '{2}', '{0}'); END", pcProc, pcErrNo, pcErrDesc))
    End Sub
End Module
