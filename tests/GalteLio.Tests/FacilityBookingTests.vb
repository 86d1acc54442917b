Imports System.IO
Imports Newtonsoft.Json.Linq

''' <summary>Issue 8: facility booking through BFM10101, v1_BFM10101, BFM20101 and WSV00100.</summary>
Public Class FacilityBookingTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own TestApp and procedure
    ''' log.
    ''' </summary>
    Private ReadOnly loApp As New TestApp()
    Private loExt As ExternalStandIn

    ''' <summary>
    ''' The booking time list as the client sends it: one slot with a sequence number and a start
    ''' and end time.
    ''' </summary>
    Private Shared ReadOnly laTimes As Object() = {New With {.ISEQ_NO = 1, .CBOOKING_START_TIME = "09:00", .CBOOKING_END_TIME = "10:00"}}
    ''' <summary>
    ''' The same slot as the procedure expects to receive it. Each time row gains the property, the
    ''' transaction code 120010 and the booking number.
    ''' </summary>
    Private Shared ReadOnly laTimeRows As Object() = {New With {.CPROPERTY_ID = "P1", .CTRANSACTION_CODE = "120010", .CBOOKING_NO = "BK-1", .ISEQ_NO = 1, .CBOOKING_START_TIME = "09:00", .CBOOKING_END_TIME = "10:00"}}

    ''' <summary>
    ''' Every endpoint below must behave the same under all three route prefixes. BFM20101 also has
    ''' the tenant-property and check-in routes, which the other two are not tested for.
    ''' </summary>
    <Theory>
    <InlineData("BFM10101")>
    <InlineData("v1_BFM10101")>
    <InlineData("BFM20101")>
    Public Sub Browse_facilities_venues_slots_units_and_rules(pcPrefix As String)
        ' LACTIVE and LFACILITY_RULES are 1 here and must be read back as True.
        Answers(loApp, "RSP_BF_GET_FACILITY_LIST", "SELECT 'P1' CPROPERTY_ID, 'GYM' CFACILITY_CODE, 'Gym' CFACILITY_NAME, 1 LACTIVE, 1 LFACILITY_RULES")
        Answers(loApp, "RSP_BF_GET_VENUE_LIST", "SELECT 'P1' CPROPERTY_ID, 'GYM' CFACILITY_CODE, 'V1' CVENUE_CODE, 'Hall A' CVENUE_NAME")
        Answers(loApp, "RSP_BF_GET_VENUE_SCHEDULE", "SELECT 'V1' CVENUE_CODE, '20240601' CSCHEDULE_DATE, 1 ISEQ_NO, '09:00' CSCH_START_TIME, 5 NCURRENT_CAPACITY")
        Answers(loApp, "RSP_BP_GET_TENANT_UNIT", "SELECT 'P1' CPROPERTY_ID, 'T1' CTENANT_ID, 'U-101' CUNIT_ID")
        Dim lcApi = "api/" & pcPrefix & "/"

        Dim loList = loApp.PostJson(lcApi & "getFacilityList", New With {.CPROPERTY_ID = "P1", .CCULTURE_ID = "en", .LACTIVE_FACILITY = True})
        Assert.Equal("Gym", loList(0)("CFACILITY_NAME").ToString())
        Assert.True(CBool(loList(0)("LFACILITY_RULES")))
        ' The request's LACTIVE_FACILITY = True is logged as "True" after the culture.
        AssertLogged(loApp, "RSP_BF_GET_FACILITY_LIST", "P1", "en", "True")
        Assert.Equal("Hall A", loApp.PostJson(lcApi & "getFacilityVenue", New With {.CPROPERTY_ID = "P1", .CFACILITY_CODE = "GYM", .CCULTURE_ID = "en"})(0)("CVENUE_NAME").ToString())
        ' The venue request carries no flag, yet the expected arguments end with "True". That
        ' value comes from the server side of the call.
        AssertLogged(loApp, "RSP_BF_GET_VENUE_LIST", "P1", "GYM", "en", "True")
        ' The request field is spelled CCVENUE_CODE. Its value V1 is still expected as the third
        ' logged argument.
        Dim loSlot = loApp.PostJson(lcApi & "getFacilityAvailableSlot", New With {.CPROPERTY_ID = "P1", .CFACILITY_CODE = "GYM", .CCVENUE_CODE = "V1", .CBOOKING_DATE = "20240601"})(0)
        ' Both slot values are compared as text, so the capacity 5 is expected as "5".
        Assert.Equal({"09:00", "5"}, {loSlot("CSCH_START_TIME").ToString(), loSlot("NCURRENT_CAPACITY").ToString()})
        AssertLogged(loApp, "RSP_BF_GET_VENUE_SCHEDULE", "P1", "GYM", "V1", "20240601")
        Assert.Equal("U-101", loApp.PostJson(lcApi & "getUnitTenant", New With {.CPROPERTY_ID = "P1", .CTENANT_ID = "T1", .CLANGUAGE_ID = "en"})(0)("CUNIT_ID").ToString())
        AssertLogged(loApp, "RSP_BP_GET_TENANT_UNIT", "P1", "T1", "en")

        If pcPrefix = "BFM20101" Then
            Answers(loApp, "RSP_BF_GET_TENANT_PROPERTY", "SELECT 'P1' CPROPERTY_ID, 'T1' CTENANT_ID, 'Ann Co' CTENANT_NAME")
            Assert.Equal("Ann Co", loApp.PostJson(lcApi & "getTenantProperty", New With {.CPROPERTY_ID = "P1", .CUSER_LOGIN_ID = "U1"})(0)("CTENANT_NAME").ToString())
            AssertLogged(loApp, "RSP_BF_GET_TENANT_PROPERTY", "P1", "U1")
            ' ViewFacilityList under WSV00100 uses the same procedure as getFacilityList. Here the
            ' third logged argument is "False" where getFacilityList sent "True".
            Assert.Equal("GYM", loApp.PostJson("api/WSV00100/ViewFacilityList", New With {.CPROPERTY_ID = "P1", .CCULTURE_ID = "id"})(0)("CFACILITY_CODE").ToString())
            AssertLogged(loApp, "RSP_BF_GET_FACILITY_LIST", "P1", "id", "False")
        Else
            ' The rule text holds the marker [IMG1]. The two inserts below link that marker,
            ' through BFM_FACILITY_RULES_IMAGE and storage id S1, to a stored file URL.
            Answers(loApp, "RSP_BF_GET_FACILITY_RULES", "SELECT 'P1' CPROPERTY_ID, 'GYM' CFACILITY_CODE, 'R1' CRULES_CODE, 'No shoes [IMG1]' CRULES_DESCRIPTION, '2024-01-02 03:04:05' DUPDATE_DATE")
            loApp.Exec("INSERT INTO STORAGE_DATA_TABLE (CSTORAGE_ID, CCOMPANY_ID, CDATA_TYPE, CKEY01, CFILE_NAME, CFILE_EXTENSION, CURL_DATA) VALUES ('S1', 'P1', 'RULES', 'R1', 'rule', 'png', 'http://files/rule.png')")
            loApp.Exec("INSERT INTO BFM_FACILITY_RULES_IMAGE (CPROPERTY_ID, CFACILITY_CODE, CRULES_CODE, CIMAGE_ID, CSTORAGE_ID) VALUES ('P1', 'GYM', 'R1', '[IMG1]', 'S1')")
            Dim loRules = loApp.PostJson(lcApi & "getFacilityRules", New With {.CPROPERTY_ID = "P1", .CFACILITY_CODE = "GYM", .CLANGUAGE_ID = "en"})
            ' The marker is replaced by the stored file's CURL_DATA, giving "No shoes " followed
            ' by that URL. The rules answer is a single object, not an array.
            Assert.Equal("No shoes http://files/rule.png", loRules("CRULES_DESCRIPTION").ToString())
            Assert.Equal(New Date(2024, 1, 2, 3, 4, 5), CDate(loRules("DUPDATE_DATE")))
            AssertLogged(loApp, "RSP_BF_GET_FACILITY_RULES", "P1", "GYM", "en")
        End If
    End Sub

    ''' <summary>
    ''' Posts one booking and checks its logged arguments. plPay sets LNEED_PAYMENT to 1 or 0 in the
    ''' procedure's answer, and that flag decides whether a payment link is created.
    ''' </summary>
    Private Function Booking(pcPrefix As String, plPay As Boolean) As JToken
        Answers(loApp, "RSP_BF_MAINTAIN_BOOKING_FACILITY", "SELECT 'P1' CPROPERTY_ID, 'BK-1' CBOOKING_NO, 'Ann Lee' CCUSTOMER_NAME, 150000 NTOTAL_BOOKING_FEE, 'G-1' CGUID, " & If(plPay, 1, 0) & " LNEED_PAYMENT")
        ' The fee and VAT add up to the answered total: 136363.5 + 13636.5 = 150000.
        Dim loRtn = loApp.PostJson("api/" & pcPrefix & "/maintainBookingFacility", New With {.CPROPERTY_ID = "P1", .CREFERENCE_DATE = "20240501", .CBOOKING_NO = "BK-1",
            .LTENANT = True, .CTENANT_ID = "T1", .CUNIT_ID = "U-101", .CGUEST_NAME = "Ann Lee", .CGUEST_PHONE_NO = "0811223344", .CBOOKING_EMAIL_ADDRESS = "ann@example.com",
            .CBOOKED_BY = "U1", .CFACILITY_CODE = "GYM", .CVENUE_CODE = "V1", .CBOOKING_DATE = "20240601", .ITOTAL_PERSON = 2, .CPAYMENT_TYPE = "ONLINE",
            .NBOOKING_FEE = 136363.5D, .NVAT_AMOUNT = 13636.5D, .CDESCRIPTION = "Party", .CACTION = "ADD", .CUSER_LOGIN_ID = "U1", .CBOOKING_TIME_LIST = laTimes})
        ' The expected arguments insert 120010 as the transaction code and three empty strings
        ' after the phone number for fields the request leaves out. The person count and the fees
        ' stay numeric, and the time list arrives as laTimeRows.
        AssertLogged(loApp, "RSP_BF_MAINTAIN_BOOKING_FACILITY", "P1", "120010", "20240501", "BK-1", "True", "T1", "U-101", "Ann Lee", "0811223344", "", "", "",
                     "ann@example.com", "U1", "GYM", "V1", "20240601", 2, "ONLINE", 136363.5D, 13636.5D, "Party", "ADD", "U1", laTimeRows)
        Assert.Equal("BK-1", loRtn("CBOOKING_NO").ToString())
        Return loRtn
    End Function

    <Theory>
    <InlineData("BFM10101")>
    <InlineData("v1_BFM10101")>
    <InlineData("BFM20101")>
    Public Sub Book_a_facility_with_payment(pcPrefix As String)
        loExt = New ExternalStandIn()
        loApp.Exec("CREATE TABLE RSP_BF_GET_PROPERTY_CONFIG_JOKUL AS SELECT 'MCH-1' CCLIENT_ID, 'jokul-secret' CCLIENT_SECRET_KEY, '" & loExt.BaseUrl &
                   "' CJOKUL_API_URL, '/checkout/v1/payment' CJOKUL_PAYMENT_PATH, '/orders/v1/status/' CJOKUL_CHECKSTATUS_PATH, 'http://shop' CBASH_URL_DOMAIN," &
                   " '/ok' CSUCCESS_PATH, '/fail' CFAILED_PATH, '60' CEXPIRED_TIME, 'IDR' CCURRENCY_CODE, 'Street 1' CADDRESS, 'ID' CCOUNTRY, 'en' CLANGUAGE_ID")
        ' Supplies the request id REQ-1 for the payment request this booking creates.
        loApp.Exec("CREATE TABLE RSP_PG_CREATE_PAYMENT_REQUEST_JOKUL AS SELECT 'REQ-1' CREQUEST_ID")

        Dim lcUrl = Booking(pcPrefix, True)("CURL_JOKUL").ToString()
        Assert.StartsWith(loExt.BaseUrl & "/checkout/", lcUrl)
        ' The payment request is keyed by the answered CGUID G-1. The amount is the answered total
        ' 150000, not the pre-VAT fee.
        AssertLogged(loApp, "RSP_PG_CREATE_PAYMENT_REQUEST_JOKUL", "U1", "BOOKING_FACILITY", "G-1", "IDR", 150000)
        Dim laReqs = loExt.Requests()
        Dim loPay = JObject.Parse(laReqs.Single(Function(r) r("path").ToString() = "/checkout/v1/payment")("body").ToString())
        ' The order's invoice number is the CGUID and its amount is the total. The customer's name
        ' and phone come from the booking request.
        Assert.Equal({"G-1", "150000", "Ann Lee", "0811223344"}, {loPay("order")("invoice_number"), loPay("order")("amount"), loPay("customer")("name"), loPay("customer")("phone")}.Select(Function(v) v.ToString()))
        Dim loMail = JObject.Parse(laReqs.Single(Function(r) r("path").ToString() = "/v3/mail/send")("body").ToString())
        Assert.Equal("ann@example.com", loMail("personalizations")(0)("to")(0)("email").ToString())
        Assert.Equal("Payment for your booking G-1", loMail("subject").ToString())
        ' The mail body must contain the same checkout URL the booking answered.
        Assert.Contains(lcUrl, loMail("content")(0)("value").ToString())
        ' An empty outbox shows the mail went out directly and was not left queued.
        Assert.Equal(0, loApp.Exec("SELECT * FROM GST_EMAIL_OUTBOX").Rows.Count)
    End Sub

    <Fact>
    Public Sub A_booking_without_payment_calls_no_gateway()
        loExt = New ExternalStandIn()
        ' On a server whose culture writes a decimal comma the fees still reach the procedure as numbers.
        Dim loCulture = Threading.Thread.CurrentThread.CurrentCulture
        ' id-ID writes decimals with a comma, so 136363.5 would format as 136363,5. The logged
        ' fees must still equal the decimal values.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("id-ID")
        Try
            ' With LNEED_PAYMENT 0, CURL_JOKUL is present but null.
            Assert.Null(Booking("BFM20101", False)("CURL_JOKUL").ToObject(Of String)())
        Finally
            ' The culture is restored in Finally, so a failed assertion cannot leak id-ID into
            ' later code on this thread.
            Threading.Thread.CurrentThread.CurrentCulture = loCulture
        End Try
        ' No procedure whose name contains JOKUL may have been called.
        Assert.Empty(loApp.Exec("SELECT * FROM R_SP_LOG WHERE CPROC_NAME LIKE '%JOKUL%'").Rows)
        Assert.Empty(loExt.Requests().Where(Function(r) r("path").ToString() <> "/_health"))
    End Sub

    <Theory>
    <InlineData("BFM10101")>
    <InlineData("v1_BFM10101")>
    <InlineData("BFM20101")>
    Public Sub Bookings_list_detail_and_total_fee(pcPrefix As String)
        Answers(loApp, "RSP_BF_GET_BOOKING_LIST_TOTAL_FEE", "SELECT 'BK-1' CBOOKING_NO, 'Gym' CFACILITY_NAME UNION ALL SELECT 'BK-2', 'Pool'")
        Answers(loApp, "RSP_BF_GET_BOOKING_DETAIL", "SELECT 'BK-1' CBOOKING_NO, 'Hall A' CVENUE_NAME")
        Answers(loApp, "RSP_BF_GET_TOTAL_BOOKING_FEE", "SELECT 100000 NTOTAL_FEE, 10000 NVAT_AMOUNT, 110000 NTOTAL_AMOUNT")
        Dim lcApi = "api/" & pcPrefix & "/"

        ' The paging fields are spelled iPAGE_NO and iROW_PER_PAGE. They are logged as the numbers
        ' 1 and 10 after the "False" history flag.
        Dim loList = loApp.PostJson(lcApi & "getBookingFacilityList", New With {.CPROPERTY_ID = "P1", .CCULTURE_ID = "en", .CPROGRAM_ID = pcPrefix, .LHISTORY = False, .CUSER_LOGIN_ID = "U1", .iPAGE_NO = 1, .iROW_PER_PAGE = 10})
        Assert.Equal({"BK-1", "BK-2"}, loList.Select(Function(r) r("CBOOKING_NO").ToString()))
        AssertLogged(loApp, "RSP_BF_GET_BOOKING_LIST_TOTAL_FEE", "P1", "en", pcPrefix, "False", "U1", 1, 10)
        ' The detail answers a single object rather than an array.
        Assert.Equal("Hall A", loApp.PostJson(lcApi & "getBookingFacilityDetail", New With {.CPROPERTY_ID = "P1", .CBOOKING_NO = "BK-1", .CCULTURE_ID = "en"})("CVENUE_NAME").ToString())
        AssertLogged(loApp, "RSP_BF_GET_BOOKING_DETAIL", "P1", "BK-1", "en")
        Dim loFee = loApp.PostJson(lcApi & "getTotalBookingFee", New With {.CPROPERTY_ID = "P1", .CFACILITY_CODE = "GYM", .CVENUE_CODE = "V1", .CBOOKING_DATE = "20240601", .ITIME = 2, .LTENANT = True})
        ' The fees are compared as decimals: 100000 + 10000 = 110000.
        Assert.Equal({100000D, 10000D, 110000D}, {CDec(loFee("NTOTAL_FEE")), CDec(loFee("NVAT_AMOUNT")), CDec(loFee("NTOTAL_AMOUNT"))})
        AssertLogged(loApp, "RSP_BF_GET_TOTAL_BOOKING_FEE", "P1", "GYM", "V1", "20240601", 2, "True")
    End Sub

    <Theory>
    <InlineData("BFM10101")>
    <InlineData("v1_BFM10101")>
    <InlineData("BFM20101")>
    Public Sub Reschedule_cancel_and_checkin_a_booking(pcPrefix As String)
        Dim lcApi = "api/" & pcPrefix & "/"
        ' The reschedule time list goes through the same change as a booking's. The slot rows gain
        ' the property, 120010 and BK-1.
        PostVoid(loApp, lcApi & "rescheduleBookingFacility", New With {.CPROPERTY_ID = "P1", .CBOOKING_NO = "BK-1", .CFACILITY_CODE = "GYM", .CVENUE_CODE = "V1",
            .CNEW_BOOKING_DATE = "20240602", .INEW_TOTAL_PERSON = 3, .CUSER_LOGIN_ID = "U1", .CBOOKING_TIME_LIST = laTimes})
        AssertLogged(loApp, "RSP_BF_RESCHEDULE_BOOKING_FACILITY", "P1", "120010", "BK-1", "GYM", "V1", "20240602", 3, "U1", laTimeRows)
        PostVoid(loApp, lcApi & "cancelBookingFacility", New With {.CPROPERTY_ID = "P1", .CBOOKING_NO = "BK-1", .CCANCEL_REASON = "Rain", .CUSER_LOGIN_ID = "U1"})
        AssertLogged(loApp, "RSP_BF_CANCEL_BOOKING", "P1", "BK-1", "Rain", "U1")

        ' From here on the cancel procedure fails with code BF01 and this message.
        Refuses(loApp, "RSP_BF_CANCEL_BOOKING", "BF01", "Booking already used")
        ' Post is used instead of PostJson so the failed response can be inspected. This request
        ' carries no reason and no user.
        Dim loResp = loApp.Post(lcApi & "cancelBookingFacility", New With {.CPROPERTY_ID = "P1", .CBOOKING_NO = "BK-1"}, loApp.PublicToken())
        Assert.False(loResp.IsSuccessStatusCode)
        ' The procedure's message must reach the client in the response body.
        Assert.Contains("Booking already used", loResp.Content.ReadAsStringAsync().Result)

        If pcPrefix = "BFM20101" Then
            Answers(loApp, "RSP_BF_CHECKIN_BOOKING", "SELECT 'BK-1' CBOOKING_NO, 'CI' CBOOKING_STATUS, 'Checked in' CCHECKIN_DESCRIPTION")
            Assert.Equal("CI", loApp.PostJson(lcApi & "checkinBookingFacility", New With {.CPROPERTY_ID = "P1", .CBOOKING_NO = "BK-1", .CUSER_LOGIN_ID = "U1"})("CBOOKING_STATUS").ToString())
            AssertLogged(loApp, "RSP_BF_CHECKIN_BOOKING", "P1", "BK-1", "U1")
        End If
    End Sub

    <Fact>
    Public Sub Confirm_a_booking_payment()
        ' Confirming a payment sends the gateway reference REF-9 between the booking number and
        ' the user.
        PostVoid(loApp, "api/WSV00100/confirmPaymentBookingFacility", New With {.CPROPERTY_ID = "P1", .CBOOKING_NO = "BK-1", .CREF_NO = "REF-9", .CUSER_LOGIN_ID = "U1"})
        AssertLogged(loApp, "RSP_BF_CONFIRM_PAYMENT_BOOKING", "P1", "BK-1", "REF-9", "U1")
        Refuses(loApp, "RSP_BF_CONFIRM_PAYMENT_BOOKING", "BF02", "Payment not found")
        ' After Refuses, the same call must answer the procedure's message.
        Dim loResp = loApp.Post("api/WSV00100/confirmPaymentBookingFacility", New With {.CPROPERTY_ID = "P1", .CBOOKING_NO = "BK-1"}, loApp.PublicToken())
        Assert.Contains("Payment not found", loResp.Content.ReadAsStringAsync().Result)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If loExt IsNot Nothing Then loExt.Dispose()
        loApp.Dispose()
    End Sub
End Class
