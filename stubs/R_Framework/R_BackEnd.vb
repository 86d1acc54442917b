' Stand-in for the maker's framework, namespace R_BackEnd (the real assembly is not available).
' R_Db stands in for SQL Server with SQLite (Mono.Data.Sqlite): connection strings come from the
' configuration by name, and only the T-SQL shapes the code sends are turned into SQLite.
' Stored procedures are stood in by data, not logic: every EXEC is written to R_SP_LOG (procedure name,
' arguments as a JSON array, call time) and answers the rows of the table or view named like the
' procedure (further result sets: proc__2, proc__3 ...); none gives an empty result. A table-valued
' function (FROM fn(args)) is logged and read the same way.
' R_ExternalException reads procedure errors from R_SP_ERROR, so a trigger on R_SP_LOG can make a
' procedure "refuse". R_SP_LOG, R_SP_ERROR and R_ERROR_MESSAGE belong to this stand-in and are created
' on connect; the product's tables are not made here.
Imports System.Configuration
Imports System.Data.Common
Imports System.Globalization
Imports System.Text
Imports Mono.Data.Sqlite
Imports Newtonsoft.Json.Linq

Namespace R_BackEnd

    ''' <summary>Attributes of a named connection string.</summary>
    Public Class R_ConnectionAttribute
        Public Property Name As String
        Public Property Provider As String
        Public Property ConnectionString As String
    End Class

    ''' <summary>Procedure errors of the stand-in: rows of R_SP_ERROR on the connection's database.</summary>
    Public Class R_ExternalException

        ''' <summary>Forgets earlier procedure errors (deletes the rows of R_SP_ERROR).</summary>
        Public Shared Sub R_SP_Init_Exception(poConnection As DbConnection)
            Dim loConn As DbConnection = R_Db.EnsureOpen(poConnection)

            Using loCmd As DbCommand = loConn.CreateCommand()
                loCmd.CommandText = "DELETE FROM R_SP_ERROR"
                loCmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>The procedure errors recorded since the last call (and clears them); Nothing when none.</summary>
        Public Shared Function R_SP_Get_Exception(poConnection As DbConnection) As R_Common.R_Exception
            Dim loConn As DbConnection = R_Db.EnsureOpen(poConnection)
            Dim loEx As New R_Common.R_Exception()

            Using loCmd As DbCommand = loConn.CreateCommand()
                loCmd.CommandText = "SELECT CERR_NO, CERR_DESC FROM R_SP_ERROR ORDER BY rowid"
                Using loReader As DbDataReader = loCmd.ExecuteReader()
                    While loReader.Read()
                        loEx.Add(If(loReader.IsDBNull(0), "", Convert.ToString(loReader.GetValue(0), CultureInfo.InvariantCulture)),
                                 If(loReader.IsDBNull(1), "", Convert.ToString(loReader.GetValue(1), CultureInfo.InvariantCulture)))
                    End While
                End Using
            End Using
            If Not loEx.Haserror Then Return Nothing

            Using loCmd As DbCommand = loConn.CreateCommand()
                loCmd.CommandText = "DELETE FROM R_SP_ERROR"
                loCmd.ExecuteNonQuery()
            End Using
            Return loEx
        End Function
    End Class

    ''' <summary>
    ''' Database helper over SQLite. "" (or a name not configured) means the default connection string
    ''' "R_DefaultConnectionString". |DataDirectory| in it is AppDomain's "DataDirectory" (else the app
    ''' base folder). {0}, {1} .. in a query are bound as parameters to the values given.
    ''' </summary>
    Public Class R_Db
        Public Const DEFAULT_CONNECTION_NAME As String = "R_DefaultConnectionString"
        Public Const DEFAULT_PROVIDER As String = "Mono.Data.Sqlite"

        Private Const OWN_TABLES As String =
            "CREATE TABLE IF NOT EXISTS R_SP_LOG(IID INTEGER PRIMARY KEY AUTOINCREMENT, CPROC_NAME TEXT, CARGS TEXT, DCALL TEXT);" &
            "CREATE TABLE IF NOT EXISTS R_SP_ERROR(CERR_NO TEXT, CERR_DESC TEXT, CPROC_NAME TEXT);" &
            "CREATE TABLE IF NOT EXISTS R_ERROR_MESSAGE(CRESOURCE TEXT, CERR_NO TEXT, CERR_DESC TEXT);"

#Region "Connection, command, parameter"
        Private Shared Function _GetSetting(pcConnectionName As String) As ConnectionStringSettings
            Dim loSetting As ConnectionStringSettings = Nothing

            If Not String.IsNullOrWhiteSpace(pcConnectionName) Then
                loSetting = ConfigurationManager.ConnectionStrings(pcConnectionName.Trim())
            End If
            If loSetting Is Nothing Then
                loSetting = ConfigurationManager.ConnectionStrings(DEFAULT_CONNECTION_NAME)
            End If
            If loSetting Is Nothing Then
                Dim loEx As New R_Common.R_Exception()
                loEx.Add("R_Db001", String.Format("Connection string '{0}' not found (nor '{1}')", pcConnectionName, DEFAULT_CONNECTION_NAME))
                Throw loEx
            End If
            Return loSetting
        End Function

        ''' <summary>The connection string with |DataDirectory| expanded and enlisting in ambient transactions off.</summary>
        Public Shared Function ExpandConnectionString(pcConnectionString As String) As String
            Dim lcDir As String
            Dim lcResult As String = If(pcConnectionString, "")
            Dim lnPos As Integer

            lnPos = lcResult.IndexOf("|DataDirectory|", StringComparison.OrdinalIgnoreCase)
            If lnPos >= 0 Then
                lcDir = TryCast(AppDomain.CurrentDomain.GetData("DataDirectory"), String)
                If String.IsNullOrEmpty(lcDir) Then lcDir = AppDomain.CurrentDomain.BaseDirectory
                lcDir = lcDir.TrimEnd("/"c, "\"c)
                lcResult = lcResult.Substring(0, lnPos) & lcDir & lcResult.Substring(lnPos + "|DataDirectory|".Length)
            End If
            ' Each R_Db connection is its own unit: enlisting several SQLite connections in one
            ' TransactionScope would make them lock each other out of the file.
            If lcResult.IndexOf("Enlist", StringComparison.OrdinalIgnoreCase) < 0 Then
                lcResult = lcResult.TrimEnd(";"c) & ";Enlist=False"
            End If
            Return lcResult
        End Function

        Public Function GetConnection(Optional pcConnectionName As String = "") As DbConnection
            Dim loSetting As ConnectionStringSettings = _GetSetting(pcConnectionName)
            Dim loConn As New SqliteConnection(ExpandConnectionString(loSetting.ConnectionString))

            loConn.Open()
            Using loCmd As New SqliteCommand(OWN_TABLES, loConn)
                loCmd.ExecuteNonQuery()
            End Using
            Return loConn
        End Function

        Public Function GetConnectionAttribute(pcConnectionName As String) As R_ConnectionAttribute
            Dim loSetting As ConnectionStringSettings = _GetSetting(pcConnectionName)

            Return New R_ConnectionAttribute() With {
                .Name = loSetting.Name,
                .Provider = If(String.IsNullOrWhiteSpace(loSetting.ProviderName), DEFAULT_PROVIDER, loSetting.ProviderName),
                .ConnectionString = ExpandConnectionString(loSetting.ConnectionString)}
        End Function

        ''' <summary>A SQLite command, whatever the provider named (SQLite is the only one here).</summary>
        Public Function GetCommand(Optional pcProvider As String = "", Optional piTimeout As Integer = 0) As DbCommand
            Dim loCmd As New SqliteCommand()

            If piTimeout > 0 Then loCmd.CommandTimeout = piTimeout
            Return loCmd
        End Function

        Public Function GetParameter(Optional pcProvider As String = "") As DbParameter
            Return New SqliteParameter()
        End Function

        Friend Shared Function EnsureOpen(poConnection As DbConnection) As DbConnection
            If poConnection Is Nothing Then Throw New ArgumentNullException("poConnection")
            If poConnection.State = ConnectionState.Closed Then poConnection.Open()
            Return poConnection
        End Function
#End Region

#Region "Public execution"
        Public Function SqlExecObjectQuery(Of T)(pcQuery As String) As List(Of T)
            Return SqlExecObjectQuery(Of T)(pcQuery, Nothing, True)
        End Function

        Public Function SqlExecObjectQuery(Of T)(pcQuery As String, poConnection As DbConnection, plCloseConnection As Boolean, ParamArray poParameters As Object()) As List(Of T)
            Dim loTables As List(Of DataTable) = _Run(pcQuery, poConnection, plCloseConnection, 0, Nothing, poParameters, Nothing)

            Return R_Common.R_Utility.R_ConvertTo(Of T)(If(loTables.Count > 0, loTables(0), New DataTable()))
        End Function

        Public Function SqlExecQuery(pcQuery As String, Optional poConnection As DbConnection = Nothing, Optional plCloseConnection As Boolean = True, Optional piTimeout As Integer = 0) As DataTable
            Return SqlExecQueryWithValues(pcQuery, poConnection, plCloseConnection, piTimeout)
        End Function

        ''' <summary>SqlExecQuery with {0}, {1} .. bound to the values given.</summary>
        Public Function SqlExecQueryWithValues(pcQuery As String, poConnection As DbConnection, plCloseConnection As Boolean, piTimeout As Integer, ParamArray poParameters As Object()) As DataTable
            Dim loTables As List(Of DataTable) = _Run(pcQuery, poConnection, plCloseConnection, piTimeout, Nothing, poParameters, Nothing)

            Return If(loTables.Count > 0, loTables(0), New DataTable())
        End Function

        Public Function SqlExecQuery(poConnection As DbConnection, poCommand As DbCommand, plCloseConnection As Boolean) As DataTable
            Dim loTables As List(Of DataTable) = _Run(poCommand.CommandText, poConnection, plCloseConnection, poCommand.CommandTimeout,
                                                      poCommand.Parameters, Nothing, Nothing)

            Return If(loTables.Count > 0, loTables(0), New DataTable())
        End Function

        Public Function SqlExecNonQuery(pcQuery As String, Optional poConnection As DbConnection = Nothing, Optional plCloseConnection As Boolean = True, Optional piTimeout As Integer = 0) As Integer
            Dim lnAffected As Integer = 0

            _Run(pcQuery, poConnection, plCloseConnection, piTimeout, Nothing, Nothing, Sub(n) lnAffected = n)
            Return lnAffected
        End Function

        Public Function SqlExecNonQuery(poConnection As DbConnection, poCommand As DbCommand, plCloseConnection As Boolean) As Integer
            Dim lnAffected As Integer = 0

            _Run(poCommand.CommandText, poConnection, plCloseConnection, poCommand.CommandTimeout, poCommand.Parameters, Nothing, Sub(n) lnAffected = n)
            Return lnAffected
        End Function

        ''' <summary>
        ''' Every result set of the batch (each EXEC gives at least one, possibly empty) becomes the next
        ''' table of the DataSet, named in order by pcTableNames (beyond them: Table, Table1 ..).
        ''' </summary>
        Public Function SqlExecMultiResult(pcQuery As String, poConnection As DbConnection, plCloseConnection As Boolean, piTimeout As Integer, ParamArray pcTableNames As String()) As DataSet
            Dim loTables As List(Of DataTable) = _Run(pcQuery, poConnection, plCloseConnection, piTimeout, Nothing, Nothing, Nothing)
            Dim loSet As New DataSet()
            Dim lcName As String

            For lnI As Integer = 0 To loTables.Count - 1
                If pcTableNames IsNot Nothing AndAlso lnI < pcTableNames.Length AndAlso Not String.IsNullOrEmpty(pcTableNames(lnI)) Then
                    lcName = pcTableNames(lnI)
                Else
                    lcName = If(lnI = 0, "Table", "Table" & lnI.ToString(CultureInfo.InvariantCulture))
                End If
                loTables(lnI).TableName = lcName
                loSet.Tables.Add(loTables(lnI))
            Next
            Return loSet
        End Function
#End Region

#Region "Batch runner"
        ''' <summary>Runs a batch; gives its result sets in order and reports the rows affected.</summary>
        Private Function _Run(pcQuery As String, poConnection As DbConnection, plCloseConnection As Boolean, piTimeout As Integer,
                              poCmdParameters As DbParameterCollection, poValues As Object(), poAffected As Action(Of Integer)) As List(Of DataTable)
            Dim loConn As SqliteConnection
            Dim llOwn As Boolean = (poConnection Is Nothing)
            Dim loBatch As _Batch

            If llOwn Then
                loConn = DirectCast(GetConnection(), SqliteConnection)
            Else
                loConn = DirectCast(EnsureOpen(poConnection), SqliteConnection)
            End If
            Try
                loBatch = New _Batch(loConn, piTimeout, poCmdParameters, poValues)
                loBatch.Run(If(pcQuery, ""))
                If poAffected IsNot Nothing Then poAffected(loBatch.Affected)
                Return loBatch.Tables
            Finally
                If llOwn OrElse plCloseConnection Then
                    loConn.Close()
                    If llOwn Then loConn.Dispose()
                End If
            End Try
        End Function

        Private Enum _TK
            Ws
            Str
            Num
            Param
            Word
            Punct
            Holder
            Raw
        End Enum

        Private Class _Tok
            Public Kind As _TK
            Public Text As String
            Public Value As String
            Public ReadOnly Property Upper As String
                Get
                    Return If(Kind = _TK.Word, Value.ToUpperInvariant(), Text)
                End Get
            End Property
            Public Sub New(peKind As _TK, pcText As String, Optional pcValue As String = Nothing)
                Kind = peKind
                Text = pcText
                Value = If(pcValue, pcText)
            End Sub
            Public Function IsWord(pcUpper As String) As Boolean
                Return Kind = _TK.Word AndAlso String.Equals(Value, pcUpper, StringComparison.OrdinalIgnoreCase)
            End Function
            Public Function IsPunct(pcText As String) As Boolean
                Return Kind = _TK.Punct AndAlso Text = pcText
            End Function
        End Class

        ''' <summary>One batch of T-SQL on one connection: table variables live as long as it does.</summary>
        Private Class _Batch
            Private ReadOnly _oConn As SqliteConnection
            Private ReadOnly _nTimeout As Integer
            Private ReadOnly _oCmdParams As New Dictionary(Of String, DbParameter)(StringComparer.OrdinalIgnoreCase)
            Private ReadOnly _aValues As Object()
            Private ReadOnly _oTableVars As New Dictionary(Of String, JArray)(StringComparer.OrdinalIgnoreCase)
            Public ReadOnly Tables As New List(Of DataTable)
            Public Affected As Integer = 0

            Private Shared ReadOnly _oStarters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                "EXEC", "EXECUTE", "DECLARE", "INSERT", "SELECT", "UPDATE", "DELETE", "SET", "IF", "BEGIN", "END",
                "WITH", "MERGE", "CREATE", "DROP", "ALTER", "PRINT", "RETURN", "GO", "WHILE", "TRUNCATE"}

            ' Keywords that, at depth 0 after a statement, begin the next one (a batch without ";").
            Private Shared ReadOnly _oNewStatement As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                "INSERT", "UPDATE", "DELETE", "TRUNCATE", "MERGE", "CREATE", "DROP", "ALTER", "PRINT"}

            Public Sub New(poConn As SqliteConnection, piTimeout As Integer, poCmdParameters As DbParameterCollection, poValues As Object())
                _oConn = poConn
                _nTimeout = piTimeout
                _aValues = If(poValues, New Object() {})
                If poCmdParameters IsNot Nothing Then
                    For Each loParam As DbParameter In poCmdParameters
                        _oCmdParams(_ParamKey(loParam.ParameterName)) = loParam
                    Next
                End If
            End Sub

            Private Shared Function _ParamKey(pcName As String) As String
                Dim lcName As String = If(pcName, "").Trim()
                If Not lcName.StartsWith("@") AndAlso Not lcName.StartsWith(":") AndAlso Not lcName.StartsWith("$") Then lcName = "@" & lcName
                Return "@" & lcName.Substring(1)
            End Function

#Region "Tokenizer"
            Private Shared Function _Tokenize(pcSql As String) As List(Of _Tok)
                Dim loToks As New List(Of _Tok)
                Dim lnI As Integer = 0
                Dim lnN As Integer = pcSql.Length
                Dim lnStart As Integer
                Dim lcCh As Char
                Dim loSb As StringBuilder

                While lnI < lnN
                    lcCh = pcSql(lnI)
                    lnStart = lnI
                    If Char.IsWhiteSpace(lcCh) Then
                        While lnI < lnN AndAlso Char.IsWhiteSpace(pcSql(lnI))
                            lnI += 1
                        End While
                        loToks.Add(New _Tok(_TK.Ws, pcSql.Substring(lnStart, lnI - lnStart)))
                    ElseIf lcCh = "-"c AndAlso lnI + 1 < lnN AndAlso pcSql(lnI + 1) = "-"c Then
                        While lnI < lnN AndAlso pcSql(lnI) <> vbLf
                            lnI += 1
                        End While
                        loToks.Add(New _Tok(_TK.Ws, " "))
                    ElseIf lcCh = "/"c AndAlso lnI + 1 < lnN AndAlso pcSql(lnI + 1) = "*"c Then
                        lnI = pcSql.IndexOf("*/", lnI + 2, StringComparison.Ordinal)
                        lnI = If(lnI < 0, lnN, lnI + 2)
                        loToks.Add(New _Tok(_TK.Ws, " "))
                    ElseIf lcCh = "'"c OrElse ((lcCh = "N"c OrElse lcCh = "n"c) AndAlso lnI + 1 < lnN AndAlso pcSql(lnI + 1) = "'"c) Then
                        If lcCh <> "'"c Then lnI += 1
                        lnI += 1
                        loSb = New StringBuilder()
                        While lnI < lnN
                            If pcSql(lnI) = "'"c Then
                                If lnI + 1 < lnN AndAlso pcSql(lnI + 1) = "'"c Then
                                    loSb.Append("'"c)
                                    lnI += 2
                                Else
                                    lnI += 1
                                    Exit While
                                End If
                            Else
                                loSb.Append(pcSql(lnI))
                                lnI += 1
                            End If
                        End While
                        loToks.Add(New _Tok(_TK.Str, pcSql.Substring(lnStart, lnI - lnStart), loSb.ToString()))
                    ElseIf lcCh = "["c Then
                        ' The first ] ends the name, so a T-SQL name that contains an escaped ]]
                        ' is split here instead of being read as one identifier.
                        lnI = pcSql.IndexOf("]"c, lnI + 1)
                        lnI = If(lnI < 0, lnN, lnI + 1)
                        loToks.Add(New _Tok(_TK.Word, pcSql.Substring(lnStart, lnI - lnStart), pcSql.Substring(lnStart + 1, Math.Max(0, lnI - lnStart - 2))))
                    ElseIf lcCh = """"c Then
                        lnI = pcSql.IndexOf(""""c, lnI + 1)
                        lnI = If(lnI < 0, lnN, lnI + 1)
                        loToks.Add(New _Tok(_TK.Word, pcSql.Substring(lnStart, lnI - lnStart), pcSql.Substring(lnStart + 1, Math.Max(0, lnI - lnStart - 2))))
                    ElseIf lcCh = "{"c AndAlso lnI + 2 < lnN AndAlso Char.IsDigit(pcSql(lnI + 1)) AndAlso pcSql.IndexOf("}"c, lnI) > 0 AndAlso
                           pcSql.Substring(lnI + 1, pcSql.IndexOf("}"c, lnI) - lnI - 1).All(Function(c) Char.IsDigit(c)) Then
                        lnI = pcSql.IndexOf("}"c, lnI) + 1
                        loToks.Add(New _Tok(_TK.Holder, pcSql.Substring(lnStart, lnI - lnStart), pcSql.Substring(lnStart + 1, lnI - lnStart - 2)))
                    ElseIf Char.IsDigit(lcCh) OrElse (lcCh = "."c AndAlso lnI + 1 < lnN AndAlso Char.IsDigit(pcSql(lnI + 1))) Then
                        While lnI < lnN AndAlso (Char.IsDigit(pcSql(lnI)) OrElse pcSql(lnI) = "."c)
                            lnI += 1
                        End While
                        If lnI < lnN AndAlso (pcSql(lnI) = "e"c OrElse pcSql(lnI) = "E"c) AndAlso lnI + 1 < lnN AndAlso
                           (Char.IsDigit(pcSql(lnI + 1)) OrElse ((pcSql(lnI + 1) = "-"c OrElse pcSql(lnI + 1) = "+"c) AndAlso lnI + 2 < lnN AndAlso Char.IsDigit(pcSql(lnI + 2)))) Then
                            lnI += 2
                            While lnI < lnN AndAlso Char.IsDigit(pcSql(lnI))
                                lnI += 1
                            End While
                        End If
                        loToks.Add(New _Tok(_TK.Num, pcSql.Substring(lnStart, lnI - lnStart)))
                    ElseIf lcCh = "@"c OrElse Char.IsLetter(lcCh) OrElse lcCh = "_"c OrElse lcCh = "#"c Then
                        lnI += 1
                        While lnI < lnN AndAlso (Char.IsLetterOrDigit(pcSql(lnI)) OrElse pcSql(lnI) = "_"c OrElse pcSql(lnI) = "@"c OrElse pcSql(lnI) = "#"c OrElse pcSql(lnI) = "$"c)
                            lnI += 1
                        End While
                        loToks.Add(New _Tok(If(lcCh = "@"c, _TK.Param, _TK.Word), pcSql.Substring(lnStart, lnI - lnStart)))
                    Else
                        If lnI + 1 < lnN AndAlso {"<=", ">=", "<>", "!=", "!<", "!>", "||"}.Contains(pcSql.Substring(lnI, 2)) Then
                            lnI += 2
                        Else
                            lnI += 1
                        End If
                        loToks.Add(New _Tok(_TK.Punct, pcSql.Substring(lnStart, lnI - lnStart)))
                    End If
                End While
                Return loToks
            End Function
#End Region

#Region "Splitting the batch"
            Public Sub Run(pcSql As String)
                Dim loToks As List(Of _Tok) = _Tokenize(pcSql)
                Dim loPlain As New List(Of _Tok)
                Dim lnDepth As Integer = 0
                Dim lnI As Integer = 0
                Dim loTok As _Tok
                Dim lnNext As Integer
                Dim lnBlock As Integer = 0

                While lnI < loToks.Count
                    loTok = loToks(lnI)
                    If loTok.Kind = _TK.Ws Then
                        loPlain.Add(loTok)
                        lnI += 1
                        Continue While
                    End If
                    ' CASE .. END, and BEGIN .. END of a CREATE TRIGGER, keep their ";" inside the statement.
                    If loTok.IsWord("CASE") OrElse (loTok.IsWord("BEGIN") AndAlso _FirstWordIs(loPlain, "CREATE")) Then lnBlock += 1
                    If loTok.IsWord("END") AndAlso lnBlock > 0 Then lnBlock -= 1
                    If lnDepth = 0 AndAlso lnBlock = 0 Then
                        If loTok.IsPunct(";") Then
                            _FlushPlain(loPlain)
                            lnI += 1
                            Continue While
                        End If
                        If loTok.IsWord("EXEC") OrElse loTok.IsWord("EXECUTE") Then
                            _FlushPlain(loPlain)
                            lnI = _DoExec(loToks, lnI)
                            Continue While
                        End If
                        If loTok.IsWord("DECLARE") Then
                            _FlushPlain(loPlain)
                            lnI = _DoDeclare(loToks, lnI)
                            Continue While
                        End If
                        If loTok.IsWord("INSERT") Then
                            lnNext = _NextSig(loToks, lnI + 1)
                            If lnNext < loToks.Count AndAlso loToks(lnNext).IsWord("INTO") Then lnNext = _NextSig(loToks, lnNext + 1)
                            If lnNext < loToks.Count AndAlso loToks(lnNext).Kind = _TK.Param AndAlso _oTableVars.ContainsKey(loToks(lnNext).Text) Then
                                _FlushPlain(loPlain)
                                lnI = _DoInsertTableVar(loToks, lnNext)
                                Continue While
                            End If
                        End If
                        ' A new statement keyword after a finished one starts the next statement.
                        If loTok.Kind = _TK.Word AndAlso _oNewStatement.Contains(loTok.Value) AndAlso _HasSig(loPlain) AndAlso
                           Not _FirstWordIs(loPlain, "CREATE") Then
                            _FlushPlain(loPlain)
                        End If
                    End If
                    If loTok.IsPunct("(") Then lnDepth += 1
                    If loTok.IsPunct(")") Then lnDepth = Math.Max(0, lnDepth - 1)
                    loPlain.Add(loTok)
                    lnI += 1
                End While
                _FlushPlain(loPlain)
            End Sub

            Private Shared Function _FirstWordIs(poToks As List(Of _Tok), pcWord As String) As Boolean
                Dim loFirst As _Tok = poToks.FirstOrDefault(Function(t) t.Kind <> _TK.Ws)
                Return loFirst IsNot Nothing AndAlso loFirst.IsWord(pcWord)
            End Function

            Private Shared Function _HasSig(poToks As List(Of _Tok)) As Boolean
                Return poToks.Any(Function(t) t.Kind <> _TK.Ws)
            End Function

            Private Shared Function _NextSig(poToks As List(Of _Tok), pnFrom As Integer) As Integer
                Dim lnI As Integer = pnFrom
                While lnI < poToks.Count AndAlso poToks(lnI).Kind = _TK.Ws
                    lnI += 1
                End While
                Return lnI
            End Function

            Private Function _Fail(pcMessage As String) As Exception
                Dim loEx As New R_Common.R_Exception()
                loEx.Add("R_Db002", pcMessage)
                Return loEx
            End Function
#End Region

#Region "EXEC, DECLARE, INSERT INTO @t"
            ''' <summary>A literal, parameter or placeholder value at pnI; pnI moves past it.</summary>
            Private Function _ReadValue(poToks As List(Of _Tok), ByRef pnI As Integer) As JToken
                Dim loTok As _Tok = poToks(pnI)
                Dim llNeg As Boolean = False

                If loTok.IsPunct("-") OrElse loTok.IsPunct("+") Then
                    llNeg = loTok.IsPunct("-")
                    pnI = _NextSig(poToks, pnI + 1)
                    If pnI >= poToks.Count Then Throw _Fail("Value expected after sign")
                    loTok = poToks(pnI)
                End If
                pnI += 1
                Select Case loTok.Kind
                    Case _TK.Str
                        Return New JValue(loTok.Value)
                    Case _TK.Num
                        Return _NumberValue(If(llNeg, "-", "") & loTok.Text)
                    Case _TK.Holder
                        Return _ToJson(_HolderValue(loTok))
                    Case _TK.Param
                        ' _DoDeclare also records a scalar declaration here as an empty array. So
                        ' passing a declared scalar such as DECLARE @n int logs [] for it, where
                        ' SQL Server would pass NULL.
                        If _oTableVars.ContainsKey(loTok.Text) Then Return _oTableVars(loTok.Text).DeepClone()
                        If _oCmdParams.ContainsKey(_ParamKey(loTok.Text)) Then Return _ToJson(_oCmdParams(_ParamKey(loTok.Text)).Value)
                        Throw _Fail("Must declare the variable " & loTok.Text)
                    Case _TK.Word
                        If loTok.IsWord("NULL") OrElse loTok.IsWord("DEFAULT") Then Return JValue.CreateNull()
                        If _NextSig(poToks, pnI) < poToks.Count AndAlso poToks(_NextSig(poToks, pnI)).IsPunct("(") Then
                            If loTok.IsWord("GETDATE") Then
                                pnI = _NextSig(poToks, _NextSig(poToks, pnI) + 1) + 1
                                Return New JValue(Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture))
                            End If
                            Throw _Fail("Expression not supported as a procedure argument: " & loTok.Text & "(")
                        End If
                        ' T-SQL takes an unquoted word as a string argument.
                        Return New JValue(loTok.Value)
                    Case Else
                        Throw _Fail("Unexpected token in argument list: " & loTok.Text)
                End Select
            End Function

            Private Shared Function _NumberValue(pcText As String) As JToken
                Dim lnLong As Long
                If Long.TryParse(pcText, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, lnLong) Then Return New JValue(lnLong)
                If pcText.IndexOfAny({"e"c, "E"c}) >= 0 Then Return New JValue(Double.Parse(pcText, CultureInfo.InvariantCulture))
                Return New JValue(Decimal.Parse(pcText, NumberStyles.Float, CultureInfo.InvariantCulture))
            End Function

            Private Function _HolderValue(poTok As _Tok) As Object
                Dim lnIdx As Integer = Integer.Parse(poTok.Value, CultureInfo.InvariantCulture)
                If lnIdx >= _aValues.Length Then Throw _Fail("No value given for placeholder " & poTok.Text)
                Return _aValues(lnIdx)
            End Function

            Private Shared Function _ToJson(poValue As Object) As JToken
                If poValue Is Nothing OrElse TypeOf poValue Is DBNull Then Return JValue.CreateNull()
                If TypeOf poValue Is JToken Then Return DirectCast(poValue, JToken)
                Return JToken.FromObject(poValue)
            End Function

            ''' <summary>EXEC [@ret =] [schema.]proc [arg [, arg ...]]: logs the call and answers its rows.</summary>
            Private Function _DoExec(poToks As List(Of _Tok), pnI As Integer) As Integer
                Dim lnI As Integer = _NextSig(poToks, pnI + 1)
                Dim lcProc As String = Nothing
                Dim loArgs As New JArray()
                Dim lnLook As Integer

                If lnI < poToks.Count AndAlso poToks(lnI).Kind = _TK.Param AndAlso _NextSig(poToks, lnI + 1) < poToks.Count AndAlso
                   poToks(_NextSig(poToks, lnI + 1)).IsPunct("=") Then
                    ' The return variable is skipped and never assigned, so after EXEC @ret = proc
                    ' it keeps whatever value it had; SQL Server would store the procedure's
                    ' return status in it.
                    lnI = _NextSig(poToks, _NextSig(poToks, lnI + 1) + 1)
                End If
                If lnI >= poToks.Count OrElse poToks(lnI).Kind <> _TK.Word Then Throw _Fail("Procedure name expected after EXEC")
                lcProc = poToks(lnI).Value
                lnI = _NextSig(poToks, lnI + 1)
                While lnI < poToks.Count AndAlso poToks(lnI).IsPunct(".")
                    lnI = _NextSig(poToks, lnI + 1)
                    If lnI < poToks.Count AndAlso poToks(lnI).Kind = _TK.Word Then
                        lcProc = poToks(lnI).Value
                        lnI = _NextSig(poToks, lnI + 1)
                    End If
                End While

                If lnI < poToks.Count AndAlso Not poToks(lnI).IsPunct(";") AndAlso
                   Not (poToks(lnI).Kind = _TK.Word AndAlso _oStarters.Contains(poToks(lnI).Value)) Then
                    Do
                        ' Named argument @name = value: the value counts, in the order written.
                        If poToks(lnI).Kind = _TK.Param Then
                            lnLook = _NextSig(poToks, lnI + 1)
                            ' Only the value is kept, in the order written, and the parameter name
                            ' is dropped; SQL Server would bind each named argument to the
                            ' procedure parameter of that name, whatever its position.
                            If lnLook < poToks.Count AndAlso poToks(lnLook).IsPunct("=") Then lnI = _NextSig(poToks, lnLook + 1)
                        End If
                        If lnI >= poToks.Count Then Throw _Fail("Argument expected in EXEC " & lcProc)
                        loArgs.Add(_ReadValue(poToks, lnI))
                        lnI = _NextSig(poToks, lnI)
                        ' OUTPUT and OUT are skipped. The argument's value is only logged and
                        ' nothing is written back to the variable, unlike SQL Server, which
                        ' assigns the procedure's output value to it.
                        If lnI < poToks.Count AndAlso (poToks(lnI).IsWord("OUTPUT") OrElse poToks(lnI).IsWord("OUT")) Then lnI = _NextSig(poToks, lnI + 1)
                        If lnI < poToks.Count AndAlso poToks(lnI).IsPunct(",") Then
                            lnI = _NextSig(poToks, lnI + 1)
                        Else
                            Exit Do
                        End If
                    Loop
                End If

                _CallProcedure(lcProc, loArgs)
                Return lnI
            End Function

            Private Sub _CallProcedure(pcProc As String, poArgs As JArray)
                Dim lcName As String
                Dim lnSet As Integer = 1
                Dim llAny As Boolean = False

                _LogCall(pcProc, poArgs)
                Do
                    lcName = If(lnSet = 1, pcProc, pcProc & "__" & lnSet.ToString(CultureInfo.InvariantCulture))
                    lcName = _FindTableOrView(lcName)
                    If lcName Is Nothing Then Exit Do
                    Using loCmd As New SqliteCommand("SELECT * FROM """ & lcName.Replace("""", """""") & """", _oConn)
                        If _nTimeout > 0 Then loCmd.CommandTimeout = _nTimeout
                        Using loReader As SqliteDataReader = loCmd.ExecuteReader()
                            Tables.Add(_ReadTable(loReader))
                        End Using
                    End Using
                    llAny = True
                    lnSet += 1
                Loop
                If Not llAny Then Tables.Add(New DataTable())
            End Sub

            Private Sub _LogCall(pcProc As String, poArgs As JArray)
                Using loCmd As New SqliteCommand("INSERT INTO R_SP_LOG(CPROC_NAME, CARGS, DCALL) VALUES(@p, @a, @d)", _oConn)
                    loCmd.Parameters.Add(New SqliteParameter("@p", pcProc))
                    loCmd.Parameters.Add(New SqliteParameter("@a", poArgs.ToString(Newtonsoft.Json.Formatting.None)))
                    loCmd.Parameters.Add(New SqliteParameter("@d", Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)))
                    loCmd.ExecuteNonQuery()
                End Using
            End Sub

            Private Function _FindTableOrView(pcName As String) As String
                Using loCmd As New SqliteCommand("SELECT name FROM sqlite_master WHERE type IN ('table','view') AND name = @n COLLATE NOCASE LIMIT 1", _oConn)
                    loCmd.Parameters.Add(New SqliteParameter("@n", pcName))
                    Dim loName As Object = loCmd.ExecuteScalar()
                    Return If(loName Is Nothing OrElse TypeOf loName Is DBNull, Nothing, loName.ToString())
                End Using
            End Function

            ''' <summary>DECLARE @t [AS] Type: a table variable of the batch (a scalar declaration is kept alike).</summary>
            Private Function _DoDeclare(poToks As List(Of _Tok), pnI As Integer) As Integer
                Dim lnI As Integer = _NextSig(poToks, pnI + 1)
                Dim lcName As String

                If lnI >= poToks.Count OrElse poToks(lnI).Kind <> _TK.Param Then Throw _Fail("Variable expected after DECLARE")
                lcName = poToks(lnI).Text
                lnI = _NextSig(poToks, lnI + 1)
                If lnI < poToks.Count AndAlso poToks(lnI).IsWord("AS") Then lnI = _NextSig(poToks, lnI + 1)
                If lnI < poToks.Count AndAlso poToks(lnI).Kind = _TK.Word Then
                    lnI = _NextSig(poToks, lnI + 1)
                    While lnI < poToks.Count AndAlso poToks(lnI).IsPunct(".") AndAlso lnI + 1 < poToks.Count
                        lnI = _NextSig(poToks, _NextSig(poToks, lnI + 1) + 1)
                    End While
                End If
                _oTableVars(lcName) = New JArray()
                Return lnI
            End Function

            ''' <summary>INSERT INTO @t [(cols)] VALUES (..)[, (..)]: rows kept in memory for the batch.</summary>
            Private Function _DoInsertTableVar(poToks As List(Of _Tok), pnVarIdx As Integer) As Integer
                Dim lcVar As String = poToks(pnVarIdx).Text
                Dim lnI As Integer = _NextSig(poToks, pnVarIdx + 1)
                Dim loCols As New List(Of String)
                Dim loRow As JObject
                Dim lnCol As Integer

                If lnI < poToks.Count AndAlso poToks(lnI).IsPunct("(") Then
                    lnI = _NextSig(poToks, lnI + 1)
                    While lnI < poToks.Count AndAlso Not poToks(lnI).IsPunct(")")
                        If poToks(lnI).Kind = _TK.Word Then loCols.Add(poToks(lnI).Value)
                        lnI = _NextSig(poToks, lnI + 1)
                    End While
                    lnI = _NextSig(poToks, lnI + 1)
                End If
                If lnI >= poToks.Count OrElse Not poToks(lnI).IsWord("VALUES") Then
                    Throw _Fail("Only INSERT INTO " & lcVar & " (...) VALUES (...) is supported for a table variable")
                End If
                lnI = _NextSig(poToks, lnI + 1)
                Do
                    If lnI >= poToks.Count OrElse Not poToks(lnI).IsPunct("(") Then Throw _Fail("( expected in VALUES of " & lcVar)
                    lnI = _NextSig(poToks, lnI + 1)
                    loRow = New JObject()
                    lnCol = 0
                    While lnI < poToks.Count AndAlso Not poToks(lnI).IsPunct(")")
                        loRow(If(lnCol < loCols.Count, loCols(lnCol), "COL" & (lnCol + 1).ToString(CultureInfo.InvariantCulture))) = _ReadValue(poToks, lnI)
                        lnCol += 1
                        lnI = _NextSig(poToks, lnI)
                        If lnI < poToks.Count AndAlso poToks(lnI).IsPunct(",") Then lnI = _NextSig(poToks, lnI + 1)
                    End While
                    _oTableVars(lcVar).Add(loRow)
                    lnI = _NextSig(poToks, lnI + 1)
                    If lnI < poToks.Count AndAlso poToks(lnI).IsPunct(",") Then
                        lnI = _NextSig(poToks, lnI + 1)
                    Else
                        Exit Do
                    End If
                Loop
                Return lnI
            End Function
#End Region

#Region "Plain statements"
            Private Sub _FlushPlain(poPlain As List(Of _Tok))
                Dim loToks As List(Of _Tok)
                Dim lcSql As String
                Dim loUsed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                If Not _HasSig(poPlain) Then
                    poPlain.Clear()
                    Return
                End If
                loToks = New List(Of _Tok)(poPlain)
                poPlain.Clear()
                If Not _DoTableFunctions(loToks) Then
                    Tables.Add(New DataTable())
                    Return
                End If
                loToks = Translate(loToks)

                Using loCmd As New SqliteCommand()
                    loCmd.Connection = _oConn
                    If _nTimeout > 0 Then loCmd.CommandTimeout = _nTimeout
                    For Each loTok In loToks
                        If loTok.Kind = _TK.Holder Then
                            loTok.Kind = _TK.Param
                            loTok.Text = "@p__" & loTok.Value
                            If loUsed.Add(loTok.Text) Then loCmd.Parameters.Add(New SqliteParameter(loTok.Text, _DbValue(_HolderValue(New _Tok(_TK.Holder, "{" & loTok.Value & "}", loTok.Value)))))
                        ElseIf loTok.Kind = _TK.Param AndAlso Not loTok.Text.StartsWith("@@") Then
                            ' SQL Server can read a table variable in SELECT, UPDATE or DELETE.
                            ' Here its rows exist only in memory, so any plain statement that
                            ' names it stops with this error.
                            If _oTableVars.ContainsKey(loTok.Text) Then Throw _Fail("A table variable can only be a procedure argument here: " & loTok.Text)
                            If _oCmdParams.ContainsKey(_ParamKey(loTok.Text)) AndAlso loUsed.Add(loTok.Text) Then
                                Dim loSrc As DbParameter = _oCmdParams(_ParamKey(loTok.Text))
                                Dim loParam As New SqliteParameter(loTok.Text, _DbValue(loSrc.Value))
                                If loSrc.Value IsNot Nothing AndAlso Not TypeOf loSrc.Value Is DBNull Then loParam.DbType = loSrc.DbType
                                loCmd.Parameters.Add(loParam)
                            End If
                        End If
                    Next
                    lcSql = String.Concat(loToks.Select(Function(t) t.Text))
                    loCmd.CommandText = lcSql
                    Using loReader As SqliteDataReader = loCmd.ExecuteReader()
                        Do
                            If loReader.FieldCount > 0 Then Tables.Add(_ReadTable(loReader))
                        Loop While loReader.NextResult()
                        If loReader.RecordsAffected > 0 Then Affected += loReader.RecordsAffected
                    End Using
                End Using
            End Sub

            ''' <summary>
            ''' FROM fn(args), a table-valued function: logged like a procedure and read from the table or
            ''' view named like it. False when there is none (the statement then answers an empty set).
            ''' </summary>
            Private Function _DoTableFunctions(poToks As List(Of _Tok)) As Boolean
                Dim lnName As Integer, lnOpen As Integer, lnClose As Integer, lnArg As Integer
                Dim loArgs As JArray
                Dim lcTable As String

                For lnI As Integer = 0 To poToks.Count - 1
                    If Not poToks(lnI).IsWord("FROM") Then Continue For
                    lnName = _NextSig(poToks, lnI + 1)
                    If lnName >= poToks.Count OrElse poToks(lnName).Kind <> _TK.Word Then Continue For
                    lnOpen = _NextSig(poToks, lnName + 1)
                    If lnOpen >= poToks.Count OrElse Not poToks(lnOpen).IsPunct("(") Then Continue For
                    If poToks(_NextSig(poToks, lnOpen + 1)).IsWord("NOLOCK") Then Continue For
                    lnClose = _Closing(poToks, lnOpen)
                    If lnClose < 0 Then Continue For
                    loArgs = New JArray()
                    lnArg = _NextSig(poToks, lnOpen + 1)
                    While lnArg < lnClose
                        loArgs.Add(_ReadValue(poToks, lnArg))
                        lnArg = _NextSig(poToks, lnArg)
                        If poToks(lnArg).IsPunct(",") Then lnArg = _NextSig(poToks, lnArg + 1)
                    End While
                    _LogCall(poToks(lnName).Value, loArgs)
                    lcTable = _FindTableOrView(poToks(lnName).Value)
                    If lcTable Is Nothing Then Return False
                    poToks(lnName) = New _Tok(_TK.Word, """" & lcTable.Replace("""", """""") & """", lcTable)
                    For lnK As Integer = lnName + 1 To lnClose
                        poToks(lnK) = New _Tok(_TK.Ws, " ")
                    Next
                Next
                Return True
            End Function

            Private Shared Function _DbValue(poValue As Object) As Object
                If poValue Is Nothing Then Return DBNull.Value
                If TypeOf poValue Is Date Then Return DirectCast(poValue, Date).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
                Return poValue
            End Function

            ''' <summary>T-SQL shapes of the code turned into SQLite; anything else passes unchanged.</summary>
            Private Shared Function Translate(poToks As List(Of _Tok)) As List(Of _Tok)
                Dim loOut As List(Of _Tok)

                ' DDL (a test's CREATE TABLE / VIEW / TRIGGER) is already SQLite: it passes unchanged.
                If _FirstWordIs(poToks, "CREATE") OrElse _FirstWordIs(poToks, "DROP") OrElse _FirstWordIs(poToks, "ALTER") Then Return poToks
                loOut = _RemoveNoLock(poToks)
                _RewriteWords(loOut)
                loOut = _RewriteConvert(loOut)
                loOut = _RewriteSelectAliases(loOut)
                Return loOut
            End Function

            Private Shared Function _SigIndex(poToks As List(Of _Tok), pnFrom As Integer) As Integer
                Return _NextSig(poToks, pnFrom)
            End Function

            ''' <summary>WITH (NOLOCK) and (nolock) removed.</summary>
            Private Shared Function _RemoveNoLock(poToks As List(Of _Tok)) As List(Of _Tok)
                Dim loOut As New List(Of _Tok)
                Dim lnI As Integer = 0
                Dim lnA As Integer, lnB As Integer
                Dim lnLast As Integer

                While lnI < poToks.Count
                    If poToks(lnI).IsPunct("(") Then
                        lnA = _SigIndex(poToks, lnI + 1)
                        If lnA < poToks.Count AndAlso poToks(lnA).IsWord("NOLOCK") Then
                            lnB = _SigIndex(poToks, lnA + 1)
                            If lnB < poToks.Count AndAlso poToks(lnB).IsPunct(")") Then
                                ' Drop a WITH written just before.
                                lnLast = loOut.Count - 1
                                While lnLast >= 0 AndAlso loOut(lnLast).Kind = _TK.Ws
                                    lnLast -= 1
                                End While
                                If lnLast >= 0 AndAlso loOut(lnLast).IsWord("WITH") Then loOut.RemoveRange(lnLast, loOut.Count - lnLast)
                                loOut.Add(New _Tok(_TK.Ws, " "))
                                lnI = lnB + 1
                                Continue While
                            End If
                        End If
                    End If
                    loOut.Add(poToks(lnI))
                    lnI += 1
                End While
                Return loOut
            End Function

            ''' <summary>getdate(), N'..', INSERT T(, DELETE T.</summary>
            Private Shared Sub _RewriteWords(poToks As List(Of _Tok))
                Dim lnI As Integer
                Dim lnA As Integer, lnB As Integer
                Dim loTok As _Tok

                For lnI = 0 To poToks.Count - 1
                    loTok = poToks(lnI)
                    If loTok.Kind = _TK.Str Then
                        loTok.Text = "'" & loTok.Value.Replace("'", "''") & "'"
                    ElseIf loTok.IsWord("GETDATE") Then
                        lnA = _SigIndex(poToks, lnI + 1)
                        If lnA < poToks.Count AndAlso poToks(lnA).IsPunct("(") Then
                            lnB = _SigIndex(poToks, lnA + 1)
                            If lnB < poToks.Count AndAlso poToks(lnB).IsPunct(")") Then
                                loTok.Kind = _TK.Raw
                                ' SQLite's datetime('now','localtime') gives text in the form
                                ' yyyy-MM-dd HH:mm:ss with no fraction of a second. SQL Server's
                                ' GETDATE() returns a datetime that keeps milliseconds.
                                loTok.Text = "datetime('now','localtime')"
                                For lnK As Integer = lnI + 1 To lnB
                                    poToks(lnK) = New _Tok(_TK.Ws, "")
                                Next
                            End If
                        End If
                    ElseIf loTok.IsWord("INSERT") Then
                        lnA = _SigIndex(poToks, lnI + 1)
                        If lnA < poToks.Count AndAlso poToks(lnA).Kind = _TK.Word AndAlso Not poToks(lnA).IsWord("INTO") AndAlso
                           Not poToks(lnA).IsWord("OR") Then
                            loTok.Text = loTok.Text & " INTO"
                        End If
                    ElseIf loTok.IsWord("DELETE") Then
                        lnA = _SigIndex(poToks, lnI + 1)
                        If lnA < poToks.Count AndAlso poToks(lnA).Kind = _TK.Word AndAlso Not poToks(lnA).IsWord("FROM") Then
                            loTok.Text = loTok.Text & " FROM"
                        End If
                    End If
                Next
            End Sub

            ''' <summary>Index of the ")" that closes the "(" at pnOpen.</summary>
            Private Shared Function _Closing(poToks As List(Of _Tok), pnOpen As Integer) As Integer
                Dim lnDepth As Integer = 0
                For lnI As Integer = pnOpen To poToks.Count - 1
                    If poToks(lnI).IsPunct("(") Then lnDepth += 1
                    If poToks(lnI).IsPunct(")") Then
                        lnDepth -= 1
                        If lnDepth = 0 Then Return lnI
                    End If
                Next
                Return -1
            End Function

            ''' <summary>Splits the tokens between pnFrom and pnTo (exclusive) at top-level commas.</summary>
            Private Shared Function _SplitArgs(poToks As List(Of _Tok), pnFrom As Integer, pnTo As Integer) As List(Of List(Of _Tok))
                Dim loParts As New List(Of List(Of _Tok)) From {New List(Of _Tok)}
                Dim lnDepth As Integer = 0
                For lnI As Integer = pnFrom To pnTo - 1
                    If poToks(lnI).IsPunct("(") Then lnDepth += 1
                    If poToks(lnI).IsPunct(")") Then lnDepth -= 1
                    If lnDepth = 0 AndAlso poToks(lnI).IsPunct(",") Then
                        loParts.Add(New List(Of _Tok))
                    Else
                        loParts(loParts.Count - 1).Add(poToks(lnI))
                    End If
                Next
                Return loParts
            End Function

            Private Shared Function _Text(poToks As IEnumerable(Of _Tok)) As String
                Return String.Concat(poToks.Select(Function(t) t.Text)).Trim()
            End Function

            ''' <summary>convert(type, x, 112) -> strftime('%Y%m%d', x) (R_SendAPI's outbox query).</summary>
            Private Shared Function _RewriteConvert(poToks As List(Of _Tok)) As List(Of _Tok)
                Dim loOut As New List(Of _Tok)
                Dim lnI As Integer = 0
                Dim lnOpen As Integer, lnClose As Integer
                Dim loParts As List(Of List(Of _Tok))

                While lnI < poToks.Count
                    If poToks(lnI).IsWord("CONVERT") Then
                        lnOpen = _SigIndex(poToks, lnI + 1)
                        If lnOpen < poToks.Count AndAlso poToks(lnOpen).IsPunct("(") Then
                            lnClose = _Closing(poToks, lnOpen)
                            If lnClose > 0 Then
                                loParts = _SplitArgs(poToks, lnOpen + 1, lnClose)
                                ' Only the three-argument form with style 112 becomes strftime.
                                ' Every other CONVERT reaches SQLite unchanged, and SQLite has no
                                ' built-in CONVERT function, so such a statement fails where SQL
                                ' Server would run it.
                                If loParts.Count = 3 AndAlso _Text(loParts(2)) = "112" Then
                                    loOut.Add(New _Tok(_TK.Raw, String.Format("strftime('%Y%m%d', {0})", _Text(loParts(1)))))
                                    lnI = lnClose + 1
                                    Continue While
                                End If
                            End If
                        End If
                    End If
                    loOut.Add(poToks(lnI))
                    lnI += 1
                End While
                Return loOut
            End Function

            Private Shared ReadOnly _oListEnd As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                "FROM", "INTO", "WHERE", "UNION", "ORDER", "GROUP", "HAVING", "EXCEPT", "INTERSECT", "LIMIT"}

            ''' <summary>In every select list: Alias = expression -> expression AS Alias.</summary>
            Private Shared Function _RewriteSelectAliases(poToks As List(Of _Tok)) As List(Of _Tok)
                Dim loOut As New List(Of _Tok)
                Dim lnI As Integer = 0
                Dim lnDepth As Integer
                Dim lnEnd As Integer
                Dim loItems As List(Of List(Of _Tok))
                Dim lnFirst As Integer

                While lnI < poToks.Count
                    loOut.Add(poToks(lnI))
                    If Not poToks(lnI).IsWord("SELECT") Then
                        lnI += 1
                        Continue While
                    End If
                    ' The select list runs to FROM/WHERE.. at its own depth or to the ")" closing it.
                    lnDepth = 0
                    lnEnd = lnI + 1
                    While lnEnd < poToks.Count
                        If poToks(lnEnd).IsPunct("(") Then lnDepth += 1
                        If poToks(lnEnd).IsPunct(")") Then
                            If lnDepth = 0 Then Exit While
                            lnDepth -= 1
                        End If
                        If lnDepth = 0 AndAlso poToks(lnEnd).Kind = _TK.Word AndAlso _oListEnd.Contains(poToks(lnEnd).Value) Then Exit While
                        lnEnd += 1
                    End While
                    loItems = _SplitArgs(poToks, lnI + 1, lnEnd)
                    For lnItem As Integer = 0 To loItems.Count - 1
                        If lnItem > 0 Then loOut.Add(New _Tok(_TK.Punct, ","))
                        Dim loItem As List(Of _Tok) = _RewriteSelectAliases(loItems(lnItem))
                        lnFirst = _SigIndex(loItem, 0)
                        ' Skip DISTINCT / ALL at the head of the first item.
                        While lnFirst < loItem.Count AndAlso (loItem(lnFirst).IsWord("DISTINCT") OrElse loItem(lnFirst).IsWord("ALL"))
                            lnFirst = _SigIndex(loItem, lnFirst + 1)
                        End While
                        Dim lnEq As Integer = If(lnFirst < loItem.Count, _SigIndex(loItem, lnFirst + 1), loItem.Count)
                        If lnFirst < loItem.Count AndAlso (loItem(lnFirst).Kind = _TK.Word OrElse loItem(lnFirst).Kind = _TK.Str) AndAlso
                           lnEq < loItem.Count AndAlso loItem(lnEq).IsPunct("=") Then
                            Dim lcAlias As String = If(loItem(lnFirst).Kind = _TK.Str, """" & loItem(lnFirst).Value & """", loItem(lnFirst).Text)
                            loOut.AddRange(loItem.GetRange(0, lnFirst))
                            loOut.Add(New _Tok(_TK.Ws, " "))
                            Dim loExpr As List(Of _Tok) = loItem.GetRange(lnEq + 1, loItem.Count - lnEq - 1)
                            Dim lnTrail As Integer = loExpr.Count
                            While lnTrail > 0 AndAlso loExpr(lnTrail - 1).Kind = _TK.Ws
                                lnTrail -= 1
                            End While
                            loOut.AddRange(loExpr.GetRange(0, lnTrail))
                            loOut.Add(New _Tok(_TK.Raw, " AS " & lcAlias))
                            loOut.AddRange(loExpr.GetRange(lnTrail, loExpr.Count - lnTrail))
                        Else
                            loOut.AddRange(loItem)
                        End If
                    Next
                    lnI = lnEnd
                End While
                Return loOut
            End Function
#End Region

            ''' <summary>
            ''' A result set as a DataTable. Each column's type is the one type all its values share
            ''' (else Object); duplicate names get a number.
            ''' </summary>
            Friend Shared Function _ReadTable(poReader As SqliteDataReader) As DataTable
                Dim loTable As New DataTable()
                Dim loRows As New List(Of Object())
                Dim laValues As Object()
                Dim lnCount As Integer = poReader.FieldCount
                Dim loTypes(lnCount - 1) As Type
                Dim lcName As String
                Dim lnSuffix As Integer

                While poReader.Read()
                    laValues = New Object(lnCount - 1) {}
                    For lnI As Integer = 0 To lnCount - 1
                        laValues(lnI) = poReader.GetValue(lnI)
                    Next
                    loRows.Add(laValues)
                End While
                For lnI As Integer = 0 To lnCount - 1
                    loTypes(lnI) = Nothing
                    For Each laRow In loRows
                        If laRow(lnI) Is Nothing OrElse TypeOf laRow(lnI) Is DBNull Then Continue For
                        If loTypes(lnI) Is Nothing Then
                            loTypes(lnI) = laRow(lnI).GetType()
                        ElseIf loTypes(lnI) IsNot laRow(lnI).GetType() Then
                            loTypes(lnI) = GetType(Object)
                            Exit For
                        End If
                    Next
                    If loTypes(lnI) Is Nothing Then
                        Try
                            loTypes(lnI) = poReader.GetFieldType(lnI)
                        Catch
                            loTypes(lnI) = GetType(Object)
                        End Try
                        If loTypes(lnI) Is Nothing Then loTypes(lnI) = GetType(Object)
                    End If
                    lcName = poReader.GetName(lnI)
                    If String.IsNullOrEmpty(lcName) Then lcName = "Column" & (lnI + 1).ToString(CultureInfo.InvariantCulture)
                    lnSuffix = 1
                    While loTable.Columns.Contains(lcName & If(lnSuffix = 1, "", lnSuffix.ToString(CultureInfo.InvariantCulture)))
                        lnSuffix += 1
                    End While
                    loTable.Columns.Add(lcName & If(lnSuffix = 1, "", lnSuffix.ToString(CultureInfo.InvariantCulture)), loTypes(lnI))
                Next
                For Each laRow In loRows
                    loTable.Rows.Add(laRow)
                Next
                loTable.AcceptChanges()
                Return loTable
            End Function
        End Class
#End Region
    End Class

End Namespace
