Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization.Json
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports Newtonsoft
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports System.Web.Script.Serialization


    ' NOTE: You can use the "Rename" command on the "Refactor" menu to change the interface name "IGFSSmartService" in both code and config file together.
<ServiceContract()>
Public Interface IGFSSmartService

    ''' <summary>
    ''' DoWork has no WebGet or WebInvoke attribute, so it has no UriTemplate or response format of
    ''' its own. On a SOAP endpoint it is an ordinary request/reply operation with no input and no
    ''' result. On a webHttp endpoint, WCF's defaults decide its verb and address.
    ''' </summary>
    <OperationContract()>
    Sub DoWork()


    'Version 2.0 Fund Interactions----------
    <OperationContract(Name:="Add_Get")>
    <WebInvoke(UriTemplate:="/Add?i={i}&j={j}", Method:="GET")>
    Function Add(i As Integer, j As Integer) As Integer

    ''' <summary>
    ''' Both Add overloads share one VB name, but WCF needs unique operation names. Each one
    ''' therefore sets OperationContract Name: Add_Get above and Add_Post here. Without the Name on
    ''' either, the contract fails to load. Both sit under /Add: GET binds i and j, POST binds i, j
    ''' and k, so the HTTP verb picks the operation. Neither sets ResponseFormat, so each answers in
    ''' WCF's default XML format, not JSON.
    ''' </summary>
    <OperationContract(Name:="Add_Post")>
    <WebInvoke(UriTemplate:="/Add?i={i}&j={j}&k={k}", Method:="POST")>
    Function Add(i As Integer, j As Integer, k As Integer) As Integer

    ''' <summary>
    ''' Every input, credentials included, comes from the query string. Each {name} in the template
    ''' binds by name to the parameter of that name, not by position, so reordering parameters is
    ''' harmless. A template variable with no matching parameter stops the service at startup. A
    ''' String result under ResponseFormat Json is written as a JSON string literal: JSON text built
    ''' by the implementation reaches the caller quoted and escaped and must be decoded twice.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/SYVELIN_Login?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&username={username}&password={password}&ReqBy={ReqBy}&LoginMode={LoginMode}&Token={Token}",
               Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function SYVELIN_Login(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String,
                      username As String, password As String, ReqBy As String, LoginMode As String, Token As String) As String

    ''' <summary>
    ''' SYVELIN_Login1 repeats the eleven query variables and parameter types of SYVELIN_Login under
    ''' its own route segment, so both routes are reachable side by side. A change to the shared
    ''' parameter set has to be made in each template and signature separately.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/SYVELIN_Login1?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&username={username}&password={password}&ReqBy={ReqBy}&LoginMode={LoginMode}&Token={Token}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function SYVELIN_Login1(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, username As String, password As String, ReqBy As String, LoginMode As String, Token As String) As String


    ''' <summary>
    ''' SYVELIN_Login_Ver1 adds a twelfth variable, otp, after Token. UriTemplate query variables
    ''' are not required for a match, so a request that omits otp still reaches this operation. In
    ''' that case the parameter arrives as Nothing, which the implementation has to allow for.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/SYVELIN_Login_Ver1?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&username={username}&password={password}&ReqBy={ReqBy}&LoginMode={LoginMode}&Token={Token}&otp={otp}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function SYVELIN_Login_Ver1(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String,
                      username As String, password As String, ReqBy As String, LoginMode As String, Token As String, otp As String) As String


    ''' <summary>
    ''' Errno is declared as String, so WCF passes through whatever text the client sends without
    ''' conversion. This differs from the Integer ErrNo of RedemptionSave and SwitchSave further
    ''' down, where a non-numeric value is rejected before the method runs.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/GetForgotUsername?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&mailid={mailid}&Reqfrm={Reqfrm}&ReqBy={ReqBy}&Errno={Errno}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function GetForgotUsername(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, mailid As String, Reqfrm As String, ReqBy As String, Errno As String) As String

    ''' <summary>
    ''' The three Integer inputs go through WCF's query-string conversion, so a value such as i=abc
    ''' fails before the method is called and the caller gets an error response. Under
    ''' ResponseFormat Json, the Integer result is written as a bare JSON number, not a quoted
    ''' string.
    ''' </summary>
    <OperationContract(Name:="Testdata")>
    <WebInvoke(UriTemplate:="/Testdata?i={i}&j={j}&k={k}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function Testdata(i As Integer, j As Integer, k As Integer) As Integer

    ''' <summary>
    ''' Most operations below begin with the same six variables, Adminusername through Fund,
    ''' followed by their own arguments; here that argument is UID. Changing that shared prefix
    ''' means editing every template and its signature as pairs.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/GetTrxnDatabyFund?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&UID={UID}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function GetTrxnDatabyFund(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, UID As String) As String

    ''' <summary>
    ''' Scheme, Plan and flag stay strings, so WCF does no parsing or range checking on them. Any
    ''' format rule for these values lives in the implementation.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/GetNAVGraph?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&Scheme={Scheme}&Plan={Plan}&flag={flag}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function GetNAVGraph(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, Scheme As String, Plan As String, flag As String) As String


    ''' <summary>
    ''' This operation binds 25 query variables: the six-variable prefix plus 19 registration
    ''' fields. Dob, Logindt and Lstlogindt are declared as strings, so dates arrive exactly as the
    ''' client formatted them. WCF does not parse them into Date values.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/InvestorRegistration?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&Fname={Fname}&Lname={Lname}&Mailid={Mailid}&Hintques={Hintques}&Hintans={Hintans}&Dob={Dob}&Mobile={Mobile}&PAN={PAN}&UserID={UserID}&Passwd={Passwd}&Pin={Pin}&Encflag={Encflag}&Dtdata={Dtdata}&Cookie={Cookie}&Logindt={Logindt}&Lstlogindt={Lstlogindt}&Pwdflag={Pwdflag}&Remarks={Remarks}&Errno={Errno}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function InvestorRegistration(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, Fname As String, Lname As String, Mailid As String, Hintques As String, Hintans As String, Dob As String, Mobile As String, PAN As String, UserID As String, Passwd As String, Pin As String, Encflag As String, Dtdata As String, Cookie As String, Logindt As String, Lstlogindt As String, Pwdflag As String, Remarks As String, Errno As String) As String

    ''' <summary>
    ''' The only lookup argument after the shared prefix is PAN. Because binding is by name, the
    ''' template variable and the parameter must stay identical in name, whatever the route segment
    ''' says.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/GetFundslistByNRIC?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&PAN={PAN}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function GetFundslistByNRIC(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, PAN As String) As String

    ''' <summary>
    ''' If a template variable has no matching parameter, the service fails at startup. If a
    ''' parameter is left out of the template, this POST operation would instead expect it in the
    ''' request body. Template and signature must therefore be edited together.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/PrimaryPANUpdate?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&PAN={PAN}&Userid={Userid}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function PrimaryPANUpdate(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, PAN As String, Userid As String) As String


    ''' <summary>
    ''' OTP travels in the query string alongside Userid and emailid. Like the other string inputs,
    ''' it is handed over unconverted, and it arrives as Nothing if the request omits it.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/GetForgotPassword_new?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&Userid={Userid}&emailid={emailid}&OTP={OTP}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function GetForgotPassword_new(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, Userid As String, emailid As String, OTP As String) As String

    ''' <summary>
    ''' GetForgotUsername_new declares the same ten parameters, names and order as
    ''' GetForgotUsername, only under a different route. A client chooses between them by route
    ''' segment alone.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/GetForgotUsername_new?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&mailid={mailid}&Reqfrm={Reqfrm}&ReqBy={ReqBy}&Errno={Errno}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function GetForgotUsername_new(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, mailid As String, Reqfrm As String, ReqBy As String, Errno As String) As String


    '-----------V 2.0 FUND interactions---------
    '------------------------------------------------
    <OperationContract()>
    <WebInvoke(UriTemplate:="/RegisterUser_Signup?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&Fname={Fname}&Lname={Lname}&MailId={MailId}&Hintqstn={Hintqstn}&HintAns={HintAns}&dob={dob}&mobile={mobile}&userid={userid}&pwd={pwd}&pan={pan}&Encflag={Encflag}&DtData={DtData}&cookie={cookie}&Logindt={Logindt}&Lastlogindt={Lastlogindt}&PwdFlag={PwdFlag}&Remarks={Remarks}&Errno={Errno}&Agent={Agent}&DistFlag={DistFlag}&NRIC={NRIC}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function RegisterUser_Signup(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, Fname As String, Lname As String, MailId As String, Hintqstn As String, HintAns As String, dob As String, mobile As String, userid As String, pwd As String, pan As String, Encflag As String, DtData As String, cookie As String, Logindt As String, Lastlogindt As String, PwdFlag As String, Remarks As String, Errno As String, Agent As String, DistFlag As String, NRIC As String) As String

    ''' <summary>
    ''' email, otp and NRIC arrive together in one request after the shared prefix. All three are
    ''' strings, so checking that the otp belongs to the email or NRIC is left entirely to the
    ''' implementation.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/GetemailOtp?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&email={email}&otp={otp}&NRIC={NRIC}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function GetemailOtp(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, email As String, otp As String, NRIC As String) As String

    ''' <summary>
    ''' Both newPassword and oldpassword are query variables. WCF percent-decodes each value before
    ''' binding, so characters such as &amp; or + in a password must be percent-encoded by the
    ''' caller. Otherwise &amp; ends the value early and + may come through as a space.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/ResetPassword?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&Userid={Userid}&newPassword={newPassword}&oldpassword={oldpassword}&ReqBy={ReqBy}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function ResetPassword(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, Userid As String, newPassword As String, oldpassword As String, ReqBy As String) As String

    ''' <summary>
    ''' Only mailid and teststr are bound here. Unlike most operations in this contract, there is no
    ''' Adminusername, Adminpassword or device prefix to pass.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/Testmail?mailid={mailid}&teststr={teststr}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function Testmail(mailid As String, teststr As String) As String

    ''' <summary>
    ''' Folio is a String here, as in Deassociate and BrokerDetailsByFolio. In contrast,
    ''' RedemptionSave's Acno is an Integer that WCF converts and can reject.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/GetAssetclass?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&Folio={Folio}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function GetAssetclass(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, Folio As String) As String

    ''' <summary>
    ''' Opt, SchemeType and Plantype follow the shared prefix as free-text strings. Any
    ''' allowed-value checking happens in the implementation, not in the binding.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/GetMasterNewpur?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&Opt={Opt}&SchemeType={SchemeType}&Plantype={Plantype}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function GetMasterNewpur(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, Opt As String, SchemeType As String, Plantype As String) As String


    ''' <summary>
    ''' Scheme, Plan, Opt and Folio together select the holding. Each binds by its template name, so
    ''' the four can be reordered in the signature without affecting clients.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/PortfolioInvestmentDetails?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&Scheme={Scheme}&Plan={Plan}&Opt={Opt}&Folio={Folio}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function PortfolioInvestmentDetails(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, Scheme As String, Plan As String, Opt As String, Folio As String) As String

    ''' <summary>
    ''' Option is a VB keyword, so the parameter is written [Option] in brackets. It still binds to
    ''' the template variable {Option}. This operation takes 25 variables, the shared prefix plus 19
    ''' statement fields. FrmDt and ToDt are plain strings, so WCF applies no date parsing.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/GetAccountStatement?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&ACno={ACno}&Scheme={Scheme}&Plan={Plan}&Option={Option}&Userid={Userid}&FrmDt={FrmDt}&ToDt={ToDt}&Remarks={Remarks}&Detail={Detail}&Refno={Refno}&RequestedBy={RequestedBy}&IdProof={IdProof}&IDproofSubmitted={IDproofSubmitted}&Source={Source}&MacId={MacId}&MacIp={MacIp}&Branch={Branch}&Language={Language}&SOAtype={SOAtype}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function GetAccountStatement(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, ACno As String, Scheme As String, Plan As String, [Option] As String, Userid As String, FrmDt As String, ToDt As String, Remarks As String, Detail As String, Refno As String, RequestedBy As String, IdProof As String, IDproofSubmitted As String,
                                 Source As String, MacId As String, MacIp As String, Branch As String, Language As String, SOAtype As String) As String


    ''' <summary>
    ''' Userid, PAN, Mobile and Relation are all strings after the shared prefix. None of them is
    ''' converted or validated by the binding layer.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/GetOnlinePIN?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&Userid={Userid}&PAN={PAN}&Mobile={Mobile}&Relation={Relation}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function GetOnlinePIN(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, Userid As String, PAN As String, Mobile As String, Relation As String) As String

    ''' <summary>
    ''' Refno and OTP are the only arguments after the shared prefix. An omitted OTP still matches
    ''' the route and arrives as Nothing.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/AssociateFolio?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&Refno={Refno}&OTP={OTP}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function AssociateFolio(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, Refno As String, OTP As String) As String

    ''' <summary>
    ''' Only Folio follows the shared prefix here; it is bound by name like every other variable in
    ''' this contract.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/Deassociate?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&Folio={Folio}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function Deassociate(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, Folio As String) As String


    ''' <summary>
    ''' UserId, Mobile and PIN are bound as strings. A PIN with leading zeros, such as 0042,
    ''' therefore reaches the implementation unchanged rather than becoming the number 42.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/FolioByMobile?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&UserId={UserId}&Mobile={Mobile}&PIN={PIN}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function FolioByMobile(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, UserId As String, Mobile As String, PIN As String) As String

    ''' <summary>
    ''' PAN and UserId are the lookup arguments. The template spells the variable UserId, and the
    ''' parameter matches it exactly.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/GetPrimaryNRIC?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&PAN={PAN}&UserId={UserId}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function GetPrimaryNRIC(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, PAN As String, UserId As String) As String


    ''' <summary>
    ''' The template variable is {UserId} but the parameter is Userid. WCF matches template
    ''' variables to parameters without regard to case, so this still binds.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/GetDistributorDetailsbyNRIC?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&UserId={UserId}&NRIC={NRIC}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function GetDistributorDetailsbyNRIC(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, Userid As String, NRIC As String) As String


    ''' <summary>
    ''' As in GetDistributorDetailsbyNRIC, {UserId} binds to the parameter Userid through
    ''' case-insensitive matching. flag is a free-text string.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/TrxnDetailsforPeriod?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&UserId={UserId}&flag={flag}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function TrxnDetailsforPeriod(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, Userid As String, flag As String) As String


    ''' <summary>
    ''' {UserID} binds to the parameter Userid despite the different casing. Period1 and Period2 are
    ''' strings, so their format is whatever the client and implementation agree on.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/SalesbyFund?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&UserID={UserID}&Period1={Period1}&Period2={Period2}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function SalesbyFund(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, Userid As String, Period1 As String, Period2 As String) As String

    ''' <summary>
    ''' Here the fund variable is lowercase in both the template and the signature, unlike the Fund
    ''' of the shared prefix elsewhere. Clients build the query string with this route's spelling.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/MonthlyAUM?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&fund={fund}&UserID={UserID}&Period1={Period1}&Period2={Period2}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function MonthlyAUM(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, fund As String, UserID As String, Period1 As String, Period2 As String) As String

    ''' <summary>
    ''' Fimmno and Flag follow UserID and the two periods. All eleven parameters are strings, so
    ''' none can fail WCF conversion.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/Commissiondetails?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&UserID={UserID}&Period1={Period1}&Period2={Period2}&Fimmno={Fimmno}&Flag={Flag}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function Commissiondetails(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, UserID As String, Period1 As String, Period2 As String, Fimmno As String, Flag As String) As String

    ''' <summary>
    ''' The underscore after the WebInvoke attribute is an explicit line continuation joining the
    ''' attribute to the Function line. Nric is the only argument after the shared prefix.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/AgentDownline?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&Nric={Nric}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)> _
    Function AgentDownline(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, Fund As String, Nric As String) As String

    ''' <summary>
    ''' Fund is not in the usual sixth position: the template puts {fund} last, after username and
    ''' invdstflag. The signature also ends with Fund, with different casing. Binding by name,
    ''' case-insensitively, still pairs them.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/UpdateDeviceIMEI?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&username={username}&invdstflag={invdstflag}&fund={fund}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function UpdateDeviceIMEI(Adminusername As String, Adminpassword As String, IMEI As String, OS As String, APKVer As String, username As String, invdstflag As String, Fund As String) As String


    ''' <summary>
    ''' The template writes {plan} while the parameter is Plan, and case-insensitive matching binds
    ''' them. Acno, OldIhno and ErrNo are Integer, UntAmtValue is Single, and TrnDate and
    ''' SAFreviewdate are Date. WCF converts each from text before the call, so a value such as
    ''' Acno=12a or an unparseable date fails the request before the method runs.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/RedemptionSave?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&fund={fund}&Scheme={Scheme}&Plan={plan}&Opt={Opt}&Acno={Acno}&RedFlg={RedFlg}&UntAmtFlg={UntAmtFlg}&UntAmtValue={UntAmtValue}&UserId={UserId}&Tpin={Tpin}&Mstatus={Mstatus}&Fname={Fname}&Mname={Mname}&Lname={Lname}&CutTime={CutTime}&PangNo={PangNo}&IP={IP}&TrnDate={TrnDate}&BnkAcName={BnkAcName}&BnkAcNo={BnkAcNo}&BnkIfsc={BnkIfsc}&BnkAccType={BnkAccType}&BnkAdd1={BnkAdd1}&BnkAdd2={BnkAdd2}&BnkAdd3={BnkAdd3}&BnkCity={BnkCity}&BnkPin={BnkPin}&MicrCode={MicrCode}&OldIhno={OldIhno}&InvDistFlag={InvDistFlag}&ErrNo={ErrNo}&ErrMsg={ErrMsg}&MultiBankDet={MultiBankDet}&InstaRedFlg={InstaRedFlg}&ARNCode={ARNCode}&loadoverride={loadoverride}&overridepercentage={overridepercentage}&riskscore={riskscore}&risktolerance={risktolerance}&SAFreviewdate={SAFreviewdate}&SAFreviewrequired={SAFreviewrequired}",
                  Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function RedemptionSave(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Scheme As String, ByVal Plan As String, ByVal Opt As String, ByVal Acno As Integer, ByVal RedFlg As String, ByVal UntAmtFlg As String, ByVal UntAmtValue As Single, ByVal UserId As String, ByVal Tpin As String, ByVal Mstatus As String, ByVal Fname As String, ByVal Mname As String, ByVal Lname As String, ByVal CutTime As String, ByVal PangNo As String, ByVal IP As String, ByVal TrnDate As Date, ByVal BnkAcName As String, ByVal BnkAcNo As String, ByVal BnkIfsc As String, ByVal BnkAccType As String, ByVal BnkAdd1 As String, ByVal BnkAdd2 As String, ByVal BnkAdd3 As String, ByVal BnkCity As String, ByVal BnkPin As String, ByVal MicrCode As String, ByVal OldIhno As Integer, ByVal InvDistFlag As String, ByVal ErrNo As Integer, ByVal ErrMsg As String, ByVal MultiBankDet As String, ByVal InstaRedFlg As String, ByVal ARNCode As String, ByVal loadoverride As String, ByVal overridepercentage As String, ByVal riskscore As String, ByVal risktolerance As String, ByVal SAFreviewdate As Date, ByVal SAFreviewrequired As String) As String


    ''' <summary>
    ''' Scheme, Plan, Opt, RedFlg, UntAmtFlg, TFund, TScheme, TPlan, TOpt and EUINFlag are declared
    ''' as Char. Each query value must therefore be exactly one character: Scheme=A binds, but
    ''' Scheme=AB fails conversion and the request never reaches the method. IMEI and IMEINO are
    ''' separate variables, and both bind.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/SwitchSave?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&Scheme={Scheme}&Plan={Plan}&Opt={Opt}&Acno={Acno}&RedFlg={RedFlg}&UntAmtFlg={UntAmtFlg}&UntAmtValue={UntAmtValue}&TFund={TFund}&TScheme={TScheme}&TPlan={TPlan}&TOpt={TOpt}&TAcno={TAcno}&Agent={Agent}&UserId={UserId}&Tpin={Tpin}&Mstatus={Mstatus}&Fname={Fname}&Mname={Mname}&Lname={Lname}&PangNo={PangNo}&MapinId={MapinId}&Entby={Entby}&TrnDate={TrnDate}&EUINNo={EUINNo}&EUINFlag={EUINFlag}&OldIhno={OldIhno}&SubBroker={SubBroker}&SubBrokerArn={SubBrokerArn}&EuinCode={EuinCode}&EuinValid={EuinValid}&InvDistFlag={InvDistFlag}&IMEINO={IMEINO}&ErrNo={ErrNo}&ErrMsg={ErrMsg}&loadoverride={loadoverride}&overridepercentage={overridepercentage}&riskscore={riskscore}&risktolerance={risktolerance}&SAFreviewdate={SAFreviewdate}&SAFreviewrequired={SAFreviewrequired}",
              Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function SwitchSave(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Scheme As Char, ByVal Plan As Char, ByVal Opt As Char, ByVal Acno As Int32, ByVal RedFlg As Char, ByVal UntAmtFlg As Char, ByVal UntAmtValue As Single, ByVal TFund As Char, ByVal TScheme As Char, ByVal TPlan As Char, ByVal TOpt As Char, ByVal TAcno As Int32, ByVal Agent As String, ByVal UserId As String, ByVal Tpin As String, ByVal Mstatus As String, ByVal Fname As String, ByVal Mname As String, ByVal Lname As String, ByVal PangNo As String, ByVal MapinId As String, ByVal Entby As String, ByVal TrnDate As Date, ByVal EUINNo As String, ByVal EUINFlag As Char, ByVal OldIhno As Int32, ByVal SubBroker As String, ByVal SubBrokerArn As String, ByVal EuinCode As String, ByVal EuinValid As String, ByVal InvDistFlag As String, ByVal IMEINO As String, ByVal ErrNo As Int32, ByVal ErrMsg As String, ByVal loadoverride As String, ByVal overridepercentage As String, ByVal riskscore As String, ByVal risktolerance As String, ByVal SAFreviewdate As Date, ByVal SAFreviewrequired As String) As String

    ''' <summary>
    ''' Folio, OtpPin, MobileNo and TranType are all strings after the shared prefix. TranType is
    ''' passed through as text, with no enumeration enforced by the binding.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/GenerateOtp?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&Folio={Folio}&OtpPin={OtpPin}&MobileNo={MobileNo}&TranType={TranType}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function GenerateOtp(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal Folio As String, ByVal OtpPin As String, ByVal MobileNo As String, ByVal TranType As String) As String

    ''' <summary>
    ''' xmlParams carries XML inside one query value. The caller must percent-encode characters such
    ''' as &amp;, &lt; and =; an unencoded &amp; would end the value and start a new query key,
    ''' cutting the XML short before binding.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/InsertGenericUpdates?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&xmlParams={xmlParams}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function InsertGenericUpdates(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, xmlParams As String) As String

    ''' <summary>
    ''' AgentCode is the only argument after the shared prefix. Like every String in this contract,
    ''' it is passed unconverted and arrives as Nothing when absent.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/AgentDetails?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&AgentCode={AgentCode}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function AgentDetails(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String,
                                       ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, AgentCode As String) As String

    ''' <summary>
    ''' Folio is the only argument after the shared prefix. As with the other String results under
    ''' ResponseFormat Json, the reply reaches the caller as a JSON string literal.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/BrokerDetailsByFolio?Adminusername={Adminusername}&Adminpassword={Adminpassword}&IMEI={IMEI}&OS={OS}&APKVer={APKVer}&Fund={Fund}&Folio={Folio}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function BrokerDetailsByFolio(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String,
                                       ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, Folio As String) As String
End Interface
