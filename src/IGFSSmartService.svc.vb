' Exposes a per-call WCF service whose operations hand each request to a business-layer object,
' obj, and return that object's string result. SYVELIN_Login and GetForgotUsername pass their
' bound arguments straight through. Most of the other operations ignore their bound arguments and
' instead re-read the raw request body, decode it as UTF-8, and wrap it in square brackets so that
' a single JSON object becomes a one-element JSON array. They pass that text to GFSBLL along with
' the operation's list of key names, once as a comma-separated string and once split into an
' array. The name list, not the signature, is the only naming information that reaches the
' business layer, so the two can differ without any effect here.
Imports System.Data
Imports System.ServiceModel
Imports System.Text
''' <summary>
''' PerCall gives every request a fresh service object, so the obj field below is built anew for
''' each call and cannot carry data from one request to the next.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall)>
Public Class SYVELINSmartService
    Implements IGFSSmartService
    ''' <summary>
    ''' Business-layer object that every forwarding operation delegates to; it is created together
    ''' with the service instance, so under per-call instancing each request gets its own.
    ''' </summary>
    Dim obj As GFSBLL = New GFSBLL
    ''' <summary>
    ''' Completes immediately without calling obj or touching any state.
    ''' </summary>
    Public Sub DoWork() Implements IGFSSmartService.DoWork
        'Add your operation implementation here
    End Sub
    ''' <summary>
    ''' A plain integer sum with no business-layer call: Add(2, 3) returns 5. Visual Basic checks
    ''' integer overflow by default, so a sum beyond the Integer range raises an OverflowException
    ''' instead of wrapping.
    ''' </summary>
    Public Function Add(i As Integer, j As Integer) As Integer Implements IGFSSmartService.Add
        Return i + j
    End Function
    ''' <summary>
    ''' Three-argument form of the same sum, for example Add(1, 2, 3) returns 6, with the same
    ''' overflow behaviour as the two-argument form.
    ''' </summary>
    Public Function Add(i As Integer, j As Integer, k As Integer) As Integer Implements IGFSSmartService.Add
        Return i + j + k
    End Function
    ''' <summary>
    ''' Passes all eleven bound arguments, Token included, in signature order to GetUserLoginnew_v17
    ''' and never reads the raw body, so here the typed parameters carry the values.
    ''' </summary>
    Public Function SYVELIN_Login(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal username As String, ByVal password As String, ByVal ReqBy As String, ByVal LoginMode As String, ByVal Token As String) As String Implements IGFSSmartService.SYVELIN_Login
        Return obj.GetUserLoginnew_v17(Adminusername, Adminpassword, IMEI, OS, APKVer, Fund, username, password, ReqBy, LoginMode, Token)
    End Function
    ''' <summary>
    ''' Like SYVELIN_Login, this forwards its ten bound arguments directly and reads no raw body.
    ''' Errno is passed ByVal, so nothing the business layer does to it comes back to the caller.
    ''' </summary>
    Public Function GetForgotUsername(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal mailid As String, ByVal Reqfrm As String, ByVal ReqBy As String, ByVal Errno As String) As String Implements IGFSSmartService.GetForgotUsername
        Return obj.GetForgotUsername(Adminusername, Adminpassword, IMEI, OS, APKVer, Fund, mailid, Reqfrm, ReqBy, Errno)
    End Function
    ''' <summary>
    ''' Reads the raw body instead of its three integer arguments; i, j and k are never used.
    ''' </summary>
    Public Function Testdata(i As Integer, j As Integer, k As Integer) As Integer Implements IGFSSmartService.Testdata
        ' GetBody(Of Byte()) takes the whole message body as bytes. A WCF message body can be
        ' consumed only once, so this is the only read possible in the call.
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        ' A body such as {"a":"1","b":"2"} becomes [{"a":"1","b":"2"}], the array-of-rows shape
        ' that the DataTable converter on the next line reads.
        jsonstr = "[" + jsonstr + "]"
        ' Newtonsoft builds one DataTable row per array element, with columns named after the
        ' object's properties as they appear. An empty body becomes "[]", which gives no rows, so
        ' Rows(0) below would throw.
        Dim dt = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(jsonstr)
        Dim ver, ver1 As String
        ' With the example body, ver gets "1" from the first column and ver1 gets "2" from the
        ' second; column position, not key name, picks each value.
        ver = dt.Rows(0)(0).ToString
        ver1 = dt.Rows(0)(1).ToString
    End Function
    ''' <summary>
    ''' Body-driven counterpart of SYVELIN_Login. Its name list stops at LoginMode and does not
    ''' include Token, even though the signature has it.
    ''' </summary>
    Public Function SYVELIN_Login1(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal username As String, ByVal password As String, ByVal ReqBy As String, ByVal LoginMode As String, ByVal Token As String) As String Implements IGFSSmartService.SYVELIN_Login1
        ' Splitting on commas gives a ten-element array, strarr(0) = "Adminusername" through
        ' strarr(9) = "LoginMode". Both this array and the original string are forwarded, so the
        ' two always list the same names in the same order.
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,username,password,ReqBy,LoginMode"
        Dim strarr() As String = strParams.Split(",")
        ' The bound parameters above are not consulted; every value this operation forwards comes
        ' from re-reading the body here.
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        ' Wrapping keeps a single posted object in array form. A body that is already an array,
        ' such as [{...}], becomes the nested [[{...}]].
        jsonstr = "[" + jsonstr + "]"
        ' GetUserLoginnew_v17_1 receives three things: the bracketed JSON text, the name array and
        ' the comma string it was split from.
        Return obj.GetUserLoginnew_v17_1(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Seven names ending in UID. The business method shares this operation's name but takes the
    ''' JSON-and-names form instead of separate arguments.
    ''' </summary>
    Public Function GetTrxnDatabyFund(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal UID As String) As String Implements IGFSSmartService.GetTrxnDatabyFund
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,UID"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.GetTrxnDatabyFund(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Nine names: Scheme, Plan and flag added after the six leading names (Adminusername through
    ''' Fund) that most lists here start with.
    ''' </summary>
    Public Function GetNAVGraph(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Scheme As String, ByVal Plan As String, ByVal flag As String) As String Implements IGFSSmartService.GetNAVGraph
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Scheme,Plan,flag"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.GetNAVGraph(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Twenty-five names in signature order, forwarded to InvRegistration; only
    ''' RegisterUser_Signup's list is longer among the registration operations.
    ''' </summary>
    Public Function InvestorRegistration(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Fname As String, ByVal Lname As String, ByVal Mailid As String, ByVal Hintques As String, ByVal Hintans As String, ByVal Dob As String, ByVal Mobile As String, ByVal PAN As String, ByVal UserID As String, ByVal Passwd As String, ByVal Pin As String, ByVal Encflag As String, ByVal Dtdata As String, ByVal Cookie As String, ByVal Logindt As String, ByVal Lstlogindt As String, ByVal Pwdflag As String, ByVal Remarks As String, ByVal Errno As String) As String Implements IGFSSmartService.InvestorRegistration
        ' After the split, strarr(15) is "Passwd" and strarr(24) is "Errno". Inserting a name
        ' anywhere shifts every later index, and the array and string change together because one
        ' is built from the other.
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Fname,Lname,Mailid,Hintques,Hintans,Dob,Mobile,PAN,UserID,Passwd,Pin,Encflag,Dtdata,Cookie,Logindt,Lstlogindt,Pwdflag,Remarks,Errno"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.InvRegistration(jsonstr, strarr, strParams)
    End Function

    ''' <summary>
    ''' Seven names ending in PAN, handed to BGetFundslistByNRIC.
    ''' </summary>
    Public Function GetFundslistByNRIC(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal PAN As String) As String Implements IGFSSmartService.GetFundslistByNRIC
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,PAN"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BGetFundslistByNRIC(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Eight names ending in PAN and Userid, forwarded to BPrimaryPANUpdate.
    ''' </summary>
    Public Function PrimaryPANUpdate(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal PAN As String, ByVal Userid As String) As String Implements IGFSSmartService.PrimaryPANUpdate
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,PAN,Userid"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BPrimaryPANUpdate(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Nine names ending in Userid, emailid and OTP, forwarded to BGetForgotPassword_New.
    ''' </summary>
    Public Function GetForgotPassword_new(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Userid As String, ByVal emailid As String, ByVal OTP As String) As String Implements IGFSSmartService.GetForgotPassword_new
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Userid,emailid,OTP"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BGetForgotPassword_New(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Body-driven version of GetForgotUsername. It has the same ten names, in the same order as
    ''' that method's arguments, but routes to BGetForgotUsername_new with the raw JSON instead.
    ''' </summary>
    Public Function GetForgotUsername_new(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal mailid As String, ByVal Reqfrm As String, ByVal ReqBy As String, ByVal Errno As String) As String Implements IGFSSmartService.GetForgotUsername_new

        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,mailid,Reqfrm,ReqBy,Errno"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BGetForgotUsername_new(jsonstr, strarr, strParams)

    End Function
    ''' <summary>
    ''' The seventh name in the list is mailid, although the signature calls that argument email.
    ''' Only the list text is forwarded, so the signature's spelling has no effect on what
    ''' BGetemailOtp is told.
    ''' </summary>
    Public Function GetemailOtp(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String,
                           ByVal APKVer As String, ByVal Fund As String, ByVal email As String, ByVal otp As String, ByVal NRIC As String) As String Implements IGFSSmartService.GetemailOtp

        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,mailid,otp,NRIC"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BGetemailOtp(jsonstr, strarr, strParams)
    End Function
    ' 20230603 - SA review required changes
    Public Function ResetPassword(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Userid As String, ByVal newPassword As String,
     ByVal oldpassword As String, ByVal ReqBy As String) As String Implements IGFSSmartService.ResetPassword

        ' Ten names: Userid, newPassword, oldpassword and ReqBy follow the six leading ones, and
        ' both password keys travel inside the same JSON text.
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Userid,newPassword,oldpassword,ReqBy"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BResetPassword(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Its list has just three names, mailid, Adminpassword and teststr, and leaves out the six
    ''' leading names the other lists use.
    ''' </summary>
    Public Function Testmail(ByVal mailid As String, ByVal teststr As String) As String Implements IGFSSmartService.Testmail
        Dim strParams As String = "mailid,Adminpassword,teststr"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.Btestmaildb(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Twenty-seven names, the longest list here apart from the two save operations. Compared with
    ''' InvestorRegistration it has no Pin and adds Agent, DistFlag and NRIC at the end.
    ''' </summary>
    Public Function RegisterUser_Signup(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Fname As String, ByVal Lname As String, ByVal MailId As String, ByVal Hintqstn As String, ByVal HintAns As String, ByVal dob As String, ByVal mobile As String, ByVal userid As String, ByVal pwd As String, ByVal pan As String, ByVal Encflag As String, ByVal DtData As String, ByVal cookie As String, ByVal Logindt As String, ByVal Lastlogindt As String, ByVal PwdFlag As String, ByVal Remarks As String, ByVal Errno As String, ByVal Agent As String, ByVal DistFlag As String, ByVal NRIC As String) As String Implements IGFSSmartService.RegisterUser_Signup
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Fname,Lname,MailId,Hintqstn,HintAns,dob,mobile,userid,pwd,pan,Encflag,DtData,cookie,Logindt,Lastlogindt,PwdFlag,Remarks,Errno,Agent,DistFlag,NRIC"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BRegisterUser_Signup(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Seven names ending in Folio; GetAssetclass, Deassociate and BrokerDetailsByFolio build
    ''' identical lists and differ only in the business method they call.
    ''' </summary>
    Public Function GetAssetclass(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Folio As String) As String Implements IGFSSmartService.GetAssetclass
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Folio"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BGetAssetclass(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Nine names: Opt, SchemeType and Plantype after the six leading ones, forwarded to
    ''' BGetMasterNewpur.
    ''' </summary>
    Public Function GetMasterNewpur(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Opt As String, ByVal SchemeType As String, ByVal Plantype As String) As String Implements IGFSSmartService.GetMasterNewpur
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Opt,SchemeType,Plantype"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BGetMasterNewpur(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Ten names: Scheme, Plan, Opt and Folio after the six leading ones.
    ''' </summary>
    Public Function PortfolioInvestmentDetails(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Scheme As String, ByVal Plan As String, ByVal Opt As String, ByVal Folio As String) As String Implements IGFSSmartService.PortfolioInvestmentDetails
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Scheme,Plan,Opt,Folio"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BPortfolioInvestmentDetails(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Twenty-five names; after the split, FrmDt and ToDt sit at indexes 11 and 12, and Option sits
    ''' at index 9.
    ''' </summary>
    Public Function GetAccountStatement(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal ACno As String, ByVal Scheme As String, ByVal Plan As String, ByVal [Option] As String, ByVal Userid As String, ByVal FrmDt As String, ByVal ToDt As String, ByVal Remarks As String, ByVal Detail As String, ByVal Refno As String, ByVal RequestedBy As String, ByVal IdProof As String, ByVal IDproofSubmitted As String, ByVal Source As String, ByVal MacId As String, ByVal MacIp As String, ByVal Branch As String, ByVal Language As String, ByVal SOAtype As String) As String Implements IGFSSmartService.GetAccountStatement
        ' The name list spells Option as the body's key, without the brackets the signature needs.
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,ACno,Scheme,Plan,Option,Userid,FrmDt,ToDt,Remarks,Detail,Refno,RequestedBy,IdProof,IDproofSubmitted,Source,MacId,MacIp,Branch,Language,SOAtype"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BGetAccountStatement(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Ten names: Userid, PAN, Mobile and Relation after the six leading ones, forwarded to
    ''' BGetOnlinePIN.
    ''' </summary>
    Public Function GetOnlinePIN(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Userid As String, ByVal PAN As String, ByVal Mobile As String, ByVal Relation As String) As String Implements IGFSSmartService.GetOnlinePIN
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Userid,PAN,Mobile,Relation"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BGetOnlinePIN(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Eight names ending in Refno and OTP, forwarded to BAssociateFolio.
    ''' </summary>
    Public Function AssociateFolio(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Refno As String, ByVal OTP As String) As String Implements IGFSSmartService.AssociateFolio
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Refno,OTP"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BAssociateFolio(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Same seven-name list as GetAssetclass, so the only thing that tells the two requests apart
    ''' downstream is the business method called, BDeassociate.
    ''' </summary>
    Public Function Deassociate(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Folio As String) As String Implements IGFSSmartService.Deassociate
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Folio"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BDeassociate(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Nine names ending in UserId, Mobile and PIN.
    ''' </summary>
    Public Function FolioByMobile(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal UserId As String, ByVal Mobile As String, ByVal PIN As String) As String Implements IGFSSmartService.FolioByMobile
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,UserId,Mobile,PIN"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BFolioByMobile(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Eight names, PAN then UserId, forwarded to BGetPrimaryNRIC.
    ''' </summary>
    Public Function GetPrimaryNRIC(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal PAN As String, ByVal UserId As String) As String Implements IGFSSmartService.GetPrimaryNRIC
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,PAN,UserId"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BGetPrimaryNRIC(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Eight names ending in UserId and NRIC; the list spells UserId, which is the spelling that is
    ''' forwarded, not the signature's Userid.
    ''' </summary>
    Public Function GetDistributorDetailsbyNRIC(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Userid As String, ByVal NRIC As String) As String Implements IGFSSmartService.GetDistributorDetailsbyNRIC
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,UserId,NRIC"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BGetDistributorDetailsbyNRIC(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Eight names ending in UserId and flag, forwarded to BTrxnDetailsforPeriod.
    ''' </summary>
    Public Function TrxnDetailsforPeriod(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Userid As String, ByVal flag As String) As String Implements IGFSSmartService.TrxnDetailsforPeriod
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,UserId,flag"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BTrxnDetailsforPeriod(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Nine names ending in Period1 and Period2. MonthlyAUM below builds exactly the same list, and
    ''' only the business method differs.
    ''' </summary>
    Public Function SalesbyFund(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Userid As String, ByVal Period1 As String, ByVal Period2 As String) As String Implements IGFSSmartService.SalesbyFund
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Userid,Period1,Period2"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BSalesbyFund(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Identical list to SalesbyFund; the request goes to BMonthlyAUM instead.
    ''' </summary>
    Public Function MonthlyAUM(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Userid As String, ByVal Period1 As String, ByVal Period2 As String) As String Implements IGFSSmartService.MonthlyAUM
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Userid,Period1,Period2"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BMonthlyAUM(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Eleven names, with Fimmno and Flag added after the two period keys.
    ''' </summary>
    Public Function Commissiondetails(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal UserID As String, ByVal Period1 As String, ByVal Period2 As String, ByVal Fimmno As String, ByVal Flag As String) As String Implements IGFSSmartService.Commissiondetails
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Userid,Period1,Period2,Fimmno,Flag"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BCommissiondetails(jsonstr, strarr, strParams)
    End Function

    ''' <summary>
    ''' Seven names ending in Nric, forwarded to BAgentDownline.
    ''' </summary>
    Public Function AgentDownline(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Nric As String) As String Implements IGFSSmartService.AgentDownline
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Nric"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.BAgentDownline(jsonstr, strarr, strParams)
    End Function
    ' 20230525 - OTP login changes
    Public Function SYVELIN_Login_Ver1(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal username As String,
                                   ByVal password As String, ByVal ReqBy As String, ByVal LoginMode As String, ByVal Token As String, ByVal otp As String) As String Implements IGFSSmartService.SYVELIN_Login_Ver1
        ' Eleven names: the ten from SYVELIN_Login1 plus otp at index 10. Token from the signature
        ' is not in the list.
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,username,password,ReqBy,LoginMode,otp"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.GetUserLoginnew_v17_Ver1(jsonstr, strarr, strParams)
    End Function
    ' 20230525 - Device validation code for OTP
    Public Function UpdateDeviceIMEI(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal username As String, ByVal invdstflag As String, ByVal Fund As String) As String Implements IGFSSmartService.UpdateDeviceIMEI
        ' Fund comes last here, after username and invdstflag, following the signature order.
        ' Every other list that contains Fund has it at index 5.
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,username,invdstflag,Fund"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.UpdateDeviceIMEI(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' The signature declares typed parameters such as Acno as Int32, UntAmtValue as Single and
    ''' TrnDate as Date, but none of the typed values is read. The business layer gets those fields
    ''' only as text inside the JSON body.
    ''' </summary>
    Public Function RedemptionSave(ByVal Adminusername As String,
     ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Scheme As String, ByVal Plan As String, ByVal Opt As String, ByVal Acno As Int32, ByVal RedFlg As String, ByVal UntAmtFlg As String, ByVal UntAmtValue As Single, ByVal UserId As String, ByVal Tpin As String, ByVal Mstatus As String, ByVal Fname As String, ByVal Mname As String, ByVal Lname As String, ByVal CutTime As String, ByVal PangNo As String, ByVal IP As String, ByVal TrnDate As Date, ByVal BnkAcName As String, ByVal BnkAcNo As String, ByVal BnkIfsc As String, ByVal BnkAccType As String, ByVal BnkAdd1 As String, ByVal BnkAdd2 As String, ByVal BnkAdd3 As String, ByVal BnkCity As String, ByVal BnkPin As String, ByVal MicrCode As String, ByVal OldIhno As Int32, ByVal InvDistFlag As String, ByVal ErrNo As Int32, ByVal ErrMsg As String, ByVal MultiBankDet As String, ByVal InstaRedFlg As String, ByVal ARNCode As String, ByVal loadoverride As String, ByVal overridepercentage As String, ByVal riskscore As String, ByVal risktolerance As String, ByVal SAFreviewdate As Date, ByVal SAFreviewrequired As String) As String Implements IGFSSmartService.RedemptionSave
        ' Forty-six names, from Adminusername at index 0 to SAFreviewrequired at index 45, all in
        ' signature order.
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Scheme,Plan,Opt,Acno,RedFlg,UntAmtFlg,UntAmtValue,UserId,Tpin,Mstatus,Fname,Mname,Lname,CutTime,PangNo,IP,TrnDate,BnkAcName,BnkAcNo,BnkIfsc,BnkAccType,BnkAdd1,BnkAdd2,BnkAdd3,BnkCity,BnkPin,MicrCode,OldIhno,InvDistFlag,ErrNo,ErrMsg,MultiBankDet,InstaRedFlg,ARNCode,loadoverride,overridepercentage,riskscore,risktolerance,SAFreviewdate,SAFreviewrequired"
        Dim strarr() As String = strParams.Split(",")

        ' Same single read of the raw body as in the other operations, held in jsonString here.
        Dim jsonString As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonString = "[" + jsonString + "]"

        ' Save_MobileRedDetails gets the bracketed JSON plus both forms of the forty-six names,
        ' and its string result is returned unchanged.
        Return obj.Save_MobileRedDetails(jsonString, strarr, strParams)
    End Function
    ''' <summary>
    ''' Also a forty-six-name operation. It declares several Char parameters, such as Scheme and
    ''' EUINFlag, but as with RedemptionSave only the raw body text is forwarded.
    ''' </summary>
    Public Function SwitchSave(ByVal Adminusername As String,
    ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Scheme As Char, ByVal Plan As Char, ByVal Opt As Char, ByVal Acno As Int32, ByVal RedFlg As Char, ByVal UntAmtFlg As Char, ByVal UntAmtValue As Single, ByVal TFund As Char, ByVal TScheme As Char, ByVal TPlan As Char, ByVal TOpt As Char, ByVal TAcno As Int32, ByVal Agent As String, ByVal UserId As String, ByVal Tpin As String, ByVal Mstatus As String, ByVal Fname As String, ByVal Mname As String, ByVal Lname As String, ByVal PangNo As String, ByVal MapinId As String, ByVal Entby As String, ByVal TrnDate As Date, ByVal EUINNo As String, ByVal EUINFlag As Char, ByVal OldIhno As Int32, ByVal SubBroker As String, ByVal SubBrokerArn As String, ByVal EuinCode As String, ByVal EuinValid As String, ByVal InvDistFlag As String, ByVal IMEINO As String, ByVal ErrNo As Int32, ByVal ErrMsg As String, ByVal loadoverride As String, ByVal overridepercentage As String, ByVal riskscore As String, ByVal risktolerance As String, ByVal SAFreviewdate As Date, ByVal SAFreviewrequired As String) As String Implements IGFSSmartService.SwitchSave
        ' Compared with RedemptionSave, this list adds the TFund to TAcno block, Agent and the
        ' EUIN and sub-broker keys, and has no bank fields; it still ends with the same six keys,
        ' loadoverride through SAFreviewrequired.
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Scheme,Plan,Opt,Acno,RedFlg,UntAmtFlg,UntAmtValue,TFund,TScheme,TPlan,TOpt,TAcno,Agent,UserId,Tpin,Mstatus,Fname,Mname,Lname,PangNo,MapinId,Entby,TrnDate,EUINNo,EUINFlag,OldIhno,SubBroker,SubBrokerArn,EuinCode,EuinValid,InvDistFlag,IMEINO,ErrNo,ErrMsg,loadoverride,overridepercentage,riskscore,risktolerance,SAFreviewdate,SAFreviewrequired"
        Dim strarr() As String = strParams.Split(",")

        Dim jsonString As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonString = "[" + jsonString + "]"

        ' Save_MobileSwitchDetails receives the JSON and names in the same three-part form as
        ' every other forwarding call.
        Return obj.Save_MobileSwitchDetails(jsonString, strarr, strParams)
    End Function
    ''' <summary>
    ''' Ten names: Folio, OtpPin, MobileNo and TranType after the six leading ones.
    ''' </summary>
    Public Function GenerateOtp(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Folio As String, ByVal OtpPin As String, ByVal MobileNo As String, ByVal TranType As String) As String Implements IGFSSmartService.GenerateOtp
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Folio,OtpPin,MobileNo,TranType"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        ' Visual Basic names are case-insensitive, so GenerateOTP here binds to the business
        ' method whatever case it is declared with.
        Return obj.GenerateOTP(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' xmlParams is just another key in the JSON body alongside the six leading names. The
    ''' operation does not parse it and passes it on inside the JSON text.
    ''' </summary>
    Public Function InsertGenericUpdates(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, xmlParams As String) As String Implements IGFSSmartService.InsertGenericUpdates
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,xmlParams"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.fnInsertGenericUpdates(jsonstr, strarr, strParams)
    End Function
    ''' <summary>
    ''' Seven names ending in AgentCode, forwarded to fnGetAgentDetails.
    ''' </summary>
    Public Function AgentDetails(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal AgentCode As String) As String Implements IGFSSmartService.AgentDetails
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,AgentCode"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.fnGetAgentDetails(jsonstr, strarr, strParams)
    End Function

    ''' <summary>
    ''' Seven names ending in Folio, the same list as GetAssetclass, forwarded to
    ''' fnGetBrokerDetailsByFolio.
    ''' </summary>
    Public Function BrokerDetailsByFolio(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Folio As String) As String Implements IGFSSmartService.BrokerDetailsByFolio
        Dim strParams As String = "Adminusername,Adminpassword,IMEI,OS,APKVer,Fund,Folio"
        Dim strarr() As String = strParams.Split(",")
        Dim jsonstr As String = System.Text.Encoding.UTF8.GetString(OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())())
        jsonstr = "[" + jsonstr + "]"
        Return obj.fnGetBrokerDetailsByFolio(jsonstr, strarr, strParams)
    End Function



End Class
