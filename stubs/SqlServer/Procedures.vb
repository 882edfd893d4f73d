' Stand-in for SQL Server and the registrar's stored procedures: the procedures the service calls,
' each computing its answer from the store and its parameters. The first table of an answer holds
' Error_Code ("0" is success) and Error_Message; the registrar's own business rules are not
' rebuilt, plain lookups, inserts and updates serve.
Public Module Procedures
    Private ReadOnly All As New Dictionary(Of String, Func(Of Params, List(Of DataTable)))(StringComparer.OrdinalIgnoreCase) From {
        {"SYVELINSmartservice_InsertResponselog_V17", AddressOf InsertResponseLog},
        {"mobileapp_AuthenticateUser", AddressOf AuthenticateUser},
        {"mobileapp_update_imei", AddressOf UpdateImei},
        {"mobileapp_InvRegister_NoInv", AddressOf RegisterUser},
        {"mobileapp_getresetpassword", AddressOf ResetPassword},
        {"Smartservice_ForgotUsernameVer13_V17", AddressOf ForgotUsername},
        {"mobileapp_ForgotUsername", AddressOf ForgotUsername},
        {"mobileapp_Forgotuiddetails", AddressOf ForgotUserIdDetails},
        {"mobileapp_checkemail", AddressOf CheckEmail}
    }

    Public Function Run(ByVal name As String, ByVal p As Params) As List(Of DataTable)
        Dim procedure As Func(Of Params, List(Of DataTable)) = Nothing
        If Not All.TryGetValue(name, procedure) Then Throw New ProcedureError(2812, "Could not find stored procedure '" & name & "'.")
        SyncLock Store.Lock
            Return procedure(p)
        End SyncLock
    End Function

#Region "Answers"
    Private Function Status(ByVal code As Integer, ByVal message As String) As DataTable
        Dim t = Table("Error_Code", "Error_Message")
        t.Rows.Add(code.ToString(), message)
        Return t
    End Function

    Private Function Table(ByVal ParamArray columns() As String) As DataTable
        Dim t As New DataTable
        For Each column In columns
            t.Columns.Add(column)
        Next
        Return t
    End Function

    ' A table of the given columns of store rows.
    Private Function Copy(ByVal rows As IEnumerable(Of DataRow), ByVal ParamArray columns() As String) As DataTable
        Dim t = Table(columns)
        For Each row In rows
            t.Rows.Add(columns.Select(Function(c) row(c)).ToArray())
        Next
        Return t
    End Function

    Private Function Answer(ByVal ParamArray tables() As DataTable) As List(Of DataTable)
        Return tables.ToList()
    End Function

    Private Function Refuse(ByVal code As Integer, ByVal message As String) As List(Of DataTable)
        Return Answer(Status(code, message))
    End Function
#End Region

#Region "Request log"
    Private Function InsertResponseLog(ByVal p As Params) As List(Of DataTable)
        Dim slno = NextNumber("RequestLog", "KMR_Slno", 1)
        Insert("RequestLog", "KMR_Slno", slno, "Fund", p("i_fund"), "ReqParam", p("i_reqparam"), "Response", p("i_response"),
               "Roundtripno", p("KMR_Roundtripno"), "ReqSucess", p("KMR_ReqSucess"), "Triptype", p("Triptype"), "LoggedAt", Date.Now.ToString("s"))
        Dim t = Table("KMR_Slno")
        t.Rows.Add(slno.ToString())
        Return Answer(t)
    End Function
#End Region

#Region "Accounts"
    Private Function FindUser(ByVal userId As String) As DataRow
        Return Rows("Users", Function(u) Same(u("UserId"), userId)).FirstOrDefault()
    End Function

    ' Passwords are compared exactly as the service sends them, after GetConvertedLogin.
    Private Function Password(ByVal p As Params, ByVal name As String) As String
        Return Store.Text(p.Value(name))
    End Function

    Private Function AuthenticateUser(ByVal p As Params) As List(Of DataTable)
        Dim user = FindUser(p("i_UserID"))
        If user Is Nothing OrElse CStr(user("Password")) <> Password(p, "i_Password") Then Return Refuse(1, "Invalid User ID or Password")
        If p.Has("i_OTP") AndAlso Not Same(user("IMEI"), p("i_IMEI")) Then
            Return Answer(Status(444, "This device is not registered: enter the OTP sent to your email"), Copy({user}, "Email", "UserId"))
        End If
        Return Answer(Status(0, "Success"), Copy({user}, "UserId", "Fname", "Lname", "Email", "Mobile", "PAN", "InvDistFlag", "Agent"))
    End Function

    Private Function UpdateImei(ByVal p As Params) As List(Of DataTable)
        Dim user = FindUser(p("i_UserID"))
        If user Is Nothing Then Return Refuse(1, "Invalid User ID")
        user("IMEI") = p("i_imei")
        Return Answer(Status(0, "Device registered"), Copy({user}, "UserId", "IMEI"))
    End Function

    Private Function RegisterUser(ByVal p As Params) As List(Of DataTable)
        If FindUser(p("i_UserID")) IsNot Nothing Then Return Refuse(1, "User ID already exists")
        Insert("Users", "UserId", p("i_UserID"), "Password", Password(p, "i_passwd"), "Fname", p("i_Fname"), "Lname", p("i_lname"),
               "Email", p("i_mailid"), "Mobile", p("i_mobile"), "Dob", p("i_dob"), "PAN", p("i_PAN"), "HintQues", p("i_hintques"),
               "HintAns", p("i_hintans"), "IMEI", p("i_imei"), "InvDistFlag", p("i_invdstflg"), "Agent", p("i_agent"))
        Return Refuse(0, "Registration successful")
    End Function

    Private Function ResetPassword(ByVal p As Params) As List(Of DataTable)
        Dim user = FindUser(p("i_Userid"))
        If user Is Nothing OrElse CStr(user("Password")) <> Password(p, "i_oldpassword") Then Return Refuse(1, "Invalid User ID or old password")
        user("Password") = Password(p, "i_newpassword")
        Return Answer(Status(0, "Password changed"), Copy({user}, "UserId"))
    End Function

    Private Function ForgotUsername(ByVal p As Params) As List(Of DataTable)
        Dim user = Rows("Users", Function(u) Same(u("Email"), p("i_mailid"))).FirstOrDefault()
        If user Is Nothing Then Return Refuse(1, "No user is registered with this email")
        Dim t = Table("User ID", "Email", "hintques")
        t.Rows.Add(user("UserId"), user("Email"), user("HintQues"))
        Return Answer(Status(0, "Success"), t)
    End Function

    Private Function ForgotUserIdDetails(ByVal p As Params) As List(Of DataTable)
        Dim user = FindUser(p("i_Userid"))
        If user Is Nothing Then Return Refuse(1, "Invalid User ID")
        Return Answer(Status(0, "Success"), Copy({user}, "Email", "UserId"))
    End Function

    ' Always two tables: Flg "Y" when the email and the NRIC belong to one investor.
    Private Function CheckEmail(ByVal p As Params) As List(Of DataTable)
        Dim found = Rows("Investors", Function(i) Same(i("Email"), p("email")) AndAlso Same(i("PAN"), p("nric"))).Any()
        Dim flag = Table("Flg")
        flag.Rows.Add(If(found, "Y", "N"))
        Return Answer(If(found, Status(0, "Success"), Status(1, "The email and NRIC do not belong to one investor")), flag)
    End Function
#End Region
End Module
