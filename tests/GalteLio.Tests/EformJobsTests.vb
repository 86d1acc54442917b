''' <summary>E-forms: tenant and approver lists and details, approval, admin processing, report.</summary>
Public Class EformJobsTests
    Implements IDisposable

    Private ReadOnly loApp As New TestApp()
    ''' <summary>
    ''' The key of the one e-form that the detail and approver calls share. Its four fields are
    ''' expected in the procedure's log in this order: property, transaction code, reference date
    ''' and reference number.
    ''' </summary>
    Private Shared ReadOnly loKey As Object = New With {.CPROPERTY_ID = "P01", .CTRANSACTION_CODE = "WP", .CREFERENCE_DATE = "20240105", .CREFERENCE_NO = "WP-001"}

    Public Sub New()
        ' Two list rows: WP-001 is marked read (LREAD 1) and WP-002 unread (0). Each ListAndDetail
        ' run expects both rows back in this order.
        Answers(loApp, "RSP_BP_GET_EFORM_LIST", "SELECT 'P01' AS CPROPERTY_ID, 'WP-001' AS CREFERENCE_NO, 1 AS LREAD, 1 AS IPAGE UNION ALL SELECT 'P01', 'WP-002', 0, 1")
        ' DCREATE_DATE is given as text, yet the detail check reads it back with CDate as
        ' 2024-01-05 10:00. The text only has to convert to that date.
        Answers(loApp, "RSP_BP_GET_EFORM_DETAIL", "SELECT 'WP-001' AS CREFERENCE_NO, 1 AS ISEQ_NO, 'Paint' AS CWORK_ITEM_LIST, 2 AS IQTY, '2024-01-05 10:00:00' AS DCREATE_DATE")
    End Sub

    ''' <summary>The list and the detail of one prefix answer the procedures' rows and send their arguments.</summary>
    Private Sub ListAndDetail(pcPrefix As String)
        ' The prefix is also sent as CPROGRAM_ID, so each of the three programs can be told apart
        ' in the logged arguments.
        Dim loList = loApp.PostJson("api/" & pcPrefix & "/GetEformList", New With {.CPROPERTY_ID = "P01", .CTENANT_ID = "T01", .CWORKING_STATUS = "OP", .CPROGRAM_ID = pcPrefix, .IPAGE_NO = 1, .IROW_PER_PAGE = 10})
        Assert.Equal({"WP-001", "WP-002"}, loList.Select(Function(r) r("CREFERENCE_NO").ToString()))
        ' LREAD comes back as 1 from the procedure and must still read as True.
        Assert.True(CBool(loList(0)("LREAD")))
        ' The expected arguments follow the order of the request's fields. The page number and the
        ' page size stay numbers (1, 10), not text.
        AssertLogged(loApp, "RSP_BP_GET_EFORM_LIST", "P01", "T01", "OP", pcPrefix, 1, 10)

        Dim loDetail = loApp.PostJson("api/" & pcPrefix & "/GetEformDetail", loKey)
        Assert.Equal("Paint", loDetail(0)("CWORK_ITEM_LIST").ToString())
        Assert.Equal(2, CInt(loDetail(0)("IQTY")))
        Assert.Equal(New Date(2024, 1, 5, 10, 0, 0), CDate(loDetail(0)("DCREATE_DATE")))
        AssertLogged(loApp, "RSP_BP_GET_EFORM_DETAIL", "P01", "WP", "20240105", "WP-001")
        ' Clears the procedure log. ListAndDetail runs more than once per test against the same
        ' two procedures, so each run's AssertLogged checks start from an empty log.
        loApp.Exec("DELETE FROM R_SP_LOG")
    End Sub

    <Fact>
    Public Sub Tenant_and_approver_lists_details_counts_and_flags()
        ' The tenant prefix BPI10100 and the approver prefix BPT20100 must answer the same list
        ' and detail rows.
        ListAndDetail("BPI10100")
        ListAndDetail("BPT20100")
        Answers(loApp, "RSP_BP_GET_EFORM_APPROVER", "SELECT 'U01' AS CUSER_ID, 'Manager' AS CPOSITION, 'AP' AS CAPPROVAL_STATUS")
        Answers(loApp, "RSP_BP_GET_TOTAL_OUTSTANDING_EFORM", "SELECT 3 AS ITOTAL_OUTSTANDING_EFORM, 1 AS ITOTAL_UNREAD_EFORM")

        ' The approver call reuses the e-form key and must send the same four arguments as the
        ' detail call.
        Assert.Equal("Manager", loApp.PostJson("api/BPT20100/GetEformApprover", loKey)(0)("CPOSITION").ToString())
        AssertLogged(loApp, "RSP_BP_GET_EFORM_APPROVER", "P01", "WP", "20240105", "WP-001")
        Dim loTotal = loApp.PostJson("api/BPT20100/GetTotalOutstandingForm", New With {.CPROPERTY_ID = "P01", .CUSER_ID = "U01"})(0)
        Assert.Equal({3, 1}, {CInt(loTotal("ITOTAL_OUTSTANDING_EFORM")), CInt(loTotal("ITOTAL_UNREAD_EFORM"))})
        AssertLogged(loApp, "RSP_BP_GET_TOTAL_OUTSTANDING_EFORM", "P01", "U01")

        PostVoid(loApp, "api/BPT20100/UpdateUserAddInfo", New With {.CUSER_ID = "U01", .CTOKEN_ID = "push-1"})
        AssertLogged(loApp, "RSP_BP_UPDATE_USER_ADD_INFO", "U01", "push-1")
        PostVoid(loApp, "api/BPT20100/UpdateReadTransaction", New With {.CPROPERTY_ID = "P01", .CTRANSACTION_CODE = "WP", .CREFERENCE_NO = "WP-001", .LREAD = True, .CUSER_ID = "U01"})
        ' The Boolean LREAD = True reaches the procedure as the text "True", between the reference
        ' number and the user.
        AssertLogged(loApp, "RSP_BP_UPDATE_READ_TRANSACTION", "P01", "WP", "WP-001", "True", "U01")
    End Sub

    <Fact>
    Public Sub ApproveEformProcess_sends_the_decision()
        ' The endpoint answers the plain value "OK". A reject (RJ) carries both the reason and the
        ' approver's notes as the last two arguments.
        Assert.Equal("OK", loApp.PostJson("api/BPT20100/ApproveEformProcess", New With {.CPROPERTY_ID = "P01", .CUSER_LOGIN_ID = "U01", .CLANGUAGE_ID = "EN",
            .CTRANSACTION_CODE = "WP", .CREFERENCE_DATE = "20240105", .CREFERENCE_NO = "WP-001", .CTRANSACTION_STATUS = "RJ", .CREJECT_REASON = "No permit", .CUSER_APPR_NOTES = "Ask again"}).ToString())
        AssertLogged(loApp, "RSP_BP_APPROVE_EFORM_PROCESS", "P01", "U01", "EN", "WP", "20240105", "WP-001", "RJ", "No permit", "Ask again")
    End Sub

    <Fact>
    Public Sub Admin_processing_of_eforms()
        ListAndDetail("BPT30100")
        Answers(loApp, "RSP_BP_GET_EFORM_ADMIN", "SELECT 'WP-001' AS CREFERENCE_NO, 'Paint' AS CWORK_ITEM_LIST, 2 AS IQTY")
        Answers(loApp, "RSP_BP_GET_PROPERTY_INTERNAL_URL", "SELECT 'P01' AS CPROPERTY_ID, 'http://intranet.local' AS CCOMPANY_URL")
        Dim loItem = New With {.CPROPERTY_ID = "P01", .CUSER_LOGIN_ID = "A01", .CLANGUAGE_ID = "EN", .CTRANSACTION_CODE = "WP", .CREFERENCE_DATE = "20240105",
            .CREFERENCE_NO = "WP-001", .ISEQ_NO = 1, .CWORK_ITEM_LIST = "Paint", .IQTY = 2, .CUSER_APPR_NOTES = "Done"}
        ' Both submit procedures expect the fields of loItem in their declared order. ISEQ_NO and
        ' IQTY stay numbers.
        Dim loArgs = {"P01", "A01", "EN", "WP", "20240105", "WP-001", 1, "Paint", 2, "Done"}

        Dim loAdmin = loApp.PostJson("api/BPT30100/GetEformAdmin", New With {.CPROPERTY_ID = "P01", .CUSER_LOGIN_ID = "A01", .CLANGUAGE_ID = "EN", .CFORM_QR_CODE = "QR-9"})
        Assert.Equal(2, CInt(loAdmin(0)("IQTY")))
        AssertLogged(loApp, "RSP_BP_GET_EFORM_ADMIN", "P01", "A01", "EN", "QR-9")
        Assert.Equal("OK", loApp.PostJson("api/BPT30100/SubmitCompletedEform", loItem).ToString())
        AssertLogged(loApp, "RSP_BP_SUBMIT_COMPLETED_EFORM", loArgs)
        ' The route is spelled submitOngoingEForm, unlike SubmitCompletedEform. It still has to
        ' reach RSP_BP_SUBMIT_ONGOING_EFORM with the same arguments as the completed submit.
        PostVoid(loApp, "api/BPT30100/submitOngoingEForm", loItem)
        AssertLogged(loApp, "RSP_BP_SUBMIT_ONGOING_EFORM", loArgs)
        Dim loUrl = loApp.PostJson("api/BPT30100/GetInternalURL", New With {.CPROPERTY_ID = "P01"})
        Assert.Equal("http://intranet.local", loUrl(0)("CCOMPANY_URL").ToString())
        AssertLogged(loApp, "RSP_BP_GET_PROPERTY_INTERNAL_URL", "P01")
    End Sub

    <Fact>
    Public Sub EformReport_answers_the_report_rows()
        ' Two tenant rows, expected back in this order.
        Answers(loApp, "RSP_BPR00100_EFORM_REPORT", "SELECT 'T01' AS CTENANT_ID UNION ALL SELECT 'T02'")

        ' CTRANSACTION_CODE is an empty string on purpose. It must be logged as "" in its place,
        ' not dropped, or the later arguments would shift.
        Dim loRpt = loApp.PostJson("api/BPM00100/getEformReport", New With {.CPROPERTY_ID = "P01", .CPERIOD_FROM = "202401", .CPERIOD_TO = "202403",
            .CREPORT_TYPE = "S", .LALL_EFORM = True, .CTRANSACTION_CODE = "", .LALL_UNIT = False, .CUNIT_ID = "U-101", .CTENANT_ID = "T01",
            .LDRAFT = False, .LOPEN = True, .LINPROGRESS = True, .LAPPROVED = False, .LCLOSED = False, .LREJECTED = False, .LCANCELLED = False, .CLANG_ID = "EN"})

        Assert.Equal({"T01", "T02"}, loRpt.Select(Function(r) r("CTENANT_ID").ToString()))
        ' Every Boolean filter reaches the procedure as "True" or "False" text, in the request's
        ' field order, with the language last.
        AssertLogged(loApp, "RSP_BPR00100_EFORM_REPORT", "P01", "202401", "202403", "S", "True", "", "False", "U-101", "T01",
                     "False", "True", "True", "False", "False", "False", "False", "EN")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        loApp.Dispose()
    End Sub
End Class
