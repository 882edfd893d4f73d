Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Configuration

Partial Public Class GFSBLL

#Region "Primary Pan"

    ''' <summary>
    ''' Updates a primary PAN. The first row of paramstr must carry encoded Fund, PAN and Userid,
    ''' which are decoded and passed to UpdatePrimaryPAN together with the KMR_Slno of this call's
    ''' request log row. The methods in this file work through shared class fields such as
    ''' methodname, responsestring, dsreq, encDataset, respDataset, serialize and response, so each
    ''' call overwrites what the previous call left there. Every path returns serialized JSON except
    ''' an empty request string, where control runs off the end and Nothing is returned.
    ''' </summary>
    Public Function BPrimaryPANUpdate(ByVal paramstr As String, ByVal paramvalAry() As String, ByVal paramtext As String) As String Implements ILorveRix.BPrimaryPANUpdate
        Try
            ' Deserialization runs before methodname and responsestring are assigned. A malformed
            ' paramstr therefore reaches the catch block while those fields still hold values from
            ' an earlier call, and is logged under them.
            Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "PrimaryPANUpdate"
            ' Preparereqrespstring takes methodname as an argument, so the name must be set on the
            ' line above first. Its result is both the text stored in every log row for this call
            ' and the switch that decides whether any further step runs.
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            ' The REQ row is inserted before the admin/device check. Its KMR_Slno, read from
            ' Tables(0).Rows(0), is the key that the data call, the RES row and WriteLog all use.
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            If responsestring <> "" Then
                Dim dsadmin_imei As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dt)
                ' Both columns must match exactly. For example, Error_Code "500" with
                ' Error_Message "Sucess" passes, while "500" with "Success" fails and sends the
                ' check's own dataset back. And is not short-circuiting, so both Item lookups run
                ' even when the code already differs.
                If dsadmin_imei.Tables(0).Rows(0).Item("Error_Code").ToString = "500" And dsadmin_imei.Tables(0).Rows(0).Item("Error_Message").ToString = "Sucess" Then
                    If responsestring <> "" Then
                        ' Fund, PAN and Userid are decoded only inside the passed branch. A
                        ' missing column therefore throws only after the check has succeeded, and
                        ' the caller gets code 115 from the catch block.
                        encDataset = obj.UpdatePrimaryPAN(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, obj1.Decode(dt.Rows(0).Item("Fund").ToString), obj1.Decode(dt.Rows(0).Item("PAN").ToString), obj1.Decode(dt.Rows(0).Item("Userid").ToString))
                        ' Error_Code "0" is the data layer's success. This method has no
                        ' Tables.Count test, so an empty first table throws on Rows(0) and is
                        ' answered by the catch block.
                        If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString = "0" Then
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))
                            ' Success writes only a RES row with flag Y. WriteLog is reserved for
                            ' the failure paths.
                            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                            Return (response)
                        ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString <> "0" Then
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))
                            ' Failure rows carry flag N. WriteLog is then handed the serial of
                            ' this new RES row, not the request's serial, so the RES insert must
                            ' come first.
                            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                            Return (response)
                        End If
                    Else
                        serialize = New JavaScriptSerializer()
                        response = serialize.Serialize(ToDictionary(obj.GetErrorcode(131, "The Userid is empty")))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                        Return (response)
                    End If
                Else
                    serialize = New JavaScriptSerializer()
                    ' The failed check's dataset is serialized as it is, so the caller receives
                    ' the check's own Error_Code and message rather than a code made here.
                    response = serialize.Serialize(ToDictionary(dsadmin_imei))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                    Return (response)
                End If
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer()
            ' Every exception becomes code 115, with the exception's message as the text, and is
            ' returned as JSON instead of being thrown.
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            ' A REQ row is inserted again only when dsreq has no tables, giving the RES row a
            ' serial to point at. A set left in dsreq by an earlier call is reused as it stands.
            ' If dsreq is Nothing, this line itself throws out of the method.
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
            Return (response)
        End Try
    End Function

#End Region

#Region "Forget Password NEW"
    ''' <summary>
    ''' Handles a forgot-password request. Userid, Fund and OTP come from the first row and are
    ''' decoded. GetRetrievepassworddata_New receives them along with three strings this method
    ''' leaves empty. A reply counts as complete only when the data layer returns more than one
    ''' table.
    ''' </summary>
    Public Function BGetForgotPassword_New(ByVal paramstr As String, ByVal paramvalAry() As String, ByVal paramtext As String) As String Implements ILorveRix.BGetForgotPassword_New
        Dim strUserid As String = String.Empty
        Dim strLoggedin As String = String.Empty
        Dim strpassauto As String = String.Empty
        Dim strloggedPass As String = String.Empty
        Try
            Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "GetForgotPassword_New"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            ' Userid is decoded before responsestring is tested. A paramstr without a Userid
            ' column therefore throws into the catch block even when the request string is empty.
            strUserid = obj1.Decode(dt.Rows(0).Item("Userid").ToString)
            ' These three values reach the data call as empty strings on every path, because
            ' nothing in this method fills them.
            strLoggedin = ""
            strpassauto = ""
            strloggedPass = ""
            If responsestring <> "" Then
                Dim dsadmin_imei As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dt)
                If dsadmin_imei.Tables(0).Rows(0).Item("Error_Code").ToString = "500" And dsadmin_imei.Tables(0).Rows(0).Item("Error_Message").ToString = "Sucess" Then
                    ' An empty decoded Userid is answered with code 101 and the text given below,
                    ' without calling the data layer.
                    If strUserid <> "" Then
                        ' Userid is decoded again here. Decode is deterministic, so this value
                        ' equals strUserid.
                        encDataset = obj.GetRetrievepassworddata_New(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, obj1.Decode(dt.Rows(0).Item("Fund").ToString), obj1.Decode(dt.Rows(0).Item("Userid").ToString), strloggedPass, strpassauto, strLoggedin, obj1.Decode(dt.Rows(0).Item("OTP").ToString))
                        ' More than one table is required. With a single table the set is returned
                        ' and logged as a failure whatever its Error_Code. For example, a lone
                        ' table with code "0" still goes out with flag N and a WriteLog entry.
                        If encDataset.Tables.Count > 1 Then
                            If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString = "0" Then
                                serialize = New JavaScriptSerializer()
                                response = serialize.Serialize(ToDictionary(encDataset))
                                respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                                Return (response)
                            ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString <> "0" Then
                                serialize = New JavaScriptSerializer()
                                response = serialize.Serialize(ToDictionary(encDataset))
                                respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                                WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                                Return (response)
                            End If
                        Else
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))
                            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                            Return (response)
                        End If
                    Else
                        serialize = New JavaScriptSerializer()
                        response = serialize.Serialize(ToDictionary(obj.GetErrorcode(101, "The Userid/PIn/pan is empty")))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                        Return (response)
                    End If
                Else
                    serialize = New JavaScriptSerializer()
                    response = serialize.Serialize(ToDictionary(dsadmin_imei))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                    Return (response)
                End If
            End If

        Catch ex As Exception
            serialize = New JavaScriptSerializer()
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            ' As in the other catch blocks, an existing dsreq set is reused. A fresh REQ row is
            ' inserted only when that set has no tables.
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
            Return (response)
        End Try
    End Function
#End Region

#Region "ForgotUsername New"
    ''' <summary>
    ''' Handles a forgot-username request keyed by email. mailid, Fund, Reqfrm, ReqBy and Errno are
    ''' decoded and passed to getForgotUsernameData_new. Unlike the password flow, there is no
    ''' table-count test, so the first table's Error_Code alone decides success.
    ''' </summary>
    Function BGetForgotUsername_new(ByVal paramstr As String, ByVal paramvalAry() As String, ByVal paramtext As String) As String Implements ILorveRix.BGetForgotUsername_new
        Try
            Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "GetForgotUsername_new"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            ' mailid is decoded before the request string is tested, so a missing mailid column
            ' throws into the catch block first. An empty decoded address is answered with code
            ' 131 and the message shown in that branch.
            Dim emailaddress_val As String = obj1.Decode(dt.Rows(0).Item("mailid").ToString)
            If responsestring <> "" Then
                Dim dsadmin_imei As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dt)
                If dsadmin_imei.Tables(0).Rows(0).Item("Error_Code").ToString = "500" And dsadmin_imei.Tables(0).Rows(0).Item("Error_Message").ToString = "Sucess" Then
                    If emailaddress_val <> "" Then
                        ' mailid is decoded a second time here. Decode gives the same result for
                        ' the same input, so this matches emailaddress_val.
                        encDataset = obj.getForgotUsernameData_new(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, obj1.Decode(dt.Rows(0).Item("Fund").ToString), obj1.Decode(dt.Rows(0).Item("mailid").ToString), obj1.Decode(dt.Rows(0).Item("Reqfrm").ToString), obj1.Decode(dt.Rows(0).Item("ReqBy").ToString), obj1.Decode(dt.Rows(0).Item("Errno").ToString))
                        If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString = "0" Then
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))
                            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                            Return (response)
                        ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString <> "0" Then
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))
                            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                            Return (response)
                        End If
                    Else
                        serialize = New JavaScriptSerializer()
                        response = serialize.Serialize(ToDictionary(obj.GetErrorcode(131, "The Userid is empty")))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                        Return (response)
                    End If
                Else
                    serialize = New JavaScriptSerializer()
                    response = serialize.Serialize(ToDictionary(dsadmin_imei))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                    Return (response)
                End If
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer()
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
            Return (response)
        End Try
    End Function
#End Region

#Region "Forget Username New With out Emailaddress"

    ''' <summary>
    ''' Handles an email OTP request. Once the admin/device check passes, fnEmailOTP_New receives
    ''' the request serial and the decoded Fund, email, otp and NRIC. When the check fails, its own
    ''' dataset takes the place of the data result and goes through the same Error_Code test. A
    ''' check set is therefore answered as a failure unless its own Error_Code is "0".
    ''' </summary>
    Function BGetemailOtp(ByVal paramstr As String, ByVal paramvalAry() As String, ByVal paramtext As String) As String Implements ILorveRix.BGetemailOtp
        Try
            Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "GetemailOtp"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            ' These locals hide the class fields of the same names for the rest of the Try block.
            ' The Catch block cannot see Try-block locals, so there the same names refer to the
            ' class fields again.
            Dim serialize As JavaScriptSerializer
            Dim response As String
            Dim telephonecode As String = Nothing
            Dim emailaddress_val As String = Nothing
            Dim password As String = Nothing
            Dim decryptedString As String = Nothing
            Dim Username As String = Nothing
            Dim Fund As String = Nothing
            ' New EncodingDecoding and GetData instances are created for this call. Only the Catch
            ' block falls back to the shared obj field.
            Dim obj1 As New EncodingDecoding
            Dim obj As New GetData
            Dim encDataset As New DataSet
            Dim strQuery As String = String.Empty
            Dim strQuery2 As String = String.Empty
            Dim dsreq As New DataSet
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            ' Copying the local into the field lets the Catch block, which sees only the field,
            ' find this request's KMR_Slno. An exception thrown before this line leaves the field
            ' as an earlier call left it.
            Me.dsreq = dsreq
            ' AppSettings.Get returns Nothing for a missing key, and calling ToString on Nothing
            ' throws a NullReferenceException. The call then ends in the catch block as code 115.
            Userdata = ConfigurationManager.AppSettings.Get("username").ToString()
            pass = ConfigurationManager.AppSettings.Get("password").ToString()
            decryptedString = TamperProofStringDecode(pass, "<DECODE_KEY>")
            ' Adminpassword and Adminusername are decoded before the check. A request that lacks
            ' either column fails with code 115 even if the check would have passed.
            password = obj1.Decode(dt.Rows(0).Item("Adminpassword").ToString)
            Username = obj1.Decode(dt.Rows(0).Item("Adminusername").ToString)

            If responsestring <> "" Then
                Dim dsadmin_imei As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dt)
                ' Each value is URL-encoded before Decode, whose first step unescapes it again. A
                ' base64 value comes back unchanged, except that a space turns into '+'. For
                ' example, "a b=" is encoded to "a+b%3d" and unescaped to "a+b=", which restores a
                ' '+' that had arrived as a space.
                If dsadmin_imei.Tables(0).Rows(0).Item("Error_Code").ToString = "500" And dsadmin_imei.Tables(0).Rows(0).Item("Error_Message").ToString = "Sucess" Then encDataset = obj.fnEmailOTP_New(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, obj1.Decode(System.Web.HttpUtility.UrlEncode(dt.Rows(0).Item("Fund").ToString)), obj1.Decode(System.Web.HttpUtility.UrlEncode(dt.Rows(0).Item("email").ToString)), obj1.Decode(System.Web.HttpUtility.UrlEncode(dt.Rows(0).Item("otp").ToString)), obj1.Decode(System.Web.HttpUtility.UrlEncode(dt.Rows(0).Item("NRIC").ToString))) Else encDataset = dsadmin_imei

                ' The ElseIf below is the exact complement of this test, so once the check has
                ' run, one of the two branches always returns.
                If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString = "0" Then
                    serialize = New JavaScriptSerializer()
                    response = serialize.Serialize(ToDictionary(encDataset))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                    Return (response)
                ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString <> "0" Then
                    serialize = New JavaScriptSerializer()
                    response = serialize.Serialize(ToDictionary(encDataset))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                    Return (response)
                End If
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer()
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
            ' Unlike the other catch blocks in this file, this WriteLog receives the request row's
            ' serial from dsreq, not the RES row's serial.
            WriteLog(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
            Return (response)
        End Try
    End Function


#End Region

#Region "Reset Password"
    ''' <summary>
    ''' Handles a password reset. Userid, newPassword, oldpassword, Fund and ReqBy are all decoded
    ''' up front, before the request string or the check is tested. Both passwords go through
    ''' GetConvertedLogin, and the converted values, not the decoded text, are passed to
    ''' GetResetpassworddata.
    ''' </summary>
    Function BResetPassword(ByVal paramstr As String, ByVal paramvalAry() As String, ByVal paramtext As String) As String Implements ILorveRix.BResetPassword
        Dim loggedinPwd As String = String.Empty
        Dim loggedinPassword As String = String.Empty
        Dim User As String = String.Empty
        Dim Uid As String = String.Empty
        Dim Uname As String = String.Empty
        Dim reqfrom As String = String.Empty
        Dim Fund As String = String.Empty

        Try
            Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "ResetPassword"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            Uid = obj1.Decode(dt.Rows(0).Item("Userid").ToString)
            loggedinPassword = obj1.Decode(dt.Rows(0).Item("newPassword").ToString)
            loggedinPwd = obj1.Decode(dt.Rows(0).Item("oldpassword").ToString)
            Fund = obj1.Decode(dt.Rows(0).Item("Fund").ToString)
            reqfrom = obj1.Decode(dt.Rows(0).Item("ReqBy").ToString)
            ' The configured username and password are read into the shared fields Userdata and
            ' pass on every call. A missing key makes ToString throw, and the call ends as code
            ' 115.
            Userdata = ConfigurationManager.AppSettings.Get("username").ToString()
            pass = ConfigurationManager.AppSettings.Get("password").ToString()
            If responsestring <> "" Then
                Dim dsadmin_imei As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dt)
                If dsadmin_imei.Tables(0).Rows(0).Item("Error_Code").ToString = "500" And dsadmin_imei.Tables(0).Rows(0).Item("Error_Message").ToString = "Sucess" Then
                    ' Userid and the new password must both be non-empty. The old password is not
                    ' tested, so an empty one is still converted and sent. Failing either test
                    ' yields code 130.
                    If Uid <> "" And loggedinPassword <> "" Then
                        ' User holds the converted new password and Uname the converted old one.
                        ' GetResetpassworddata receives them in that order, after Fund and Uid.
                        User = GetConvertedLogin(loggedinPassword)
                        Uname = GetConvertedLogin(loggedinPwd)
                        ' Fund was decoded with the other values above, so it is passed here
                        ' without another Decode.
                        encDataset = obj.GetResetpassworddata(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, Fund, Uid, User, Uname, reqfrom)
                        ' At least two tables are needed, as in the forgot-password flow. Fewer
                        ' tables means the set is returned and logged as a failure with flag N.
                        If encDataset.Tables.Count > 1 Then
                            If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString = "0" Then
                                serialize = New JavaScriptSerializer()
                                response = serialize.Serialize(ToDictionary(encDataset))
                                respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                                Return (response)
                            Else
                                serialize = New JavaScriptSerializer()
                                response = serialize.Serialize(ToDictionary(encDataset))
                                respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                                WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                                Return (response)
                            End If
                        Else
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))
                            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                            Return (response)
                        End If
                    Else
                        serialize = New JavaScriptSerializer()
                        response = serialize.Serialize(ToDictionary(obj.GetErrorcode(130, "The Userid/newpassword is empty")))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                        Return (response)
                    End If
                Else
                    serialize = New JavaScriptSerializer()
                    response = serialize.Serialize(ToDictionary(dsadmin_imei))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                    Return (response)
                End If
            End If

        Catch ex As Exception
            serialize = New JavaScriptSerializer()
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
            Return (response)
        End Try
    End Function
#End Region


End Class
