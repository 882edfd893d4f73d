Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Jobs 7-16 of ../shared/JOBS.md (accounts) through the started service and the SQL Server
''' stand-in's seeded users.
''' </summary>
Public Class AccountTests
    ''' <summary>
    ''' Builds the login form with fixed ReqBy, LoginMode and Token values; more holds name and
    ''' value pairs that are added or replace a default, so ("otp", "123456") adds an otp field.
    ''' </summary>
    Private Shared Function LoginFields(ByVal user As String, ByVal password As String, ByVal ParamArray more() As String) As Dictionary(Of String, String)
        Dim f = Fields("username", user, "password", password, "ReqBy", "I", "LoginMode", "P", "Token", "t")
        For i = 0 To more.Length - 1 Step 2
            f(more(i)) = more(i + 1)
        Next
        Return f
    End Function

    ' Signs up a new user with its own mail address and answers its user id.
    Friend Shared Function SignUp(ByVal password As String) As String
        ' An id of "u" and ten hex digits of a new Guid, eleven characters in all, so each call
        ' signs up a user, and a mail address, that no seeded row or earlier run is likely to
        ' hold.
        Dim id = "u" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim result = Post("RegisterUser_Signup", SignUpFields(id, password))
        ' A refused sign-up fails the calling test here, not later at its login.
        Assert.Equal("0", ErrorCode(result))
        Return id
    End Function

    Private Shared Function SignUpFields(ByVal id As String, ByVal password As String) As Dictionary(Of String, String)
        ' The mail address is built from the id, which lets tests find the user's mail by the id
        ' alone.
        Return Fields("Fname", "Test", "Lname", "User", "MailId", id & "@example.com", "Hintqstn", "Pet", "HintAns", "Rex",
                      "dob", "1990-01-01", "mobile", "9000000099", "userid", id, "pwd", password, "pan", "", "Encflag", "N",
                      "DtData", "", "cookie", "", "Logindt", "", "Lastlogindt", "", "PwdFlag", "N", "Remarks", "",
                      "Errno", "0", "Agent", "", "DistFlag", "I", "NRIC", "S9999999Z")
    End Function

    <Fact>
    Public Sub LoginWithTypedValuesAnswersTheUser()
        Dim result = PostTyped("SYVELIN_Login", LoginFields("anita", "Anita@123"))
        Assert.Equal("0", ErrorCode(result))
        ' Expects the seed to give anita this PAN value.
        Assert.Equal("S1234567A", result("DtData")(0)("PAN").ToString())
    End Sub

    <Fact>
    Public Sub LoginWithABodyAnswersTheUser()
        Dim result = Post("SYVELIN_Login1", LoginFields("vikram", "Vikram@123"))
        Assert.Equal("0", ErrorCode(result))
        Assert.Equal("vikram@example.com", result("DtData")(0)("Email").ToString())
    End Sub

    <Fact>
    Public Sub LoginWithAWrongPasswordIsRefused()
        Dim result = Post("SYVELIN_Login1", LoginFields("anita", "Anita@124"))
        Assert.NotEqual("0", ErrorCode(result))
        ' A refused login answers no DtData at all, not an empty list.
        Assert.Null(result("DtData"))
    End Sub

    <Fact>
    Public Sub LoginWithOtpFromTheRegisteredDeviceAnswersTheUser()
        Dim result = Post("SYVELIN_Login_Ver1", LoginFields("anita", "Anita@123", "otp", "123456"))
        Assert.Equal("0", ErrorCode(result))
        Assert.Equal("anita", result("DtData")(0)("UserId").ToString())
    End Sub

    <Fact>
    Public Sub LoginFromANewDeviceMailsTheOtpUntilTheDeviceIsRegistered()
        Dim id = SignUp("Pass@123")
        ' A fresh device id of "35" and nine digits, and a six-digit otp, so the device is
        ' unregistered for the new user and the mailed otp is this call's.
        Dim device = "35" & New Random().Next(100000000, 999999999).ToString()
        Dim otp = New Random().Next(100000, 999999).ToString()
        Dim fromNewDevice = LoginFields(id, "Pass@123", "IMEI", device, "otp", otp)

        Dim refused = Post("SYVELIN_Login_Ver1", fromNewDevice)
        Assert.Equal("444", ErrorCode(refused))
        ' Reads the first property of the first DtData row, whatever its name, and expects the
        ' user's mail address there.
        Assert.Equal(id & "@example.com", CType(refused("DtData")(0), JObject).Properties().First().Value.ToString())
        Assert.Contains(otp, MailTo(id & "@example.com", "Device id"))

        ' Registering the device for the user is what turns the same login from 444 into 0.
        Assert.Equal("0", ErrorCode(Post("UpdateDeviceIMEI", Fields("IMEI", device, "username", id, "invdstflag", "I"))))
        Assert.Equal("0", ErrorCode(Post("SYVELIN_Login_Ver1", fromNewDevice)))
    End Sub

    <Fact>
    Public Sub SignUpCreatesAUserThatLogsIn()
        Dim id = SignUp("Pass@123")
        Assert.Equal("0", ErrorCode(Post("SYVELIN_Login1", LoginFields(id, "Pass@123"))))
    End Sub

    <Fact>
    Public Sub SignUpWithATakenUserIdIsRefused()
        ' anita is a seeded user, so her id counts as taken.
        Assert.NotEqual("0", ErrorCode(Post("RegisterUser_Signup", SignUpFields("anita", "Pass@123"))))
    End Sub

    <Fact>
    Public Sub ResetPasswordSetsTheNewPasswordWhenTheOldOneMatches()
        Dim id = SignUp("Old@123")
        Dim reset = Fields("Userid", id, "newPassword", "New@456", "oldpassword", "Wrong@1", "ReqBy", "I")
        ' The wrong old password must be refused first, so the second call shows that the reset
        ' hinges on it.
        Assert.NotEqual("0", ErrorCode(Post("ResetPassword", reset)))
        reset("oldpassword") = "Old@123"
        Assert.Equal("0", ErrorCode(Post("ResetPassword", reset)))
        ' Afterwards only the new password logs in.
        Assert.Equal("0", ErrorCode(Post("SYVELIN_Login1", LoginFields(id, "New@456"))))
        Assert.NotEqual("0", ErrorCode(Post("SYVELIN_Login1", LoginFields(id, "Old@123"))))
    End Sub

    <Fact>
    Public Sub ForgotUsernameWithTypedValuesMailsTheUserId()
        Dim id = SignUp("Pass@123")
        Dim result = PostTyped("GetForgotUsername", Fields("mailid", id & "@example.com", "Reqfrm", "M", "ReqBy", "I", "Errno", "0"))
        Assert.Equal("0", ErrorCode(result))
        Assert.NotNull(MailTo(id & "@example.com", id))
    End Sub

    <Fact>
    Public Sub ForgotUsernameWithABodyMailsTheUserId()
        Dim id = SignUp("Pass@123")
        Dim result = Post("GetForgotUsername_new", Fields("mailid", id & "@example.com", "Reqfrm", "M", "ReqBy", "I", "Errno", "0"))
        Assert.Equal("0", ErrorCode(result))
        Assert.NotNull(MailTo(id & "@example.com", id))
    End Sub

    <Fact>
    Public Sub ForgotUsernameForAnUnknownAddressIsRefused()
        Dim result = Post("GetForgotUsername_new", Fields("mailid", "nobody@example.com", "Reqfrm", "M", "ReqBy", "I", "Errno", "0"))
        Assert.NotEqual("0", ErrorCode(result))
    End Sub

    <Fact>
    Public Sub ForgotPasswordMailsTheOtpToTheUser()
        Dim id = SignUp("Pass@123")
        Dim otp = New Random().Next(100000, 999999).ToString()
        ' emailid is left empty, so the otp is expected at the address given at sign-up.
        Dim result = Post("GetForgotPassword_new", Fields("Userid", id, "emailid", "", "OTP", otp))
        Assert.Equal("0", ErrorCode(result))
        Assert.NotNull(MailTo(id & "@example.com", otp))
    End Sub

    <Fact>
    Public Sub EmailOtpIsMailedWhenTheEmailAndNricBelongToOneInvestor()
        Dim otp = New Random().Next(100000, 999999).ToString()
        Dim result = Post("GetemailOtp", Fields("email", "vikram@example.com", "otp", otp, "NRIC", "S7654321B"))
        Assert.Equal("0", ErrorCode(result))
        Assert.Equal("Y", result("DtData")(0)("Flg").ToString())
        Assert.NotNull(MailTo("vikram@example.com", otp))

        ' Pairs vikram's address with anita's value from the seed, which must be refused.
        Dim mismatch = Post("GetemailOtp", Fields("email", "vikram@example.com", "otp", otp, "NRIC", "S1234567A"))
        Assert.NotEqual("0", ErrorCode(mismatch))

        ' With Adminpassword set to a wrong value the answer is expected to be 101, even though
        ' the email and NRIC match.
        Dim wrongAdmin = Post("GetemailOtp", Fields("Adminpassword", "wrong", "email", "vikram@example.com", "otp", otp, "NRIC", "S7654321B"))
        Assert.Equal("101", ErrorCode(wrongAdmin))
    End Sub
End Class
