Imports R_Web.API

''' <summary>BPM20101: admin login, password change and approval menu.</summary>
Public Class AdminJobsTests
    Implements IDisposable

    Private ReadOnly loApp As New TestApp()

    <Fact>
    Public Sub AdminLogin_answers_the_admin_with_a_token_and_the_download_url()
        ' The stored procedure RSP_BP_ADMIN_LOGIN is set up to answer this single row, in which
        ' CPROPERTY_ID and CADMIN_ID match the request.
        Answers(loApp, "RSP_BP_ADMIN_LOGIN", "SELECT 'P01' AS CPROPERTY_ID, 'Admin' AS CADMIN_ID, 'The Admin' AS CADMIN_NAME, 1 AS LACTIVE, 'RCD' AS CCOMPANY_ID")

        Dim loRtn = loApp.PostJson("api/BPM20101/AdminLogin", New With {.CPROPERTY_ID = "P01", .CADMIN_ID = "Admin", .CPASSWORD = "secret"})

        Assert.Equal("The Admin", loRtn("CADMIN_NAME").ToString())
        Assert.True(CBool(loRtn("LACTIVE")))
        Assert.Equal("http://127.0.0.1:8090/api/Storage/", loRtn("CDOWNLOAD_URL").ToString())
        ' Signed with Application_Start's parameters, though PostJson had a public token issued first.
        Dim loCheck = R_WebAPIUtility.R_ValidateToken(New R_WebAPIUtility.R_TokenValidatorParameter With {
            .CoId = "P01", .UserId = "Admin", .SecretCode = "YOUR_TOKEN_SECRET_CODE", .TokenIssuer = "issuer.example",
            .TokenAudience = "mobile", .TokenString = loRtn("CTOKEN").ToString()})
        ' The row given to the login has no role column, so "AdminRole" can only come from the
        ' token's UserRole claim; validation passes only if CoId, UserId, issuer, audience and
        ' secret all match the token.
        Assert.Equal("AdminRole", loCheck.UserRole)
        ' The login logs the hash of the password made with HashPassword("secret", "admin"), not
        ' the clear text, and passes its arguments in the order property, admin, hash.
        AssertLogged(loApp, "RSP_BP_ADMIN_LOGIN", "P01", "Admin", R_Common.R_Utility.HashPassword("secret", "admin"))
    End Sub

    <Fact>
    Public Sub ChangeAdminPassword_and_the_approval_menu()
        Answers(loApp, "RSP_GS_GET_USER_MENU_APPR_LIST", "SELECT 'U01' AS CUSER_ID, 'BPT20100' AS CMENU_ID, 'Approval' AS CMENU_NAME")

        Assert.Equal("OK", loApp.PostJson("api/BPM20101/ChangeAdminPassword", New With {
            .CCHANGE_TYPE = "C", .CPROPERTY_ID = "P01", .CADMIN_ID = "Admin", .COLD_PASSWORD = "old", .CNEW_PASSWORD = "new"}).ToString())
        ' Unlike the login, the password change passes the old and new passwords to its procedure
        ' as sent, after the change type "C".
        AssertLogged(loApp, "RSP_BP_ADMIN_CHANGE_PWD", "C", "P01", "Admin", "old", "new")

        Dim loMenu = loApp.PostJson("api/BPM20101/getUserMenuApprList", New With {.CCOMPANY_ID = "RCD", .CUSER_ID = "U01"})
        ' The menu answers a JSON array, and its first element carries the name from the single
        ' answered row.
        Assert.Equal("Approval", loMenu(0)("CMENU_NAME").ToString())
        AssertLogged(loApp, "RSP_GS_GET_USER_MENU_APPR_LIST", "RCD", "U01")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        loApp.Dispose()
    End Sub
End Class
