Imports System
Imports System.Text
Imports System.IO
Imports System.Web
Imports System.Web.HttpContext
Imports System.Security.Cryptography
Imports System.Configuration
Imports System.Net
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Data
Imports System.Math
Imports System.ServiceModel.Channels
Imports System.ServiceModel
''' <summary>
''' GetData is the data layer between the service methods and SQL Server. The query methods below
''' follow one path: read an appSettings entry (usually keyed by the Fund argument), turn it into a
''' connection string with TamperProofStringDecode and the key text KBCONSTR, run one stored
''' procedure through SqlDataAdapter.Fill, then rename the result tables to Dtinformation and, when
''' a second table exists, DtData. On an exception they write a block to the daily error log through
''' WriteLog_WithRef and return a one-row error DataSet from GetErrorcode or GetErrorcode_refno.
''' Callers therefore receive a DataSet on both paths and must look at table names and Error_Code to
''' tell success from failure.
''' </summary>
Public Class GetData
    ''' <summary>
    ''' Instance members kept on the object. The query methods declare their own connections,
    ''' adapters and DataSets as locals, so separate calls on one GetData instance do not hand query
    ''' results to each other through these fields.
    ''' </summary>
    Dim sqlcmd As New SqlCommand
    Dim dsgetdata As New DataSet
    Dim dagetdata As SqlDataAdapter
    Dim obj1 As New EncodingDecoding
    Dim strsql As String = ""
    Dim szAddress As String
    Dim intRefno As String

    ''' <summary>
    ''' Builds the standard failure reply: a DataSet holding one table named Dtinformation with a
    ''' single row. The columns are added without a type, so they are String columns and the code is
    ''' stored as text; GetErrorcode(100, "x") yields one row with Error_Code "100" and
    ''' Error_Message "x". No return type is declared, so the function is typed Object and callers
    ''' declared As DataSet rely on implicit conversion. Using the same table name as the success
    ''' path lets clients read Dtinformation first and branch on Error_Code.
    ''' </summary>
    Public Function GetErrorcode(ByVal Errorcode As Int64, ByVal Errmsg As String)
        Dim drtxn As DataRow
        Dim dstxn As DataSet
        Dim dttxn As DataTable = New DataTable
        dttxn.Columns.Add("Error_Code")
        dttxn.Columns.Add("Error_Message")
        drtxn = dttxn.NewRow
        drtxn("Error_Code") = Errorcode
        drtxn("Error_Message") = Errmsg
        dttxn.Rows.Add(drtxn)
        dstxn = New DataSet
        dstxn.Tables.Add(dttxn)
        dstxn.Tables(0).TableName = "Dtinformation"
        Return dstxn
    End Function
    ''' <summary>
    ''' Same reply shape as GetErrorcode plus an Error_Reqno column, so the request reference
    ''' travels back as its own field instead of being joined to the message. For example
    ''' GetErrorcode_refno(100, msg, "R1") returns one row with Error_Code "100", Error_Message msg
    ''' and Error_Reqno "R1". Several methods pass the literal "100" as the reference. Clients
    ''' therefore meet two error shapes, with and without Error_Reqno, depending on which method
    ''' failed.
    ''' </summary>
    Public Function GetErrorcode_refno(ByVal Errorcode As Int64, ByVal Errmsg As String, ByVal Reqno As String)
        Dim drtxn As DataRow
        Dim dstxn As DataSet
        Dim dttxn As DataTable = New DataTable
        dttxn.Columns.Add("Error_Code")
        dttxn.Columns.Add("Error_Message")
        dttxn.Columns.Add("Error_Reqno")
        drtxn = dttxn.NewRow
        drtxn("Error_Code") = Errorcode
        drtxn("Error_Message") = Errmsg
        drtxn("Error_Reqno") = Reqno
        dttxn.Rows.Add(drtxn)
        dstxn = New DataSet
        dstxn.Tables.Add(dttxn)
        dstxn.Tables(0).TableName = "Dtinformation"
        Return dstxn
    End Function

    ''' <summary>
    ''' Appends one labelled block to a per-day text file under LogFile in the application base
    ''' directory, creating the folder on first use. The labels do not follow the parameter names:
    ''' callers pass ex.Message as ErrDesc, printed under User Info, ex.Source as ErrSrc, printed
    ''' under Error Desc, a timestamp under Other Info, and the call's parameter string under
    ''' Parameter Info. Nothing here catches exceptions, so an I/O failure while called from a
    ''' caller's Catch block leaves that caller as an exception instead of an error DataSet.
    ''' </summary>
    Public Sub WriteLog_WithRef(ByVal Reqrefno As String, ByVal ErrDesc As String, ByVal ErrSrc As String, ByVal DateTime As Date, ByVal ErrIn As String, ByVal callid As String)
        ' CreateDirectory also succeeds when the folder already exists, so two requests that both
        ' pass the Exists check before either creates the folder still both continue to the
        ' append.
        If Not System.IO.Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "\LogFile") Then
            System.IO.Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\LogFile")
        End If

        ' The parameter named DateTime hides the System.DateTime type inside this method, which is
        ' why the file date is read through the full name System.DateTime.Now. The pattern
        ' ddMMMyyyy gives a two-digit day, the current culture's abbreviated month name and a
        ' four-digit year, so one file is used per calendar day. VB literals have no escape
        ' sequences, so the doubled backslashes stay in the path; Windows treats repeated
        ' separators as one, so the file lands in the folder created above.
        Dim FILE_NAME As String = AppDomain.CurrentDomain.BaseDirectory & "\\LogFile\\Error" & System.DateTime.Now.ToString("ddMMMyyyy") & ".log"
        Dim objStreamWriter As StreamWriter
        ' File.AppendText creates the file when it is missing and otherwise writes at its end, so
        ' blocks from the same day accumulate in the order they are written.
        objStreamWriter = File.AppendText(FILE_NAME)

        Dim err As New StringBuilder("")
        ' Now is the moment of logging; the value printed under Other Info is the caller's
        ' argument, which callers build with CDate(Date.Now.ToString), a round trip through text
        ' that drops fractions of a second.
        err.Append("Error Date      :" & vbTab & Now & vbCrLf)
        err.Append("Module          :DATALAYER" & vbCrLf)
        err.Append("User Reqrefno   :" & Reqrefno & vbCrLf)
        err.Append("User Info       :" & ErrDesc & vbCrLf)
        err.Append("Error Desc      :" & ErrSrc & vbCrLf)
        err.Append("Other Info      :" & DateTime & vbCrLf)
        err.Append("Error In        :" & ErrIn & vbCrLf)
        err.Append("Parameter Info  :" & callid & vbCrLf)
        ' The row of asterisks separates consecutive blocks in the same day's file, making it
        ' possible to split the file back into entries.
        err.Append("*********************************************************************")


        objStreamWriter.WriteLine(err.ToString)
        ' Closing flushes the buffered text to disk and releases the file handle so the next call
        ' can open the same file for append.
        objStreamWriter.Close()

        If objStreamWriter Is Nothing = True Then
            objStreamWriter.Close()
            objStreamWriter = Nothing
        End If
    End Sub
  
    ''' <summary>
    ''' Unpacks a protected string of the form A-B, where A is the Base64 of the UTF-8 payload and B
    ''' the Base64 of its MACTripleDES code, and returns the payload after checking the code. The
    ''' MAC key is the 16-byte MD5 digest of the UTF-8 key text, a valid key length for the
    ''' triple-DES MAC. The query methods call it with appSettings values and the key text KBCONSTR,
    ''' so a configured entry that fails the check makes the calling query fail and return its error
    ''' DataSet.
    ''' </summary>
    Public Function TamperProofStringDecode(value As String, key As String) As String
        Dim DecodedString As String = ""
        Dim HashedDecodedString As String = ""

        Dim DecodedHashValue As String = ""
        Dim macHasher As New System.Security.Cryptography.MACTripleDES
        Dim md5Hasher As New System.Security.Cryptography.MD5CryptoServiceProvider

        ' The same key text has to be used when the protected string is produced; a different key
        ' gives a different MD5 digest, hence a different MAC, and the comparison below fails.
        macHasher.Key = md5Hasher.ComputeHash((System.Text.Encoding.UTF8.GetBytes(key)))
        Try
            ' Base64 output contains no hyphen, so splitting on "-" separates payload and code. A
            ' value without a hyphen makes index 1 throw IndexOutOfRangeException, and invalid
            ' Base64 makes FromBase64String throw FormatException; both land in the Catch below.
            DecodedString = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(value.Split("-")(0)))
            DecodedHashValue = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(value.Split("-")(1)))

            ' The MAC is recomputed over the payload's UTF-8 bytes and turned into text with the
            ' same UTF-8 decoding as the stored code, so both sides of the comparison come from
            ' identical conversions of byte arrays.
            HashedDecodedString = System.Text.Encoding.UTF8.GetString(macHasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(DecodedString)))
            If DecodedHashValue <> HashedDecodedString Then
                Throw New ArgumentException("Hash value does not match")
            End If
        Catch ex As Exception
            ' Any failure inside the Try, including the mismatch thrown just above, is replaced by
            ' one ArgumentException with the message Invalid TamperProofString, so callers cannot
            ' tell a malformed value from a wrong code.
            Throw New ArgumentException("Invalid TamperProofString")
        End Try

        Return DecodedString
    End Function
    ''' <summary>
    ''' Authenticates a user through mobileapp_AuthenticateUser on the fund's database. Fund selects
    ''' the appSettings entry; if no entry has that name, AppSettings returns Nothing, the ToString
    ''' call throws, and the Catch returns error 100. Two or more result sets mark the reply the
    ''' procedure gives for a found user: the first becomes Dtinformation with an added
    ''' EncryptionFlag of Y and the second DtData. With one result set that table is renamed and
    ''' returned without the flag column.
    ''' </summary>
    Function GetUserData_New_V17(ByVal Reqno As String, ByVal Fund As String, ByVal UserName As String, ByVal Password As String, ByVal i_ReqBy As String, ByVal Imei As String, ByVal OS As String, ByVal LoginMode As String, ByVal token As String, ByVal errorno As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            ' The decoded appSettings value is used directly as the connection string; a value
            ' rejected by TamperProofStringDecode raises ArgumentException here, before any
            ' database contact.
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_AuthenticateUser", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            ' Each VarChar parameter has a fixed size, and SqlClient sends at most that many
            ' characters for an input value, so a user id longer than 120 characters is cut rather
            ' than rejected.
            dagetmaster.SelectCommand.Parameters.Add("@i_UserID", SqlDbType.VarChar, 120).Value = UserName
            dagetmaster.SelectCommand.Parameters.Add("@i_Password", SqlDbType.VarChar, 50).Value = Password
            dagetmaster.SelectCommand.Parameters.Add("@i_ReqBy", SqlDbType.VarChar, 1).Value = i_ReqBy
            dagetmaster.SelectCommand.Parameters.Add("@i_IMEI", SqlDbType.VarChar, 100).Value = Imei
            dagetmaster.SelectCommand.Parameters.Add("@i_OS", SqlDbType.VarChar, 100).Value = OS
            dagetmaster.SelectCommand.Parameters.Add("@i_LoginMode", SqlDbType.VarChar, 300).Value = LoginMode
            dagetmaster.SelectCommand.Parameters.Add("@i_token", SqlDbType.VarChar, 5000).Value = token
            dagetmaster.SelectCommand.Parameters.Add("@i_fund", SqlDbType.VarChar, 10).Value = Fund
            ' @o_ErrNo keeps the default Input direction and is typed Int, so errorno must hold
            ' text that converts to an integer; a value such as "abc" fails conversion during Fill
            ' and the method returns error 100. Nothing is read back from this parameter after the
            ' call.
            dagetmaster.SelectCommand.Parameters.Add("@o_ErrNo", SqlDbType.Int).Value = errorno
            ' CommandTimeout is in seconds: the procedure may run up to ten minutes before
            ' SqlClient aborts it with a timeout exception, which the Catch turns into error 100.
            dagetmaster.SelectCommand.CommandTimeout = 600
            ' Fill opens the closed connection itself and closes it again when done, which is why
            ' no method in this class calls Open or Close.
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(0).Columns.Add("EncryptionFlag", GetType(String))
                ' Only row 0 receives the value; further rows keep DBNull in the new column. If
                ' the first result set has no rows, Rows(0) throws and the caller gets the error
                ' DataSet instead.
                dsgetmaster.Tables(0).Rows(0).Item("EncryptionFlag") = "Y"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            ' The log masks the password with asterisks and writes the other inputs, including the
            ' token, as given.
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "AuthenticateUser ", "@i_UserID=" & UserName & ",@i_Password=****,@i_ReqBy=" & i_ReqBy & ",@i_IMEI=" & Imei & ",@i_OS=" & OS & ",@i_LoginMode=" & LoginMode & ",@i_token=" & token)
            Return GetErrorcode_refno(100, "Error occured while processing the Request ", Reqno)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Records a request/response pair through SYVELINSmartservice_InsertResponselog_V17, tagging
    ''' both with the caller's network address. Unlike the fund-keyed methods it reads the fixed
    ''' appSettings key KBOLTDBASIAUAT, so Fund is passed to the procedure but does not choose the
    ''' database.
    ''' </summary>
    Public Function SmartService_InserLogRequest(ByVal Fund As String, ByVal requestparam As String, ByVal responseparam As String, ByVal roundtripno As String, ByVal triptype As String, ByVal ReqSucess As String) As DataSet
        Dim objsqlconnection As SqlConnection
        Dim dagetmaster As SqlDataAdapter
        Dim dsgetmaster As DataSet = Nothing
        Try
            ' ipaddress
            Dim context As OperationContext = OperationContext.Current
            ' OperationContext.Current is set while a WCF operation executes; called outside one
            ' it is Nothing, this line throws, and the Catch runs with dsgetmaster still Nothing.
            Dim prop As MessageProperties = context.IncomingMessageProperties
            ' RemoteEndpointMessageProperty carries the client address and port as the transport
            ' sees them; the address is kept for the prefixes added to the logged texts below.
            Dim endpoint As RemoteEndpointMessageProperty = DirectCast(prop(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
            Dim szAddress As String = endpoint.Address
            Dim intPort As Int32 = endpoint.Port
            dsgetmaster = New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String
            kfinconstr = ConfigurationManager.AppSettings("KBOLTDBASIAUAT").ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("SYVELINSmartservice_InsertResponselog_V17", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@i_fund", SqlDbType.VarChar, 10).Value = Fund
            ' Both texts are prefixed with the address and a hyphen, so address A and request abc
            ' are stored as A-abc. The prefix counts toward the 2000 and 5000 character sizes, so
            ' the longest stored request shrinks by the address length plus one.
            dagetmaster.SelectCommand.Parameters.Add("@i_reqparam", SqlDbType.VarChar, 2000).Value = szAddress & "-" & requestparam
            dagetmaster.SelectCommand.Parameters.Add("@i_response", SqlDbType.VarChar, 5000).Value = szAddress & "-" & responseparam
            dagetmaster.SelectCommand.Parameters.Add("@KMR_Roundtripno", SqlDbType.VarChar, 10).Value = roundtripno
            dagetmaster.SelectCommand.Parameters.Add("@KMR_ReqSucess", SqlDbType.VarChar, 2000).Value = ReqSucess
            dagetmaster.SelectCommand.Parameters.Add("@Triptype", SqlDbType.VarChar, 3).Value = triptype
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            ' Both branches return the filled DataSet unchanged; this method does not rename its
            ' tables, so they keep the adapter's default names Table, Table1 and so on.
            If dsgetmaster.Tables.Count > 0 Then
                Return dsgetmaster
            Else
                Return dsgetmaster
            End If
        Catch ex As Exception
            Dim slno As String = ""
            ' The Catch can run before or after Fill, so the DataSet may be Nothing or hold no
            ' rows; KMR_Slno from the first row becomes the log reference when such a row exists,
            ' otherwise the reference is empty.
            If dsgetmaster IsNot Nothing AndAlso dsgetmaster.Tables.Count > 0 AndAlso dsgetmaster.Tables(0).Rows.Count > 0 Then
                slno = dsgetmaster.Tables(0).Rows(0)("KMR_Slno").ToString
            End If
            WriteLog_WithRef(slno, ex.Message, ex.Source, CDate(Date.Now.ToString), "SYVELINSmartservice_InsertResponselog_V17", "@i_fund=" & Fund & ",@i_reqparam=" & szAddress & "-" & requestparam & ",@i_response=" & szAddress & "-" & responseparam & ",@KMR_Roundtripno=" & roundtripno & ",@KMR_ReqSucess=" & ReqSucess & ",@Triptype=" & triptype)
            ' This method's error reply comes from GetErrorcode, so it carries no request
            ' reference column.
            Return GetErrorcode(100, "Error occured while processing the Request")
        End Try

    End Function

    Function getForgotUsernameData(ByVal reqno As String, ByVal Fund As String, ByVal mailid As String, ByVal Reqfrm As String, ByVal ReqBy As String, ByVal Errno As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("Smartservice_ForgotUsernameVer13_V17", objsqlconnection)
            dagetmaster.SelectCommand.Parameters.Add("@i_mailid", SqlDbType.VarChar, 50).Value = mailid
            dagetmaster.SelectCommand.Parameters.Add("@i_reqfrm", SqlDbType.VarChar, 10).Value = "MobileAPP"
            dagetmaster.SelectCommand.Parameters.Add("@i_ReqBy", SqlDbType.VarChar, 1).Value = ReqBy
            dagetmaster.SelectCommand.Parameters.Add("@i_errno", SqlDbType.VarChar, 1).Value = Errno
            dagetmaster.SelectCommand.Parameters.Add("@fund", SqlDbType.VarChar, 10).Value = Fund
            ' CommandType is set after the parameters are added; the order makes no difference
            ' because the command runs only inside Fill.
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                ' The mail is sent before the tables are renamed; SendForgotPassword reads the
                ' second table by index, so the rename order does not affect it. With flag U that
                ' function uses its password parameter as the recipient, which is why mailid is
                ' passed in that position. Send failures are handled in its own Catch, so a failed
                ' mail still returns this success reply.
                SendForgotPassword(reqno, dsgetmaster, "", mailid, "U", "")
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(0).Columns.Add("EncryptionFlag", GetType(String))
                dsgetmaster.Tables(0).Rows(0).Item("EncryptionFlag") = "N"
                ' Naming table 1 and then removing it leaves Dtinformation as the one table in the
                ' reply, so the user id leaves the service through the e-mail and not in the
                ' response.
                dsgetmaster.Tables(1).TableName = "dtHistoricNavDays"
                dsgetmaster.Tables.RemoveAt(1)
            Else
                ' With one result set the procedure's answer is returned with EncryptionFlag N
                ' added; an empty result set makes Rows(0) throw and yields error 100.
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(0).Columns.Add("EncryptionFlag", GetType(String))
                dsgetmaster.Tables(0).Rows(0).Item("EncryptionFlag") = "N"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "Smartservice_ForgotUsernameVer13_V17 ", "@i_mailid=" & mailid & ",@i_reqfrm=MobileAPP,@i_ReqBy=" & ReqBy & ",@i_errno=" & Errno & ",@fund=" & Fund)
            Return GetErrorcode_refno(100, "Error occured while processing the Request ", reqno)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Same flow as getForgotUsernameData, run against mobileapp_ForgotUsername: on a match the
    ''' user id is mailed through SendForgotPassword with flag U and the second table is removed
    ''' from the reply before it is returned.
    ''' </summary>
    Function getForgotUsernameData_new(ByVal reqno As String, ByVal Fund As String, ByVal mailid As String, ByVal Reqfrm As String, ByVal ReqBy As String, ByVal Errno As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_ForgotUsername", objsqlconnection)
            dagetmaster.SelectCommand.Parameters.Add("@i_mailid", SqlDbType.VarChar, 50).Value = mailid
            dagetmaster.SelectCommand.Parameters.Add("@i_reqfrm", SqlDbType.VarChar, 10).Value = "MobileAPP"
            dagetmaster.SelectCommand.Parameters.Add("@i_ReqBy", SqlDbType.VarChar, 1).Value = ReqBy
            dagetmaster.SelectCommand.Parameters.Add("@i_errno", SqlDbType.VarChar, 1).Value = Errno
            dagetmaster.SelectCommand.Parameters.Add("@fund", SqlDbType.VarChar, 10).Value = Fund
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                SendForgotPassword(reqno, dsgetmaster, "", mailid, "U", "")
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(0).Columns.Add("EncryptionFlag", GetType(String))
                dsgetmaster.Tables(0).Rows(0).Item("EncryptionFlag") = "N"
                dsgetmaster.Tables(1).TableName = "dtHistoricNavDays"
                dsgetmaster.Tables.RemoveAt(1)
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(0).Columns.Add("EncryptionFlag", GetType(String))
                dsgetmaster.Tables(0).Rows(0).Item("EncryptionFlag") = "N"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "Smartservice_ForgotUsernameVer13_V17 ", "@i_mailid=" & mailid & ",@i_reqfrm=MobileAPP,@i_ReqBy=" & ReqBy & ",@i_errno=" & Errno & ",@fund=" & Fund)
            Return GetErrorcode_refno(100, "Error occured while processing the Request ", reqno)
        Finally
        End Try
    End Function


    ''' <summary>
    ''' Send the OTP when User Forgot The Password Or Sending Userid when Userid is forgotten
    ''' </summary>
    ''' <param name="reqno"></param>
    ''' <param name="dsinvdetails"></param>
    ''' <param name="attachment"></param>
    ''' <param name="password"></param>
    ''' <param name="flag"></param>
    ''' <param name="OTP"></param>
    ''' <returns></returns>
    Function SendForgotPassword_New(ByVal reqno As String, ByVal dsinvdetails As DataSet, ByVal attachment As String, ByVal password As String, ByVal flag As String, ByVal OTP As String) As String
        ' Builds an HTML message and sends it through the CDO.Message COM object, created by late
        ' binding on an Object variable, which works here because Option Strict is off. Flag R
        ' mails the OTP argument to the Email column of the second table's first row; flag U mails
        ' that row's User ID column to the address passed in the password parameter. SMTP settings
        ' come from appSettings, and a missing key makes ToString throw before anything is sent. A
        ' String result is declared but never assigned, so callers get Nothing.
        Try
            Dim mail As Object
            Dim smtpserver As String
            Dim smtpUserName As String
            Dim smtpPassword As String
            Dim smtpserverport As String
            Dim sendusing As String
            Dim smtpauthenticate As String
            Dim frmEmailid As String

            smtpserver = ConfigurationManager.AppSettings("Server").ToString
            smtpUserName = ConfigurationManager.AppSettings("smtpUserName").ToString
            smtpPassword = ConfigurationManager.AppSettings("smtpPassword").ToString
            smtpserverport = ConfigurationManager.AppSettings("smtpserverport").ToString
            sendusing = ConfigurationManager.AppSettings("sendusing").ToString
            smtpauthenticate = ConfigurationManager.AppSettings("smtpauthenticate").ToString
            frmEmailid = ConfigurationManager.AppSettings("frmEmailid_NEW").ToString

            Dim Sb As New StringBuilder
            Sb.Append("<html><head></head><body>")
            Sb.Append("<p>Dear Investor,</p><table>")
            Sb.Append("<tr>")
            ' The body line is chosen by the upper-cased flag; for a flag other than R or U the
            ' table row is left without cells and the message holds just the greeting and the
            ' timestamp.
            If flag.ToUpper = "R" Then
                Sb.Append("<td>Your One Time Password (OTP) is :</td><td>" & OTP & " </td></tr></table><p>Thank You for using our Services</p><p>Regards,<br /><p>BEST Support</p>")
            ElseIf flag.ToUpper = "U" Then
                Sb.Append("<td>Userid:</td><td>" & dsinvdetails.Tables(1).Rows(0)("User ID") & " </td></tr></table><p>Thank You for using our Services</p><p>Regards,<br /><p>BEST Support</p>")
            End If
            ' hh is a 12-hour clock, so the AM/PM designator from the t pattern is what tells a
            ' morning time from an evening one.
            Sb.Append("<P><small><small><i>Sent from Mobile APP BEST  at: " & DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss ttt") & "</i></p>")

            mail = CreateObject("CDO.Message")

            ' The configuration fields carry server, port, send method, authentication mode, user
            ' name and password; Update commits these field values so that Send uses them.
            With mail.Configuration.Fields
                .Item("http://schemas.microsoft.com/cdo/configuration/smtpserver") = smtpserver
                .Item("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = smtpserverport
                .Item("http://schemas.microsoft.com/cdo/configuration/sendusing") = sendusing
                .Item("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate") = smtpauthenticate
                .Item("http://schemas.microsoft.com/cdo/configuration/sendusername") = smtpUserName
                .Item("http://schemas.microsoft.com/cdo/configuration/sendpassword") = smtpPassword
                .Update()
            End With

            With mail
                .From = frmEmailid
                ' For R the recipient comes from the data row, for U from the password parameter
                ' that the forgot-username callers fill with the mail id. The subject is the
                ' user-id subject for U and the password subject for any other flag.
                If flag = "R" Then
                    .To = dsinvdetails.Tables(1).Rows(0).Item("Email")
                ElseIf flag = "U" Then
                    .To = password
                End If

                If flag.ToUpper = "U" Then
                    .subject = "Prisavo BEST  - Forgot User ID"
                Else
                    .subject = "Prisavo BEST- Forgot Password"
                End If

                .htmlBody = Sb.ToString
                ' Trim is called on the attachment argument, so callers pass an empty string when
                ' there is nothing to attach, as the callers in this class do.
                If attachment.Trim <> "" Then
                    .AddAttachment(attachment)
                End If
                .Send()
            End With
            mail = Nothing
        Catch ex As Exception
            ' Failures are logged under the label SendConfMail and not rethrown, so the caller
            ' continues as if the mail had gone out; the exception message appears twice in the
            ' block, under User Info and under Parameter Info.
            WriteLog_WithRef(reqno, ex.Message, ex.Source, Date.Now.ToString, "SendConfMail", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Checks a password-reset request against mobileapp_Forgotuiddetails using user id, hint
    ''' question and answer, mail id and the OTP, and when the details match mails that same OTP to
    ''' the address in the procedure's second result set. The second table is used for the mail and
    ''' then removed, so the reply carries Dtinformation with EncryptionFlag N. Fund selects the
    ''' database and is not sent to the procedure.
    ''' </summary>
    Function GetRetrievepassworddata_New(ByVal reqno As String, ByVal Fund As String, ByVal userid As String, ByVal hintquestion As String, ByVal hintanswer As String, ByVal emailid As String, ByVal OTP As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_Forgotuiddetails", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@i_Userid", SqlDbType.VarChar, 80).Value = userid
            ' Concatenating with an empty string turns a Nothing argument into an empty string, so
            ' the parameter carries an empty value rather than no value.
            dagetmaster.SelectCommand.Parameters.Add("@i_hintquestion", SqlDbType.VarChar, 200).Value = hintquestion & ""
            dagetmaster.SelectCommand.Parameters.Add("@i_hintanswer", SqlDbType.VarChar, 100).Value = hintanswer & ""
            dagetmaster.SelectCommand.Parameters.Add("@i_emailid", SqlDbType.VarChar, 100).Value = emailid
            dagetmaster.SelectCommand.Parameters.Add("@i_otp", SqlDbType.VarChar, 20).Value = OTP
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(0).Columns.Add("EncryptionFlag", GetType(String))
                dsgetmaster.Tables(0).Rows(0).Item("EncryptionFlag") = "N"
                dsgetmaster.Tables(1).TableName = "DtData"
                ' Flag R makes SendForgotPassword_New read the recipient from the Email column of
                ' DtData's first row, so this call has to run before RemoveAt(1) drops that table.
                ' The OTP mailed is the same value sent in @i_otp.
                SendForgotPassword_New(reqno, dsgetmaster, "", "", "R", OTP)
                dsgetmaster.Tables.RemoveAt(1)
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            ' The hint answer and OTP are masked in the log; user id, hint question and e-mail are
            ' written as given.
            WriteLog_WithRef(reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "mobileapp_Forgotuiddetails ", "@i_Userid=" & userid & ",@i_hintquestion=" & hintquestion & ",@i_hintanswer=****,@i_emailid=" & emailid & ",@i_otp=****")
            Return GetErrorcode_refno(100, "Error occured while processing the Request ", reqno)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Send the OTP when User Forgot The Password Or Sending Userid when Userid is forgotten
    ''' </summary>
    ''' <param name="reqno"></param>
    ''' <param name="dsinvdetails"></param>
    ''' <param name="attachment"></param>
    ''' <param name="password"></param>
    ''' <param name="flag"></param>
    ''' <param name="OTP"></param>
    ''' <returns></returns>
    Function SendForgotPassword(ByVal reqno As String, ByVal dsinvdetails As DataSet, ByVal attachment As String, ByVal password As String, ByVal flag As String, ByVal OTP As String) As String
        ' Same message building, recipient rules, subject rules and frmEmailid_NEW sender as
        ' SendForgotPassword_New; the two forgot-username methods call this one with flag U, while
        ' the password-reset path calls the other one with flag R.
        Try
            Dim mail As Object
            Dim fromemailid As String
            Dim mailadd As String
            Dim smtpserver As String
            Dim smtpUserName As String
            Dim smtpPassword As String
            Dim smtpserverport As String
            Dim sendusing As String
            Dim smtpauthenticate As String
            Dim frmEmailid As String

            fromemailid = "pins@mfservice.example"
            mailadd = "www.mfservice.example"

            smtpserver = ConfigurationManager.AppSettings("Server").ToString
            smtpUserName = ConfigurationManager.AppSettings("smtpUserName").ToString
            smtpPassword = ConfigurationManager.AppSettings("smtpPassword").ToString
            smtpserverport = ConfigurationManager.AppSettings("smtpserverport").ToString
            sendusing = ConfigurationManager.AppSettings("sendusing").ToString
            smtpauthenticate = ConfigurationManager.AppSettings("smtpauthenticate").ToString
            frmEmailid = ConfigurationManager.AppSettings("frmEmailid_NEW").ToString

            Dim Sb As New StringBuilder
            Sb.Append("<html><head></head><body>")
            Sb.Append("<p>Dear Investor,</p><table>")
            Sb.Append("<tr>")
            If flag.ToUpper = "R" Then
                Sb.Append("<td>Your One Time Password (OTP) is :</td><td>" & OTP & " </td></tr></table><p>Thank You for using our Services</p><p>Regards,<br /><p>BEST Support</p>")
            ElseIf flag.ToUpper = "U" Then
                Sb.Append("<td>Userid:</td><td>" & dsinvdetails.Tables(1).Rows(0)("User ID") & " </td></tr></table><p>Thank You for using our Services</p><p>Regards,<br /><p>BEST Support</p>")
            End If
            Sb.Append("<P><small><small><i>Sent from Mobile APP BEST  at: " & DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss ttt") & "</i></p>")

            mail = CreateObject("CDO.Message")

            With mail.Configuration.Fields
                .Item("http://schemas.microsoft.com/cdo/configuration/smtpserver") = smtpserver
                .Item("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = smtpserverport
                .Item("http://schemas.microsoft.com/cdo/configuration/sendusing") = sendusing
                .Item("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate") = smtpauthenticate
                .Item("http://schemas.microsoft.com/cdo/configuration/sendusername") = smtpUserName
                .Item("http://schemas.microsoft.com/cdo/configuration/sendpassword") = smtpPassword
                .Update()
            End With

            With mail
                .From = frmEmailid
                If flag = "R" Then
                    .To = dsinvdetails.Tables(1).Rows(0).Item("Email")
                ElseIf flag = "U" Then
                    .To = password
                End If

                If flag.ToUpper = "U" Then
                    .subject = "Prisavo BEST  - Forgot User ID"
                Else
                    .subject = "Prisavo BEST- Forgot Password"
                End If

                .htmlBody = Sb.ToString
                If attachment.Trim <> "" Then
                    .AddAttachment(attachment)
                End If
                .Send()
            End With
            mail = Nothing
        Catch ex As Exception
            WriteLog_WithRef(reqno, ex.Message, ex.Source, Date.Now.ToString, "SendConfMail", dsinvdetails.Tables(1).Rows(0)("hintques"))
        End Try
    End Function



    ''' <summary>
    ''' Returns the output of mobileapp_TrxnhisData for a user id on the chosen fund. No tables are
    ''' renamed, so they reach the caller as Table, Table1 and so on, while the error reply uses
    ''' Dtinformation; clients can tell the two cases apart by table name. The timeout is 1000
    ''' seconds, longer than the 600-second limit used by many methods here.
    ''' </summary>
    Function GetTxndataByFund(ByVal Reqno As String, ByVal fund As String, ByVal uid As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String
            kfinconstr = ConfigurationManager.AppSettings(fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_TrxnhisData", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@uid", SqlDbType.VarChar, 100).Value = uid
            dagetmaster.SelectCommand.Parameters.Add("@fund", SqlDbType.VarChar, 10).Value = fund
            dagetmaster.SelectCommand.CommandTimeout = 1000
            dagetmaster.Fill(dsgetmaster)
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "mobileapp_Forgotuiddetails ", "@uid=" & uid & ",@fund=" & fund)
            Return GetErrorcode_refno(100, "Error occured while processing the Request ", Reqno)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Fetches data from mobileapp_navgraph for one fund, scheme and plan, with Flag passed through
    ''' in at most five characters; fund, scheme and plan are limited to six characters each. The
    ''' result is returned unrenamed. On failure GetErrorcode puts Reqno in front of the message, so
    ''' Reqno R1 gives Error_Message "R1   Error occured while processing the Request".
    ''' </summary>
    Function Get_NAVGraph(ByVal Reqno As String, ByVal fund As String, ByVal Scheme As String, ByVal Plan As String, ByVal Flag As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String
            kfinconstr = ConfigurationManager.AppSettings(fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_navgraph", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@fund", SqlDbType.VarChar, 6).Value = fund
            dagetmaster.SelectCommand.Parameters.Add("@scheme", SqlDbType.VarChar, 6).Value = Scheme
            dagetmaster.SelectCommand.Parameters.Add("@plan", SqlDbType.VarChar, 6).Value = Plan
            dagetmaster.SelectCommand.Parameters.Add("@flag", SqlDbType.VarChar, 5).Value = Flag
            dagetmaster.SelectCommand.CommandTimeout = 1000
            dagetmaster.Fill(dsgetmaster)
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "mobileapp_navgraph", "@fund=" & fund & ",@scheme=" & Scheme & ",@plan=" & Plan & ",@flag=" & Flag)
            Return GetErrorcode(100, Reqno & "   Error occured while processing the Request")
        Finally
        End Try
    End Function

    'mobileapp_funds
    Function GetFundslistByNRIC(ByVal Reqno As String, ByVal Fund As String, ByVal PAN As String) As DataSet
        ' Returns mobileapp_funds results for one PAN; Fund selects the database and is not sent
        ' to the procedure. Both branches write N into EncryptionFlag without adding the column,
        ' so the procedure's first result set has to contain that column already, otherwise the
        ' assignment throws and the caller gets error 100. A second table, when present, keeps its
        ' default name Table1.
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_funds", objsqlconnection)
            dagetmaster.SelectCommand.Parameters.Add("@pan", SqlDbType.VarChar, 25).Value = PAN
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(0).Rows(0).Item("EncryptionFlag") = "N"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(0).Rows(0).Item("EncryptionFlag") = "N"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "mobileapp_funds", "@i_Fund=" & Fund & ",@pan=" & PAN)
            Return GetErrorcode(100, Reqno & "   Error occured while processing the Request")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Runs ktrack_PrimaryPAN_V17 with the PAN and user id on the fund's database and returns its
    ''' result sets named Dtinformation and, when present, DtData. This layer adds no checks of its
    ''' own; a PAN over 20 characters is cut to the parameter size before it is sent.
    ''' </summary>
    Function UpdatePrimaryPAN(ByVal Reqno As String, ByVal Fund As String, ByVal PAN As String, ByVal Userid As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("ktrack_PrimaryPAN_V17", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@pan", SqlDbType.VarChar, 20).Value = PAN
            dagetmaster.SelectCommand.Parameters.Add("@userid", SqlDbType.VarChar, 50).Value = Userid
            dagetmaster.SelectCommand.CommandTimeout = 1000
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "ktrack_PrimaryPAN_V17", "@i_Fund=" & Fund & ",@pan=" & PAN & ",@userid=" & Userid)
            Return GetErrorcode(100, Reqno & "   Error occured while processing the Request")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Mails an OTP for e-mail verification after mobileapp_checkemail, reached through
    ''' fnCheckEmail_New, approves the address for this fund and NRIC. The address arrives
    ''' URL-encoded and is decoded first, so user%40host becomes user@host and a plus sign becomes a
    ''' space. The OTP is placed in the mail body; this method does not check or store it.
    ''' </summary>
    Function fnEmailOTP_New(ByVal Reqno As String, ByVal Fund As String, ByVal email As String, ByVal otp As String, ByVal NRIC As String) As DataSet
        Try
            Try
                Dim ds As New DataSet
                Dim obj As New EncodingDecoding
                ' The Using block disposes the MailMessage on each exit from the block, including
                ' the Return statements inside it.
                Using mail As New MailMessage()
                    Dim deliverystatus As String = Nothing
                    email = System.Web.HttpUtility.UrlDecode(email)
                    ' The check result decides the outcome: on approval the same DataSet is
                    ' returned after the mail is sent, otherwise it is returned without a mail so
                    ' the client sees the procedure's answer.
                    ds = fnCheckEmail_New(Reqno, Fund, email, otp, NRIC)
                    ' Error_code matches the Error_Code column because DataTable column lookup
                    ' falls back to a case-insensitive match. When fnCheckEmail_New failed it
                    ' returns a one-table error DataSet with Error_Code "100"; the first test is
                    ' then false and AndAlso skips Tables(1), which that DataSet does not have.
                    If ds.Tables(0).Rows(0)("Error_code") = "0" AndAlso ds.Tables(1).Rows(0)("Flg") = "Y" Then
                        Dim client As SmtpClient = New SmtpClient()
                        client.Host = ConfigurationManager.AppSettings("Server").ToString
                        client.Credentials = New NetworkCredential(ConfigurationManager.AppSettings("smtpUserName").ToString, ConfigurationManager.AppSettings("smtpPassword").ToString)
                        ' A non-numeric smtpserverport makes Convert.ToInt32 throw
                        ' FormatException; the Catch then returns that exception's own message as
                        ' Error_Message.
                        client.Port = Convert.ToInt32(ConfigurationManager.AppSettings("smtpserverport").ToString)
                        client.EnableSsl = False
                        ' This SmtpClient path reads the sender from frmEmailid, while the
                        ' CDO-based mail functions read frmEmailid_NEW, so the two kinds of mail
                        ' can carry different sender addresses.
                        mail.From = New MailAddress(ConfigurationManager.AppSettings("frmEmailid").ToString)
                        mail.To.Add(email)
                        mail.Subject = "Prisavo BEST Email Verification"
                        Dim sb As StringBuilder = New StringBuilder
                        sb.Append("<table width='85%'><tr><td><span>Dear <b>Investor,</b></span></td></tr><tr><td><br></td></tr>")
                        sb.Append("<tr><td><span>" & "The One Time Password (OTP) is " & otp & ".</b></span></td></tr><tr><td><br></td></tr>")
                        sb.Append("</table>")
                        sb.Append("Regards,<br/>")
                        sb.Append("Prisavo BEST<br/>")

                        mail.IsBodyHtml = True
                        mail.Body = sb.ToString
                        client.Send(mail)

                        ' DeliveryNotificationOptions is not set in this method, so it holds its
                        ' default None; VB converts that enum value to the string "0", the test
                        ' passes, and the renamed check result is returned.
                        deliverystatus = mail.DeliveryNotificationOptions
                        If deliverystatus = "0" Then
                            If ds.Tables.Count > 1 Then
                                ds.Tables(0).TableName = "Dtinformation"
                                ds.Tables(1).TableName = "DtData"
                            Else
                                ds.Tables(0).TableName = "Dtinformation"
                            End If
                            Return ds
                        End If
                    Else
                        ds.Tables(0).TableName = "Dtinformation"
                    End If
                    Return ds
                End Using
            Catch ex As Exception
                ' Here the log reference and the message both carry Reqno, the OTP is masked, and
                ' the reply uses GetErrorcode with the exception text rather than the generic
                ' message.
                WriteLog_WithRef(Reqno, Reqno & " : " & ex.Message, ex.Source, Date.Now.ToString, "", email & ",****")
                Return GetErrorcode(100, ex.Message.ToString)
            End Try
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Asks mobileapp_checkemail whether an address may be used for this fund and NRIC and returns
    ''' its result sets named Dtinformation and DtData. fnEmailOTP_New relies on this output having
    ''' Error_code in the first table and Flg in the second.
    ''' </summary>
    Function fnCheckEmail_New(ByVal Reqno As String, ByVal Fund As String, ByVal email As String, ByVal OTP As String, ByVal NRIC As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_checkemail", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@fund", SqlDbType.VarChar, 10).Value = Fund
            dagetmaster.SelectCommand.Parameters.Add("@email", SqlDbType.VarChar, 150).Value = email
            dagetmaster.SelectCommand.Parameters.Add("@nric", SqlDbType.VarChar, 50).Value = NRIC
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "mobileapp_checkemail", "@i_Fund=" & Fund & ",@email=" & email)
            Return GetErrorcode(100, Reqno & "   Error occured while processing the Request")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Changes a password through mobileapp_getresetpassword, sending fund, user id, the new
    ''' password, the old password as the caller supplied it, and i_ReqBy in one character. No
    ''' return type is declared, so the function is typed Object, though a DataSet is returned on
    ''' both paths. With two or more result sets the first gains EncryptionFlag N and the second
    ''' becomes DtData.
    ''' </summary>
    Function GetResetpassworddata(ByVal Reqno As String, ByVal Fund As String, ByVal userid As String, ByVal newpassword As String, ByVal encoldpassword As String, ByVal i_ReqBy As String)
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_getresetpassword", objsqlconnection)
            dagetmaster.SelectCommand.Parameters.Add("@i_fund", SqlDbType.VarChar, 10).Value = Fund
            dagetmaster.SelectCommand.Parameters.Add("@i_Userid", SqlDbType.VarChar, 50).Value = userid
            dagetmaster.SelectCommand.Parameters.Add("@i_newpassword", SqlDbType.VarChar, 50).Value = newpassword
            dagetmaster.SelectCommand.Parameters.Add("@i_oldpassword", SqlDbType.VarChar, 50).Value = encoldpassword
            dagetmaster.SelectCommand.Parameters.Add("@i_ReqBy", SqlDbType.VarChar, 1).Value = i_ReqBy
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(0).Columns.Add("EncryptionFlag", GetType(String))
                dsgetmaster.Tables(0).Rows(0).Item("EncryptionFlag") = "N"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            ' Both passwords are masked in the log; the reply's message starts with a colon and
            ' carries no Reqno.
            WriteLog_WithRef(Reqno, Reqno & " : " & ex.Message, ex.Source, CDate(Date.Now.ToString), "mobileapp_getresetpassword", "@Reqno=" & Reqno & ",@i_Userid=" & userid & ",@i_newpassword=****,@i_oldpassword=****,@i_ReqBy=" & i_ReqBy)
            Return GetErrorcode(100, " : " & "Error occured while processing the Request")
        Finally
        End Try
    End Function

    '''<summary>
    ''' v8-Changes for Deviceid tagging and force logout
    '''</summary>
    Function Reguser_Viaemailotp_New(ByVal Reqno As String, ByVal Fund As String, ByVal Fname As String, ByVal Lname As String, ByVal MailId As String, ByVal Hintqstn As String, ByVal HintAns As String, _
                                   ByVal dob As String, ByVal mobile As String, ByVal userid As String, ByVal pwd As String, ByVal pan As String, ByVal Encflag As String, ByVal DtData As String, _
                                   ByVal cookie As String, ByVal Logindt As String, ByVal Lastlogindt As String, ByVal PwdFlag As String, ByVal Remarks As String, ByVal Errno As String, ByVal Agent As String, _
                                   ByVal Invdstflg As String, ByVal IMEI As String, ByVal NRIC As String) As DataSet
        ' Registers a user through mobileapp_InvRegister_NoInv with profile, credential and device
        ' data; the @i_PAN parameter is filled from the NRIC argument. The first result set is
        ' renamed and flagged N without a count check, so a call that returns no result set, or an
        ' empty first table, ends in the Catch with error 100; further tables keep their default
        ' names.
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_InvRegister_NoInv", objsqlconnection)
            dagetmaster.SelectCommand.Parameters.Add("@i_Fname", SqlDbType.VarChar, 50).Value = Fname
            dagetmaster.SelectCommand.Parameters.Add("@i_lname", SqlDbType.VarChar, 50).Value = Lname
            dagetmaster.SelectCommand.Parameters.Add("@i_mailid", SqlDbType.VarChar, 50).Value = MailId
            ' Concatenating with an empty string turns a Nothing hint question or answer into an
            ' empty string before it is sent.
            dagetmaster.SelectCommand.Parameters.Add("@i_hintques", SqlDbType.VarChar, 100).Value = Hintqstn & ""
            dagetmaster.SelectCommand.Parameters.Add("@i_hintans", SqlDbType.VarChar, 50).Value = HintAns & ""
            dagetmaster.SelectCommand.Parameters.Add("@i_dob", SqlDbType.VarChar, 150).Value = dob
            dagetmaster.SelectCommand.Parameters.Add("@i_mobile", SqlDbType.VarChar, 15).Value = mobile
            dagetmaster.SelectCommand.Parameters.Add("@i_UserID", SqlDbType.VarChar, 50).Value = userid
            dagetmaster.SelectCommand.Parameters.Add("@i_passwd", SqlDbType.VarChar, 50).Value = pwd
            dagetmaster.SelectCommand.Parameters.Add("@i_PAN", SqlDbType.VarChar, 50).Value = NRIC
            dagetmaster.SelectCommand.Parameters.Add("@i_encflag", SqlDbType.VarChar, 2).Value = Encflag
            dagetmaster.SelectCommand.Parameters.Add("@i_dtdata", SqlDbType.VarChar, 20).Value = DtData
            dagetmaster.SelectCommand.Parameters.Add("@i_cookie", SqlDbType.VarChar, 5).Value = cookie
            dagetmaster.SelectCommand.Parameters.Add("@i_logindt", SqlDbType.VarChar, 20).Value = Logindt
            dagetmaster.SelectCommand.Parameters.Add("@i_lstlogindt", SqlDbType.VarChar, 2).Value = Lastlogindt
            dagetmaster.SelectCommand.Parameters.Add("@i_pwdflag", SqlDbType.VarChar, 1).Value = PwdFlag
            dagetmaster.SelectCommand.Parameters.Add("@i_Remarks", SqlDbType.VarChar, 150).Value = Remarks
            dagetmaster.SelectCommand.Parameters.Add("@i_errno", SqlDbType.VarChar, 10).Value = Errno
            dagetmaster.SelectCommand.Parameters.Add("@i_agent", SqlDbType.VarChar, 20).Value = Agent
            dagetmaster.SelectCommand.Parameters.Add("@i_invdstflg", SqlDbType.VarChar, 5).Value = Invdstflg
            dagetmaster.SelectCommand.Parameters.Add("@i_imei", SqlDbType.VarChar, 100).Value = IMEI
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            dsgetmaster.Tables(0).TableName = "Dtinformation"
            dsgetmaster.Tables(0).Columns.Add("EncryptionFlag", GetType(String))
            dsgetmaster.Tables(0).Rows(0).Item("EncryptionFlag") = "N"

            Return dsgetmaster
        Catch ex As Exception
            ' Password and hint answer are masked; the remaining profile values are written as
            ' given.
            WriteLog_WithRef(Reqno, Reqno & " : " & ex.Message, ex.Source, CDate(Date.Now.ToString), "mobileapp_InvRegister_NoInv", "@i_Fname=" & Fname & ",@i_lname=" & Lname & ",@i_mailid=" & MailId & ",@i_hintques=" & Hintqstn & ",@i_hintans=****,@i_dob=" & dob & ",@i_mobile=" & mobile & ",@i_UserID=" & userid & ",@i_passwd=****,@i_PAN=" & pan & ",@i_encflag=" & Encflag & ",@i_dtdata=" & DtData & ",@i_cookie=" & cookie & ",@i_logindt=" & Logindt & ",@i_lstlogindt=" & Lastlogindt & ",@i_pwdflag=" & PwdFlag & ",@i_Remarks=" & Remarks & ",@i_errno=" & Errno)
            Return GetErrorcode(100, " : " & "Error occured while processing the Request")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Reads mobileapp_GetAssetClass output for one folio on the fund's database. The fund code is
    ''' cut to four characters and the folio to fifteen when sent, and the 1000-second timeout
    ''' allows a longer run than the login path.
    ''' </summary>
    Function KTrack_GetAssetclass(ByVal Reqno As String, ByVal i_Fund As String, ByVal i_folio As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String
            kfinconstr = ConfigurationManager.AppSettings(i_Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_GetAssetClass", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@fund", SqlDbType.VarChar, 4).Value = i_Fund
            dagetmaster.SelectCommand.Parameters.Add("@folio", SqlDbType.VarChar, 15).Value = i_folio
            dagetmaster.SelectCommand.CommandTimeout = 1000
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If

            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, Reqno & " : " & ex.Message, ex.Source, CDate(Date.Now.ToString), "mobileapp_GetAssetClass", "@fund=" & i_Fund & ",@folio=" & i_folio)
            Return GetErrorcode(100, " : " & "Error occured while processing the Request")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Fetches master data from mobileapp_master; opt selects what the procedure returns and is
    ''' limited to two characters, and the fund code to three. Scheme type and plan mode pass
    ''' through as text. The reply follows the Dtinformation and DtData naming, and errors come back
    ''' through GetErrorcode without Reqno.
    ''' </summary>
    Public Function GetMasterData_Newpurchase(ByVal Reqno As String, ByVal opt As String, ByVal fund As String, ByVal schemetype As String, ByVal plntype As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings(fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_master", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@option", SqlDbType.VarChar, 2).Value = opt
            dagetmaster.SelectCommand.Parameters.Add("@FUND", SqlDbType.VarChar, 3).Value = fund
            dagetmaster.SelectCommand.Parameters.Add("@Asset_Scheme_Type", SqlDbType.VarChar, 180).Value = schemetype
            dagetmaster.SelectCommand.Parameters.Add("@PlnMode", SqlDbType.VarChar, 25).Value = plntype
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, Reqno & " : " & ex.Message, ex.Source, CDate(Date.Now.ToString), "mobileapp_master", "@option=" & opt & ",@FUND=" & fund & ",@Asset_Scheme_Type=" & schemetype & ",@PlnMode=" & plntype)
            Return GetErrorcode(100, " : " & "Error occured while processing the Request")
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Runs mobileapp_calculation_absolute_xirr for one fund, scheme, plan, option and folio and
    ''' returns its result sets; the figures are computed by the procedure, not here. Fund and
    ''' scheme are cut to ten characters, plan and option to five, folio to thirty.
    ''' </summary>
    Function GetPortfolioInvestmentDetails(ByVal Reqno As String, ByVal fund As String, ByVal scheme As String, ByVal pln As String, ByVal opt As String, ByVal folio As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings(fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_calculation_absolute_xirr", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@fund  ", SqlDbType.VarChar, 10).Value = fund
            dagetmaster.SelectCommand.Parameters.Add("@scheme", SqlDbType.VarChar, 10).Value = scheme
            dagetmaster.SelectCommand.Parameters.Add("@plan", SqlDbType.VarChar, 5).Value = pln
            dagetmaster.SelectCommand.Parameters.Add("@opt", SqlDbType.VarChar, 5).Value = opt
            dagetmaster.SelectCommand.Parameters.Add("@folio ", SqlDbType.VarChar, 30).Value = folio
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, Reqno & " : " & ex.Message, ex.Source, CDate(Date.Now.ToString), "mobileapp_calculation_absolute_xirr", "@fund=" & fund & ",@scheme=" & scheme & ",@plan=" & pln & ",@opt=" & opt & ",@folio=" & folio & "")
            Return GetErrorcode(100, " : " & "Error occured while processing the Request")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Queries mobile_GetInvpin with the user id, PAN, relation and fund code. The PAN parameter
    ''' holds ten characters, so a longer identifier is cut before it reaches the procedure.
    ''' </summary>
    Function fn_GetInvpin(ByVal Reqno As String, ByVal Fund As String, ByVal Relation As String, ByVal PAN As String, ByVal UserId As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobile_GetInvpin", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@i_Userid  ", SqlDbType.VarChar, 50).Value = UserId
            dagetmaster.SelectCommand.Parameters.Add("@i_PAN", SqlDbType.VarChar, 10).Value = PAN
            dagetmaster.SelectCommand.Parameters.Add("@i_relation", SqlDbType.VarChar, 50).Value = Relation
            dagetmaster.SelectCommand.Parameters.Add("@fund", SqlDbType.VarChar, 10).Value = Fund
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "mobile_GetInvpin", "@Reqno=" & Reqno & ",@i_Userid=" & UserId & ",@i_PAN=" & PAN & ",@i_relation=" & Relation & ",@fund=" & Fund & "")
            Return GetErrorcode(100, Reqno & "    " & "Error occured while processing the Request")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Sends a reference number together with an OTP to mobileapp_AssociateFolio; both values are
    ''' limited to 25 characters. The OTP is masked in the log line.
    ''' </summary>
    Function fn_AssociateFolio(ByVal Reqno As String, ByVal Fund As String, ByVal refno As String, ByVal OTP As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_AssociateFolio", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@refno", SqlDbType.VarChar, 25).Value = refno
            dagetmaster.SelectCommand.Parameters.Add("@otp", SqlDbType.VarChar, 25).Value = OTP
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "mobileapp_AssociateFolio", "@Reqno=" & Reqno & ",@refno=" & refno & ",@otp=****")
            Return GetErrorcode(100, Reqno & "    " & "Error occured while processing the Request")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Raises an account statement request in two database steps on one connection:
    ''' mobileapp_MobileAcstRefnoGeneration supplies a new reference number, then
    ''' Mobileapp_InsertAcst records the request under it. Detail N, source Mobile App and statement
    ''' type Normal SOA are sent as fixed values. Each Fill opens and closes the shared connection
    ''' itself, so the two steps run in separate connection sessions.
    ''' </summary>
    Function fngetAccountstatement_Byacno(ByVal Reqno As String, ByVal Fund As String, ByVal i_acno As String, ByVal i_scheme As String, ByVal i_plan As String, ByVal i_option As String, ByVal i_userid As String, ByVal i_frmDt As String, ByVal i_toDt As String, ByVal i_remarks As String, ByVal i_Detail As String, ByVal i_Refno As String, ByVal i_RequestedBy As String, ByVal I_IdProof As String, ByVal i_idproofSubmitted As String, ByVal i_Source As String, ByVal i_MacId As String, ByVal i_MacIp As String, ByVal i_branch As String, ByVal i_language As String, ByVal i_soatype As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter, dagetrefno As SqlDataAdapter
            Dim intRefno As Int32 = 0
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet, dsgetrefno As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim szvalue As String
            Dim kfinconstr As String
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))

            dagetrefno = New SqlDataAdapter("mobileapp_MobileAcstRefnoGeneration", objsqlconnection)
            dagetrefno.SelectCommand.CommandType = CommandType.StoredProcedure
            ' @RefNo goes in as zero; the new number is read from the RefNo column of the first
            ' returned row, not from the parameter.
            dagetrefno.SelectCommand.Parameters.Add("@RefNo", SqlDbType.Float).Value = 0
            dagetrefno.SelectCommand.CommandTimeout = 1000
            dagetrefno.Fill(dsgetrefno)
            ' And evaluates both operands, so with no result set at all Tables(0) throws and the
            ' request ends in the Catch; with a table but no rows intRefno stays 0 and the insert
            ' runs with reference 0.
            If dsgetrefno.Tables.Count > 0 And dsgetrefno.Tables(0).Rows.Count > 0 Then
                ' The value passes through text: a whole number such as 1234 prints as "1234" and
                ' converts, while text with a fraction such as "1234.5" makes Convert.ToInt32
                ' throw FormatException.
                intRefno = Convert.ToInt32(dsgetrefno.Tables(0).Rows(0)("RefNo").ToString)
            End If
            szvalue = ""

            dagetmaster = New SqlDataAdapter("Mobileapp_InsertAcst", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.CommandTimeout = 1000
            dagetmaster.SelectCommand.Parameters.Add("@i_Fund", SqlDbType.VarChar, 4).Value = Fund
            ' The date strings are converted to DateTime when the command runs, so an unparseable
            ' date fails inside Fill and returns error 100 with the reference in Error_Reqno.
            dagetmaster.SelectCommand.Parameters.Add("@i_Fromdt", SqlDbType.DateTime).Value = i_frmDt
            dagetmaster.SelectCommand.Parameters.Add("@i_Todt", SqlDbType.DateTime).Value = i_toDt
            dagetmaster.SelectCommand.Parameters.Add("@i_Remarks", SqlDbType.VarChar, 40).Value = i_remarks
            dagetmaster.SelectCommand.Parameters.Add("@i_Detailed", SqlDbType.VarChar, 1).Value = "N"
            dagetmaster.SelectCommand.Parameters.Add("@i_Refno", SqlDbType.Float).Value = intRefno
            dagetmaster.SelectCommand.Parameters.Add("@i_source", SqlDbType.VarChar, 30).Value = "Mobile App"
            dagetmaster.SelectCommand.Parameters.Add("@i_macid", SqlDbType.VarChar, 100).Value = i_MacId
            dagetmaster.SelectCommand.Parameters.Add("@i_macip", SqlDbType.VarChar, 30).Value = i_MacIp
            dagetmaster.SelectCommand.Parameters.Add("@i_branch", SqlDbType.VarChar, 30).Value = i_branch
            dagetmaster.SelectCommand.Parameters.Add("@i_language", SqlDbType.VarChar, 30).Value = i_language
            dagetmaster.SelectCommand.Parameters.Add("@i_soatype", SqlDbType.VarChar, 30).Value = "Normal SOA"
            dagetmaster.SelectCommand.Parameters.Add("@i_Acno", SqlDbType.VarChar, 20).Value = Convert.ToString(i_acno)
            dagetmaster.SelectCommand.Parameters.Add("@i_Sch", SqlDbType.VarChar, 4).Value = i_scheme
            dagetmaster.SelectCommand.Parameters.Add("@i_Pln", SqlDbType.VarChar, 4).Value = i_plan
            dagetmaster.SelectCommand.Parameters.Add("@i_Opt", SqlDbType.VarChar, 2).Value = i_option
            dagetmaster.Fill(dsgetmaster)
            ' The insert's result sets are returned without renaming, under the adapter's default
            ' table names.
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "Mobile_InsertAcst ", "@i_Fund=" & Fund & ",@i_Fromdt=" & i_frmDt & ",@i_Todt=" & i_toDt & ",@i_Remarks=" & i_remarks & ",@i_Detailed=" & "N" & ",@i_Refno=" & intRefno & ",@i_source=" & "Mobile App" & ",@i_macid=" & i_MacId & ",@i_macip=" & i_MacIp & ",@i_branch=" & i_branch & ",@i_language=" & i_language & ",@i_soatype=" & "Normal SOA" & ",@i_Acno=" & i_acno & ",@i_Sch=" & i_scheme & ",@i_Pln =" & i_plan & ",@i_Opt =" & i_option)
            Return GetErrorcode_refno(100, "Error occured while processing the Request ", Reqno)
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Sends the account text, up to 300 characters, unchanged to MOBILEAPP_DeAssociateFolio; Fund
    ''' selects the database and is not sent. The reply uses the usual Dtinformation and DtData
    ''' names.
    ''' </summary>
    Function fn_DeAssociateFolio(ByVal Reqno As String, ByVal Fund As String, ByVal Acno As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("MOBILEAPP_DeAssociateFolio", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@acno", SqlDbType.VarChar, 300).Value = Acno
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)

            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "MOBILEAPP_DeAssociateFolio", "@Reqno=" & Reqno & ",@acno=" & Acno)
            Return GetErrorcode(100, Reqno & "    " & "Error occured while processing the Request")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Looks up folios tied to a mobile number for a user through
    ''' MOBILEAPP_Smartservice_foliowithmobile, sending user id, a mobile number of at most ten
    ''' characters and the PIN. The PIN is masked in the log.
    ''' </summary>
    Function fn_FolioByMobile(ByVal Reqno As String, ByVal Fund As String, ByVal Userid As String, ByVal Mobile As String, ByVal Pin As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("MOBILEAPP_Smartservice_foliowithmobile", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@i_Userid", SqlDbType.VarChar, 50).Value = Userid
            dagetmaster.SelectCommand.Parameters.Add("@i_mobile", SqlDbType.VarChar, 10).Value = Mobile
            dagetmaster.SelectCommand.Parameters.Add("@i_pin", SqlDbType.VarChar, 10).Value = Pin
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "MOBILEAPP_Smartservice_foliowithmobile", "@i_Userid=" & Reqno & ",@i_mobile=" & Mobile & ",@i_pin=****")
            Return GetErrorcode(100, Reqno & "    " & "Error occured while processing the Request")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Reads the record for a PAN and user id through mobileapp_Primary_NRIC; Fund chooses the
    ''' connection. Errors return GetErrorcode with Reqno and four spaces in front of the standard
    ''' message.
    ''' </summary>
    Public Function fn_GetPrimaryNRIC(ByVal Reqno As String, ByVal Fund As String, ByVal PAN As String, ByVal Userid As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_Primary_NRIC", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@pan", SqlDbType.VarChar, 50).Value = PAN
            dagetmaster.SelectCommand.Parameters.Add("@i_Userid", SqlDbType.VarChar, 50).Value = Userid
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "mobileapp_Primary_NRIC", "@i_Userid=" & Reqno & ",@pan=" & PAN & ",@i_Userid=" & Userid)
            Return GetErrorcode(100, Reqno & "    " & "Error occured while processing the Request")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Fetches distributor details by user id and NRIC through mobileapp_get_userinfo_dist, sending
    ''' the fund code as well; the reply uses the Dtinformation and DtData names.
    ''' </summary>
    Function FN_GetDistributorDetailsbyNRIC(ByVal Reqno As String, ByVal Fund As String, ByVal Userid As String, ByVal NRIC As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_get_userinfo_dist", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@i_UserId", SqlDbType.VarChar, 100).Value = Userid
            dagetmaster.SelectCommand.Parameters.Add("@nric", SqlDbType.VarChar, 30).Value = NRIC
            dagetmaster.SelectCommand.Parameters.Add("@fund", SqlDbType.VarChar, 10).Value = Fund
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "mobileapp_get_userinfo_dist", "@i_Userid=" & Userid & ",@nric=" & NRIC & ",@fund=" & Fund)
            Return GetErrorcode(100, Reqno & "    " & "Error occured while processing the Request")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns transaction details for a period from its stored procedure, with Flag (at most five
    ''' characters) passed through for the procedure to interpret; Userid may be up to 250
    ''' characters.
    ''' </summary>
    Function FN_TrxnDetailsforPeriodinPrisavo(ByVal Reqno As String, ByVal Fund As String, ByVal Userid As String, ByVal flag As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("MobileApp_AP_TrxnDetailsforPeriod_Prisavo", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@UserID", SqlDbType.VarChar, 250).Value = Userid
            dagetmaster.SelectCommand.Parameters.Add("@fund", SqlDbType.VarChar, 5).Value = Fund
            dagetmaster.SelectCommand.Parameters.Add("@Flag", SqlDbType.VarChar, 5).Value = flag
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "FN_TrxnDetailsforPeriodinPrisavo", "@i_Userid=" & Userid & ",@Flag=" & flag & ",@fund=" & Fund)
            Return GetErrorcode(100, Reqno & "    " & "Error occured while processing the Request")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Sales figures by fund for a user between two period values, which are sent as text and
    ''' interpreted by the procedure; no date parsing happens here, so the format the procedure
    ''' expects has to come from the client.
    ''' </summary>
    Function Fn_SalesbyFund(ByVal Reqno As String, ByVal Fund As String, ByVal Userid As String, ByVal Period1 As String, ByVal Period2 As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("MobileApp_AP_MySalesbyFund_Prisavo ", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@fund", SqlDbType.VarChar, 200).Value = Fund
            dagetmaster.SelectCommand.Parameters.Add("@UserID", SqlDbType.VarChar, 200).Value = Userid
            dagetmaster.SelectCommand.Parameters.Add("@period", SqlDbType.VarChar, 200).Value = Period1
            dagetmaster.SelectCommand.Parameters.Add("@period2", SqlDbType.VarChar, 200).Value = Period2
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "AP_MySalesbyFund_Prisavo_telsavik", "@Fund=" & Fund & ",@Userid=" & Userid & ",@Period1=" & Period1 & ",@Period2=" & Period2)
            Return GetErrorcode(100, Reqno & "    " & "Error occured while processing the Request")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Same inputs and reply shape as Fn_SalesbyFund, sent to the monthly AUM procedure; the two
    ''' period strings are forwarded untouched.
    ''' </summary>
    Function Fn_MonthlyAUM(ByVal Reqno As String, ByVal Fund As String, ByVal Userid As String, ByVal Period1 As String, ByVal Period2 As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("MobileApp_AP_MyMonthlyAUM_Prisavo", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@fund", SqlDbType.VarChar, 200).Value = Fund
            dagetmaster.SelectCommand.Parameters.Add("@UserID", SqlDbType.VarChar, 200).Value = Userid
            dagetmaster.SelectCommand.Parameters.Add("@period", SqlDbType.VarChar, 200).Value = Period1
            dagetmaster.SelectCommand.Parameters.Add("@period2", SqlDbType.VarChar, 200).Value = Period2
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "AP_MyMonthlyAUM_Prisavo_telsavik", "@Fund=" & Fund & ",@Userid=" & Userid & ",@Period1=" & Period1 & ",@Period2=" & Period2)
            Return GetErrorcode(100, Reqno & "    " & "Error occured while processing the Request")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Adds the fimmno code and a Flag to the user and period inputs and returns the commission
    ''' procedure's result sets under the usual names.
    ''' </summary>
    Function Fn_Commissiondetails(ByVal Reqno As String, ByVal Fund As String, ByVal Fimmno As String, ByVal Userid As String, ByVal Period1 As String, ByVal Period2 As String, ByVal Flag As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("MobileApp_AP_Commissiondetails_Prisavo", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@fund", SqlDbType.VarChar, 200).Value = Fund
            dagetmaster.SelectCommand.Parameters.Add("@fimmno", SqlDbType.VarChar, 250).Value = Fimmno
            dagetmaster.SelectCommand.Parameters.Add("@UserID", SqlDbType.VarChar, 200).Value = Userid
            dagetmaster.SelectCommand.Parameters.Add("@period", SqlDbType.VarChar, 200).Value = Period1
            dagetmaster.SelectCommand.Parameters.Add("@period2", SqlDbType.VarChar, 200).Value = Period2
            dagetmaster.SelectCommand.Parameters.Add("@Flag", SqlDbType.VarChar, 200).Value = Flag
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "AP_Commissiondetails_Prisavo_telsavik", "@Fund=" & Fund & ",@Fimmno=" & Fimmno & ",@Period=" & Period1 & ",@Period2=" & Period2 & ",@Flag=" & Flag)
            Return GetErrorcode(100, Reqno & "    " & "Error occured while processing the Request")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns the agent downline tree for an NRIC; the row layout of the tree is defined by the
    ''' procedure, and this method names the result sets.
    ''' </summary>
    Function Fn_AgentDownline(ByVal Reqno As String, ByVal Fund As String, ByVal NRIC As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("MobileApp_AP_EIBAgentDownline_Tree_Prisavo", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@fund", SqlDbType.VarChar, 10).Value = Fund
            dagetmaster.SelectCommand.Parameters.Add("@Nric", SqlDbType.VarChar, 250).Value = NRIC
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "AP_AgentDownline_Tree_Prisavo_telsavik", "@Fund=" & Fund & ",@NRIC=" & NRIC)
            Return GetErrorcode(100, Reqno & "    " & "Error occured while processing the Request")
        Finally
        End Try
    End Function

    '''<summary>
    ''' v8-Changes for Deviceid tagging and force logout
    '''</summary>    
    Function GetUserData_New_Ver1(ByVal Reqno As String, ByVal Fund As String, ByVal UserName As String, ByVal Password As String, ByVal i_ReqBy As String, ByVal Imei As String, ByVal OS As String, ByVal LoginMode As String, ByVal token As String, ByVal errorno As String, ByVal otp As String) As DataSet
        ' Login variant that also sends an OTP, against the same mobileapp_AuthenticateUser
        ' procedure as GetUserData_New_V17. When the first table reports Error_Code 444 and DtData
        ' has rows, it mails a device-id OTP through sendIMEIupdtemail to the value in the first
        ' column of DtData's first row, and still returns the login reply. The OTP parameter is
        ' typed Int, so an OTP with letters, or more digits than fit in Int32, fails conversion
        ' during Fill and returns error 100.
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_AuthenticateUser", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@i_UserID", SqlDbType.VarChar, 120).Value = UserName
            dagetmaster.SelectCommand.Parameters.Add("@i_Password", SqlDbType.VarChar, 50).Value = Password
            dagetmaster.SelectCommand.Parameters.Add("@i_ReqBy", SqlDbType.VarChar, 1).Value = i_ReqBy
            dagetmaster.SelectCommand.Parameters.Add("@i_IMEI", SqlDbType.VarChar, 100).Value = Imei
            dagetmaster.SelectCommand.Parameters.Add("@i_OS", SqlDbType.VarChar, 100).Value = OS
            dagetmaster.SelectCommand.Parameters.Add("@i_LoginMode", SqlDbType.VarChar, 300).Value = LoginMode
            dagetmaster.SelectCommand.Parameters.Add("@i_token", SqlDbType.VarChar, 5000).Value = token
            dagetmaster.SelectCommand.Parameters.Add("@i_fund", SqlDbType.VarChar, 10).Value = Fund
            dagetmaster.SelectCommand.Parameters.Add("@o_ErrNo", SqlDbType.Int).Value = errorno
            dagetmaster.SelectCommand.Parameters.Add("@i_OTP", SqlDbType.Int).Value = otp
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(0).Columns.Add("EncryptionFlag", GetType(String))
                dsgetmaster.Tables(0).Rows(0).Item("EncryptionFlag") = "Y"
                dsgetmaster.Tables(1).TableName = "DtData"

                ' With Option Strict off the Object value is compared with "444" after VB
                ' conversion, so a numeric Error_Code column holding 444 also matches.
                If dsgetmaster.Tables(0).Rows(0).Item("Error_Code") = "444" Then

                    If (dsgetmaster.Tables(1).Rows.Count > 0) Then
                        ' Convert.ToString maps DBNull to an empty string; the mail then has no
                        ' recipient, and the resulting failure is logged in sendIMEIupdtemail's
                        ' own Catch.
                        sendIMEIupdtemail(otp, Convert.ToString(dsgetmaster.Tables(1).Rows(0)(0)))
                    End If

                End If

            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(Reqno, ex.Message, ex.Source, CDate(Date.Now.ToString), "AuthenticateUser ", "@i_UserID=" & UserName & ",@i_Password=****,@i_ReqBy=" & i_ReqBy & ",@i_IMEI=" & Imei & ",@i_OS=" & OS & ",@i_LoginMode=" & LoginMode & ",@i_token=" & token)
            Return GetErrorcode_refno(100, "Error occured while processing the Request ", Reqno)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Stores a new device identifier for a user through mobileapp_update_imei. The user name
    ''' serves as log reference and as Error_Reqno in the error reply. The reply shape matches the
    ''' login methods, including EncryptionFlag Y on the first row when two or more result sets come
    ''' back.
    ''' </summary>
    Function fn_updateIMEI(ByVal usname As String, ByVal Fund As String, ByVal invdstflag As String, ByVal IMEI As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_update_imei", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@i_UserID", SqlDbType.VarChar, 120).Value = usname
            dagetmaster.SelectCommand.Parameters.Add("@fund", SqlDbType.VarChar, 10).Value = Fund
            dagetmaster.SelectCommand.Parameters.Add("@i_invdstflg", SqlDbType.VarChar, 50).Value = invdstflag
            dagetmaster.SelectCommand.Parameters.Add("@i_imei", SqlDbType.VarChar, 100).Value = IMEI
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(0).Columns.Add("EncryptionFlag", GetType(String))
                dsgetmaster.Tables(0).Rows(0).Item("EncryptionFlag") = "Y"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef(usname, ex.Message, ex.Source, CDate(Date.Now.ToString), "AuthenticateUser ", "@i_UserID=" & usname & ",@fund=" & Fund & ",@i_invdstflg=" & invdstflag & ",@i_IMEI=" & IMEI)
            Return GetErrorcode_refno(100, "Error occured while processing the Request ", usname)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Mails the device-id OTP through CDO.Message using the same appSettings SMTP keys and
    ''' frmEmailid_NEW sender as the forgot-password mails, with a fixed subject and no attachment.
    ''' Errors are logged with **** as reference and not rethrown, and the declared String result is
    ''' not assigned, so callers get Nothing.
    ''' </summary>
    Function sendIMEIupdtemail(ByVal OTP As String, ByVal email As String) As String
        Try
            Dim mail As Object
            Dim smtpserver As String
            Dim smtpUserName As String
            Dim smtpPassword As String
            Dim smtpserverport As String
            Dim sendusing As String
            Dim smtpauthenticate As String
            Dim frmEmailid As String

            smtpserver = ConfigurationManager.AppSettings("Server").ToString
            smtpUserName = ConfigurationManager.AppSettings("smtpUserName").ToString
            smtpPassword = ConfigurationManager.AppSettings("smtpPassword").ToString
            smtpserverport = ConfigurationManager.AppSettings("smtpserverport").ToString
            sendusing = ConfigurationManager.AppSettings("sendusing").ToString
            smtpauthenticate = ConfigurationManager.AppSettings("smtpauthenticate").ToString
            frmEmailid = ConfigurationManager.AppSettings("frmEmailid_NEW").ToString

            Dim Sb As New StringBuilder
            Sb.Append("<html><head></head><body>")
            Sb.Append("<table><tr><td>Dear User</td></tr>")
            Sb.Append("<tr>")

            Sb.Append("<td>OTP for Device id updation is: </td><td> " & OTP & " </td></tr></table><p>Thank You for using our Services</p><p>Regards,<br /><p>BEST Support</p>")
            Sb.Append("<P><small><small><i>Sent from Mobile APP BEST  at: " & DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss ttt") & "</i></p>")

            mail = CreateObject("CDO.Message")

            With mail.Configuration.Fields
                .Item("http://schemas.microsoft.com/cdo/configuration/smtpserver") = smtpserver
                .Item("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = smtpserverport
                .Item("http://schemas.microsoft.com/cdo/configuration/sendusing") = sendusing
                .Item("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate") = smtpauthenticate
                .Item("http://schemas.microsoft.com/cdo/configuration/sendusername") = smtpUserName
                .Item("http://schemas.microsoft.com/cdo/configuration/sendpassword") = smtpPassword
                .Update()
            End With

            With mail
                .From = frmEmailid
                .To = email
                .subject = "OTP for Device id Updation"
                .htmlBody = Sb.ToString
                .Send()
            End With
            mail = Nothing


        Catch ex As Exception
            WriteLog_WithRef("****", ex.Message, ex.Source, Date.Now.ToString, "sendIMEIupdtemail()", ex.Message)
        End Try
    End Function
    ' Mobile - Changes for RED TXN - Save Flow
    Function fn_Save_MobileRedData(ByVal Reqno As String, ByVal Fund As String, ByVal Scheme As String, ByVal Plan As String, ByVal Opt As String, ByVal Acno As Integer, ByVal RedFlg As String, ByVal UntAmtFlg As String, ByVal UntAmtValue As Single, ByVal UserId As String, ByVal Tpin As String, ByVal Mstatus As String, ByVal Fname As String, ByVal Mname As String, ByVal Lname As String, ByVal CutTime As String, ByVal PangNo As String, ByVal IP As String, ByVal TrnDate As Date, ByVal BnkAcName As String, ByVal BnkAcNo As String, ByVal BnkIfsc As String, ByVal BnkAccType As String, ByVal BnkAdd1 As String, ByVal BnkAdd2 As String, ByVal BnkAdd3 As String, ByVal BnkCity As String, ByVal BnkPin As String, ByVal MicrCode As String, ByVal OldIhno As Integer, ByVal InvDistFlag As String, ByVal ErrNo As Integer, ByVal ErrMsg As String, ByVal MultiBankDet As String, ByVal InstaRedFlg As String, ByVal ARNCode As String, ByVal loadoverride As String, ByVal overridepercentage As String, ByVal riskscore As String, ByVal risktolerance As String, ByVal SAFreviewdate As Date, ByVal SAFreviewrequired As String) As DataSet
        ' Saves a redemption request through Mobileapp_RedSave with fund, scheme, account, amount
        ' or unit value, investor, bank and risk-review details. The connection comes from the
        ' fixed appSettings key KBOLTDBASIAUAT rather than from Fund. The log reference and
        ' Error_Reqno are the literal 100.
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings("KBOLTDBASIAUAT").ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("Mobileapp_RedSave", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@i_Fund", SqlDbType.VarChar, 4).Value = Fund
            dagetmaster.SelectCommand.Parameters.Add("@i_Scheme", SqlDbType.VarChar, 4).Value = Scheme
            dagetmaster.SelectCommand.Parameters.Add("@i_Plan", SqlDbType.VarChar, 2).Value = Plan
            dagetmaster.SelectCommand.Parameters.Add("@i_Option", SqlDbType.VarChar, 1).Value = Opt
            dagetmaster.SelectCommand.Parameters.Add("@i_Acno", SqlDbType.Int).Value = Acno
            dagetmaster.SelectCommand.Parameters.Add("@i_RedFlg", SqlDbType.VarChar, 1).Value = RedFlg
            dagetmaster.SelectCommand.Parameters.Add("@i_UntAmtFlg", SqlDbType.VarChar, 1).Value = UntAmtFlg
            ' UntAmtValue is a Single sent as Float, so a value of 0.1 reaches the server as the
            ' nearest single-precision number, about 0.100000001.
            dagetmaster.SelectCommand.Parameters.Add("@i_UntAmtValue", SqlDbType.Float).Value = UntAmtValue
            dagetmaster.SelectCommand.Parameters.Add("@i_Userid", SqlDbType.VarChar, 40).Value = UserId
            dagetmaster.SelectCommand.Parameters.Add("@i_Tpin", SqlDbType.VarChar, 40).Value = Tpin
            dagetmaster.SelectCommand.Parameters.Add("@i_Mstatus", SqlDbType.VarChar, 20).Value = Mstatus
            dagetmaster.SelectCommand.Parameters.Add("@i_Fname", SqlDbType.VarChar, 80).Value = Fname
            dagetmaster.SelectCommand.Parameters.Add("@i_Mname", SqlDbType.VarChar, 40).Value = Mname
            dagetmaster.SelectCommand.Parameters.Add("@i_Lname", SqlDbType.VarChar, 80).Value = Lname
            dagetmaster.SelectCommand.Parameters.Add("@i_Cuttime", SqlDbType.VarChar, 8).Value = CutTime
            dagetmaster.SelectCommand.Parameters.Add("@i_pangno", SqlDbType.VarChar, 50).Value = PangNo
            dagetmaster.SelectCommand.Parameters.Add("@i_IP", SqlDbType.VarChar, 20).Value = IP
            dagetmaster.SelectCommand.Parameters.Add("@i_TrnDate", SqlDbType.DateTime).Value = TrnDate
            dagetmaster.SelectCommand.Parameters.Add("@i_bnkacname", SqlDbType.VarChar, 150).Value = BnkAcName
            dagetmaster.SelectCommand.Parameters.Add("@i_bnkacno", SqlDbType.VarChar, 40).Value = BnkAcNo
            dagetmaster.SelectCommand.Parameters.Add("@i_bnkifsc", SqlDbType.VarChar, 15).Value = BnkIfsc
            dagetmaster.SelectCommand.Parameters.Add("@i_bnkacctype", SqlDbType.VarChar, 20).Value = BnkAccType
            dagetmaster.SelectCommand.Parameters.Add("@i_bnkadd1", SqlDbType.VarChar, 40).Value = BnkAdd1
            dagetmaster.SelectCommand.Parameters.Add("@i_bnkadd2", SqlDbType.VarChar, 40).Value = BnkAdd2
            dagetmaster.SelectCommand.Parameters.Add("@i_bnkadd3", SqlDbType.VarChar, 40).Value = BnkAdd3
            dagetmaster.SelectCommand.Parameters.Add("@i_bnkcity", SqlDbType.VarChar, 40).Value = BnkCity
            dagetmaster.SelectCommand.Parameters.Add("@i_bnkpin", SqlDbType.VarChar, 6).Value = BnkPin
            dagetmaster.SelectCommand.Parameters.Add("@i_micrcode", SqlDbType.VarChar, 50).Value = MicrCode
            dagetmaster.SelectCommand.Parameters.Add("@i_oldihno", SqlDbType.Int).Value = OldIhno
            dagetmaster.SelectCommand.Parameters.Add("@InvDistFlag", SqlDbType.VarChar, 1).Value = InvDistFlag
            ' @o_ErrNo and @o_ErrMsg keep the default Input direction, so they carry the caller's
            ' values in; a status from the procedure reaches the caller through its result sets.
            dagetmaster.SelectCommand.Parameters.Add("@o_ErrNo", SqlDbType.Int).Value = ErrNo
            dagetmaster.SelectCommand.Parameters.Add("@o_ErrMsg", SqlDbType.VarChar, 40).Value = ErrMsg
            dagetmaster.SelectCommand.Parameters.Add("@multibankdet", SqlDbType.VarChar, 350).Value = MultiBankDet
            dagetmaster.SelectCommand.Parameters.Add("@instaredflg", SqlDbType.VarChar, 1).Value = InstaRedFlg
            dagetmaster.SelectCommand.Parameters.Add("@i_ARNCode", SqlDbType.VarChar, 30).Value = ARNCode
            dagetmaster.SelectCommand.Parameters.Add("@i_loadoverride", SqlDbType.VarChar, 1).Value = loadoverride
            dagetmaster.SelectCommand.Parameters.Add("@i_overridepercentage", SqlDbType.VarChar, 100).Value = overridepercentage
            dagetmaster.SelectCommand.Parameters.Add("@i_riskscore", SqlDbType.VarChar, 100).Value = riskscore
            dagetmaster.SelectCommand.Parameters.Add("@i_risktolerance", SqlDbType.VarChar, 100).Value = risktolerance
            ' SAFreviewdate is a non-nullable Date; a default Date (year 1) lies outside SQL
            ' Server's datetime range, which starts in 1753, so such a call fails during Fill and
            ' returns error 100.
            dagetmaster.SelectCommand.Parameters.Add("@i_SAFreviewdate", SqlDbType.DateTime).Value = SAFreviewdate
            dagetmaster.SelectCommand.Parameters.Add("@i_SAFreviewrequired", SqlDbType.VarChar, 100).Value = SAFreviewrequired
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            ' Tpin is masked; the other inputs are written as given, and TrnDate and SAFreviewdate
            ' go in through ToString in the current culture's format.
            WriteLog_WithRef("100", ex.Message, ex.Source, CDate(Date.Now.ToString), "AuthenticateUser ", "@Fund=" & Fund & ",@Scheme=" & Scheme & ",@Plan=" & Plan & ",@Opt=" & Opt & ",@Acno=" & Acno & ",@RedFlg=" & RedFlg & ",@UntAmtFlg=" & UntAmtFlg & ",@UntAmtValue=" & UntAmtValue & ",@UserId=" & UserId & ",@Tpin=****,@Mstatus=" & Mstatus & ",@Fname=" & Fname & ",@Mname=" & Mname & ",@Lname=" & Lname & ",@CutTime=" & CutTime & ",@PangNo=" & PangNo & ",@IP=" & IP & ",@TrnDate=" & TrnDate.ToString & ",@BnkAcName=" & BnkAcName & ",@BnkAcNo=" & BnkAcNo & ",@BnkIfsc=" & BnkIfsc & ",@BnkAccType=" & BnkAccType & ",@BnkAdd1=" & BnkAdd1 & ",@BnkAdd2=" & BnkAdd2 & ",@BnkAdd3=" & BnkAdd3 & ",@BnkCity=" & BnkCity & ",@BnkPin=" & BnkPin & ",@MicrCode" & MicrCode & ",@OldIhno=" & OldIhno & ",@InvDistFlag=" & InvDistFlag & ",@ErrNo=" & ErrNo & ",@ErrMsg=" & ErrMsg & ",@MultiBankDet=" & MultiBankDet & ",@InstaRedFlg=" & InstaRedFlg & ",@ARNCode=" & ARNCode & ",@loadoverride=" & loadoverride & ",@overridepercentage=" & overridepercentage & ",@riskscore=" & riskscore & ",@risktolerance=" & risktolerance & ",@SAFreviewdate" & SAFreviewdate.ToString & ",@SAFreviewrequired=" & SAFreviewrequired)
            Return GetErrorcode_refno(100, "Error occured while processing the Request ", "100")
        Finally
        End Try
    End Function
    ' Mobile -Changes for Switch Process
    Function fn_Save_MobileSwitchData(ByVal Reqno As String, ByVal Fund As String, ByVal Scheme As String, ByVal Plan As String, ByVal Opt As Char, _
                                     ByVal Acno As Integer, ByVal RedFlg As Char, ByVal UntAmtFlg As Char, ByVal UntAmtValue As Single, _
                                     ByVal TFund As String, ByVal TScheme As String, ByVal TPlan As String, ByVal TOpt As Char, ByVal TAcno As Integer, _
                                     ByVal Agent As String, ByVal UserId As String, ByVal Tpin As String, ByVal Mstatus As String, ByVal Fname As String, ByVal Mname As String, _
                                     ByVal Lname As String, ByVal PangNo As String, ByVal MapinId As String, ByVal Entby As String, ByVal TrnDate As Date, _
                                     ByVal EUINNo As String, ByVal EUINFlag As Char, ByVal OldIhno As Integer, ByVal SubBroker As String, ByVal SubBrokerArn As String, _
                                     ByVal EuinCode As String, ByVal EuinValid As String, ByVal InvDistFlag As String, ByVal IMEINO As String, ByVal ErrNo As Integer, _
                                     ByVal ErrMsg As String, ByVal loadoverride As String, ByVal overridepercentage As String, ByVal riskscore As String, ByVal risktolerance As String, _
                                     ByVal SAFreviewdate As Date, ByVal SAFreviewrequired As String) As DataSet
        ' Saves a switch from a source fund, scheme, plan, option and account to a target set
        ' through Mobileapp_SwitchSave. It reads the appSettings key KBOLTDBASIA_UAT, a different
        ' key from the KBOLTDBASIAUAT used by the redemption save and the request log, so the two
        ' saves can point at different databases. As in the redemption save, the log reference and
        ' Error_Reqno are the literal 100.
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String = ""
            kfinconstr = ConfigurationManager.AppSettings("KBOLTDBASIA_UAT").ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("Mobileapp_SwitchSave", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            ' The source fields use fixed-length Char parameters: fund four, scheme and plan two,
            ' option one; a shorter value such as scheme A is held by SQL Server as A followed by
            ' a space.
            dagetmaster.SelectCommand.Parameters.Add("@i_Ffund", SqlDbType.Char, 4).Value = Fund
            dagetmaster.SelectCommand.Parameters.Add("@i_Fscheme", SqlDbType.Char, 2).Value = Scheme
            dagetmaster.SelectCommand.Parameters.Add("@i_Fplan", SqlDbType.Char, 2).Value = Plan
            dagetmaster.SelectCommand.Parameters.Add("@i_Foption", SqlDbType.Char, 1).Value = Opt
            dagetmaster.SelectCommand.Parameters.Add("@i_Facno", SqlDbType.Int).Value = Acno
            dagetmaster.SelectCommand.Parameters.Add("@i_RedFlg", SqlDbType.Char, 1).Value = RedFlg
            dagetmaster.SelectCommand.Parameters.Add("@i_UntAmtFlg", SqlDbType.Char, 1).Value = UntAmtFlg
            dagetmaster.SelectCommand.Parameters.Add("@i_UntAmtValue", SqlDbType.Float).Value = UntAmtValue
            ' The target Char parameters have no size, so SqlClient sizes them from the value when
            ' the command runs.
            dagetmaster.SelectCommand.Parameters.Add("@i_Tfund", SqlDbType.Char).Value = TFund
            dagetmaster.SelectCommand.Parameters.Add("@i_Tscheme", SqlDbType.Char).Value = TScheme
            dagetmaster.SelectCommand.Parameters.Add("@i_Tplan", SqlDbType.Char).Value = TPlan
            dagetmaster.SelectCommand.Parameters.Add("@i_Toption", SqlDbType.Char).Value = TOpt
            dagetmaster.SelectCommand.Parameters.Add("@i_Tacno", SqlDbType.Int).Value = TAcno
            dagetmaster.SelectCommand.Parameters.Add("@i_Agent", SqlDbType.VarChar, 16).Value = Agent
            dagetmaster.SelectCommand.Parameters.Add("@i_Userid", SqlDbType.VarChar, 40).Value = UserId
            dagetmaster.SelectCommand.Parameters.Add("@i_Tpin", SqlDbType.VarChar, 40).Value = Tpin
            dagetmaster.SelectCommand.Parameters.Add("@i_Mstatus", SqlDbType.VarChar, 20).Value = Mstatus
            dagetmaster.SelectCommand.Parameters.Add("@i_Fname", SqlDbType.VarChar, 80).Value = Fname
            dagetmaster.SelectCommand.Parameters.Add("@i_Mname", SqlDbType.VarChar, 40).Value = Mname
            dagetmaster.SelectCommand.Parameters.Add("@i_Lname", SqlDbType.VarChar, 80).Value = Lname
            dagetmaster.SelectCommand.Parameters.Add("@i_pangno", SqlDbType.VarChar, 40).Value = PangNo
            dagetmaster.SelectCommand.Parameters.Add("@i_Mapinid", SqlDbType.VarChar, 20).Value = MapinId
            dagetmaster.SelectCommand.Parameters.Add("@i_entby", SqlDbType.VarChar, 50).Value = Entby
            dagetmaster.SelectCommand.Parameters.Add("@i_TrnDate", SqlDbType.DateTime).Value = TrnDate
            dagetmaster.SelectCommand.Parameters.Add("@EUINNo", SqlDbType.VarChar, 20).Value = EUINNo
            dagetmaster.SelectCommand.Parameters.Add("@EUINFlag", SqlDbType.VarChar, 15).Value = EUINFlag
            ' OldIhno is an Integer sent as VarChar(20), so SqlClient converts it to text, e.g. 57
            ' becomes "57".
            dagetmaster.SelectCommand.Parameters.Add("@i_oldihno", SqlDbType.VarChar, 20).Value = OldIhno
            dagetmaster.SelectCommand.Parameters.Add("@Subbroker", SqlDbType.VarChar, 40).Value = SubBroker
            dagetmaster.SelectCommand.Parameters.Add("@SubbrokerArn", SqlDbType.VarChar, 40).Value = SubBrokerArn
            dagetmaster.SelectCommand.Parameters.Add("@EuinCode", SqlDbType.VarChar, 40).Value = EuinCode
            dagetmaster.SelectCommand.Parameters.Add("@EuinValid", SqlDbType.Char).Value = EuinValid
            dagetmaster.SelectCommand.Parameters.Add("@InvDistFlag", SqlDbType.VarChar, 1).Value = InvDistFlag
            dagetmaster.SelectCommand.Parameters.Add("@IMEINO", SqlDbType.VarChar, 20).Value = IMEINO
            dagetmaster.SelectCommand.Parameters.Add("@o_ErrNo", SqlDbType.Int).Value = ErrNo
            dagetmaster.SelectCommand.Parameters.Add("@o_ErrMsg", SqlDbType.VarChar, 40).Value = ErrMsg
            dagetmaster.SelectCommand.Parameters.Add("@loadoverride", SqlDbType.VarChar, 1).Value = loadoverride
            dagetmaster.SelectCommand.Parameters.Add("@overridepercentage", SqlDbType.VarChar, 100).Value = overridepercentage
            dagetmaster.SelectCommand.Parameters.Add("@riskscore", SqlDbType.VarChar, 100).Value = riskscore
            dagetmaster.SelectCommand.Parameters.Add("@risktolerance", SqlDbType.VarChar, 100).Value = risktolerance
            dagetmaster.SelectCommand.Parameters.Add("@SAFreviewdate", SqlDbType.DateTime).Value = SAFreviewdate
            dagetmaster.SelectCommand.Parameters.Add("@SAFreviewrequired", SqlDbType.VarChar, 100).Value = SAFreviewrequired
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef("100", ex.Message, ex.Source, CDate(Date.Now.ToString), "AuthenticateUser ", "@Fund=" & Fund & ",@Scheme=" & Scheme & ",@Plan=" & Plan & ",@Opt=" & Opt & ",@Acno=" & Acno.ToString & ",@RedFlg=" & RedFlg & ",@UntAmtFlg=" & UntAmtFlg & ",@UntAmtValue=" & UntAmtValue & ",@TFund=" & TFund & ",@TScheme=" & TScheme & ",@TPlan=" & TPlan & ",@TOpt=" & TOpt & ",@TAcno=" & TAcno.ToString & ",@Agent=" & Agent & ",@UserId=" & UserId & ",@Tpin=****,@i_Mstatus=" & Mstatus & ",@i_Fname=" & Fname & ",@i_Mname=" & Mname & ",@Lname=" & Lname & ",@PangNo=" & PangNo & ",@MapinId=" & MapinId & ",@Entby=" & Entby & ",@TrnDate=" & TrnDate.ToString & ",@EUINNo=" & EUINNo.ToString & ",@EUINFlag=" & EUINFlag.ToString & ",@OldIhno=" & OldIhno & ",@Subbroker=" & SubBroker & ",@SubbrokerArn=" & SubBrokerArn & ",@EuinCode=" & EuinCode & ",@EuinValid=" & EuinValid & ",@InvDistFlag=" & InvDistFlag & ",@IMEINO=" & IMEINO & ",@ErrNo=" & ErrNo & ",@ErrMsg=" & ErrMsg & ",@loadoverride=" & loadoverride & ",@overridepercentage=" & overridepercentage & ",@riskscore=" & riskscore & ",@risktolerance=" & risktolerance & ",@SAFreviewdate" & SAFreviewdate.ToString & ",@SAFreviewrequired=" & SAFreviewrequired)
            Return GetErrorcode_refno(100, "Error occured while processing the Request ", "100")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Logs an OTP SMS through mobileapp_Mob_InsertSMSLog and, when a folio is given, first mails
    ''' the same OTP to the e-mail address registered for that folio. The SMS row is written with
    ''' transaction number 400 and IH number 0, and the message text is built here. The e-mail goes
    ''' out before the insert, so a failed insert still leaves a mail sent.
    ''' </summary>
    Function GenerateOtp(ByVal Reqno As String, ByVal Fund As String, ByVal Folio As String, ByVal OtpPin As String, ByVal MobileNo As String, ByVal TranType As String) As DataSet
        Try
            If Folio <> "" Then
                Dim dsctmem As DataSet = fn_getEmailbyFolio(Fund, Folio)
                ' And evaluates both sides, so a lookup that returned no tables makes Tables(0)
                ' throw and the method returns error 100 without logging the SMS. When
                ' fn_getEmailbyFolio failed, its error DataSet has no Email column, the Item
                ' lookup throws, and the same happens.
                If dsctmem.Tables.Count > 0 And dsctmem.Tables(0).Rows.Count > 0 Then
                    If dsctmem.Tables(0).Rows(0).Item("Email") <> "" Then
                        ' fnEmailOTP_byfolio handles its own failures and returns a DataSet that
                        ' is discarded here, so a failed mail does not stop the SMS log.
                        fnEmailOTP_byfolio(dsctmem.Tables(0).Rows(0).Item("Email").ToString(), OtpPin)
                    End If
                End If
            End If
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_Mob_InsertSMSLog", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@i_Folio", SqlDbType.VarChar, 150).Value = Folio
            dagetmaster.SelectCommand.Parameters.Add("@i_Fund", SqlDbType.VarChar, 150).Value = Fund
            dagetmaster.SelectCommand.Parameters.Add("@i_TrNo", SqlDbType.VarChar, 150).Value = "400"
            dagetmaster.SelectCommand.Parameters.Add("@i_TrType", SqlDbType.VarChar, 150).Value = TranType
            dagetmaster.SelectCommand.Parameters.Add("@i_IHNo", SqlDbType.VarChar, 150).Value = "0"
            dagetmaster.SelectCommand.Parameters.Add("@i_MobileNo", SqlDbType.VarChar, 150).Value = MobileNo
            dagetmaster.SelectCommand.Parameters.Add("@i_OtpNo", SqlDbType.VarChar, 150).Value = OtpPin
            ' The fixed text around the OTP is 94 characters, so a six-digit OTP gives a
            ' 100-character message, within the 150-character parameter size; an OTP longer than
            ' 56 characters would be cut.
            dagetmaster.SelectCommand.Parameters.Add("@i_Msg", SqlDbType.VarChar, 150).Value = "Dear Investor, Your One Time Password (OTP) is " + OtpPin + " which is valid for 30 mins only - Prisavo BEST"
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef("100", ex.Message, ex.Source, CDate(Date.Now.ToString), "mobileapp_Mob_InsertSMSLog", "@Folio=" & Folio & ",@Fund=" & Fund & ",@OtpPin=****,@MobileNo=" & MobileNo & ",@TranType=" & TranType)
            Return GetErrorcode_refno(100, "Error occured while processing the Request ", "100")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns the result of mobileapp_get_email for a fund and folio with default table names;
    ''' GenerateOtp reads the Email column of the first row. The folio is sent in at most twelve
    ''' characters, and the error reply uses reference 100.
    ''' </summary>
    Function fn_getEmailbyFolio(ByVal Fund As String, ByVal Folio As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("mobileapp_get_email", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@Fund", SqlDbType.VarChar, 5).Value = Fund
            dagetmaster.SelectCommand.Parameters.Add("@Folio", SqlDbType.VarChar, 12).Value = Folio
            dagetmaster.SelectCommand.CommandTimeout = 1000
            dagetmaster.Fill(dsgetmaster)
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef("100", ex.Message, ex.Source, CDate(Date.Now.ToString), "mobileapp_get_email", "@Fund=" & Fund & ",@Folio=" & Folio)
            Return GetErrorcode_refno(100, "Error occured while processing the Request ", "100")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Mails an OTP to a known address through SmtpClient, with no database check. The local
    ''' DataSet is not filled in this method, so after a successful send the reply is a DataSet with
    ''' no tables, while a failure returns the one-table error DataSet; callers can tell the two
    ''' apart by table count.
    ''' </summary>
    Function fnEmailOTP_byfolio(ByVal email As String, ByVal otp As String) As DataSet
        Try
            Try
                Dim ds As New DataSet
                Dim obj As New EncodingDecoding
                Using mail As New MailMessage()
                    Dim deliverystatus As String = Nothing

                    ' The address is URL-decoded, e.g. user%40host becomes user@host; a plain
                    ' address passes through unchanged unless it contains a plus sign or percent
                    ' escapes.
                    email = System.Web.HttpUtility.UrlDecode(email)
                    Dim client As SmtpClient = New SmtpClient()
                    client.Host = ConfigurationManager.AppSettings("Server").ToString
                    client.Credentials = New NetworkCredential(ConfigurationManager.AppSettings("smtpUserName").ToString, ConfigurationManager.AppSettings("smtpPassword").ToString)
                    client.Port = Convert.ToInt32(ConfigurationManager.AppSettings("smtpserverport").ToString)
                    client.EnableSsl = False
                    mail.From = New MailAddress(ConfigurationManager.AppSettings("frmEmailid").ToString)
                    mail.To.Add(email)
                    mail.Subject = "Mobile OTP"
                    Dim sb As StringBuilder = New StringBuilder
                    sb.Append("<table width='85%'><tr><td><span>Dear <b>Investor,</b></span></td></tr><tr><td><br></td></tr>")
                    sb.Append("<tr><td><span>" & "The One Time Password (OTP) is " & otp & ".</b></span></td></tr><tr><td><br></td></tr>")
                    sb.Append("</table>")
                    sb.Append("Regards,<br/>")
                    sb.Append("BEST Support<br/>")
                    mail.IsBodyHtml = True
                    mail.Body = sb.ToString
                    client.Send(mail)

                    ' As in fnEmailOTP_New, the notification option stays at None and converts to
                    ' "0"; both branches return the same empty DataSet, and the rename steps find
                    ' no tables to rename.
                    deliverystatus = mail.DeliveryNotificationOptions
                    If deliverystatus = "0" Then
                        If ds.Tables.Count > 1 Then
                            ds.Tables(0).TableName = "Dtinformation"
                            ds.Tables(1).TableName = "DtData"
                        ElseIf ds.Tables.Count > 0 Then
                            ds.Tables(0).TableName = "Dtinformation"
                        End If
                        Return ds
                    Else
                        Return ds
                    End If
                End Using

            Catch ex As Exception
                WriteLog_WithRef("100", ex.Message, ex.Source, CDate(Date.Now.ToString), "AuthenticateUser ", "@email=" & email & ",@otp=****")
                Return GetErrorcode_refno(100, "Error occured while processing the Request ", "100")
            End Try
        Finally
        End Try
    End Function

    Function GenericUpdates(ByVal Reqno As String, ByVal Fund As String, ByVal xmlParams As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("Mobileapp_AP_InsertGenericUpdates_Prisavo", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@Param", SqlDbType.VarChar).Value = xmlParams
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef("100", ex.Message, ex.Source, CDate(Date.Now.ToString), "Mobileapp_AP_InsertGenericUpdates_Prisavo", "@Param=" & xmlParams.ToString)
            Return GetErrorcode_refno(100, "Error occured while processing the Request ", "100")
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Looks up an agent code of up to 85 characters through Mobileapp_agentdetails and returns the
    ''' result sets as Dtinformation and DtData; the reference in the error reply is the literal
    ''' 100.
    ''' </summary>
    Function GetAgentDetails(ByVal Reqno As String, ByVal Fund As String, ByVal AgentCode As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("Mobileapp_agentdetails", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            dagetmaster.SelectCommand.Parameters.Add("@agentcode", SqlDbType.VarChar, 85).Value = AgentCode
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef("100", ex.Message, ex.Source, CDate(Date.Now.ToString), "Mobileapp_agentdetails", "@agentcode=" & AgentCode)
            Return GetErrorcode_refno(100, "Error occured while processing the Request ", "100")
        Finally
        End Try
    End Function


    ''' <summary>
    ''' Fetches broker details for one folio through Mobileapp_brokerdetailsbyfolio and returns them
    ''' under the usual table names, with reference 100 in the error reply.
    ''' </summary>
    Function GetBrokerDetailsByFolio(ByVal Reqno As String, ByVal Fund As String, ByVal Folio As String) As DataSet
        Try
            Dim objsqlconnection As SqlConnection
            Dim dagetmaster As SqlDataAdapter
            Dim objenc As New EncodingDecoding
            Dim dsgetmaster As New DataSet
            Dim sqlcmmd As New SqlCommand
            Dim kfinconstr As String
            kfinconstr = ConfigurationManager.AppSettings(Fund).ToString
            objsqlconnection = New SqlConnection(TamperProofStringDecode(kfinconstr, "KBCONSTR"))
            dagetmaster = New SqlDataAdapter("Mobileapp_brokerdetailsbyfolio", objsqlconnection)
            dagetmaster.SelectCommand.CommandType = CommandType.StoredProcedure
            ' The folio text is converted to Int32 before the query: "00123" becomes 123, Nothing
            ' becomes 0, and text such as "12A", an empty string or a value above 2147483647
            ' throws, which returns error 100 before the database is contacted.
            dagetmaster.SelectCommand.Parameters.Add("@folio", SqlDbType.Int).Value = Convert.ToInt32(Folio)
            dagetmaster.SelectCommand.CommandTimeout = 600
            dagetmaster.Fill(dsgetmaster)
            If dsgetmaster.Tables.Count > 1 Then
                dsgetmaster.Tables(0).TableName = "Dtinformation"
                dsgetmaster.Tables(1).TableName = "DtData"
            Else
                dsgetmaster.Tables(0).TableName = "Dtinformation"
            End If
            Return dsgetmaster
        Catch ex As Exception
            WriteLog_WithRef("100", ex.Message, ex.Source, CDate(Date.Now.ToString), "Mobileapp_brokerdetailsbyfolio", "@folio=" & Folio)
            Return GetErrorcode_refno(100, "Error occured while processing the Request ", "100")
        Finally
        End Try
    End Function

End Class
