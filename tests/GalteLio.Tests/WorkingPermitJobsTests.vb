''' <summary>BPT10100-10400 and BPI10100: terms, unit types, overtime choices and the working permit.</summary>
Public Class WorkingPermitJobsTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh app per test gives every test an empty R_SP_LOG and its own procedure answers.
    ''' </summary>
    Private ReadOnly loApp As New TestApp()

    <Fact>
    Public Sub Terms_unit_types_and_overtime_choices()
        ' Each procedure is given fixed result rows, and each route must return those rows and
        ' pass its request fields on as the logged arguments.
        Answers(loApp, "RSP_BP_GET_TERM_CONDITION", "SELECT 'P01' AS CPROPERTY_ID, 'WP' AS CTRANSACTION_CODE, 'Be careful' AS CTERMCONDITION")
        Answers(loApp, "RSP_BP_GET_TENANT_UNIT", "SELECT 'P01' AS CPROPERTY_ID, 'T01' AS CTENANT_ID, 1 AS CSEQ_NO, 'U-101' AS CUNIT_ID")
        Answers(loApp, "RFT_GET_GSB_CODE_INFO", "SELECT 'AC' AS CCODE, 'Air conditioning' AS CNAME UNION ALL SELECT 'LT', 'Lighting'")

        ' All four term routes call one procedure. CTRANSACTION_CODE carries the route prefix, so
        ' the logged arguments show which route made the call.
        For Each lcPrefix In {"BPT10100", "BPT10200", "BPT10300", "BPT10400"}
            Dim loTerms = loApp.PostJson("api/" & lcPrefix & "/GetTermAndCondition", New With {.CPROPERTY_ID = "P01", .CTRANSACTION_CODE = lcPrefix})
            Assert.Equal("Be careful", loTerms(0)("CTERMCONDITION").ToString())
            AssertLogged(loApp, "RSP_BP_GET_TERM_CONDITION", "P01", lcPrefix)
        Next
        ' BPT10300 is not in this loop. The language id carries the prefix and appears as the
        ' third logged argument.
        For Each lcPrefix In {"BPT10100", "BPT10200", "BPT10400"}
            Dim loUnits = loApp.PostJson("api/" & lcPrefix & "/GetUnitType", New With {.CPROPERTY_ID = "P01", .CTENANT_ID = "T01", .CLANGUAGE_ID = lcPrefix})
            Assert.Equal("U-101", loUnits(0)("CUNIT_ID").ToString())
            AssertLogged(loApp, "RSP_BP_GET_TENANT_UNIT", "P01", "T01", lcPrefix)
        Next
        ' With a null body, the route supplies "_BP_OVERTIME_FOR", "EN", 1 and 1 itself, as the
        ' log check shows.
        Dim loOvertime = loApp.PostJson("api/BPT10400/GetOvertimeFor", Nothing)
        ' The codes come back in the order of the UNION ALL rows.
        Assert.Equal({"AC", "LT"}, loOvertime.Select(Function(r) r("CCODE").ToString()))
        AssertLogged(loApp, "RFT_GET_GSB_CODE_INFO", "_BP_OVERTIME_FOR", "EN", 1, 1)
    End Sub

    ''' <summary>
    ''' One permit request: header fields in the order PermitArgs expects, with the items under
    ''' OWORKING_LIST.
    ''' </summary>
    Private Shared Function Permit(poItems As Object()) As Object
        Return New With {.CPROPERTY_ID = "P01", .CTRANSACTION_CODE = "WP", .CREFERENCE_DATE = "20240105", .CREFERENCE_NO = "WP-001",
            .CUNIT_TYPE = "OF", .CTENANT_ID = "T01", .CPIC_NAME = "Ann", .CPHONE_NO = "0811", .CWORK_SCH_DATE_FROM = "20240110",
            .CWORK_SCH_DATE_TO = "20240111", .CWORK_SCH_TIME_FROM = "08:00", .CWORK_SCH_TIME_TO = "17:00", .CVENDOR_NAME = "Fix Co",
            .CVENDOR_PIC = "Bob", .CVENDOR_PHONE_NO = "0812", .CTERMCONDITION = "Y", .CTRANSACTION_STATUS = "00", .COVT_FOR = "AC",
            .COVT_ZONE = "Z1", .CACTION = "ADD", .OWORKING_LIST = poItems, .COVT_DESC = "Late work"}
    End Function

    ''' <summary>
    ''' The arguments the procedure must receive: the same values as Permit, with the expanded item
    ''' rows in place of OWORKING_LIST.
    ''' </summary>
    Private Shared Function PermitArgs(poRows As Object()) As Object()
        Return {"P01", "WP", "20240105", "WP-001", "OF", "T01", "Ann", "0811", "20240110", "20240111", "08:00", "17:00",
                "Fix Co", "Bob", "0812", "Y", "00", "AC", "Z1", "ADD", poRows, "Late work"}
    End Function

    <Fact>
    Public Sub MaintainWorkingPermit_sends_the_items_through_RDT_WORKING_LIST()
        ' The second description contains an apostrophe, so its text must reach the procedure
        ' unchanged.
        Dim loItems = {New With {.ISEQ_NO = 1, .CWORK_ITEM_LIST = "Paint", .IQTY = 2, .CDESCRIPTION = "Walls"},
                       New With {.ISEQ_NO = 2, .CWORK_ITEM_LIST = "Drill", .IQTY = 1, .CDESCRIPTION = "O'Neil's desk"}}
        ' Each expected row puts the permit's property, transaction code, reference date and
        ' reference number ahead of the item's own fields; VB takes the member names from
        ' i.ISEQ_NO and the rest.
        Dim loRows = loItems.Select(Function(i) New With {.CPROPERTY_ID = "P01", .CTRANSACTION_CODE = "WP", .CREFERENCE_DATE = "20240105",
            .CREFERENCE_NO = "WP-001", i.ISEQ_NO, i.CWORK_ITEM_LIST, i.IQTY, i.CDESCRIPTION}).ToArray()

        For Each lcPrefix In {"BPI10100", "BPT10100", "BPT10200", "BPT10300", "BPT10400"}
            Assert.Equal("OK", loApp.PostJson("api/" & lcPrefix & "/MaintainWorkingPermit", Permit(loItems)).ToString())
            AssertLogged(loApp, "RSP_BP_MAINTAIN_WORKKING_PERMIT", PermitArgs(loRows))
            ' Emptying R_SP_LOG after each route means the next check only sees that route's call.
            loApp.Exec("DELETE FROM R_SP_LOG")
        Next
    End Sub

    <Fact>
    Public Sub MaintainWorkingPermit_with_no_items_still_runs_the_procedure()
        ' Even an empty item list must still run the procedure, with an empty row list in its
        ' arguments.
        loApp.PostJson("api/BPT10100/MaintainWorkingPermit", Permit({}))
        AssertLogged(loApp, "RSP_BP_MAINTAIN_WORKKING_PERMIT", PermitArgs({}))
    End Sub

    <Fact>
    Public Sub A_procedure_error_comes_back_as_the_action_error()
        ' The procedure is set to fail with this code and message, and the route must carry the
        ' message back in its error response.
        Refuses(loApp, "RSP_BP_MAINTAIN_WORKKING_PERMIT", "WP001", "Schedule overlaps another permit")

        ' Post is used instead of PostJson because PostJson asserts success.
        Dim loResp = loApp.Post("api/BPT10200/MaintainWorkingPermit", Permit({}), loApp.PublicToken())

        Assert.False(loResp.IsSuccessStatusCode)
        Assert.Contains("Schedule overlaps another permit", loResp.Content.ReadAsStringAsync().Result)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        loApp.Dispose()
    End Sub
End Class
