Imports System.Net
Imports Xunit

''' <summary>
''' Jobs 1-6 of ../shared/JOBS.md, which need no database, through the started service.
''' </summary>
Public Class HostTests
    ''' <summary>
    ''' Tests the operations that need no database. Send wraps any body in the data-contract base64
    ''' XML, posts it with the given query and answers the raw text. Add answers XML whose int
    ''' element holds the sum, so a substring check suffices. The theories send every listed
    ''' operation a non-JSON body, and send both logins each admin and device case: one login as
    ''' typed query values, the other as body fields.
    ''' </summary>
    <Fact>
    Public Sub AddByGetAnswersTheSum()
        Using client As New WebClient
            Assert.Contains(">5</int>", client.DownloadString(Url & "/Add?i=2&j=3"))
        End Using
    End Sub

    <Fact>
    Public Sub AddByPostAnswersTheSumOfThree()
        ' The POST form of Add also takes k, giving 2 + 3 + 4 = 9.
        Assert.Contains(">9</int>", Send("Add", "i=2&j=3&k=4", "{}"))
    End Sub

    <Fact>
    Public Sub TestdataReadsATwoFieldBody()
        ' The answer is a bare "0", not the JSON that Parse expects, so it is compared as raw
        ' text.
        Assert.Equal("0", Send("Testdata", "i=1&j=2&k=3", "{""ver"":""1"",""ver1"":""2""}"))
    End Sub

    <Fact>
    Public Sub TestmailMailsTheTestString()
        ' A hyphenless GUID makes this mail distinguishable from earlier ones.
        Dim teststr = Guid.NewGuid().ToString("N")
        Dim body = "{""mailid"":""tester@example.com"",""teststr"":""" & teststr & """}"
        ' The query values are dummies, because the address and the text come from the body.
        ' MailTo polls up to 50 times every 200 ms, about ten seconds in all.
        Assert.Equal("""done""", Send("Testmail", "mailid=x&teststr=x", body))
        Assert.NotNull(MailTo("tester@example.com", teststr))

        Assert.Equal("""failed""", Send("Testmail", "mailid=x&teststr=x", "{""mailid"":"""",""teststr"":""x""}"))
    End Sub

    <Fact>
    Public Sub PageOpens()
        Using client As New WebClient
            ' Passes as long as the page downloads without an HTTP error.
            client.DownloadString(Url.Replace("IGFSSmartService.svc", "513_T.aspx"))
        End Using
    End Sub

    ' A body that is not JSON fails before the request is logged; the catch block logs it and
    ' answers 115.
    <Theory>
    <InlineData("GetTrxnDatabyFund")>
    <InlineData("GetNAVGraph")>
    <InlineData("InvestorRegistration")>
    <InlineData("GetFundslistByNRIC")>
    <InlineData("RegisterUser_Signup")>
    <InlineData("GetAssetclass")>
    <InlineData("GetMasterNewpur")>
    <InlineData("PortfolioInvestmentDetails")>
    <InlineData("GetAccountStatement")>
    <InlineData("GetOnlinePIN")>
    <InlineData("AssociateFolio")>
    <InlineData("Deassociate")>
    <InlineData("FolioByMobile")>
    <InlineData("GetPrimaryNRIC")>
    <InlineData("GetDistributorDetailsbyNRIC")>
    <InlineData("TrxnDetailsforPeriod")>
    <InlineData("SalesbyFund")>
    <InlineData("PrimaryPANUpdate")>
    <InlineData("GetForgotPassword_new")>
    <InlineData("GetForgotUsername_new")>
    <InlineData("GetemailOtp")>
    <InlineData("ResetPassword")>
    <InlineData("MonthlyAUM")>
    <InlineData("Commissiondetails")>
    <InlineData("AgentDownline")>
    Public Sub ABodyThatIsNotJsonIsAnsweredWith115(ByVal operation As String)
        Assert.Equal("115", ErrorCode(PostBody(operation, "not json")))
    End Sub

    ' The admin and device checks of both admin-check functions: a field, its value, the code.
    Public Shared ReadOnly AdminAndDeviceCases As New TheoryData(Of String, String, String) From {
        {"Adminpassword", "wrong", "101"},
        {"Adminpassword", "", "103"},
        {"IMEI", "", "104"},
        {"OS", "", "104"},
        {"APKVer", "", "104"}}

    ''' <summary>
    ''' Every case expects an admin or device code, so those checks must answer before the user
    ''' "nobody" is looked up.
    ''' </summary>
    Private Shared Function LoginRequest(ByVal field As String, ByVal value As String) As Dictionary(Of String, String)
        Dim request = Fields("username", "nobody", "password", "x", "ReqBy", "I", "LoginMode", "P", "Token", "t")
        request(field) = value
        Return request
    End Function

    <Theory>
    <MemberData(NameOf(AdminAndDeviceCases))>
    Public Sub TypedLoginChecksTheAdminAndTheDevice(ByVal field As String, ByVal value As String, ByVal expected As String)
        ' PostTyped sends the fields as UriTemplate query values that are base64 and URL-encoded
        ' twice.
        Assert.Equal(expected, ErrorCode(PostTyped("SYVELIN_Login", LoginRequest(field, value))))
    End Sub

    <Theory>
    <MemberData(NameOf(AdminAndDeviceCases))>
    Public Sub BodyLoginChecksTheAdmin(ByVal field As String, ByVal value As String, ByVal expected As String)
        Assert.Equal(expected, ErrorCode(Post("SYVELIN_Login1", LoginRequest(field, value))))
    End Sub
End Class
