Imports System.Net
Imports Newtonsoft.Json.Linq

''' <summary>Package management v2 (v2_PMI00100, v2_PackageManagementCLS): what v2 adds or does otherwise than v1.</summary>
Public Class PackageManagementV2Tests
    Implements IDisposable

    Private Const V2 As String = "api/v2_PMI00100/"
    ''' <summary>
    ''' Each test gets its own TestApp, released in Dispose.
    ''' </summary>
    Private ReadOnly loApp As New TestApp()

    ''' <summary>The photo stored under the business key, or Nothing.</summary>
    Private Function Stored(pcDataType As String, pcRefNo As String, pcPosition As String) As DataRow
        ' The row is matched on the data type and both keys, and the first match is returned, or
        ' Nothing if none. The values are pasted into the SQL as given.
        Dim loRows = loApp.Exec(String.Format("SELECT CSTORAGE_ID, ODATA, CFILE_NAME, CCREATE_BY FROM STORAGE_DATA_TABLE WHERE CDATA_TYPE = '{0}' AND CKEY01 = '{1}' AND CKEY02 = '{2}'", pcDataType, pcRefNo, pcPosition)).Rows
        Return If(loRows.Count = 0, Nothing, loRows(0))
    End Function

    Private Function StorageIdOf(pcTable As String, pcRefNo As String) As String
        ' Rows(0) throws if no detail row has that reference number, so a test calling this also
        ' checks that such a row exists.
        Return loApp.Exec(String.Format("SELECT CSTORAGE_ID FROM {0} WHERE CREFERENCE_NO = '{1}'", pcTable, pcRefNo)).Rows(0)(0).ToString()
    End Function

    <Fact>
    Public Sub ReferenceLists_answer_through_v2()
        ' Answers takes a whole SELECT, so a view can also answer no rows or several columns.
        Answers(loApp, "RSP_PM_GET_PACKAGE_CATEGORIES", "SELECT 'FOOD' AS CCODE, 'Food' AS CNAME")
        Answers(loApp, "RSP_PM_GET_TENANT_PACKAGE_LIST", "SELECT 'PI009' AS CREFERENCE_NO")
        Answers(loApp, "RSP_PM_GET_SYSTEM_PARAMETER", "SELECT 'Asia/Makassar' AS CTIME_ZONE")
        Answers(loApp, "RSP_PM_GET_BUILDING_LIST", "SELECT 'B2' AS CBUILDING_ID")
        Answers(loApp, "RSP_PM_GET_FLOOR_LIST", "SELECT 'F2' AS CFLOOR_ID")
        Answers(loApp, "RSP_PM_GET_UNIT_LIST", "SELECT 'U202' AS CUNIT_ID")
        Dim loPar = New With {.CPROPERTY_ID = "P2", .CBUILDING_ID = "B2", .CFLOOR_ID = "F2", .CUNIT_ID = "U202", .CPOSITION_NAME = "TOWER", .CPACKAGE_TYPE = "OUT"}

        Assert.Equal("Food", loApp.PostJson(V2 & "getPackageCategoriesList", loPar)(0)("CNAME").ToString())
        Assert.Equal("PI009", loApp.PostJson(V2 & "getTenantPackageList", loPar)(0)("CREFERENCE_NO").ToString())
        ' AssertLogged compares the exact JSON array, so the count, order and types of the
        ' arguments must all match, which is stricter than the joined string used in the v1 tests.
        AssertLogged(loApp, "RSP_PM_GET_TENANT_PACKAGE_LIST", "RCD", "P2", "B2", "U202", "TOWER", "OUT")
        ' The procedure's errors are read on the connection that ran it.
        Assert.Equal("Asia/Makassar", loApp.PostJson(V2 & "getSystemParameter", loPar)("CTIME_ZONE").ToString())
        ' In v2 the system parameter call logs only the property id; the company is not passed.
        AssertLogged(loApp, "RSP_PM_GET_SYSTEM_PARAMETER", "P2")
        Assert.Equal("B2", loApp.PostJson(V2 & "getBuildingList", loPar)(0)("CBUILDING_ID").ToString())
        Assert.Equal("F2", loApp.PostJson(V2 & "getFloorList", loPar)(0)("CFLOOR_ID").ToString())
        AssertLogged(loApp, "RSP_PM_GET_FLOOR_LIST", "RCD", "P2", "B2")
        Assert.Equal("U202", loApp.PostJson(V2 & "getUnitList", loPar)(0)("CUNIT_ID").ToString())
        ' The trigger is added on top of the existing view. The next call is logged and then
        ' raises PM010, whose text must reach the body.
        Refuses(loApp, "RSP_PM_GET_SYSTEM_PARAMETER", "PM010", "No parameter")
        Assert.Contains("No parameter", loApp.Post(V2 & "getSystemParameter", loPar, loApp.PublicToken()).Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub InsertPackageInNonToken_answers_without_a_token_and_insertPackageIn_refuses_without_one()
        loApp.Exec("INSERT INTO STORAGE_DATA_SETUP VALUES ('RCD', '0', '');" &
                   "INSERT INTO PMT_PACKAGE_IN_DT (CREFERENCE_NO, CPOSITION_NAME) VALUES ('PI100', 'LOBBY')")
        Answers(loApp, "RSP_PM_INSERT_PACKAGE_IN", "SELECT 'PI100' AS CREFERENCE_NO")
        Dim loPar = New With {.CPROPERTY_ID = "P2", .CBUILDING_ID = "B2", .CUNIT_ID = "U202", .CPOSITION_NAME = "LOBBY",
            .CBUILDING_NAME = "Tower B", .CPACKAGE_CATEGORY = "FOOD", .CRECEIVER_NAME = "Cy", .CNOTE = "cold", .CCREATE_BY = "kiosk", .OPHOTO = New Byte() {7, 7}}

        ' Without a token the job answers 401 and stores nothing, so the refusal happens before
        ' any photo is kept.
        Assert.Equal(HttpStatusCode.Unauthorized, loApp.Post(V2 & "insertPackageIn", loPar, Nothing).StatusCode)
        Assert.Equal(0L, loApp.Exec("SELECT COUNT(*) FROM STORAGE_DATA_TABLE").Rows(0)(0))

        ' The non-token variant accepts the same body with no token and answers 204.
        Assert.Equal(HttpStatusCode.NoContent, loApp.Post(V2 & "insertPackageInNonToken", loPar, Nothing).StatusCode)
        AssertLogged(loApp, "RSP_PM_INSERT_PACKAGE_IN", "RCD", "P2", "B2", "U202", "LOBBY", "Tower B", "FOOD", "Cy", "cold", "kiosk")
        Dim loFile = Stored("PMT_PACKAGE_IN_DT", "PI100", "LOBBY")
        Assert.Equal(New Byte() {7, 7}, loFile("ODATA"))
        ' The stored CFILE_NAME has no ".JPG": B2, U202 and PI100 give "B2_U202_PI100". The
        ' creator is CCREATE_BY.
        Assert.Equal("B2_U202_PI100|kiosk", loFile("CFILE_NAME").ToString() & "|" & loFile("CCREATE_BY").ToString())
        Assert.Equal(loFile("CSTORAGE_ID").ToString(), StorageIdOf("PMT_PACKAGE_IN_DT", "PI100"))

        ' With a token the same job runs, and its start line in the log tells that a photo came ("ada image").
        Dim loLog As New IO.StringWriter()
        ' Trace output is collected into a StringWriter only while this call runs. The listener is
        ' removed right after so later traces do not land in this test's log.
        Dim loListener As New TextWriterTraceListener(loLog)
        Trace.Listeners.Add(loListener)
        PostVoid(loApp, V2 & "insertPackageIn", loPar)
        Trace.Listeners.Remove(loListener)
        ' In the start line, the unit id is followed by the photo marker, since the body carries
        ' OPHOTO.
        Assert.Contains(",U202,ada image", loLog.ToString())
        ' Two logged inserts: the non-token call first, then the token call.
        Assert.Equal(2L, loApp.Exec("SELECT COUNT(*) FROM R_SP_LOG WHERE CPROC_NAME = 'RSP_PM_INSERT_PACKAGE_IN'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub PackageIn_steps_and_the_bypasses_call_their_procedures()
        ' The TENANT row starts with an empty storage id and the TOWER row with "kept-id", so it
        ' is visible which row modify reads its id from.
        loApp.Exec("INSERT INTO STORAGE_DATA_SETUP VALUES ('RCD', '0', '');" &
                   "INSERT INTO PMT_PACKAGE_IN_DT (CREFERENCE_NO, CPOSITION_NAME, CSTORAGE_ID) VALUES ('PI200', 'TENANT', ''), ('PI200', 'TOWER', 'kept-id')")
        ' All five views answer position TENANT, which differs from the TOWER sent in the body.
        For Each lcProc In {"RSP_PM_PROCEED_PACKAGE_IN", "RSP_PM_CMPLT_FROM_CTR_PKG_IN", "RSP_PM_CMPLT_FROM_TWR_PKG_IN", "RSP_PM_BYPS_MANUAL_PKG_IN", "RSP_PM_BYPS_DISCARD_PKG_IN"}
            Answers(loApp, lcProc, "SELECT 'PI200' AS CREFERENCE_NO, 'TENANT' AS CPOSITION_NAME")
        Next
        Dim loPar = New With {.CPROPERTY_ID = "P2", .CREFERENCE_NO = "PI200", .CBUILDING_ID = "B2", .CUNIT_ID = "U202", .CPOSITION_NAME = "TOWER",
            .CBUILDING_NAME = "Tower B", .CPACKAGE_CATEGORY = "FOOD", .CRECEIVER_NAME = "Cy", .CNOTE = "left", .CUPDATE_BY = "guard9"}

        ' Modify runs last and the body has no OPHOTO, so no step in this loop stores a photo.
        For Each lcJob In {"proceedPackageIn", "cancelPackageIn", "completeFromCentralPackageIn", "completeFromTowerPackageIn", "modifyPackageIn"}
            PostVoid(loApp, V2 & lcJob, loPar)
        Next
        ' Cancel logs the sent position TOWER and no note. The "kept-id" that modify hands on
        ' comes from the TOWER row, the position sent.
        AssertLogged(loApp, "RSP_PM_CANCEL_PACKAGE_IN", "RCD", "P2", "PI200", "B2", "U202", "TOWER", "guard9")
        AssertLogged(loApp, "RSP_PM_CMPLT_FROM_TWR_PKG_IN", "RCD", "P2", "PI200", "B2", "U202", "TOWER", "left", "guard9")
        ' Without a photo, modify hands the row's kept storage id on.
        AssertLogged(loApp, "RSP_PM_MODIFY_PACKAGE_IN", "RCD", "P2", "PI200", "B2", "U202", "TOWER", "Tower B", "FOOD", "Cy", "left", "kept-id", "guard9")

        ' The manual bypass takes a note and an updater, like the completion steps.
        PostVoid(loApp, V2 & "bypassManualPackageIn", loPar)
        AssertLogged(loApp, "RSP_PM_BYPS_MANUAL_PKG_IN", "RCD", "P2", "PI200", "B2", "U202", "TOWER", "left", "guard9")
        PostVoid(loApp, V2 & "bypassDiscardPackageIn", New With {.CPROPERTY_ID = "P2", .CREFERENCE_NO = "PI200", .CBUILDING_ID = "B2",
            .CUNIT_ID = "U202", .CPOSITION_NAME = "TOWER", .CNOTE = "spoiled", .CUPDATE_BY = "guard9", .OPHOTO = New Byte() {5, 4}})
        AssertLogged(loApp, "RSP_PM_BYPS_DISCARD_PKG_IN", "RCD", "P2", "PI200", "B2", "U202", "TOWER", "spoiled", "guard9")
        ' The photo is keyed by the position the procedure answers, not the one sent.
        Dim loFile = Stored("PMT_PACKAGE_IN_DT", "PI200", "TENANT")
        ' The discard bypass stored its bytes under TENANT, the position its procedure answered.
        Assert.Equal(New Byte() {5, 4}, loFile("ODATA"))
        ' The detail row returned for PI200 now carries the discard photo's storage id.
        Assert.Equal(loFile("CSTORAGE_ID").ToString(), StorageIdOf("PMT_PACKAGE_IN_DT", "PI200"))
    End Sub

    <Fact>
    Public Sub Validate_answers_the_row_and_the_detail_row()
        Answers(loApp, "RSP_PM_VALIDATE_PACKAGE_IN", "SELECT 'PI300' AS CREFERENCE_NO")
        ' Unlike v1, where a missing detail row is error PS001, here the detail view answers a
        ' row.
        Answers(loApp, "RSP_PM_VALIDATE_DETAIL_PACKAGE_IN", "SELECT 'PI300' AS CREFERENCE_NO, 'P2' AS CPROPERTY_ID")
        Dim loPar = New With {.CPROPERTY_ID = "P2", .CUNIQUE_CODE = "QR7", .CPOSITION_NAME = "TENANT", .CREFERENCE_NO = "PI300"}

        Assert.Equal("PI300", loApp.PostJson(V2 & "getValidatePackageIn", loPar)("CREFERENCE_NO").ToString())
        Assert.Equal("P2", loApp.PostJson(V2 & "getValidateDetailPackageIn", loPar)("CPROPERTY_ID").ToString())
        ' The detail validation adds the reference number after the arguments that the plain
        ' validation passes.
        AssertLogged(loApp, "RSP_PM_VALIDATE_DETAIL_PACKAGE_IN", "RCD", "P2", "QR7", "TENANT", "PI300")
    End Sub

    <Fact>
    Public Sub PackageIn_lists_by_order_type_and_the_v2_detail()
        ' CPACKAGE_ORDER_TYPE is a v2 field; it is passed only to the "_V2" list procedures.
        Dim loPar = New With {.CPROPERTY_ID = "P2", .CBUILDING_ID = "B2", .CPOSITION_NAME = "LOBBY", .CPACKAGE_CATEGORY = "FOOD",
            .CPACKAGE_DATE_FROM = "20240201", .CPACKAGE_DATE_TO = "20240229", .CPACKAGE_ORDER_TYPE = "PRIORITY", .CREFERENCE_NO = "PI400"}
        ' The plain priority list keeps its v1 procedure name in v2.
        Answers(loApp, "RSP_PM_GET_PRRTY_PKG_IN_LIST", "SELECT 'PI400' AS CREFERENCE_NO")
        Assert.Equal("PI400", loApp.PostJson(V2 & "getPriorityPackageInList", loPar)(0)("CREFERENCE_NO").ToString())
        For Each lcList In {"TN", "TW", "CT"}
            ' The TN, TW and CT lists call "_V2" procedures, whose rows carry
            ' IPACKAGE_CATEGORY_PRIORITY. Their routes drop the underscore, for example
            ' getPriorityPackageInTNList.
            Answers(loApp, "RSP_PM_GET_PRRTY_PKG_IN_" & lcList & "_LIST_V2", "SELECT 'PI" & lcList & "' AS CREFERENCE_NO, 3 AS IPACKAGE_CATEGORY_PRIORITY")
            Dim loRow = loApp.PostJson(V2 & "getPriorityPackageIn" & lcList & "List", loPar)(0)
            Assert.Equal("PI" & lcList & "|3", loRow("CREFERENCE_NO").ToString() & "|" & loRow("IPACKAGE_CATEGORY_PRIORITY").ToString())
            ' These lists take no position, and the order type comes last.
            AssertLogged(loApp, "RSP_PM_GET_PRRTY_PKG_IN_" & lcList & "_LIST_V2", "RCD", "P2", "B2", "FOOD", "20240201", "20240229", "PRIORITY")
        Next

        ' Only the header, central and tower parts get views; "__4" for the tenant part has none.
        Answers(loApp, "RSP_PM_GET_PACKAGE_IN_DETAIL_V2", "SELECT 'PI400' AS CREFERENCE_NO, 2 AS IPACKAGE_CATEGORY_PRIORITY")
        Answers(loApp, "RSP_PM_GET_PACKAGE_IN_DETAIL_V2__2", "SELECT 'desk1' AS CCENTRAL_DPT_BY")
        Answers(loApp, "RSP_PM_GET_PACKAGE_IN_DETAIL_V2__3", "SELECT 'desk2' AS CTOWER_DPT_BY")
        Dim loDetail = loApp.PostJson(V2 & "getPackageInDetail", loPar)
        ' The header keeps the view's integer priority, 2.
        Assert.Equal(2, loDetail("getPackageHeaderDetail")("IPACKAGE_CATEGORY_PRIORITY").Value(Of Integer))
        Assert.Equal("desk1", loDetail("getPackageCentralDetail")("CCENTRAL_DPT_BY").ToString())
        Assert.Equal("desk2", loDetail("getPackageTowerDetail")("CTOWER_DPT_BY").ToString())
        ' A part without a row is an empty object, not null.
        Assert.Equal(JTokenType.Null, loDetail("getPackageTenantDetail")("CTENANT_DPT_BY").Type)
        AssertLogged(loApp, "RSP_PM_GET_PACKAGE_IN_DETAIL_V2", "RCD", "P2", "PI400")
    End Sub

    <Fact>
    Public Sub PackageOut_jobs_completeFromTower_lists_by_order_type_and_the_v2_detail()
        loApp.Exec("INSERT INTO STORAGE_DATA_SETUP VALUES ('RCD', '0', '');" &
                   "INSERT INTO PMT_PACKAGE_OUT_DT (CREFERENCE_NO, CPOSITION_NAME) VALUES ('PO500', 'TOWER')")
        For Each lcProc In {"RSP_PM_INSERT_PACKAGE_OUT", "RSP_PM_PROCEED_PACKAGE_OUT", "RSP_PM_CMPLT_FROM_TWR_PKG_OUT"}
            Answers(loApp, lcProc, "SELECT 'PO500' AS CREFERENCE_NO, 'TOWER' AS CPOSITION_NAME")
        Next
        Dim loPar = New With {.CPROPERTY_ID = "P2", .CREFERENCE_NO = "PO500", .CBUILDING_ID = "B2", .CUNIT_ID = "U202",
            .CBUILDING_NAME = "Tower B", .CPACKAGE_CATEGORY = "FOOD", .CSENDER_NAME = "Cy", .CNOTE = "fragile", .CCREATE_BY = "guard9",
            .CPOSITION_NAME = "TOWER", .CUPDATE_BY = "guard8", .CCANCEL_NOTE = "gone", .CPACKAGE_DATE_FROM = "20240301",
            .CPACKAGE_DATE_TO = "20240331", .CPACKAGE_ORDER_TYPE = "OLDEST"}

        ' Insert, proceed and cancel run in that order, and each procedure's latest call is
        ' checked afterwards.
        For Each lcJob In {"insertPackageOut", "proceedPackageOut", "cancelPackageOut"}
            PostVoid(loApp, V2 & lcJob, loPar)
        Next
        AssertLogged(loApp, "RSP_PM_INSERT_PACKAGE_OUT", "RCD", "P2", "B2", "U202", "Tower B", "FOOD", "Cy", "fragile", "guard9")
        ' Cancel logs CCANCEL_NOTE "gone" and CUPDATE_BY, not the note or the creator.
        AssertLogged(loApp, "RSP_PM_CANCEL_PACKAGE_OUT", "RCD", "P2", "PO500", "B2", "U202", "TOWER", "gone", "guard8")

        ' completePackageOutFromTower keeps its photo under the package-out data type and table.
        PostVoid(loApp, V2 & "completePackageOutFromTower", New With {.CPROPERTY_ID = "P2", .CREFERENCE_NO = "PO500", .CBUILDING_ID = "B2",
            .CUNIT_ID = "U202", .CPOSITION_NAME = "TOWER", .CNOTE = "handed", .CUPDATE_BY = "guard8", .OPHOTO = New Byte() {3, 1}})
        ' Completing from the tower logs the note and the updater, but no photo argument.
        AssertLogged(loApp, "RSP_PM_CMPLT_FROM_TWR_PKG_OUT", "RCD", "P2", "PO500", "B2", "U202", "TOWER", "handed", "guard8")
        Dim loFile = Stored("PMT_PACKAGE_OUT_DT", "PO500", "TOWER")
        Assert.Equal(New Byte() {3, 1}, loFile("ODATA"))
        ' The PO500 detail row is linked to the stored file's id.
        Assert.Equal(loFile("CSTORAGE_ID").ToString(), StorageIdOf("PMT_PACKAGE_OUT_DT", "PO500"))

        ' As on the package-in side, the plain out list keeps its v1 procedure name.
        Answers(loApp, "RSP_PM_GET_PRRTY_PKG_OUT_LIST", "SELECT 'PO500' AS CREFERENCE_NO")
        Assert.Equal("PO500", loApp.PostJson(V2 & "getPriorityPackageOutList", loPar)(0)("CREFERENCE_NO").ToString())
        For Each lcList In {"EX", "TW", "CT"}
            ' The EX, TW and CT lists call "_V2" procedures, and each answers "PO" plus its suffix
            ' with priority 4.
            Answers(loApp, "RSP_PM_GET_PRRTY_PKG_OUT_" & lcList & "_LIST_V2", "SELECT 'PO" & lcList & "' AS CREFERENCE_NO, 4 AS IPACKAGE_CATEGORY_PRIORITY")
            Dim loRow = loApp.PostJson(V2 & "getPriorityPackageOut" & lcList & "List", loPar)(0)
            Assert.Equal("PO" & lcList & "|4", loRow("CREFERENCE_NO").ToString() & "|" & loRow("IPACKAGE_CATEGORY_PRIORITY").ToString())
            ' The argument list ends with the order type "OLDEST" and has no position.
            AssertLogged(loApp, "RSP_PM_GET_PRRTY_PKG_OUT_" & lcList & "_LIST_V2", "RCD", "P2", "B2", "FOOD", "20240301", "20240331", "OLDEST")
        Next

        Answers(loApp, "RSP_PM_GET_PACKAGE_OUT_DETAIL_V2", "SELECT 'Cy' AS CSENDER_NAME, 1 AS IPACKAGE_CATEGORY_PRIORITY")
        ' The tower's set has no row; the central and expedition sets follow it.
        Answers(loApp, "RSP_PM_GET_PACKAGE_OUT_DETAIL_V2__2", "SELECT 'x' AS CTOWER_DPT_BY WHERE 0")
        ' Central is "__3" and expedition is "__4"; the empty "__2" set must not shift them.
        Answers(loApp, "RSP_PM_GET_PACKAGE_OUT_DETAIL_V2__3", "SELECT 'desk3' AS CCENTRAL_DPT_BY")
        Answers(loApp, "RSP_PM_GET_PACKAGE_OUT_DETAIL_V2__4", "SELECT 'courier2' AS CEXPEDITION_DPT_BY")
        Dim loDetail = loApp.PostJson(V2 & "getPackageOutDetail", loPar)
        ' The header part comes from the base procedure and carries priority 1.
        Assert.Equal(1, loDetail("getPackageHeaderDetail")("IPACKAGE_CATEGORY_PRIORITY").Value(Of Integer))
        Assert.Equal("desk3", loDetail("getPackageCentralDetail")("CCENTRAL_DPT_BY").ToString())
        Assert.Equal("courier2", loDetail("getPackageExpeditionDetail")("CEXPEDITION_DPT_BY").ToString())
        ' The tower part must hold CTOWER_DPT_BY as a JSON null. A missing property would give the
        ' indexer nothing to read .Type from.
        Assert.Equal(JTokenType.Null, loDetail("getPackageTowerDetail")("CTOWER_DPT_BY").Type)
        AssertLogged(loApp, "RSP_PM_GET_PACKAGE_OUT_DETAIL_V2", "RCD", "P2", "PO500")
    End Sub

    ''' <summary>
    ''' The TestApp is disposed after each test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        loApp.Dispose()
    End Sub
End Class
