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
        {"mobileapp_checkemail", AddressOf CheckEmail},
        {"mobileapp_funds", AddressOf FundsByPan},
        {"ktrack_PrimaryPAN_V17", AddressOf UpdatePrimaryPan},
        {"mobileapp_Primary_NRIC", AddressOf PrimaryNric},
        {"mobileapp_TrxnhisData", AddressOf TransactionHistory},
        {"mobileapp_navgraph", AddressOf NavGraph},
        {"mobileapp_GetAssetClass", AddressOf AssetClasses},
        {"mobileapp_master", AddressOf SchemesOnOffer},
        {"mobileapp_calculation_absolute_xirr", AddressOf PortfolioReturns},
        {"mobile_GetInvpin", AddressOf IssueLinkingPin},
        {"mobileapp_AssociateFolio", AddressOf AssociateFolios},
        {"MOBILEAPP_DeAssociateFolio", AddressOf DeassociateFolio},
        {"MOBILEAPP_Smartservice_foliowithmobile", AddressOf FoliosByMobile},
        {"Mobileapp_RedSave", AddressOf SaveRedemption},
        {"Mobileapp_SwitchSave", AddressOf SaveSwitch},
        {"mobileapp_get_email", AddressOf FolioEmail},
        {"mobileapp_Mob_InsertSMSLog", AddressOf RecordSms},
        {"Mobileapp_AP_InsertGenericUpdates_Prisavo", AddressOf RecordGenericUpdate},
        {"mobileapp_MobileAcstRefnoGeneration", AddressOf NextStatementRefNo},
        {"Mobileapp_InsertAcst", AddressOf RecordStatementRequest},
        {"mobileapp_get_userinfo_dist", AddressOf DistributorByNric},
        {"MobileApp_AP_TrxnDetailsforPeriod_Prisavo", AddressOf ClientTransactions},
        {"MobileApp_AP_MySalesbyFund_Prisavo", AddressOf SalesByFund},
        {"MobileApp_AP_MyMonthlyAUM_Prisavo", AddressOf MonthlyAum},
        {"MobileApp_AP_Commissiondetails_Prisavo", AddressOf Commissions},
        {"MobileApp_AP_EIBAgentDownline_Tree_Prisavo", AddressOf Downline},
        {"Mobileapp_agentdetails", AddressOf AgentDetails},
        {"Mobileapp_brokerdetailsbyfolio", AddressOf BrokerOfFolio}
    }

    Public Function Run(ByVal name As String, ByVal p As Params) As List(Of DataTable)
        Dim procedure As Func(Of Params, List(Of DataTable)) = Nothing
        If Not All.TryGetValue(name, procedure) Then Throw New ProcedureError(2812, "Could not find stored procedure '" & name & "'.")
        ' Every procedure runs while holding Store.Lock, so calls run strictly one at a time and
        ' never interleave. SQL Server, by contrast, runs requests from different sessions
        ' concurrently.
        SyncLock Store.Lock
            Return procedure(p)
        End SyncLock
    End Function

#Region "Answers"
    Private Function Status(ByVal code As Integer, ByVal message As String) As DataTable
        Return Row("Error_Code", code.ToString(), "Error_Message", message)
    End Function

    ' A one-row table of name and value pairs.
    Private Function Row(ByVal ParamArray pairs() As Object) As DataTable
        Dim t As New DataTable
        Dim values As New List(Of Object)
        For i = 0 To pairs.Length - 1 Step 2
            t.Columns.Add(CStr(pairs(i)))
            values.Add(pairs(i + 1))
        Next
        t.Rows.Add(values.ToArray())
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
        For Each source In rows
            t.Rows.Add(columns.Select(Function(c) source(c)).ToArray())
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
        Return Answer(Row("KMR_Slno", slno.ToString()))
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
        Return Answer(Status(0, "Success"), Row("User ID", user("UserId"), "Email", user("Email"), "hintques", user("HintQues")))
    End Function

    Private Function ForgotUserIdDetails(ByVal p As Params) As List(Of DataTable)
        Dim user = FindUser(p("i_Userid"))
        If user Is Nothing Then Return Refuse(1, "Invalid User ID")
        Return Answer(Status(0, "Success"), Copy({user}, "Email", "UserId"))
    End Function

    ' Always two tables: Flg "Y" when the email and the NRIC belong to one investor.
    Private Function CheckEmail(ByVal p As Params) As List(Of DataTable)
        Dim found = Rows("Investors", Function(i) Same(i("Email"), p("email")) AndAlso Same(i("PAN"), p("nric"))).Any()
        Return Answer(If(found, Status(0, "Success"), Status(1, "The email and NRIC do not belong to one investor")), Row("Flg", If(found, "Y", "N")))
    End Function
#End Region
#Region "Folios and portfolio"
    ' A holding is a folio's units in one scheme, plan and option: the sum of its transactions.
    Private Class Holding
        Public Fund, Folio, Scheme, Plan, [Option] As String
        Public Units As Double
        Public Transactions As List(Of DataRow)
    End Class

    Private Function Holdings(ByVal match As Func(Of DataRow, Boolean)) As List(Of Holding)
        Return Rows("Transactions", match).
            GroupBy(Function(t) String.Join("|", t("Fund"), t("Folio"), t("Scheme"), t("Plan"), t("Option")).ToUpperInvariant()).
            Select(Function(g) New Holding With {.Fund = CStr(g.First()("Fund")), .Folio = CStr(g.First()("Folio")), .Scheme = CStr(g.First()("Scheme")),
                                                 .Plan = CStr(g.First()("Plan")), .Option = CStr(g.First()("Option")),
                                                 .Units = g.Sum(Function(t) Number(t("Units"))), .Transactions = g.ToList()}).ToList()
    End Function

    Private Function FindScheme(ByVal fund As String, ByVal scheme As String, ByVal plan As String) As DataRow
        Return Rows("Schemes", Function(s) Same(s("Fund"), fund) AndAlso Same(s("Scheme"), scheme) AndAlso Same(s("Plan"), plan)).FirstOrDefault()
    End Function

    Private Function Navs(ByVal fund As String, ByVal scheme As String, ByVal plan As String) As List(Of DataRow)
        Return Rows("Navs", Function(n) Same(n("Fund"), fund) AndAlso Same(n("Scheme"), scheme) AndAlso Same(n("Plan"), plan)).
            OrderBy(Function(n) Day(n("NavDate"))).ToList()
    End Function

    ' The first day of the period a flag names (1M, 6M, 1Y, 3Y, ...) that ends on the last day;
    ' Nothing for a flag that names none.
    Private Function PeriodStart(ByVal flag As String, ByVal last As Date) As Date?
        Dim count As Integer
        If flag.Length < 2 OrElse Not Integer.TryParse(flag.Substring(0, flag.Length - 1), count) OrElse count <= 0 Then Return Nothing
        Select Case Char.ToUpperInvariant(flag(flag.Length - 1))
            Case "D"c : Return last.AddDays(-count)
            Case "W"c : Return last.AddDays(-7 * count)
            Case "M"c : Return last.AddMonths(-count)
            Case "Y"c : Return last.AddYears(-count)
        End Select
        Return Nothing
    End Function

    Private Function FolioRows(ByVal holdings As IEnumerable(Of Holding)) As DataTable
        Dim t = Table("Fund", "FundName", "Folio", "Scheme", "Plan", "Option", "SchemeName", "Units")
        For Each h In holdings
            Dim fund = Rows("Funds", Function(f) Same(f("Fund"), h.Fund)).FirstOrDefault()
            t.Rows.Add(h.Fund, If(fund Is Nothing, "", fund("FundName")), h.Folio, h.Scheme, h.Plan, h.Option,
                       FindScheme(h.Fund, h.Scheme, h.Plan)("SchemeName"), h.Units.ToString("0.000", Invariant))
        Next
        Return t
    End Function

    Private Function FundsByPan(ByVal p As Params) As List(Of DataTable)
        Dim folios = Rows("Folios", Function(f) Same(f("PAN"), p("pan"))).Select(Function(f) CStr(f("Folio"))).ToList()
        Dim held = Holdings(Function(t) folios.Contains(CStr(t("Folio"))))
        Dim status = Table("Error_Code", "Error_Message", "EncryptionFlag")
        If held.Count = 0 Then
            status.Rows.Add("1", "No folios are held under this PAN", "N")
            Return Answer(status)
        End If
        status.Rows.Add("0", "Success", "N")
        Return Answer(status, FolioRows(held))
    End Function

    Private Function UpdatePrimaryPan(ByVal p As Params) As List(Of DataTable)
        Dim user = FindUser(p("userid"))
        If user Is Nothing Then Return Refuse(1, "Invalid User ID")
        If Not Rows("Investors", Function(i) Same(i("PAN"), p("pan"))).Any() Then Return Refuse(2, "No investor holds this PAN")
        user("PAN") = p("pan")
        Return Answer(Status(0, "Primary PAN updated"), Copy({user}, "UserId", "PAN"))
    End Function

    Private Function PrimaryNric(ByVal p As Params) As List(Of DataTable)
        Dim user = FindUser(p("i_Userid"))
        If user Is Nothing Then Return Refuse(1, "Invalid User ID")
        Return Answer(Status(0, "Success"), Row("UserId", user("UserId"), "PAN", p("pan"), "PrimaryNRIC", user("PAN"),
                                                "IsPrimary", If(Same(user("PAN"), p("pan")), "Y", "N")))
    End Function

    Private Function TransactionRows(ByVal transactions As IEnumerable(Of DataRow)) As DataTable
        Dim t = Table("Folio", "Scheme", "Plan", "Option", "SchemeName", "TrxnDate", "TrxnType", "Amount", "Nav", "Units")
        For Each x In transactions.OrderBy(Function(r) Day(r("TrxnDate")))
            t.Rows.Add(x("Folio"), x("Scheme"), x("Plan"), x("Option"), FindScheme(CStr(x("Fund")), CStr(x("Scheme")), CStr(x("Plan")))("SchemeName"),
                       x("TrxnDate"), x("TrxnType"), x("Amount"), x("Nav"), x("Units"))
        Next
        Return t
    End Function

    Private Function TransactionHistory(ByVal p As Params) As List(Of DataTable)
        If FindUser(p("uid")) Is Nothing Then Return Refuse(1, "Invalid User ID")
        Dim folios = Rows("Folios", Function(f) Same(f("UserId"), p("uid")) AndAlso Same(f("Fund"), p("fund"))).Select(Function(f) CStr(f("Folio"))).ToList()
        Return Answer(Status(0, "Success"), TransactionRows(Rows("Transactions", Function(t) folios.Contains(CStr(t("Folio"))))))
    End Function

    Private Function NavGraph(ByVal p As Params) As List(Of DataTable)
        Dim history = Navs(p("fund"), p("scheme"), p("plan"))
        If history.Count = 0 Then Return Refuse(1, "No NAV history for this scheme and plan")
        Dim start = PeriodStart(p("flag"), Day(history.Last()("NavDate")))
        If start Is Nothing Then Return Refuse(2, "Unknown period flag")
        Return Answer(Status(0, "Success"), Copy(history.Where(Function(n) Day(n("NavDate")) >= start.Value), "NavDate", "Nav"))
    End Function

    Private Function CurrentValue(ByVal h As Holding) As Double
        Return h.Units * Number(Navs(h.Fund, h.Scheme, h.Plan).Last()("Nav"))
    End Function

    Private Function AssetClasses(ByVal p As Params) As List(Of DataTable)
        Dim held = Holdings(Function(t) Same(t("Fund"), p("fund")) AndAlso Same(t("Folio"), p("folio"))).Where(Function(h) h.Units > 0).ToList()
        If held.Count = 0 Then Return Refuse(1, "No holdings in this folio")
        Dim total = held.Sum(Function(h) CurrentValue(h))
        Dim classes = Table("AssetClass", "Value", "Percentage")
        For Each g In held.GroupBy(Function(h) CStr(FindScheme(h.Fund, h.Scheme, h.Plan)("AssetClass")))
            Dim value = g.Sum(Function(h) CurrentValue(h))
            classes.Rows.Add(g.Key, value.ToString("0.00", Invariant), (100 * value / total).ToString("0.00", Invariant))
        Next
        Return Answer(Status(0, "Success"), classes)
    End Function

    ' An empty option, scheme type or plan mode asks for any.
    Private Function SchemesOnOffer(ByVal p As Params) As List(Of DataTable)
        Dim offered = Rows("Schemes", Function(s) Same(s("Fund"), p("FUND")) AndAlso
                                                  (p("option") = "" OrElse Same(s("Option"), p("option"))) AndAlso
                                                  (p("Asset_Scheme_Type") = "" OrElse Same(s("SchemeType"), p("Asset_Scheme_Type"))) AndAlso
                                                  (p("PlnMode") = "" OrElse Same(s("PlanMode"), p("PlnMode"))))
        If offered.Count = 0 Then Return Refuse(1, "No schemes on offer for this choice")
        Return Answer(Status(0, "Success"), Copy(offered, "Scheme", "Plan", "Option", "SchemeName", "AssetClass", "SchemeType", "PlanMode"))
    End Function

    ' Invested amount, current value and returns of a holding: the absolute return, and XIRR, the
    ' yearly rate at which its cash flows (purchases out, redemptions and the current value in) net
    ' to nothing.
    Private Function PortfolioReturns(ByVal p As Params) As List(Of DataTable)
        Dim h = Holdings(Function(t) Same(t("Fund"), p("fund")) AndAlso Same(t("Scheme"), p("scheme")) AndAlso Same(t("Plan"), p("plan")) AndAlso
                                     Same(t("Option"), p("opt")) AndAlso Same(t("Folio"), p("folio"))).FirstOrDefault()
        If h Is Nothing OrElse h.Units <= 0 Then Return Refuse(1, "No holding in this scheme for this folio")
        Dim nav = Navs(h.Fund, h.Scheme, h.Plan).Last()
        Dim flows = h.Transactions.Select(Function(t) Tuple.Create(Day(t("TrxnDate")), If(Number(t("Units")) > 0, -1, 1) * Number(t("Amount")))).ToList()
        Dim invested = -flows.Sum(Function(f) f.Item2)
        Dim value = CurrentValue(h)
        flows.Add(Tuple.Create(Day(nav("NavDate")), value))
        Dim returns = Table("Folio", "Scheme", "Plan", "Option", "SchemeName", "Units", "NavDate", "Nav", "InvestedAmount", "CurrentValue", "Gain", "AbsoluteReturn", "XIRR")
        returns.Rows.Add(h.Folio, h.Scheme, h.Plan, h.Option, FindScheme(h.Fund, h.Scheme, h.Plan)("SchemeName"), h.Units.ToString("0.000", Invariant),
                   nav("NavDate"), nav("Nav"), invested.ToString("0.00", Invariant), value.ToString("0.00", Invariant),
                   (value - invested).ToString("0.00", Invariant), (100 * (value - invested) / invested).ToString("0.00", Invariant),
                   (100 * Xirr(flows)).ToString("0.00", Invariant))
        Return Answer(Status(0, "Success"), returns)
    End Function

    Private Function Xirr(ByVal flows As List(Of Tuple(Of Date, Double))) As Double
        Dim first = flows.Min(Function(f) f.Item1)
        Dim npv = Function(rate As Double) flows.Sum(Function(f) f.Item2 / Math.Pow(1 + rate, (f.Item1 - first).TotalDays / 365))
        Dim low = -0.99, high = 10.0
        For i = 1 To 200
            Dim middle = (low + high) / 2
            If npv(middle) > 0 Then low = middle Else high = middle
        Next
        Return (low + high) / 2
    End Function

    ' A reference number and an OTP for linking the folios under a PAN to a user; the OTP goes by
    ' SMS to the mobile number of the PAN's investor, which here means into the stand-in's log.
    Private Function IssueLinkingPin(ByVal p As Params) As List(Of DataTable)
        If FindUser(p("i_Userid")) Is Nothing Then Return Refuse(1, "Invalid User ID")
        Dim investor = Rows("Investors", Function(i) Same(i("PAN"), p("i_PAN"))).FirstOrDefault()
        If investor Is Nothing OrElse Not Rows("Folios", Function(f) Same(f("PAN"), p("i_PAN"))).Any() Then Return Refuse(2, "No folios are held under this PAN")
        Dim refNo = NextNumber("Pins", "RefNo", 500001)
        Dim otp = New Random().Next(100000, 1000000).ToString()
        Insert("Pins", "RefNo", refNo, "PAN", p("i_PAN"), "UserId", p("i_Userid"), "Relation", p("i_relation"), "Otp", otp, "Used", "N")
        Program.Log("SMS to " & CStr(investor("Mobile")) & ": Your OTP for linking your folios is " & otp & " (ref " & refNo & ")")
        Return Answer(Status(0, "OTP sent to the registered mobile number"), Row("RefNo", refNo.ToString(), "Mobile", investor("Mobile")))
    End Function

    Private Function AssociateFolios(ByVal p As Params) As List(Of DataTable)
        Dim pin = Rows("Pins", Function(x) Same(x("RefNo"), p("refno")) AndAlso Same(x("Used"), "N")).FirstOrDefault()
        If pin Is Nothing OrElse Not Same(pin("Otp"), p("otp")) Then Return Refuse(1, "Invalid reference number or OTP")
        pin("Used") = "Y"
        Dim folios = Rows("Folios", Function(f) Same(f("PAN"), pin("PAN")))
        For Each folio In folios
            folio("UserId") = pin("UserId")
        Next
        Return Answer(Status(0, "Folios linked"), Copy(folios, "Fund", "Folio", "PAN", "UserId"))
    End Function

    Private Function DeassociateFolio(ByVal p As Params) As List(Of DataTable)
        Dim folio = Rows("Folios", Function(f) Same(f("Folio"), p("acno")) AndAlso CStr(f("UserId")) <> "").FirstOrDefault()
        If folio Is Nothing Then Return Refuse(1, "This folio is not linked to a user")
        folio("UserId") = ""
        Return Answer(Status(0, "Folio unlinked"), Copy({folio}, "Fund", "Folio"))
    End Function

    Private Function FoliosByMobile(ByVal p As Params) As List(Of DataTable)
        Dim folios = Rows("Folios", Function(f) Same(f("UserId"), p("i_Userid")) AndAlso Same(f("Mobile"), p("i_mobile")))
        If folios.Count = 0 Then Return Refuse(1, "No folios of this user are registered with this mobile number")
        Return Answer(Status(0, "Success"), Copy(folios, "Fund", "Folio", "PAN", "Mobile", "Email"))
    End Function
#End Region
#Region "Transactions and statements"
    ' The units a redemption or switch takes from a holding: all of it (RedFlg F), the units asked
    ' (UntAmtFlg U) or the units the amount asked buys at the latest NAV; Nothing when that is more
    ' than the holding or none.
    Private Function UnitsAsked(ByVal h As Holding, ByVal nav As Double, ByVal redFlag As String, ByVal unitAmountFlag As String, ByVal value As Double) As Double?
        Dim units = If(Same(redFlag, "F"), h.Units, If(Same(unitAmountFlag, "U"), value, value / nav))
        If units <= 0 OrElse units > h.Units + 0.0005 Then Return Nothing
        Return units
    End Function

    Private Sub RecordTransaction(ByVal fund As String, ByVal folio As String, ByVal scheme As String, ByVal plan As String, ByVal [option] As String,
                                  ByVal day As Object, ByVal type As String, ByVal units As Double, ByVal nav As Double)
        Insert("Transactions", "TrxnNo", NextNumber("Transactions", "TrxnNo", 1), "Fund", fund, "Folio", folio, "Scheme", scheme, "Plan", plan,
               "Option", [option], "TrxnDate", day, "TrxnType", type, "Amount", Math.Abs(units * nav).ToString("0.00", Invariant),
               "Nav", nav.ToString("0.0000", Invariant), "Units", units.ToString("0.000", Invariant))
    End Sub

    Private Function HoldingOf(ByVal fund As String, ByVal folio As String, ByVal scheme As String, ByVal plan As String, ByVal [option] As String) As Holding
        Return Holdings(Function(t) Same(t("Fund"), fund) AndAlso Same(t("Folio"), folio) AndAlso Same(t("Scheme"), scheme) AndAlso
                                    Same(t("Plan"), plan) AndAlso Same(t("Option"), [option])).FirstOrDefault()
    End Function

    Private Function SaveRedemption(ByVal p As Params) As List(Of DataTable)
        Dim h = HoldingOf(p("i_Fund"), p("i_Acno"), p("i_Scheme"), p("i_Plan"), p("i_Option"))
        If h Is Nothing Then Return Refuse(1, "No holding in this scheme for this folio")
        Dim nav = Number(Navs(h.Fund, h.Scheme, h.Plan).Last()("Nav"))
        Dim units = UnitsAsked(h, nav, p("i_RedFlg"), p("i_UntAmtFlg"), Number(p("i_UntAmtValue")))
        If units Is Nothing Then Return Refuse(2, "The redemption asks for more than the holding")
        Dim ihNo = NextNumber("Redemptions", "IHNo", 700001)
        Insert("Redemptions", "IHNo", ihNo, "Fund", h.Fund, "Folio", h.Folio, "Scheme", h.Scheme, "Plan", h.Plan, "Option", h.Option,
               "Units", units.Value.ToString("0.000", Invariant), "UserId", p("i_Userid"), "TrnDate", p.Value("i_TrnDate"), "BankAccount", p("i_bnkacno"))
        RecordTransaction(h.Fund, h.Folio, h.Scheme, h.Plan, h.Option, p.Value("i_TrnDate"), "Redemption", -units.Value, nav)
        Return Answer(Status(0, "Redemption recorded"), Row("IHNo", ihNo.ToString(), "Units", units.Value.ToString("0.000", Invariant),
                                                            "Amount", (units.Value * nav).ToString("0.00", Invariant)))
    End Function

    ' The target scheme is looked up in the target fund the switch names.
    Private Function SaveSwitch(ByVal p As Params) As List(Of DataTable)
        Dim h = HoldingOf(p("i_Ffund"), p("i_Facno"), p("i_Fscheme"), p("i_Fplan"), p("i_Foption"))
        If h Is Nothing Then Return Refuse(1, "No holding in this scheme for this folio")
        Dim target = FindScheme(p("i_Tfund"), p("i_Tscheme"), p("i_Tplan"))
        If target Is Nothing OrElse (Same(target("Scheme"), h.Scheme) AndAlso Same(target("Plan"), h.Plan)) Then Return Refuse(3, "Unknown target scheme")
        Dim nav = Number(Navs(h.Fund, h.Scheme, h.Plan).Last()("Nav"))
        Dim units = UnitsAsked(h, nav, p("i_RedFlg"), p("i_UntAmtFlg"), Number(p("i_UntAmtValue")))
        If units Is Nothing Then Return Refuse(2, "The switch asks for more than the holding")
        Dim targetNav = Number(Navs(CStr(target("Fund")), CStr(target("Scheme")), CStr(target("Plan"))).Last()("Nav"))
        Dim targetFolio = If(p("i_Tacno") = "" OrElse p("i_Tacno") = "0", h.Folio, p("i_Tacno"))
        Dim switchNo = NextNumber("Switches", "SwitchNo", 800001)
        Insert("Switches", "SwitchNo", switchNo, "Fund", h.Fund, "Folio", h.Folio, "Scheme", h.Scheme, "Plan", h.Plan, "Option", h.Option,
               "TargetFolio", targetFolio, "TargetScheme", target("Scheme"), "TargetPlan", target("Plan"), "TargetOption", p("i_Toption"),
               "Units", units.Value.ToString("0.000", Invariant), "UserId", p("i_Userid"), "Agent", p("i_Agent"), "TrnDate", p.Value("i_TrnDate"))
        RecordTransaction(h.Fund, h.Folio, h.Scheme, h.Plan, h.Option, p.Value("i_TrnDate"), "Switch Out", -units.Value, nav)
        RecordTransaction(CStr(target("Fund")), targetFolio, CStr(target("Scheme")), CStr(target("Plan")), p("i_Toption"), p.Value("i_TrnDate"), "Switch In",
                          units.Value * nav / targetNav, targetNav)
        Return Answer(Status(0, "Switch recorded"), Row("SwitchNo", switchNo.ToString(), "Units", units.Value.ToString("0.000", Invariant),
                                                        "Amount", (units.Value * nav).ToString("0.00", Invariant)))
    End Function

    ' Only the folio's email: GetData reads it from the first table.
    Private Function FolioEmail(ByVal p As Params) As List(Of DataTable)
        Return Answer(Copy(Rows("Folios", Function(f) Same(f("Fund"), p("Fund")) AndAlso Same(f("Folio"), p("Folio"))), "Email"))
    End Function

    ' Records the SMS; sending it means writing it to the stand-in's log.
    Private Function RecordSms(ByVal p As Params) As List(Of DataTable)
        Dim smsNo = NextNumber("SmsLog", "SmsNo", 1)
        Insert("SmsLog", "SmsNo", smsNo, "Fund", p("i_Fund"), "Folio", p("i_Folio"), "TrNo", p("i_TrNo"), "TrType", p("i_TrType"),
               "IHNo", p("i_IHNo"), "MobileNo", p("i_MobileNo"), "Otp", p("i_OtpNo"), "Message", p("i_Msg"))
        Program.Log("SMS to " & p("i_MobileNo") & ": " & p("i_Msg"))
        Return Answer(Status(0, "SMS recorded"), Row("SmsNo", smsNo.ToString()))
    End Function

    ' Records the update the XML describes: its root names the kind, its child elements the fields.
    Private Function RecordGenericUpdate(ByVal p As Params) As List(Of DataTable)
        Dim update As XElement
        Try
            update = XElement.Parse(p("Param"))
        Catch ex As Xml.XmlException
            Return Refuse(1, "The update is not well-formed XML")
        End Try
        Dim updateNo = NextNumber("GenericUpdates", "UpdateNo", 900001)
        Insert("GenericUpdates", "UpdateNo", updateNo, "Kind", update.Name.LocalName,
               "Fields", String.Join(";", update.Elements().Select(Function(e) e.Name.LocalName & "=" & e.Value)), "Xml", p("Param"))
        Return Answer(Status(0, "Update recorded"), Row("UpdateNo", updateNo.ToString(), "Kind", update.Name.LocalName))
    End Function

    Private Function NextStatementRefNo(ByVal p As Params) As List(Of DataTable)
        Dim refNo = NextNumber("StatementRefNos", "RefNo", 300001)
        Insert("StatementRefNos", "RefNo", refNo)
        Return Answer(Row("RefNo", refNo.ToString()))
    End Function

    Private Function RecordStatementRequest(ByVal p As Params) As List(Of DataTable)
        If Not Rows("Folios", Function(f) Same(f("Fund"), p("i_Fund")) AndAlso Same(f("Folio"), p("i_Acno"))).Any() Then Return Refuse(1, "Unknown folio")
        If CDate(p.Value("i_Fromdt")) > CDate(p.Value("i_Todt")) Then Return Refuse(2, "The statement period ends before it starts")
        Insert("Statements", "RefNo", p("i_Refno"), "Fund", p("i_Fund"), "Folio", p("i_Acno"), "Scheme", p("i_Sch"), "Plan", p("i_Pln"),
               "Option", p("i_Opt"), "FromDate", p.Value("i_Fromdt"), "ToDate", p.Value("i_Todt"), "Remarks", p("i_Remarks"),
               "Source", p("i_source"), "Branch", p("i_branch"), "Language", p("i_language"), "SoaType", p("i_soatype"))
        Return Answer(Status(0, "Statement request recorded"), Row("refno", p("i_Refno")))
    End Function
#End Region
#Region "Distributors"
    Private ReadOnly AgentColumns As String() = {"AgentCode", "AgentName", "NRIC", "FimmNo", "Upline", "Email", "Mobile"}

    Private Function FindAgent(ByVal column As String, ByVal value As String) As DataRow
        Return Rows("Agents", Function(a) value <> "" AndAlso Same(a(column), value)).FirstOrDefault()
    End Function

    ' The agent of a distributor's user id.
    Private Function AgentOfUser(ByVal userId As String) As DataRow
        Dim user = FindUser(userId)
        Return If(user Is Nothing, Nothing, FindAgent("AgentCode", CStr(user("Agent"))))
    End Function

    ' The transactions on the folios of the agent's clients, in the fund.
    Private Function ClientTransactionsOf(ByVal agent As DataRow, ByVal fund As String) As List(Of DataRow)
        Dim folios = Rows("Folios", Function(f) Same(f("Agent"), agent("AgentCode")) AndAlso Same(f("Fund"), fund)).Select(Function(f) CStr(f("Folio"))).ToList()
        Return Rows("Transactions", Function(t) Same(t("Fund"), fund) AndAlso folios.Contains(CStr(t("Folio"))))
    End Function

    ' The first day of the month a period names: yyyy-MM, yyyyMM or a yyyy-MM-dd date in it.
    Private Function MonthOf(ByVal period As String) As Date?
        Dim day As Date
        If Not Date.TryParseExact(period, {"yyyy-MM", "yyyyMM", "yyyy-MM-dd"}, Invariant, Globalization.DateTimeStyles.None, day) Then Return Nothing
        Return New Date(day.Year, day.Month, 1)
    End Function

    ' The agent's row, or the refusal where there is no agent.
    Private Function AgentAnswer(ByVal agent As DataRow, ByVal refusal As String) As List(Of DataTable)
        If agent Is Nothing Then Return Refuse(1, refusal)
        Return Answer(Status(0, "Success"), Copy({agent}, AgentColumns))
    End Function

    Private Function DistributorByNric(ByVal p As Params) As List(Of DataTable)
        Return AgentAnswer(FindAgent("NRIC", p("nric")), "No distributor has this NRIC")
    End Function

    ' Counted back from the latest of the clients' transactions.
    Private Function ClientTransactions(ByVal p As Params) As List(Of DataTable)
        Dim agent = AgentOfUser(p("UserID"))
        If agent Is Nothing Then Return Refuse(1, "This user is not a distributor")
        Dim transactions = ClientTransactionsOf(agent, p("fund"))
        If transactions.Count = 0 Then Return Refuse(2, "No transactions of this distributor's clients")
        Dim start = PeriodStart(p("Flag"), transactions.Max(Function(t) Day(t("TrxnDate"))))
        If start Is Nothing Then Return Refuse(3, "Unknown period flag")
        Return Answer(Status(0, "Success"), TransactionRows(transactions.Where(Function(t) Day(t("TrxnDate")) >= start.Value)))
    End Function

    ' Purchases by the agent's clients from the first month through the second, by scheme.
    Private Function SalesByFund(ByVal p As Params) As List(Of DataTable)
        Dim agent = AgentOfUser(p("UserID"))
        If agent Is Nothing Then Return Refuse(1, "This user is not a distributor")
        Dim first = MonthOf(p("period")), last = MonthOf(p("period2"))
        If first Is Nothing OrElse last Is Nothing Then Return Refuse(3, "Periods are months, yyyy-MM")
        Dim sales = ClientTransactionsOf(agent, p("fund")).Where(Function(t) Same(t("TrxnType"), "Purchase") AndAlso
                                                                         Day(t("TrxnDate")) >= first.Value AndAlso Day(t("TrxnDate")) < last.Value.AddMonths(1)).ToList()
        If sales.Count = 0 Then Return Refuse(2, "No sales in these periods")
        Dim bySchemes = Table("Fund", "Scheme", "Plan", "SchemeName", "Sales", "Transactions")
        For Each g In sales.GroupBy(Function(x) CStr(x("Scheme")) & "|" & CStr(x("Plan")))
            Dim x = g.First()
            bySchemes.Rows.Add(x("Fund"), x("Scheme"), x("Plan"), FindScheme(CStr(x("Fund")), CStr(x("Scheme")), CStr(x("Plan")))("SchemeName"),
                       g.Sum(Function(r) Number(r("Amount"))).ToString("0.00", Invariant), g.Count().ToString())
        Next
        Return Answer(Status(0, "Success"), bySchemes)
    End Function

    ' The value of the agent's clients' holdings at each month's end, at that day's latest NAV.
    Private Function MonthlyAum(ByVal p As Params) As List(Of DataTable)
        Dim agent = AgentOfUser(p("UserID"))
        If agent Is Nothing Then Return Refuse(1, "This user is not a distributor")
        Dim first = MonthOf(p("period")), last = MonthOf(p("period2"))
        If first Is Nothing OrElse last Is Nothing OrElse last.Value < first.Value Then Return Refuse(3, "Periods are months, yyyy-MM, the first not after the second")
        Dim transactions = ClientTransactionsOf(agent, p("fund"))
        Dim t = Table("Month", "AUM")
        Dim month = first.Value
        While month <= last.Value
            Dim monthEnd = month.AddMonths(1).AddDays(-1)
            Dim aum = 0.0
            For Each g In transactions.Where(Function(x) Day(x("TrxnDate")) <= monthEnd).GroupBy(Function(x) CStr(x("Scheme")) & "|" & CStr(x("Plan")))
                Dim known = Navs(CStr(g.First()("Fund")), CStr(g.First()("Scheme")), CStr(g.First()("Plan"))).Where(Function(n) Day(n("NavDate")) <= monthEnd).ToList()
                If known.Count > 0 Then aum += g.Sum(Function(x) Number(x("Units"))) * Number(known.Last()("Nav"))
            Next
            t.Rows.Add(month.ToString("yyyy-MM", Invariant), aum.ToString("0.00", Invariant))
            month = month.AddMonths(1)
        End While
        Return Answer(Status(0, "Success"), t)
    End Function

    ' The agent is the user's, or the one with that FIMM number.
    Private Function Commissions(ByVal p As Params) As List(Of DataTable)
        Dim agent = If(AgentOfUser(p("UserID")), FindAgent("FimmNo", p("fimmno")))
        If agent Is Nothing Then Return Refuse(1, "This user is not a distributor")
        Dim first = MonthOf(p("period")), last = MonthOf(p("period2"))
        If first Is Nothing OrElse last Is Nothing Then Return Refuse(3, "Periods are months, yyyy-MM")
        Dim paid = Rows("Commissions", Function(c) Same(c("AgentCode"), agent("AgentCode")) AndAlso Same(c("Fund"), p("fund")) AndAlso
                                                   Day(c("CommDate")) >= first.Value AndAlso Day(c("CommDate")) < last.Value.AddMonths(1))
        If paid.Count = 0 Then Return Refuse(2, "No commissions in these periods")
        Return Answer(Status(0, "Success"), Copy(paid, "AgentCode", "Fund", "Folio", "Scheme", "CommDate", "Amount"))
    End Function

    ' The agents under the agent with the NRIC, level by level.
    Private Function Downline(ByVal p As Params) As List(Of DataTable)
        Dim agent = FindAgent("NRIC", p("Nric"))
        If agent Is Nothing Then Return Refuse(1, "No agent has this NRIC")
        Dim t = Table({"Level"}.Concat(AgentColumns).ToArray())
        Dim level = New List(Of DataRow) From {agent}
        Dim depth = 0
        Do
            depth += 1
            Dim codes = level.Select(Function(a) CStr(a("AgentCode"))).ToList()
            level = Rows("Agents", Function(a) codes.Any(Function(c) Same(a("Upline"), c)))
            For Each a In level
                t.Rows.Add(New Object() {depth.ToString()}.Concat(AgentColumns.Select(Function(c) a(c))).ToArray())
            Next
        Loop While level.Count > 0
        Return Answer(Status(0, "Success"), t)
    End Function

    Private Function AgentDetails(ByVal p As Params) As List(Of DataTable)
        Return AgentAnswer(FindAgent("AgentCode", p("agentcode")), "Unknown agent code")
    End Function

    Private Function BrokerOfFolio(ByVal p As Params) As List(Of DataTable)
        Dim folio = Rows("Folios", Function(f) Same(f("Folio"), p("folio"))).FirstOrDefault()
        Dim agent = If(folio Is Nothing, Nothing, FindAgent("AgentCode", CStr(folio("Agent"))))
        If agent Is Nothing Then Return Refuse(1, "This folio has no broker")
        Dim t = Copy({agent}, AgentColumns)
        t.Columns.Add("Folio")
        t.Rows(0)("Folio") = folio("Folio")
        Return Answer(Status(0, "Success"), t)
    End Function
#End Region
End Module
