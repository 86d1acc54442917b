Imports R_Storage
Imports R_StorageCommon

''' <summary>002's R_StorageUtility on the stand-in database: its own rules and GetStoragesByBusinessKey.</summary>
Public Class StorageUtilityTests
    Implements IDisposable

    ''' <summary>
    ''' The connection name passed to every R_StorageUtility call. Only the Err00 cases pass an
    ''' empty name instead.
    ''' </summary>
    Private Const CONN As String = "R_StorageConnectionString"
    ''' <summary>
    ''' A fresh app per test starts with an empty STORAGE_DATA_TABLE, and the row counts below rely
    ''' on that.
    ''' </summary>
    Private ReadOnly loApp As New TestApp()

    ''' <summary>
    ''' Stores a two-byte PDF in the database store under company/DOC/key01/key02 and returns its
    ''' new storage id. The file name "f-" &amp; key02 lets tests tell rows apart, and the company
    ''' defaults to RCD so the listing test can add a row under another company.
    ''' </summary>
    Private Function Add(pcKey01 As String, pcKey02 As String, Optional pcCompany As String = "RCD") As String
        Dim loAdd As New R_AddParameter With {.StorageType = R_EStorageType.Database, .FileName = "f-" & pcKey02,
            .FileExtension = "PDF", .UploadData = {1, 2}, .UserId = "u1"}
        With loAdd.BusinessKeyParameter
            .CCOMPANY_ID = pcCompany
            .CDATA_TYPE = "DOC"
            .CKEY01 = pcKey01
            .CKEY02 = pcKey02
        End With
        Return R_StorageUtility.AddFile(loAdd, CONN).StorageId
    End Function

    ''' <summary>
    ''' Requires the action to throw R_Exception and flattens the first error to "number
    ''' description", for example "Err08 Storage Id not found", so InlineData can hold the whole
    ''' expected text. A missing exception, or one of another type, fails the test.
    ''' </summary>
    Private Shared Function ErrorOf(poAction As Action) As String
        Dim loEx = Assert.Throws(Of R_Common.R_Exception)(poAction)
        Return loEx.ErrorList(0).ErrNo & " " & loEx.ErrorList(0).ErrDescp
    End Function

    <Theory>
    <InlineData("Err00 Connection Name empty", "conn")>
    <InlineData("Err01 Company Id empty", "company")>
    <InlineData("Err02 Data Type empty", "datatype")>
    <InlineData("Err03 Key01 empty", "key01")>
    <InlineData("Err04 File Name empty", "filename")>
    <InlineData("Err05 File Extension empty", "extension")>
    <InlineData("Err06 Upload Data empty", "data")>
    <InlineData("Err07 User Id empty", "user")>
    <InlineData("Err08 Storage Id empty", "storageid")>
    <InlineData("Err01 Company Id empty", "listcompany")>
    <InlineData("Err00 Connection Name empty", "listconn")>
    Public Sub Validation_errors(pcError As String, pcCase As String)
        ' Starts from a parameter that passes every check. The first Select then breaks one field,
        ' so each row's error can only come from that field.
        Dim loAdd As New R_AddParameter With {.FileName = "f", .FileExtension = "PDF", .UploadData = {1}, .UserId = "u1"}
        loAdd.BusinessKeyParameter = New R_BusinessKeyParameter With {.CCOMPANY_ID = "RCD", .CDATA_TYPE = "DOC", .CKEY01 = "K1"}
        ' Only the "conn" case gives AddFile an empty connection name; the list cases choose their
        ' own.
        Dim lcConn = If(pcCase = "conn", "", CONN)
        Select Case pcCase
            ' A single space stands in as the company, so whitespace-only text must count as
            ' empty.
            Case "company" : loAdd.BusinessKeyParameter.CCOMPANY_ID = " "
            Case "datatype" : loAdd.BusinessKeyParameter.CDATA_TYPE = ""
            ' Nothing for key01 must be refused the same way as empty text.
            Case "key01" : loAdd.BusinessKeyParameter.CKEY01 = Nothing
            Case "filename" : loAdd.FileName = ""
            Case "extension" : loAdd.FileExtension = ""
            Case "data" : loAdd.UploadData = {}
            Case "user" : loAdd.UserId = ""
        End Select
        Select Case pcCase
            ' Update, delete and read each refuse a parameter without StorageId, all with the same
            ' Err08 text.
            Case "storageid"
                Assert.Equal(pcError, ErrorOf(Sub() R_StorageUtility.UpdateFile(New R_UpdateParameter With {.UserId = "u1", .UploadData = {1}}, CONN)))
                Assert.Equal(pcError, ErrorOf(Sub() R_StorageUtility.DeleteFile(New R_DeleteParameter With {.UserId = "u1"}, CONN)))
                Assert.Equal(pcError, ErrorOf(Sub() R_StorageUtility.ReadFile(New R_ReadParameter(), CONN)))
            Case "listcompany", "listconn"
                ' "listconn" pairs a valid company with an empty connection to isolate Err00,
                ' while "listcompany" pairs an empty company with the real connection for Err01.
                Assert.Equal(pcError, ErrorOf(Sub() R_StorageUtility.GetStoragesByBusinessKey(
                    New R_BusinessKeyParameter With {.CCOMPANY_ID = If(pcCase = "listconn", "RCD", "")}, If(pcCase = "listconn", "", CONN))))
            Case Else
                Assert.Equal(pcError, ErrorOf(Sub() R_StorageUtility.AddFile(loAdd, lcConn)))
        End Select
        ' The table is still empty after every refused call, so nothing is written before
        ' validation fails. SQLite returns COUNT as Int64, which is why 0L is expected.
        Assert.Equal(0L, loApp.Exec("SELECT COUNT(*) FROM STORAGE_DATA_TABLE").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub UpdateFile_on_an_unknown_id_is_Err08_not_found()
        ' An id that was never stored keeps the Err08 number but has the description "not found".
        Assert.Equal("Err08 Storage Id not found", ErrorOf(Sub() R_StorageUtility.UpdateFile(
            New R_UpdateParameter With {.StorageId = "nope", .UserId = "u1", .UploadData = {1}}, CONN)))
    End Sub

    <Fact>
    Public Sub DeleteFile_hard_deletes_a_database_file()
        Dim lcId = Add("K1", "A")
        ' On database storage the row is removed rather than flagged: the count drops to zero, and
        ' reading the same id afterwards gives Err08 not found.
        R_StorageUtility.DeleteFile(New R_DeleteParameter With {.StorageId = lcId, .UserId = "u2"}, CONN)
        Assert.Equal(0L, loApp.Exec("SELECT COUNT(*) FROM STORAGE_DATA_TABLE").Rows(0)(0))
        Assert.Equal("Err08 Storage Id not found", ErrorOf(Sub() R_StorageUtility.ReadFile(New R_ReadParameter With {.StorageId = lcId}, CONN)))
    End Sub

    <Fact>
    Public Sub GetStoragesByBusinessKey_lists_the_live_files_of_the_key()
        ' Of the rows added below, K2 differs in key01, OTHER differs in company, and B is flagged
        ' deleted. For RCD/DOC/K1 only A and C stay live.
        Dim lcA = Add("K1", "A")
        Dim lcB = Add("K1", "B")
        Add("K2", "A")
        Add("K1", "A", "OTHER")
        ' The delete flag is set by SQL because DeleteFile removes database rows outright, and the
        ' listing must skip rows whose LDELETE_FLAG is 1.
        loApp.Exec("UPDATE STORAGE_DATA_TABLE SET LDELETE_FLAG = 1 WHERE CSTORAGE_ID = '" & lcB & "'")
        Add("K1", "C")

        Dim loKey As New R_BusinessKeyParameter With {.CCOMPANY_ID = "RCD", .CDATA_TYPE = "DOC", .CKEY01 = "K1"}
        Dim loList = R_StorageUtility.GetStoragesByBusinessKey(loKey, CONN)
        ' The order of the list is not part of the rule, so the keys are sorted before comparing.
        Assert.Equal({"A", "C"}, loList.Select(Function(r) r.CKEY02).OrderBy(Function(k) k).ToArray())

        loKey.CKEY02 = "A"
        ' Adding CKEY02 = "A" narrows the result to the one RCD row, and Single fails on zero or
        ' several rows.
        Dim loOne = R_StorageUtility.GetStoragesByBusinessKey(loKey, CONN).Single()
        Assert.Equal(lcA, loOne.StorageId)
        ' The name and extension come back as separate fields without the dot.
        Assert.Equal("f-A.PDF", loOne.FileName & "." & loOne.FileExtension)
        Assert.Equal("RCD|DOC|K1", loOne.CCOMPANY_ID & "|" & loOne.CDATA_TYPE & "|" & loOne.CKEY01)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        loApp.Dispose()
    End Sub
End Class
