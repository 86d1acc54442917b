Imports System.Net
Imports Newtonsoft.Json.Linq

''' <summary>Package management (PMI00100, v1_PMI00100) and the photo download, on the stand-in's rows.</summary>
Public Class PackageManagementTests
    Implements IDisposable

    Private ReadOnly loApp As New TestApp()

    ''' <summary>Stands in for a procedure: a view answering one row of the given columns.</summary>
    Private Sub Proc(pcName As String, pcColumns As String)
        loApp.Exec(String.Format("CREATE VIEW {0} AS SELECT {1}", pcName, pcColumns))
    End Sub

    ''' <summary>The arguments of the procedure's last call, joined by "|".</summary>
    Private Function Args(pcProc As String) As String
        ' The highest IID is the latest logged call, so within a test each check reads the call
        ' just made. If the procedure was never called, Nothing is returned and the assert that
        ' follows fails with a readable message. CARGS holds a JSON array, and joining its
        ' elements with "|" turns ["RCD","P1","B1","F1"] into "RCD|P1|B1|F1". An empty argument
        ' becomes an empty segment, as in "Bob||" later on.
        Dim loRows = loApp.Exec(String.Format("SELECT CARGS FROM R_SP_LOG WHERE CPROC_NAME = '{0}' ORDER BY IID DESC LIMIT 1", pcProc)).Rows
        Return If(loRows.Count = 0, Nothing, String.Join("|", JArray.Parse(loRows(0)(0).ToString())))
    End Function

    ''' <summary>Runs a job that answers nothing (204, no content) and asserts it succeeded.</summary>
    Private Sub Run(pcPath As String, poBody As Object)
        ' The call carries the public token. The failure message is the response body, so a
        ' refused job shows the server's error text. The "?." keeps a response without content
        ' from throwing before the assert.
        Dim loResp = loApp.Post(pcPath, poBody, loApp.PublicToken())
        Assert.True(loResp.IsSuccessStatusCode, loResp.Content?.ReadAsStringAsync().Result)
    End Sub

    ''' <summary>
    ''' Downloads go out without a token. The id is put into the query string as given. The tests
    ''' expect 200 with the stored bytes for a known id and 404 for an unknown one.
    ''' </summary>
    Private Function Download(pcStorageId As String) As HttpResponseMessage
        Return loApp.Client.GetAsync("api/Storage?pcParameter=" & pcStorageId).Result
    End Function

    <Fact>
    Public Sub ReferenceLists_answer_the_procedures_rows_on_both_controllers()
        Proc("RSP_PM_GET_PACKAGE_CATEGORIES", "'DOC' AS CCODE, 'Document' AS CNAME")
        Proc("RSP_PM_GET_TENANT_PACKAGE_LIST", "'PI001' AS CREFERENCE_NO")
        Proc("RSP_PM_GET_SYSTEM_PARAMETER", "'Asia/Jakarta' AS CTIME_ZONE, 1 AS LCENTRAL")
        Proc("RSP_PM_GET_BUILDING_LIST", "'B1' AS CBUILDING_ID, 'Tower A' AS CBUILDING_NAME")
        Proc("RSP_PM_GET_FLOOR_LIST", "'F1' AS CFLOOR_ID, 'Floor 1' AS CFLOOR_NAME")
        Proc("RSP_PM_GET_UNIT_LIST", "'U101' AS CUNIT_ID")
        ' One body is posted to every endpoint, and each endpoint takes only its own fields. That
        ' is why the logged argument lists differ: the unit list gets property, building and
        ' floor, while the tenant package list gets unit, position and package type but no floor.
        Dim loPar = New With {.CPROPERTY_ID = "P1", .CBUILDING_ID = "B1", .CFLOOR_ID = "F1", .CUNIT_ID = "U101", .CPOSITION_NAME = "CENTRAL", .CPACKAGE_TYPE = "IN"}

        ' Both route prefixes must answer the same rows. Args reads the latest call, so the checks
        ' inside the loop hold for the prefix of the current pass, not just the first one.
        For Each lcPrefix In {"api/v1_PMI00100/", "api/PMI00100/"}
            Assert.Equal("Document", loApp.PostJson(lcPrefix & "getPackageCategoriesList", loPar)(0)("CNAME").ToString())
            Assert.Equal("PI001", loApp.PostJson(lcPrefix & "getTenantPackageList", loPar)(0)("CREFERENCE_NO").ToString())
            Assert.Equal("RCD|P1|B1|U101|CENTRAL|IN", Args("RSP_PM_GET_TENANT_PACKAGE_LIST"))
            Dim loSys = loApp.PostJson(lcPrefix & "getSystemParameter", loPar)
            Assert.Equal("Asia/Jakarta", loSys("CTIME_ZONE").ToString())
            ' The view answers LCENTRAL as the integer 1, and Value(Of Boolean) reads that as
            ' True.
            Assert.True(loSys("LCENTRAL").Value(Of Boolean))
            Assert.Equal("Tower A", loApp.PostJson(lcPrefix & "getBuildingList", loPar)(0)("CBUILDING_NAME").ToString())
            Assert.Equal("Floor 1", loApp.PostJson(lcPrefix & "getFloorList", loPar)(0)("CFLOOR_NAME").ToString())
            Assert.Equal("U101", loApp.PostJson(lcPrefix & "getUnitList", loPar)(0)("CUNIT_ID").ToString())
            Assert.Equal("RCD|P1|B1|F1", Args("RSP_PM_GET_UNIT_LIST"))
        Next
    End Sub

    <Fact>
    Public Sub InsertPackageIn_stores_the_photo_that_the_download_returns_and_modify_replaces()
        ' The bytes include a 0 and values above 127. Because the download is compared byte for
        ' byte, any text conversion along the way would break the assert.
        Dim laPhoto As Byte() = {&HFF, &HD8, &HFF, &HE0, 0, 1, 2, 3, &H27, &HFF, &HD9}
        ' The setup row for company RCD exists before any photo is stored. Its second column, "0",
        ' comes back later as the storage type. The detail row (PI001, CENTRAL) is the row whose
        ' CSTORAGE_ID the insert has to fill.
        loApp.Exec("INSERT INTO STORAGE_DATA_SETUP VALUES ('RCD', '0', '');" &
                   "INSERT INTO PMT_PACKAGE_IN_DT (CREFERENCE_NO, CPOSITION_NAME) VALUES ('PI001', 'CENTRAL')")
        ' The procedure answers only the reference number PI001. The storage row checked below is
        ' still keyed PI001 and CENTRAL.
        Proc("RSP_PM_INSERT_PACKAGE_IN", "'PI001' AS CREFERENCE_NO")

        Run("api/v1_PMI00100/insertPackageIn", New With {.CPROPERTY_ID = "P1", .CBUILDING_ID = "B1", .CUNIT_ID = "U101",
            .CPOSITION_NAME = "CENTRAL", .CBUILDING_NAME = "Tower A", .CPACKAGE_CATEGORY = "DOC", .CRECEIVER_NAME = "Ann",
            .CNOTE = "at desk", .CCREATE_BY = "guard1", .OPHOTO = laPhoto})

        ' The logged arguments follow the body's field order with RCD in front, even though RCD is
        ' not in the body. OPHOTO is not among them, so the photo goes to storage and never to the
        ' procedure.
        Assert.Equal("RCD|P1|B1|U101|CENTRAL|Tower A|DOC|Ann|at desk|guard1", Args("RSP_PM_INSERT_PACKAGE_IN"))
        ' The table holds one row, so Rows(0) is the row the insert should have linked to its
        ' stored file.
        Dim lcId = loApp.Exec("SELECT CSTORAGE_ID FROM PMT_PACKAGE_IN_DT").Rows(0)(0).ToString()
        Dim loRow = loApp.Exec("SELECT CDATA_TYPE, CKEY01, CKEY02, CSTORAGE_TYPE, CCREATE_BY FROM STORAGE_DATA_TABLE WHERE CSTORAGE_ID = '" & lcId & "'").Rows(0)
        ' The stored row's data type is the detail table's name. Its keys are the reference number
        ' and the position, its storage type is "0" from the setup row, and its creator is
        ' CCREATE_BY.
        Assert.Equal("PMT_PACKAGE_IN_DT|PI001|CENTRAL|0|guard1", String.Join("|", loRow.ItemArray))

        Dim loResp = Download(lcId)
        Assert.Equal(HttpStatusCode.OK, loResp.StatusCode)
        Assert.Equal(laPhoto, loResp.Content.ReadAsByteArrayAsync().Result)
        ' The file name is built as building_unit_reference plus ".JPG": B1, U101 and PI001 give
        ' "B1_U101_PI001.JPG".
        Assert.Equal("B1_U101_PI001.JPG", loResp.Content.Headers.ContentDisposition.FileName)
        Assert.Equal("image/jpeg", loResp.Content.Headers.ContentType.MediaType)
        ' An id with no stored file answers 404, not an empty 200.
        Assert.Equal(HttpStatusCode.NotFound, Download("no-such-id").StatusCode)

        ' modifyPackageIn replaces the photo under the same storage id and hands that id on.
        Run("api/PMI00100/modifyPackageIn", New With {.CPROPERTY_ID = "P1", .CREFERENCE_NO = "PI001", .CBUILDING_ID = "B1",
            .CUNIT_ID = "U101", .CPOSITION_NAME = "CENTRAL", .CBUILDING_NAME = "Tower A", .CPACKAGE_CATEGORY = "DOC",
            .CRECEIVER_NAME = "Bob", .CNOTE = "", .CUPDATE_BY = "guard2", .OPHOTO = New Byte() {9, 8, 7}})
        ' The modify arguments put the reference number right after the property. The empty CNOTE
        ' shows up as an empty segment. The id from the insert comes before the updater.
        Assert.Equal("RCD|P1|PI001|B1|U101|CENTRAL|Tower A|DOC|Bob||" & lcId & "|guard2", Args("RSP_PM_MODIFY_PACKAGE_IN"))
        ' The same id now downloads the new bytes, so modify overwrote the file rather than
        ' storing it under a new id.
        Assert.Equal(New Byte() {9, 8, 7}, Download(lcId).Content.ReadAsByteArrayAsync().Result)
    End Sub

    <Fact>
    Public Sub PackageIn_steps_call_their_procedures_and_store_the_step_photo()
        ' The detail row says TOWER while the request says CENTRAL. The count below looks only at
        ' TOWER-keyed rows.
        loApp.Exec("INSERT INTO STORAGE_DATA_SETUP VALUES ('RCD', '0', '');" &
                   "INSERT INTO PMT_PACKAGE_IN_DT (CREFERENCE_NO, CPOSITION_NAME) VALUES ('PI001', 'TOWER')")
        ' Cancel gets no view. Its call is still logged and the job still succeeds, and it stores
        ' no photo.
        For Each lcProc In {"RSP_PM_PROCEED_PACKAGE_IN", "RSP_PM_CMPLT_FROM_CTR_PKG_IN", "RSP_PM_CMPLT_FROM_TWR_PKG_IN"}
            Proc(lcProc, "'PI001' AS CREFERENCE_NO, 'TOWER' AS CPOSITION_NAME")
        Next
        Dim loPar = New With {.CPROPERTY_ID = "P1", .CREFERENCE_NO = "PI001", .CBUILDING_ID = "B1", .CUNIT_ID = "U101",
            .CPOSITION_NAME = "CENTRAL", .CNOTE = "n", .CUPDATE_BY = "guard1", .OPHOTO = New Byte() {1, 2, 3}}

        For Each lcJob In {"proceedPackageIn", "cancelPackageIn", "completeFromCentralPackageIn", "completeFromTowerPackageIn"}
            Run("api/v1_PMI00100/" & lcJob, loPar)
        Next

        Assert.Equal("RCD|P1|PI001|B1|U101|CENTRAL|n|guard1", Args("RSP_PM_PROCEED_PACKAGE_IN"))
        ' Cancel's argument list has no note, unlike the other three steps.
        Assert.Equal("RCD|P1|PI001|B1|U101|CENTRAL|guard1", Args("RSP_PM_CANCEL_PACKAGE_IN"))
        Assert.Equal("RCD|P1|PI001|B1|U101|CENTRAL|n|guard1", Args("RSP_PM_CMPLT_FROM_CTR_PKG_IN"))
        Assert.Equal("RCD|P1|PI001|B1|U101|CENTRAL|n|guard1", Args("RSP_PM_CMPLT_FROM_TWR_PKG_IN"))
        ' Each photo step stores a file keyed by the procedure's reference number and position.
        Assert.Equal(3L, loApp.Exec("SELECT COUNT(*) FROM STORAGE_DATA_TABLE WHERE CKEY01 = 'PI001' AND CKEY02 = 'TOWER'").Rows(0)(0))
        Dim lcId = loApp.Exec("SELECT CSTORAGE_ID FROM PMT_PACKAGE_IN_DT").Rows(0)(0).ToString()
        ' All three steps sent the same bytes, so the detail row's id only has to point at one of
        ' the stored copies.
        Assert.Equal(New Byte() {1, 2, 3}, Download(lcId).Content.ReadAsByteArrayAsync().Result)
    End Sub

    <Fact>
    Public Sub ValidatePackageIn_answers_the_row_and_detail_without_a_row_is_PS001()
        Proc("RSP_PM_VALIDATE_PACKAGE_IN", "'RCD' AS CCOMPANY_ID, 'P1' AS CPROPERTY_ID, 'PI001' AS CREFERENCE_NO")
        Dim loPar = New With {.CPROPERTY_ID = "P1", .CUNIQUE_CODE = "X1", .CPOSITION_NAME = "CENTRAL", .CREFERENCE_NO = "PI001"}

        ' Validation answers a single object, not an array, so the column is read directly.
        Assert.Equal("PI001", loApp.PostJson("api/PMI00100/getValidatePackageIn", loPar)("CREFERENCE_NO").ToString())
        ' CREFERENCE_NO is in the body but not among these arguments; the detail validation adds
        ' it, as the check at the end of this test shows.
        Assert.Equal("RCD|P1|X1|CENTRAL", Args("RSP_PM_VALIDATE_PACKAGE_IN"))
        ' The message row is keyed by the detail procedure's name plus "Resources" and the code
        ' PS001. The detail procedure has no view, and the test expects the error body to carry
        ' both the code and its text.
        loApp.Exec("INSERT INTO R_ERROR_MESSAGE VALUES ('RSP_PM_VALIDATE_DETAIL_PACKAGE_INResources', 'PS001', 'Package not found')")

        Dim loResp = loApp.Post("api/v1_PMI00100/getValidateDetailPackageIn", loPar, loApp.PublicToken())
        Dim lcBody = loResp.Content.ReadAsStringAsync().Result
        Assert.False(loResp.IsSuccessStatusCode)
        Assert.Contains("PS001", lcBody)
        Assert.Contains("Package not found", lcBody)
        Assert.Equal("RCD|P1|X1|CENTRAL|PI001", Args("RSP_PM_VALIDATE_DETAIL_PACKAGE_IN"))
    End Sub

    <Fact>
    Public Sub PackageIn_lists_and_detail_answer_the_procedures_rows()
        Dim loPar = New With {.CPROPERTY_ID = "P1", .CBUILDING_ID = "B1", .CPOSITION_NAME = "CENTRAL", .CPACKAGE_CATEGORY = "DOC",
            .CPACKAGE_DATE_FROM = "20240101", .CPACKAGE_DATE_TO = "20240131", .CREFERENCE_NO = "PI001"}
        For Each lcList In {"", "_TN", "_TW", "_CT"}
            Proc("RSP_PM_GET_PRRTY_PKG_IN" & lcList & "_LIST", String.Format("'PI{0}' AS CREFERENCE_NO", lcList))
            ' TrimStart maps "" to getPriorityPackageInList and "_TN" to
            ' getPriorityPackageInTNList. Each view answers "PI" plus its suffix, for example
            ' "PI_TN", which proves each route reached its own procedure.
            Assert.Equal("PI" & lcList, loApp.PostJson("api/v1_PMI00100/getPriorityPackageIn" & lcList.TrimStart("_"c) & "List", loPar)(0)("CREFERENCE_NO").ToString())
        Next
        Assert.Equal("RCD|P1|B1|CENTRAL|DOC|20240101|20240131", Args("RSP_PM_GET_PRRTY_PKG_IN_LIST"))
        ' The CT list drops the position that the main list passes.
        Assert.Equal("RCD|P1|B1|DOC|20240101|20240131", Args("RSP_PM_GET_PRRTY_PKG_IN_CT_LIST"))

        ' The detail is assembled from the base procedure and its "__2" to "__4" names. The base
        ' gives the header, "__2" the central part, "__3" the tower part and "__4" the tenant
        ' part, each under its own property.
        Proc("RSP_PM_GET_PACKAGE_IN_DETAIL", "'PI001' AS CREFERENCE_NO, 'Ann' AS CRECEIVER_NAME")
        Proc("RSP_PM_GET_PACKAGE_IN_DETAIL__2", "'guard1' AS CCENTRAL_DPT_BY")
        Proc("RSP_PM_GET_PACKAGE_IN_DETAIL__3", "'guard2' AS CTOWER_DPT_BY")
        Proc("RSP_PM_GET_PACKAGE_IN_DETAIL__4", "'Ann' AS CTENANT_DPT_BY")
        Dim loDetail = loApp.PostJson("api/PMI00100/getPackageInDetail", loPar)
        Assert.Equal("Ann", loDetail("getPackageHeaderDetail")("CRECEIVER_NAME").ToString())
        Assert.Equal("guard1", loDetail("getPackageCentralDetail")("CCENTRAL_DPT_BY").ToString())
        Assert.Equal("guard2", loDetail("getPackageTowerDetail")("CTOWER_DPT_BY").ToString())
        Assert.Equal("Ann", loDetail("getPackageTenantDetail")("CTENANT_DPT_BY").ToString())
        Assert.Equal("RCD|P1|PI001", Args("RSP_PM_GET_PACKAGE_IN_DETAIL"))
    End Sub

    <Fact>
    Public Sub A_refusing_procedure_fails_insertPackageIn_before_the_photo_and_the_priority_list()
        ' The storage setup row is present, so the zero count of stored rows below can only come
        ' from the procedure's refusal.
        loApp.Exec("INSERT INTO STORAGE_DATA_SETUP VALUES ('RCD', '0', '')")
        Refuses(loApp, "RSP_PM_INSERT_PACKAGE_IN", "PM020", "Unit not found")
        Refuses(loApp, "RSP_PM_GET_PRRTY_PKG_IN_LIST", "PM021", "No access")
        ' On both v1 and v2, the error text reaches the body and no photo is stored. The procedure
        ' runs first, and a refusal stops the job before storage.
        For Each lcApi In {"api/v1_PMI00100/", "api/v2_PMI00100/"}
            Dim loResp = loApp.Post(lcApi & "insertPackageIn", New With {.CPROPERTY_ID = "P1", .CPOSITION_NAME = "CENTRAL", .OPHOTO = New Byte() {1}}, loApp.PublicToken())
            Assert.Contains("Unit not found", loResp.Content.ReadAsStringAsync().Result)
            Assert.Equal(0L, loApp.Exec("SELECT COUNT(*) FROM STORAGE_DATA_TABLE").Rows(0)(0))
        Next
        ' A refusing list procedure also surfaces its text in the response body.
        Assert.Contains("No access", loApp.Post("api/v1_PMI00100/getPriorityPackageInList", New With {.CPROPERTY_ID = "P1"}, loApp.PublicToken()).Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub PackageOut_jobs_store_the_photo_call_their_procedures_and_list()
        loApp.Exec("INSERT INTO STORAGE_DATA_SETUP VALUES ('RCD', '0', '');" &
                   "INSERT INTO PMT_PACKAGE_OUT_DT (CREFERENCE_NO, CPOSITION_NAME) VALUES ('PO001', 'CENTRAL')")
        Proc("RSP_PM_INSERT_PACKAGE_OUT", "'PO001' AS CREFERENCE_NO, 'CENTRAL' AS CPOSITION_NAME")
        ' Proceeding answers the parcel's next position, whose row gets the photo.
        Proc("RSP_PM_PROCEED_PACKAGE_OUT", "'PO001' AS CREFERENCE_NO, 'TOWER' AS CPOSITION_NAME")
        ' A second detail row at TOWER is there for proceed, whose procedure answers that
        ' position.
        loApp.Exec("INSERT INTO PMT_PACKAGE_OUT_DT (CREFERENCE_NO, CPOSITION_NAME) VALUES ('PO001', 'TOWER')")
        Dim loPar = New With {.CPROPERTY_ID = "P1", .CREFERENCE_NO = "PO001", .CBUILDING_ID = "B1", .CUNIT_ID = "U101",
            .CBUILDING_NAME = "Tower A", .CPACKAGE_CATEGORY = "DOC", .CSENDER_NAME = "Ann", .CNOTE = "n", .CCREATE_BY = "guard1",
            .CPOSITION_NAME = "CENTRAL", .CUPDATE_BY = "guard2", .CCANCEL_NOTE = "wrong", .CPACKAGE_DATE_FROM = "20240101",
            .CPACKAGE_DATE_TO = "20240131", .OPHOTO = New Byte() {4, 5, 6}}

        Run("api/v1_PMI00100/insertPackageOut", loPar)
        ' The insert's arguments carry neither the reference number nor the position.
        Assert.Equal("RCD|P1|B1|U101|Tower A|DOC|Ann|n|guard1", Args("RSP_PM_INSERT_PACKAGE_OUT"))
        Dim lcId = loApp.Exec("SELECT CSTORAGE_ID FROM PMT_PACKAGE_OUT_DT").Rows(0)(0).ToString()
        Assert.Equal(New Byte() {4, 5, 6}, Download(lcId).Content.ReadAsByteArrayAsync().Result)

        Run("api/PMI00100/proceedPackageOut", loPar)
        ' The file proceed stores is keyed by the answered position, TOWER, and that same id is
        ' written to the TOWER detail row.
        Assert.Equal(loApp.Exec("SELECT CSTORAGE_ID FROM PMT_PACKAGE_OUT_DT WHERE CPOSITION_NAME = 'TOWER'").Rows(0)(0),
                     loApp.Exec("SELECT CSTORAGE_ID FROM STORAGE_DATA_TABLE WHERE CKEY01 = 'PO001' AND CKEY02 = 'TOWER'").Rows(0)(0))
        Run("api/PMI00100/cancelPackageOut", loPar)
        ' Proceed logs CUPDATE_BY rather than CCREATE_BY. Cancel logs CCANCEL_NOTE instead of
        ' CNOTE.
        Assert.Equal("RCD|P1|PO001|B1|U101|CENTRAL|n|guard2", Args("RSP_PM_PROCEED_PACKAGE_OUT"))
        Assert.Equal("RCD|P1|PO001|B1|U101|CENTRAL|wrong|guard2", Args("RSP_PM_CANCEL_PACKAGE_OUT"))

        For Each lcList In {"", "_EX", "_TW", "_CT"}
            Proc("RSP_PM_GET_PRRTY_PKG_OUT" & lcList & "_LIST", String.Format("'PO{0}' AS CREFERENCE_NO", lcList))
            Assert.Equal("PO" & lcList, loApp.PostJson("api/v1_PMI00100/getPriorityPackageOut" & lcList.TrimStart("_"c) & "List", loPar)(0)("CREFERENCE_NO").ToString())
        Next
        Assert.Equal("RCD|P1|B1|CENTRAL|DOC|20240101|20240131", Args("RSP_PM_GET_PRRTY_PKG_OUT_LIST"))
        ' Like CT on the package-in side, the EX list omits the position.
        Assert.Equal("RCD|P1|B1|DOC|20240101|20240131", Args("RSP_PM_GET_PRRTY_PKG_OUT_EX_LIST"))

        Proc("RSP_PM_GET_PACKAGE_OUT_DETAIL", "'PO001' AS CREFERENCE_NO, 'Ann' AS CSENDER_NAME")
        ' On the out side, "__2" is the tower part and "__3" the central part, the reverse of the
        ' package-in detail. "__4" is the expedition part.
        Proc("RSP_PM_GET_PACKAGE_OUT_DETAIL__2", "'guard2' AS CTOWER_DPT_BY")
        Proc("RSP_PM_GET_PACKAGE_OUT_DETAIL__3", "'guard1' AS CCENTRAL_DPT_BY")
        Proc("RSP_PM_GET_PACKAGE_OUT_DETAIL__4", "'courier' AS CEXPEDITION_DPT_BY")
        Dim loDetail = loApp.PostJson("api/v1_PMI00100/getPackageOutDetail", loPar)
        Assert.Equal("Ann", loDetail("getPackageHeaderDetail")("CSENDER_NAME").ToString())
        Assert.Equal("guard2", loDetail("getPackageTowerDetail")("CTOWER_DPT_BY").ToString())
        Assert.Equal("guard1", loDetail("getPackageCentralDetail")("CCENTRAL_DPT_BY").ToString())
        Assert.Equal("courier", loDetail("getPackageExpeditionDetail")("CEXPEDITION_DPT_BY").ToString())
    End Sub

    ''' <summary>
    ''' Each test's TestApp is released here, since xUnit makes a new class instance for every Fact.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        loApp.Dispose()
    End Sub
End Class
