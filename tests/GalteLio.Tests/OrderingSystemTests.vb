Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq

''' <summary>
''' The ordering system: products (OSI00100), vendors (OSM00100) and orders (OST00100), through the
''' routes, the authorization, OrderingSystemCLS and R_Db. A procedure answers the rows of the view
''' named like it; every call lands in R_SP_LOG.
''' </summary>
Public Class OrderingSystemTests
    Implements IDisposable

    Private ReadOnly loApp As New TestApp()
    Private Shared ReadOnly PHOTO As Byte() = {1, 2, 3}

    ''' <summary>
    ''' Runs before every test, because xUnit builds a new instance of the class for each test. The
    ''' tables must exist before any test runs: the tests insert photos into STORAGE_DATA_TABLE,
    ''' read it, and expect the setup row for company RCD (storage type '0', empty provider). The
    ''' R_SP_LOG and R_SP_ERROR tables also have to exist first, since SQLite refuses CREATE TRIGGER
    ''' on a missing table, and the login and stock tests put triggers on R_SP_LOG that insert into
    ''' R_SP_ERROR.
    ''' </summary>
    Public Sub New()
        ' R_StorageUtility's two tables as its SQL uses them (IF NOT EXISTS: 002's schema may already hold them).
        loApp.Exec("CREATE TABLE IF NOT EXISTS STORAGE_DATA_TABLE(CSTORAGE_ID TEXT, CCOMPANY_ID TEXT, CDATA_TYPE TEXT, CSTORAGE_PROVIDER_ID TEXT, CSTORAGE_TYPE TEXT," &
                   " CFILE_NAME TEXT, CFILE_EXTENSION TEXT, ODATA BLOB, CURL_DATA TEXT, CSTATUS TEXT, LDELETE_FLAG INTEGER DEFAULT 0, CKEY01 TEXT, CKEY02 TEXT," &
                   " CKEY03 TEXT, CKEY04 TEXT, CKEY05 TEXT, CKEY06 TEXT, CKEY07 TEXT, CKEY08 TEXT, CKEY09 TEXT, CKEY10 TEXT, CCREATE_BY TEXT, CUPDATE_BY TEXT, DUPDATE_DATE TEXT);" &
                   "CREATE TABLE IF NOT EXISTS STORAGE_DATA_SETUP(CCOMPANY_ID TEXT, CSTORAGE_TYPE TEXT, CSTORAGE_PROVIDER_ID TEXT);" &
                   "INSERT INTO STORAGE_DATA_SETUP(CCOMPANY_ID, CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID) VALUES ('RCD', '0', '')")
        Dim loDb As New R_BackEnd.R_Db()
        loDb.GetConnection().Dispose() ' makes the stand-in's R_SP_LOG and R_SP_ERROR
    End Sub

    ''' <summary>The rows a procedure answers.</summary>
    Private Sub Answer(pcProc As String, pcSelect As String)
        ' Plain CREATE VIEW, so a second call with the same name fails in SQLite. That is why the
        ' theory skips the default answers for the procedure it is about to break.
        loApp.Exec("CREATE VIEW " & pcProc & " AS " & pcSelect)
    End Sub

    ''' <summary>
    ''' pcStorageId must match the CSTORAGE_ID that a detail view answers (S1, S7), so that the
    ''' server finds this row. The ODATA literal holds the same three bytes as PHOTO, so the tests
    ''' can compare the returned photo with Convert.ToBase64String(PHOTO).
    ''' </summary>
    Private Sub StoredPhoto(pcStorageId As String)
        ' The columns AddFile fills.
        loApp.Exec("INSERT INTO STORAGE_DATA_TABLE(CSTORAGE_ID, CCOMPANY_ID, CDATA_TYPE, CSTORAGE_PROVIDER_ID, CSTORAGE_TYPE, CFILE_NAME, CFILE_EXTENSION, ODATA, CKEY01, CUPDATE_BY, CCREATE_BY)" &
                   " VALUES ('" & pcStorageId & "', 'RCD', 'OSM_PRODUCT', '', '0', 'photo', 'JPG', X'010203', 'P1', 'u1', 'u1')")
    End Sub

    ''' <summary>The logged procedure calls in order: name and JSON arguments.</summary>
    Private Function Calls() As String()
        ' IID order is call order. Each test compares the whole array, so an extra, missing or
        ' reordered call fails the assertion, not just a wrong argument.
        Return loApp.Exec("SELECT CPROC_NAME || ' ' || CARGS FROM R_SP_LOG ORDER BY IID").Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()).ToArray()
    End Function

    ''' <summary>TestApp.PostJson, also for a Sub action (204, no content).</summary>
    Private Function Post(pcRoute As String, Optional poBody As Object = Nothing) As JToken
        ' With no body, an empty JSON object is sent, as for getTransactionStatusList. Every call
        ' carries the public token; only the test of the unauthorized status posts without one.
        Dim loResp = loApp.Post("api/" & pcRoute, If(poBody, New Object()), loApp.PublicToken())
        Dim lcBody = If(loResp.Content Is Nothing, "", loResp.Content.ReadAsStringAsync().Result)
        ' The response body is the failure message, so a broken route shows the server's error
        ' text in the test output.
        Assert.True(loResp.IsSuccessStatusCode, lcBody)
        ' A Sub action answers 204 with no content and yields Nothing here; callers of such routes
        ' ignore the result.
        Return If(lcBody = "", Nothing, JToken.Parse(lcBody))
    End Function

    <Fact>
    Public Sub Vendors_list_detail_and_users()
        Answer("RSP_OS_GET_VENDOR_LIST", "SELECT 'V1' CVENDOR_ID, 'Vendor One' CVENDOR_NAME, 1 LACTIVE")
        Answer("RSP_OS_GET_VENDOR_DETAIL", "SELECT 'V1' CVENDOR_ID, 'Jl. Satu' CADDRESS, 1 LMONDAY, 2.5 NSHARING_PERCENTAGE")
        Answer("RSP_OS_GET_VENDOR_USER_LIST", "SELECT 'u1' CUSER_ID, 'Ani' CUSER_NAME, 'ADMIN' CROLE_TYPE")
        Answer("RSP_OS_GET_VENDOR_USER_DETAIL", "SELECT 'u1' CUSER_ID, 'ani@example.com' CUSER_EMAIL")
        Answer("RSP_OS_VALIDATE_VENDOR_AVAILABILITY", "SELECT 1 LAVAILABLE")

        ' The body has no company, yet the log starts with "RCD": the company ID is added on the
        ' server side, not taken from the request.
        Dim loList = Post("OSM00100/getVendorList", New With {.CPROPERTY_ID = "P1", .CFILTER = "One"})
        Assert.Equal("Vendor One", loList(0)("CVENDOR_NAME").ToString())
        ' The view answers the integer 1; the assertion only needs the JSON value to read as true.
        Assert.True(loList(0)("LACTIVE").Value(Of Boolean))
        Dim loDetail = Post("OSM00100/getVendorDetail", New With {.CPROPERTY_ID = "P1", .CVENDOR_ID = "V1"})
        Assert.Equal("Jl. Satu", loDetail("CADDRESS").ToString())
        Assert.Equal(2.5D, loDetail("NSHARING_PERCENTAGE").Value(Of Decimal))
        Assert.Equal("ADMIN", Post("OSM00100/getVendorUserList", New With {.CPROPERTY_ID = "P1", .CVENDOR_ID = "V1"})(0)("CROLE_TYPE").ToString())
        Assert.Equal("ani@example.com", Post("OSM00100/getVendorUserDetail", New With {.CPROPERTY_ID = "P1", .CVENDOR_ID = "V1", .CUSER_ID = "u1"})("CUSER_EMAIL").ToString())
        ' Unlike the other vendor routes, this one logs only the vendor ID, with no company or
        ' property.
        Assert.True(Post("OSM00100/OsValidateVendorAvailability", New With {.CVENDOR_ID = "V1"})("LAVAILABLE").Value(Of Boolean))

        Assert.Equal({"RSP_OS_GET_VENDOR_LIST [""RCD"",""P1"",""One""]",
                      "RSP_OS_GET_VENDOR_DETAIL [""RCD"",""P1"",""V1""]",
                      "RSP_OS_GET_VENDOR_USER_LIST [""RCD"",""P1"",""V1""]",
                      "RSP_OS_GET_VENDOR_USER_DETAIL [""RCD"",""P1"",""V1"",""u1""]",
                      "RSP_OS_VALIDATE_VENDOR_AVAILABILITY [""V1""]"}, Calls())
    End Sub

    <Fact>
    Public Sub OsUserLogin_sends_the_hashed_password_and_a_refusal_surfaces_as_the_procedure_error()
        Dim lcHash As String
        Using loSha = SHA256.Create()
            ' Upper-case hex of SHA-256 over the password followed by the user ID, both in lower
            ' case. BitConverter.ToString gives upper-case pairs joined by dashes, and Replace
            ' removes the dashes.
            lcHash = BitConverter.ToString(loSha.ComputeHash(Encoding.UTF8.GetBytes("secret" & "u1"))).Replace("-", "")
        End Using
        Answer("RSP_OS_USER_LOGIN", "SELECT 'u1' CUSER_ID, 'Ani' CUSER_NAME, 'V1' CVENDOR_ID, 1 LACTIVE")
        ' Fires only for a login call whose logged arguments lack the expected hash. It writes an
        ' error row, which the server then reports as the procedure's error.
        loApp.Exec("CREATE TRIGGER LOGIN_CHECK AFTER INSERT ON R_SP_LOG WHEN NEW.CPROC_NAME = 'RSP_OS_USER_LOGIN' AND NEW.CARGS NOT LIKE '%" & lcHash & "%'" &
                   " BEGIN INSERT INTO R_SP_ERROR(CERR_NO, CERR_DESC, CPROC_NAME) VALUES ('OS001', 'Wrong user or password', NEW.CPROC_NAME); END")

        ' The password and user ID differ in case from those hashed above, yet the call succeeds.
        ' So the server lowercases both before hashing, while the log keeps the user ID as sent
        ' ("U1"). The login log also carries no company ID.
        Dim loUser = Post("OSM00100/OsUserLogin", New With {.CPROPERTY_ID = "P1", .CUSER_ID = "U1", .CPASSWORD = "Secret"})
        Assert.Equal("V1", loUser("CVENDOR_ID").ToString())
        Assert.Equal("RSP_OS_USER_LOGIN [""P1"",""U1"",""" & lcHash & """]", Calls().Single())

        ' The wrong password hashes differently, so the trigger fires and the request fails with
        ' the error description in its body. This second call is logged too, but the log is not
        ' checked again.
        Dim loResp = loApp.Post("api/OSM00100/OsUserLogin", New With {.CPROPERTY_ID = "P1", .CUSER_ID = "u1", .CPASSWORD = "wrong"}, loApp.PublicToken())
        Assert.False(loResp.IsSuccessStatusCode)
        Assert.Contains("Wrong user or password", loResp.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub Products_list_detail_with_photo_and_available_list()
        Answer("RSP_OS_GET_PRODUCT_LIST", "SELECT 'PR1' CPRODUCT_ID, 'Rice' CPRODUCT_NAME, 10 IPRODUCT_QUANTITY, 12000.5 NPRODUCT_PRICE")
        Answer("RSP_OS_GET_PRODUCT_DETAIL", "SELECT 'PR1' CPRODUCT_ID, 'Rice' CPRODUCT_NAME, 'S1' CSTORAGE_ID")
        Answer("RSP_OS_GET_AVAILABLE_PRODUCT_LIST", "SELECT 'PR1' CPRODUCT_ID, 7 IPRODUCT_QUANTITY_AVAILABLE")
        StoredPhoto("S1")

        ' IROW and IPAGE are sent as numbers but logged as strings ("20", "1"). Quantities and
        ' prices elsewhere are logged as numbers.
        Dim loList = Post("OSI00100/getProductList", New With {.CPROPERTY_ID = "P1", .CVENDOR_ID = "V1", .IROW = 20, .IPAGE = 1})
        Assert.Equal(12000.5D, loList(0)("NPRODUCT_PRICE").Value(Of Decimal))
        ' The detail view answers CSTORAGE_ID 'S1'. The server loads that storage row and returns
        ' its bytes as OPHOTO, which Json.NET writes as base64.
        Assert.Equal(Convert.ToBase64String(PHOTO), Post("OSI00100/getProductDetail", New With {.CPROPERTY_ID = "P1", .CVENDOR_ID = "V1", .CPRODUCT_ID = "PR1"})("OPHOTO").ToString())
        Assert.Equal(7, Post("OSI00100/getAvailableProductList", New With {.CPROPERTY_ID = "P1", .CVENDOR_ID = "V1"})(0)("IPRODUCT_QUANTITY_AVAILABLE").Value(Of Integer))

        Assert.Equal({"RSP_OS_GET_PRODUCT_LIST [""RCD"",""P1"",""V1"",""20"",""1""]",
                      "RSP_OS_GET_PRODUCT_DETAIL [""RCD"",""P1"",""V1"",""PR1""]",
                      "RSP_OS_GET_AVAILABLE_PRODUCT_LIST [""RCD"",""P1"",""V1""]"}, Calls())
    End Sub

    <Fact>
    Public Sub Products_insert_update_profit_sharing_and_delete_keep_the_photo_in_storage()
        Answer("RSP_OS_INSERT_PRODUCT", "SELECT 'PR9' CPRODUCT_ID")
        ' The properties of a VB anonymous type without Key are writable, which lets the test
        ' replace OPHOTO below and post the same object again.
        Dim loProduct = New With {.CPROPERTY_ID = "P1", .CVENDOR_ID = "V1", .CPRODUCT_ID = "PR9", .CPRODUCT_NAME = "Tea", .IPRODUCT_QUANTITY = 5,
                                  .CPRODUCT_MEASUREMENT = "box", .NPRODUCT_PRICE = 12.5D, .NPRODUCT_DISCOUNT = 1.5D, .LACTIVE = True,
                                  .OPHOTO = PHOTO, .CCREATE_BY = "u1", .CUPDATE_BY = "u1"}

        ' The log shows insertProduct first calling RSP_OS_INSERT_PRODUCT with an empty storage
        ' ID, then storing the photo, then calling RSP_OS_UPDATE_STORAGE_PRODUCT with the new ID.
        Post("OSI00100/insertProduct", loProduct)
        ' The storage ID is generated on the server, so the test reads it back via the photo row's
        ' vendor and product keys.
        Dim lcId = loApp.Exec("SELECT CSTORAGE_ID FROM STORAGE_DATA_TABLE WHERE CDATA_TYPE = 'OSM_PRODUCT' AND CKEY02 = 'V1' AND CKEY03 = 'PR9'").Rows(0)(0).ToString()
        ' Links the product to that storage ID (company, property, vendor, product, storage). The
        ' request body never carries the ID, yet the update calls log it, so they can only get it
        ' from this row.
        loApp.Exec("INSERT INTO OSM_PRODUCT VALUES ('RCD', 'P1', 'V1', 'PR9', '" & lcId & "')")

        loProduct.OPHOTO = New Byte() {9}
        Post("OSI00100/updateProduct", loProduct)
        ' The new one-byte photo replaces ODATA in the existing storage row rather than adding a
        ' row, so the lookup by the same ID now reads 9.
        Assert.Equal(9, CType(loApp.Exec("SELECT ODATA FROM STORAGE_DATA_TABLE WHERE CSTORAGE_ID = '" & lcId & "'").Rows(0)(0), Byte())(0))
        ' Only the keys and the updater are sent. The storage row is removed, and
        ' RSP_OS_UPDATE_PRODUCT receives defaults: empty strings, zero amounts, "False" and an
        ' empty storage ID.
        Post("OSI00100/updateProduct", New With {loProduct.CPROPERTY_ID, loProduct.CVENDOR_ID, loProduct.CPRODUCT_ID, .CUPDATE_BY = "u1"})
        Assert.Equal(0, loApp.Exec("SELECT * FROM STORAGE_DATA_TABLE").Rows.Count)

        ' The integers 10 and 1250 are logged as 10.0 and 1250.0, so the server passes them as
        ' decimals. The property name is spelled as the route expects it.
        Post("OSI00100/updateProductProfitSharing", New With {.CPROPERTY_ID = "P1", .CVENDOR_ID = "V1", .CPRODUCT_ID = "PR9", .NPRODUCT_SHARING_PRECENTAGE = 10, .NPRODUCT_SHARING_VALUE = 1250})
        Post("OSI00100/deleteProduct", New With {.CPROPERTY_ID = "P1", .CVENDOR_ID = "V1", .CPRODUCT_ID = "PR9", .CUPDATE_BY = "u1"})

        ' LACTIVE goes to the procedures as the string "True"/"False", not as a boolean. Neither
        ' update logs RSP_OS_UPDATE_STORAGE_PRODUCT; that call follows only the insert.
        Assert.Equal({"RSP_OS_INSERT_PRODUCT [""RCD"",""P1"",""V1"",""Tea"",5,""box"",12.5,1.5,""True"","""",null,""u1"",""u1""]",
                      "RSP_OS_UPDATE_STORAGE_PRODUCT [""RCD"",""P1"",""V1"",""PR9"",""Tea"",""" & lcId & """,""u1""]",
                      "RSP_OS_UPDATE_PRODUCT [""RCD"",""P1"",""V1"",""PR9"",""Tea"",5,""box"",12.5,1.5,""True"",""" & lcId & """,null,""u1""]",
                      "RSP_OS_UPDATE_PRODUCT [""RCD"",""P1"",""V1"",""PR9"","""",0,"""",0.0,0.0,""False"","""",null,""u1""]",
                      "RSP_OS_UPDATE_PRODUCT_PROFIT_SHARING [""RCD"",""P1"",""V1"",""PR9"",10.0,1250.0]",
                      "RSP_OS_DELETE_PRODUCT [""RCD"",""P1"",""V1"",""PR9"",""u1""]"}, Calls())
    End Sub

    <Fact>
    Public Sub Orders_lists_accept_delivery_times_vendors_and_statuses()
        Answer("RSP_OS_GET_VENDOR_ORDER_LIST", "SELECT 'ORD-1' CREFERENCE_NO, 'T1' CTENANT_ID, '2024-05-01 10:00:00' DCREATE_DATE")
        Answer("RSP_OS_GET_TENANT_ORDER_LIST", "SELECT 'ORD-1' CREFERENCE_NO, 25000 NORDERING_SUMMARY_NETT")
        Answer("RSP_OS_GET_EXPECTED_DELIVERY_TIME_LIST", "SELECT '09:00' CTIME_EXPECTED_FROM, '10:00' CTIME_EXPECTED_TO, 1 LSELECTABLE")
        ' Two vendor rows, so the route runs the schedule procedure twice. The schedule view
        ' ignores its arguments, so each vendor gets the same single row.
        Answer("RSP_OS_GET_AVAILABLE_VENDOR_LIST", "SELECT 'V1' CVENDOR_ID, 1 LOPEN UNION ALL SELECT 'V2', 0")
        Answer("RSP_OS_GET_AVAILABLE_VENDOR_SCHEDULE", "SELECT 'MONDAY' CDAY_NAME, 1 LOPEN, '08:00' COPEN_HOUR, '17:00' CCLOSE_HOUR")
        Answer("RSP_OS_GET_TRANSACTION_STATUS_LIST", "SELECT '01' TRANSACTION_STATUS_CODE, 'Ordered' TRANSACTION_STATUS_NAME")
        Dim loKey = New With {.CPROPERTY_ID = "P1", .CVENDOR_ID = "V1", .CTENANT_ID = "T1", .CREFERENCE_NO = "ORD-1",
                              .CVENDOR_EXPECTED_DELIVERY_FROM = "2024-05-01 09:00", .CUPDATE_BY = "u1"}

        Dim loOrders = Post("OST00100/getVendorOrderList", New With {.CPROPERTY_ID = "P1", .CVENDOR_ID = "V1", .CTRANSACTION_STATUS = "01", .CPERIOD_FROM = "20240501", .CPERIOD_TO = "20240531"})
        ' The view answers text; the route returns it as a date/time that JToken can read as a
        ' Date.
        Assert.Equal(New Date(2024, 5, 1, 10, 0, 0), loOrders(0)("DCREATE_DATE").Value(Of Date))
        Assert.Equal(25000D, Post("OST00100/getTenantOrderList", New With {.CPROPERTY_ID = "P1", .CTENANT_ID = "T1", .CTRANSACTION_STATUS = "01"})(0)("NORDERING_SUMMARY_NETT").Value(Of Decimal))
        ' acceptOrder passes CVENDOR_EXPECTED_DELIVERY_FROM through unchanged as a string.
        Post("OST00100/acceptOrder", loKey)
        Assert.Equal("09:00", Post("OST00100/getExpectedDeliveryTimeList", New With {.CPROPERTY_ID = "P1", .CVENDOR_ID = "V1"})(0)("CTIME_EXPECTED_FROM").ToString())
        Dim loVendors = Post("OST00100/getAvailableVendorList", New With {.CPROPERTY_ID = "P1"})
        Assert.Equal(2, loVendors.Count())
        ' Each vendor row gets its own schedule list nested under OAVAILABLE_VENDOR_SCHEDULE;
        ' index 1 is V2.
        Assert.Equal("17:00", loVendors(1)("OAVAILABLE_VENDOR_SCHEDULE")(0)("CCLOSE_HOUR").ToString())
        Assert.Equal("Ordered", Post("OST00100/getTransactionStatusList")(0)("TRANSACTION_STATUS_NAME").ToString())
        ' Without a token, the route answers 401 before any procedure runs. The expected log below
        ' ends with the status-list call that was made with a token.
        Assert.Equal(Net.HttpStatusCode.Unauthorized, loApp.Post("api/OST00100/getTransactionStatusList", New Object(), Nothing).StatusCode)

        Assert.Equal({"RSP_OS_GET_VENDOR_ORDER_LIST [""RCD"",""P1"",""V1"",""01"",""20240501"",""20240531""]",
                      "RSP_OS_GET_TENANT_ORDER_LIST [""RCD"",""P1"",""T1"",""01""]",
                      "RSP_OS_ACCEPT_ORDER [""RCD"",""P1"",""V1"",""T1"",""ORD-1"",""2024-05-01 09:00"",""u1""]",
                      "RSP_OS_GET_EXPECTED_DELIVERY_TIME_LIST [""RCD"",""P1"",""V1""]",
                      "RSP_OS_GET_AVAILABLE_VENDOR_LIST [""P1""]",
                      "RSP_OS_GET_AVAILABLE_VENDOR_SCHEDULE [""P1"",""V1""]",
                      "RSP_OS_GET_AVAILABLE_VENDOR_SCHEDULE [""P1"",""V2""]",
                      "RSP_OS_GET_TRANSACTION_STATUS_LIST []"}, Calls())
    End Sub

    <Fact>
    Public Sub GetOrderDetail_joins_one_multi_result_batch_and_the_delivery_photo()
        Answer("RSP_OS_GET_ORDER_DETAIL_PHOTO", "SELECT 'S7' CSTORAGE_ID")
        Answer("RSP_OS_GET_ORDER_DETAIL_HEADER", "SELECT 'T1' CTENANT_ID, 'CASH' CPAYMENT_METHOD")
        ' Two product rows test that the product list comes back as an array in view order.
        Answer("RSP_OS_GET_ORDER_DETAIL_PRODUCT_LIST", "SELECT 'PR1' CPRODUCT_ID, 2 IORDERING_PRODUCT_QUANTITY UNION ALL SELECT 'PR2', 1")
        Answer("RSP_OS_GET_ORDER_DETAIL_SUMMARY", "SELECT 30000 NORDERING_SUMMARY_NETT")
        Answer("RSP_OS_GET_ORDER_DETAIL_ACCESSIBLE", "SELECT 1 LACCEPT, 0 LDELIVER, 1 LCANCEL")
        StoredPhoto("S7")

        ' One route runs five procedures in a fixed order and returns one object whose four keys
        ' are named after the parts. The photo procedure's storage ID (S7) is used to attach
        ' OPHOTO to the header.
        Dim loDetail = Post("OST00100/getOrderDetail", New With {.CPROPERTY_ID = "P1", .CVENDOR_ID = "V1", .CTENANT_ID = "T1", .CREFERENCE_NO = "ORD-1", .CUSER_TYPE = "VENDOR"})
        Assert.Equal("CASH", loDetail("getOrderDetailHeader")("CPAYMENT_METHOD").ToString())
        Assert.Equal(Convert.ToBase64String(PHOTO), loDetail("getOrderDetailHeader")("OPHOTO").ToString())
        Assert.Equal({"PR1", "PR2"}, loDetail("getOrderDetailProductList").Select(Function(p) p("CPRODUCT_ID").ToString()))
        Assert.Equal(30000D, loDetail("getOrderDetailSummary")("NORDERING_SUMMARY_NETT").Value(Of Decimal))
        Assert.True(loDetail("getOrderDetailAccessible")("LCANCEL").Value(Of Boolean))
        Assert.False(loDetail("getOrderDetailAccessible")("LDELIVER").Value(Of Boolean))

        Dim lcKey = """RCD"",""P1"",""V1"",""T1"",""ORD-1"""
        ' All five calls share the same key; only the accessibility procedure also receives
        ' CUSER_TYPE.
        Assert.Equal({"RSP_OS_GET_ORDER_DETAIL_PHOTO [" & lcKey & "]", "RSP_OS_GET_ORDER_DETAIL_HEADER [" & lcKey & "]",
                      "RSP_OS_GET_ORDER_DETAIL_PRODUCT_LIST [" & lcKey & "]", "RSP_OS_GET_ORDER_DETAIL_SUMMARY [" & lcKey & "]",
                      "RSP_OS_GET_ORDER_DETAIL_ACCESSIBLE [" & lcKey & ",""VENDOR""]"}, Calls())
    End Sub

    ''' <summary>
    ''' With no arguments, the ParamArray is an empty array, so the order is sent with an empty
    ''' OPRODUCT_LIST.
    ''' </summary>
    Private Function NewOrder(ParamArray paProducts As Object()) As Object
        Return New With {.CPROPERTY_ID = "P1", .CVENDOR_ID = "V1", .CTENANT_ID = "T1", .CTENANT_NAME = "Budi", .CBUILDING_ID = "B1", .CBUILDING_NAME = "Tower A",
                         .CUNIT_ID = "U101", .CPAYMENT_METHOD = "CASH", .CTENANT_EXPECTED_DELIVERY_FROM = "2024-05-01 09:00", .CCREATE_BY = "t1", .OPRODUCT_LIST = paProducts}
    End Function

    ''' <summary>
    ''' The header procedure takes tenant, building and unit IDs before the tenant and building
    ''' names, an order that differs from the request body.
    ''' </summary>
    Private Const ORDER_HEADER As String = "RSP_OS_INSERT_ORDER [""RCD"",""P1"",""V1"",""T1"",""B1"",""U101"",""Budi"",""Tower A"",""CASH"",""2024-05-01 09:00"",""t1""]"

    <Fact>
    Public Sub InsertOrder_puts_each_product_on_order_and_an_empty_list_only_the_header()
        Answer("RSP_OS_VALIDATE_PRODUCT_AVAILABILITY", "SELECT 1")
        ' The reference number answered here ('ORD-7') becomes the first argument of every
        ' RSP_OS_INSERT_ORDER_DETAIL call.
        Answer("RSP_OS_INSERT_ORDER", "SELECT 'ORD-7'")

        Post("OST00100/insertOrder", NewOrder(New With {.CPRODUCT_ID = "PR1", .IORDERING_PRODUCT_QUANTITY = 2, .NORDERING_PRODUCT_PRICE = 12000, .NORDERING_PRODUCT_DISCOUNT = 500},
                                              New With {.CPRODUCT_ID = "PR2", .IORDERING_PRODUCT_QUANTITY = 1, .NORDERING_PRODUCT_PRICE = 3000, .NORDERING_PRODUCT_DISCOUNT = 0}))
        ' Every product is validated before the header is inserted. Then each product gets its
        ' detail row followed by its quantity on order; prices and discounts go as decimals,
        ' quantities as integers.
        Assert.Equal({"RSP_OS_VALIDATE_PRODUCT_AVAILABILITY [""PR1"",2]", "RSP_OS_VALIDATE_PRODUCT_AVAILABILITY [""PR2"",1]", ORDER_HEADER,
                      "RSP_OS_INSERT_ORDER_DETAIL [""ORD-7"",""PR1"",2,12000.0,500.0,""t1""]", "RSP_OS_ADD_PRODUCT_QUANTITY_ON_ORDER [""RCD"",""P1"",""V1"",""PR1"",2]",
                      "RSP_OS_INSERT_ORDER_DETAIL [""ORD-7"",""PR2"",1,3000.0,0.0,""t1""]", "RSP_OS_ADD_PRODUCT_QUANTITY_ON_ORDER [""RCD"",""P1"",""V1"",""PR2"",1]"}, Calls())

        ' Clears the log so the next assertion sees only the second order's calls.
        loApp.Exec("DELETE FROM R_SP_LOG")
        Post("OST00100/insertOrder", NewOrder())
        ' An empty product list skips both validation and the per-product procedures; only the
        ' header is inserted.
        Assert.Equal({ORDER_HEADER}, Calls())
    End Sub

    <Fact>
    Public Sub InsertOrder_stops_at_a_product_the_procedure_refuses()
        Answer("RSP_OS_VALIDATE_PRODUCT_AVAILABILITY", "SELECT 0")
        ' The answer of 0 is paired with an error row written for every validation call, which the
        ' server reports as the request's failure.
        loApp.Exec("CREATE TRIGGER STOCK_CHECK AFTER INSERT ON R_SP_LOG WHEN NEW.CPROC_NAME = 'RSP_OS_VALIDATE_PRODUCT_AVAILABILITY'" &
                   " BEGIN INSERT INTO R_SP_ERROR(CERR_NO, CERR_DESC, CPROC_NAME) VALUES ('OS010', 'Product quantity not available', NEW.CPROC_NAME); END")

        Dim loResp = loApp.Post("api/OST00100/insertOrder", NewOrder(New With {.CPRODUCT_ID = "PR1", .IORDERING_PRODUCT_QUANTITY = 99}), loApp.PublicToken())
        Assert.False(loResp.IsSuccessStatusCode)
        Assert.Contains("Product quantity not available", loResp.Content.ReadAsStringAsync().Result)
        ' The refused first product ends the job: no header, detail or quantity call follows.
        Assert.Equal({"RSP_OS_VALIDATE_PRODUCT_AVAILABILITY [""PR1"",99]"}, Calls())
    End Sub

    <Fact>
    Public Sub CancelOrder_rolls_back_and_deliverOrder_stores_the_photo_and_commits_the_quantities()
        Dim loKey = New With {.CPROPERTY_ID = "P1", .CVENDOR_ID = "V1", .CTENANT_ID = "T1", .CREFERENCE_NO = "ORD-1", .CUPDATE_BY = "u1"}
        ' Cancelling rolls the product quantities back right after RSP_OS_CANCEL_ORDER; the
        ' rollback key leaves out the tenant ID.
        Post("OST00100/cancelOrder", loKey)
        ' Delivery stores the photo first, because RSP_OS_DELIVER_ORDER already receives its
        ' storage ID. The quantities are committed last.
        Post("OST00100/deliverOrder", New With {loKey.CPROPERTY_ID, loKey.CVENDOR_ID, loKey.CTENANT_ID, loKey.CREFERENCE_NO, loKey.CUPDATE_BY,
                                                .OPHOTO = PHOTO, .CVENDOR_DELIVERED_NOTE = "At the lobby"})

        ' The delivery photo is stored as OST_ORDERING_HD with the reference number in CKEY04. Its
        ' generated ID is read back to build the expected log.
        Dim loStored = loApp.Exec("SELECT CSTORAGE_ID, ODATA FROM STORAGE_DATA_TABLE WHERE CDATA_TYPE = 'OST_ORDERING_HD' AND CKEY04 = 'ORD-1'").Rows(0)
        Assert.Equal(PHOTO, CType(loStored(1), Byte()))
        Dim lcShort = """RCD"",""P1"",""V1"",""ORD-1"""
        Assert.Equal({"RSP_OS_CANCEL_ORDER [""RCD"",""P1"",""V1"",""T1"",""ORD-1"",""u1""]", "RSP_OS_ROLLBACK_PRODUCT_QUANTITY_ON_ORDER [" & lcShort & "]",
                      "RSP_OS_DELIVER_ORDER [""RCD"",""P1"",""V1"",""T1"",""ORD-1"",""" & loStored(0).ToString() & """,null,""At the lobby"",""u1""]",
                      "RSP_OS_COMMIT_PRODUCT_QUANTITY_ON_ORDER [" & lcShort & "]"}, Calls())
    End Sub

    ''' <summary>A step that fails stops its job: no later procedure runs and no photo is stored.</summary>
    <Theory>
    <InlineData("throws", "RSP_OS_VALIDATE_PRODUCT_AVAILABILITY", "OST00100/insertOrder", 1)>
    <InlineData("refuses", "RSP_OS_INSERT_ORDER", "OST00100/insertOrder", 3)>
    <InlineData("throws", "RSP_OS_INSERT_ORDER_DETAIL", "OST00100/insertOrder", 4)>
    <InlineData("refuses", "RSP_OS_CANCEL_ORDER", "OST00100/cancelOrder", 1)>
    <InlineData("refuses", "RSP_OS_DELIVER_ORDER", "OST00100/deliverOrder", 1)>
    <InlineData("answers no row", "RSP_OS_INSERT_PRODUCT", "OSI00100/insertProduct", 1)>
    Public Sub A_failing_step_stops_its_job(pcHow As String, pcProc As String, pcRoute As String, piCalls As Integer)
        ' Default answers let the order steps before the broken one succeed. They are skipped for
        ' the broken procedure itself, since Answer cannot create a view twice.
        If pcProc <> "RSP_OS_VALIDATE_PRODUCT_AVAILABILITY" Then Answer("RSP_OS_VALIDATE_PRODUCT_AVAILABILITY", "SELECT 1")
        If pcProc <> "RSP_OS_INSERT_ORDER" Then Answer("RSP_OS_INSERT_ORDER", "SELECT 'ORD-7'")
        ' SQLite's integer overflow: reading the view fails as a failing procedure does.
        If pcHow = "throws" Then Answer(pcProc, "SELECT abs(-9223372036854775808)")
        ' The refusal's error number and description go to Refuses for the named procedure.
        If pcHow = "refuses" Then Refuses(loApp, pcProc, "OS020", "Refused")
        ' OPHOTO is set only for insertProduct, where a photo would otherwise be stored. The
        ' storage check at the end then shows that no photo was saved once the product insert
        ' answered nothing.
        Dim loBody As Object = New With {.CPROPERTY_ID = "P1", .CVENDOR_ID = "V1", .CTENANT_ID = "T1", .CREFERENCE_NO = "ORD-1", .CPRODUCT_NAME = "Tea",
                                         .CUPDATE_BY = "u1", .OPHOTO = If(pcRoute = "OSI00100/insertProduct", PHOTO, Nothing)}
        ' Two products make the counts depend on where the failure is. A failing first validation
        ' gives 1 call; a refused header gives 2 validations plus the header, 3; a failing detail
        ' gives those plus the first detail, 4, and the first product's quantity call never runs.
        If pcRoute = "OST00100/insertOrder" Then loBody = NewOrder(New With {.CPRODUCT_ID = "PR1", .IORDERING_PRODUCT_QUANTITY = 1}, New With {.CPRODUCT_ID = "PR2", .IORDERING_PRODUCT_QUANTITY = 1})

        Assert.False(loApp.Post("api/" & pcRoute, loBody, loApp.PublicToken()).IsSuccessStatusCode)
        Dim laCalls = Calls()
        Assert.Equal(piCalls, laCalls.Length)
        ' The failing procedure is still logged, and it is the last call, so nothing runs after
        ' it. For insertProduct, "answers no row" means no view was created for
        ' RSP_OS_INSERT_PRODUCT at all.
        Assert.StartsWith(pcProc & " ", laCalls.Last())
        Assert.Equal(0, loApp.Exec("SELECT * FROM STORAGE_DATA_TABLE").Rows.Count)
    End Sub

    ''' <summary>
    ''' xUnit disposes each test's instance after the test, which releases that test's TestApp.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        loApp.Dispose()
    End Sub
End Class
