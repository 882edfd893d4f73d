Imports System.Web
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Imports System.Security.Cryptography
Imports System.Configuration
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization

Partial Public Class GFSBLL
    'User define functions
    'Others 

    Public Function Btestmaildb(ByVal paramstr As String, ByVal paramvalAry() As String, ByVal paramtext As String) As String
        ' Reads the recipient and the OTP text from row 0 of the JSON table, sends one HTML mail
        ' through the SMTP server named in appSettings, and returns the plain strings "done" or
        ' "failed" rather than the JSON envelope that the other methods in this class return.
        Try
            ' Row 0 must carry the columns mailid and teststr. A missing column or an empty array
            ' throws, and the Catch below turns that into "failed".
            Dim dtparam As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            ' methodname is shared state on the class instance that every B* method overwrites.
            ' Nothing in this method writes a log, so the value is only left behind for whatever
            ' reads the field next.
            methodname = "ResetPassword"
            Dim ds As DataSet = New DataSet()
            Dim obj1 As EncodingDecoding = New EncodingDecoding()
            ' The Using block disposes the MailMessage on every exit, including the Return
            ' statements inside it and an exception raised by Send.
            Using mailMessage As New MailMessage()
                Dim result As String = Nothing
                Dim toMailId As String = dtparam.Rows(0)("mailid").ToString()
                ' The host, credentials, port and sender all come from appSettings. If a key is
                ' absent, ToString on Nothing throws and the method returns "failed" before
                ' anything is sent.
                Dim client As New SmtpClient()
                client.Host = ConfigurationManager.AppSettings("Server").ToString
                client.Credentials = New NetworkCredential(ConfigurationManager.AppSettings("smtpUserName").ToString, ConfigurationManager.AppSettings("smtpPassword").ToString)
                ' Convert.ToInt32 throws FormatException when smtpserverport is not numeric, for
                ' example "25a". The Catch then returns "failed".
                client.Port = Convert.ToInt32(ConfigurationManager.AppSettings("smtpserverport").ToString)
                client.EnableSsl = False
                mailMessage.From = New MailAddress(ConfigurationManager.AppSettings("frmEmailid").ToString())
                mailMessage.To.Add(toMailId)
                mailMessage.Subject = "Prisavo Ktrack Email Verification"
                Dim strbldr As New StringBuilder()
                strbldr.Append("<table width='85%'><tr><td><span>Dear <b>Investor,</b></span></td></tr><tr><td><br></td></tr>")
                ' HtmlEncode escapes the OTP text before it is placed in the HTML body, so
                ' characters such as < or & in teststr show as text and do not become markup.
                strbldr.Append("<tr><td><span>The One Time Password (OTP) is " + HttpUtility.HtmlEncode(dtparam.Rows(0)("teststr").ToString) + ".</b></span></td></tr><tr><td><br></td></tr>")
                strbldr.Append("</table>")
                strbldr.Append("Regards,<br/>")
                strbldr.Append("Prisavo KTrack<br/>")
                ' IsBodyHtml must be True for the table and br tags built above to render instead
                ' of appearing literally.
                mailMessage.IsBodyHtml = True
                mailMessage.Body = strbldr.ToString
                ' Send is synchronous and throws SmtpException when the server rejects the message
                ' or cannot be reached. Control then jumps to the Catch, so the check below runs
                ' only after a send the server accepted.
                client.Send(mailMessage)
                ' DeliveryNotificationOptions is never set on this message and stays at its
                ' default None. Its numeric text "0" is assigned to result, so this comparison
                ' yields "done" whenever Send returns normally.
                result = mailMessage.DeliveryNotificationOptions
                If result = "0" Then
                    Return "done"
                Else
                    Return "failed"
                End If
            End Using
        Catch ex As Exception
            ' The exception text is discarded, so the caller only ever sees "failed" and cannot
            ' tell a configuration error from an SMTP error.
            Return "failed"
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Register User Signup.
    ''' </summary>
    Public Function BRegisterUser_Signup(ByVal paramstr As String, ByVal paramvalAry() As String, ByVal paramtext As String) As String
        ' Follows the request pipeline shared by every B* method: log the request, validate the
        ' caller with Checkvalidadmin_imei_1, call the data layer with the decoded fields, then
        ' serialize the result to JSON and log it as a response linked to the request's KMR_Slno.
        Try
            ' paramstr is a JSON array whose first row holds every input field, each still encoded
            ' and decoded one by one with obj1.Decode.
            Dim dtparam As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "RegisterUser_Signup"
            ' If Preparereqrespstring returns an empty string, neither branch below runs, no
            ' response is logged, and the function falls off the end and returns Nothing.
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            ' The REQ log entry is written before validation so that even rejected calls are
            ' recorded. KMR_Slno from row 0 of this dataset is the key passed to the data call and
            ' to every RES entry for this request.
            dsreq = obj.SmartService_InserLogRequest(Me.Fundparam, responsestring, "", "", "REQ", "Y")
            If responsestring <> "" Then
                Dim dscheck As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dtparam)
                ' Validation passes only when Error_Code is "500" and Error_Message is exactly
                ' "Sucess", spelled that way. Any other pair is treated as a rejection and
                ' returned to the caller.
                If dscheck.Tables(0).Rows(0)("Error_Code").ToString = "500" And dscheck.Tables(0).Rows(0)("Error_Message").ToString = "Sucess" Then
                    If (responsestring <> "") Then

                        ' The password is decoded and then passed through GetConvertedLogin before
                        ' storage, while every other field is passed decoded as it is. A column
                        ' missing from row 0 throws, and the Catch reports it with code 115.
                        encDataset = obj.Reguser_Viaemailotp_New(dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), obj1.Decode(dtparam.Rows(0)("Fund").ToString()), _
                                                                                                                        obj1.Decode(dtparam.Rows(0)("Fname").ToString()), _
                                                                                                                        obj1.Decode(dtparam.Rows(0)("Lname").ToString()), _
                                                                                                                        obj1.Decode(dtparam.Rows(0)("MailId").ToString()), _
                                                                                                                        obj1.Decode(dtparam.Rows(0)("Hintqstn").ToString()), _
                                                                                                                        obj1.Decode(dtparam.Rows(0)("HintAns").ToString()), _
                                                                                                                        obj1.Decode(dtparam.Rows(0)("dob").ToString()), _
                                                                                                                        obj1.Decode(dtparam.Rows(0)("mobile").ToString()), _
                                                                                                                        obj1.Decode(dtparam.Rows(0)("userid").ToString()), _
                                                                                                                        GetConvertedLogin(obj1.Decode(dtparam.Rows(0)("pwd").ToString())), _
                                                                                                                        obj1.Decode(dtparam.Rows(0)("pan").ToString()), _
                                                                                                                        obj1.Decode(dtparam.Rows(0)("Encflag").ToString()), _
                                                                                                                        obj1.Decode(dtparam.Rows(0)("DtData").ToString()), _
                                                                                                                        obj1.Decode(dtparam.Rows(0)("cookie").ToString()), _
                                                                                                                        obj1.Decode(dtparam.Rows(0)("Logindt").ToString()), _
                                                                                                                        obj1.Decode(dtparam.Rows(0)("Lastlogindt").ToString()), _
                                                                                                                        obj1.Decode(dtparam.Rows(0)("PwdFlag").ToString()), _
                                                                                                                         obj1.Decode(dtparam.Rows(0)("Remarks").ToString()), _
                                                                                                                         obj1.Decode(dtparam.Rows(0)("Errno").ToString()), _
                                                                                                                         obj1.Decode(dtparam.Rows(0)("Agent").ToString()), _
                                                                                                                         obj1.Decode(dtparam.Rows(0)("DistFlag").ToString()), _
                                                                                                                        obj1.Decode(dtparam.Rows(0)("IMEI").ToString()), _
                                                                                                                         obj1.Decode(dtparam.Rows(0)("NRIC").ToString()))

                        ' Error_Code "0" in the first row of the first table means the data layer
                        ' succeeded. The ElseIf is its exact complement, so every result takes one
                        ' of the two branches.
                        If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString = "0" Then

                            serialize = New JavaScriptSerializer
                            ' ToDictionary turns the DataSet into a dictionary, and
                            ' JavaScriptSerializer writes it out as the JSON string returned to
                            ' the caller.
                            response = serialize.Serialize(ToDictionary(encDataset))
                            ' On success the RES entry is flagged "Y" and WriteLog is skipped.
                            ' Only failures also go to the extra log.
                            respDataset = obj.SmartService_InserLogRequest(Me.Fundparam, "", Me.responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "Y")
                            Return (response)
                        ElseIf (encDataset.Tables(0).Rows(0).Item("Error_Code").ToString <> "0") Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            ' Failures from the data layer are still returned to the caller as
                            ' JSON, but the RES entry is flagged "N" and the response is also
                            ' written through WriteLog.
                            respDataset = obj.SmartService_InserLogRequest(Me.Fundparam, "", Me.responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                            ' WriteLog is keyed by the KMR_Slno of the RES entry just written, not
                            ' of the request, and also records the method name and the request
                            ' string.
                            WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, System.DateTime.Now.ToString, methodname, Me.responsestring)
                            Return (response)
                        End If
                    Else
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(obj.GetErrorcode(131, "The Userid is empty")))
                        respDataset = obj.SmartService_InserLogRequest(Me.Fundparam, "", Me.responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, System.DateTime.Now.ToString, methodname, Me.responsestring)
                        Return (response)
                    End If
                Else

                    ' The validation DataSet itself is serialized, so the caller receives the
                    ' Error_Code and Error_Message that the check produced.
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(dscheck))
                    respDataset = obj.SmartService_InserLogRequest(Me.Fundparam, "", Me.responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, System.DateTime.Now.ToString, methodname, Me.responsestring)
                    Return (response)
                End If
            End If
        Catch ex As Exception
            ' Every exception is reported as error code 115 carrying the exception's message,
            ' using the same JSON shape as the normal responses.
            serialize = New JavaScriptSerializer
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            ' When the exception happened before the request was logged, dsreq has no tables. A
            ' REQ entry is written here so that the RES entry below has a KMR_Slno to refer to.
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Me.Fundparam, Me.responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Me.Fundparam, "", Me.responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, System.DateTime.Now.ToString, methodname, Me.responsestring)
            Return (response)

        Finally
        End Try
    End Function

    ''' <summary>
    ''' Get Assetclass.
    ''' </summary>
    Public Function BGetAssetclass(ByVal paramstr As String, ByVal paramvalAry() As String, ByVal paramtext As String) As String
        ' Uses the same request pipeline. Here the fund for the REQ and RES log entries is decoded
        ' from the request's Fund column, but the Catch logs under Me.Fundparam.
        Try
            Dim dtparam As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "GetAssetclass"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            ' Fund is decoded before the request is logged, so a missing or undecodable Fund
            ' column throws first. In that case the Catch writes the REQ entry under Me.Fundparam
            ' instead.
            dsreq = obj.SmartService_InserLogRequest(obj1.Decode(dtparam.Rows(0)("Fund").ToString()), responsestring, "", "", "REQ", "Y")
            If responsestring <> "" Then
                Dim dscheck As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dtparam)
                If dscheck.Tables(0).Rows(0)("Error_Code").ToString = "500" And dscheck.Tables(0).Rows(0)("Error_Message").ToString = "Sucess" Then
                    ' KTrack_GetAssetclass receives the request's KMR_Slno, the decoded fund and
                    ' the decoded folio, and its first table carries the Error_Code checked below.
                    encDataset = obj.KTrack_GetAssetclass(dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), _
                                                            obj1.Decode(dtparam.Rows(0)("Fund").ToString()), _
                                                            obj1.Decode(dtparam.Rows(0)("Folio").ToString()))
                    ' Same success test as the other methods: "0" logs RES "Y" and returns,
                    ' anything else logs RES "N", calls WriteLog and returns the same JSON.
                    If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString = "0" Then

                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(obj1.Decode(dtparam.Rows(0)("Fund").ToString()), "", Me.responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "Y")
                        Return (response)
                    ElseIf (encDataset.Tables(0).Rows(0).Item("Error_Code").ToString <> "0") Then
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(obj1.Decode(dtparam.Rows(0)("Fund").ToString()), "", Me.responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, System.DateTime.Now.ToString, methodname, Me.responsestring)
                        Return (response)
                    End If

                Else
                    ' A rejected validation is logged and returned under the decoded fund, unlike
                    ' the Catch below.
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(dscheck))
                    respDataset = obj.SmartService_InserLogRequest(obj1.Decode(dtparam.Rows(0)("Fund").ToString()), "", Me.responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, System.DateTime.Now.ToString, methodname, Me.responsestring)
                    Return (response)
                End If
            End If
        Catch ex As Exception
            ' Because the Catch uses Me.Fundparam, a failure here is logged under a different fund
            ' value than the success and failure paths above.
            serialize = New JavaScriptSerializer
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Me.Fundparam, Me.responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Me.Fundparam, "", Me.responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, System.DateTime.Now.ToString, methodname, Me.responsestring)
            Return (response)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Get Masterdata for New Purchase.
    ''' </summary>
    Public Function BGetMasterNewpur(ByVal paramstr As String, ByVal paramvalAry() As String, ByVal paramtext As String) As String
        ' Uses the same request pipeline to fetch master data for a new purchase. Inputs are read
        ' from the lower-case columns opt, fund, SchemeType and Plantype.
        Try
            Dim dtparam As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "GetMasterNewpur"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            ' DataRow lookups by column name ignore case when only one column matches, so "fund"
            ' here also finds a column serialized as "Fund".
            dsreq = obj.SmartService_InserLogRequest(obj1.Decode(dtparam.Rows(0)("fund").ToString()), responsestring, "", "", "REQ", "Y")
            If responsestring <> "" Then
                Dim dscheck As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dtparam)
                If dscheck.Tables(0).Rows(0)("Error_Code").ToString = "500" And dscheck.Tables(0).Rows(0)("Error_Message").ToString = "Sucess" Then
                    ' The data layer receives opt before fund, which is a different argument order
                    ' from the other data calls in this class.
                    encDataset = obj.GetMasterData_Newpurchase(dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), _
                                                            obj1.Decode(dtparam.Rows(0)("opt").ToString()), _
                                                            obj1.Decode(dtparam.Rows(0)("fund").ToString()), _
                                                            obj1.Decode(dtparam.Rows(0)("SchemeType").ToString()), _
                                                            obj1.Decode(dtparam.Rows(0)("Plantype").ToString()))
                    If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString = "0" Then

                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(obj1.Decode(dtparam.Rows(0)("fund").ToString()), "", Me.responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "Y")
                        Return (response)
                    ElseIf (encDataset.Tables(0).Rows(0).Item("Error_Code").ToString <> "0") Then
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(obj1.Decode(dtparam.Rows(0)("fund").ToString()), "", Me.responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, System.DateTime.Now.ToString, methodname, Me.responsestring)
                        Return (response)
                    End If

                Else
                    ' On rejection the validation DataSet is returned unchanged, and the RES entry
                    ' uses the decoded fund.
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(dscheck))
                    respDataset = obj.SmartService_InserLogRequest(obj1.Decode(dtparam.Rows(0)("fund").ToString()), "", Me.responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, System.DateTime.Now.ToString, methodname, Me.responsestring)
                    Return (response)
                End If
            End If
        Catch ex As Exception
            ' Catch path identical to the other methods: code 115, a REQ entry if none exists,
            ' then RES "N" and WriteLog under Me.Fundparam.
            serialize = New JavaScriptSerializer
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Me.Fundparam, Me.responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Me.Fundparam, "", Me.responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, System.DateTime.Now.ToString, methodname, Me.responsestring)
            Return (response)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Get Portfolio Investment Details.
    ''' </summary>
    Public Function BPortfolioInvestmentDetails(ByVal paramstr As String, ByVal paramvalAry() As String, ByVal paramtext As String) As String
        ' Uses the same request pipeline for portfolio investment details, logging every entry
        ' under Me.Fundparam rather than the decoded request fund.
        Try
            Dim dtparam As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "PortfolioInvestmentDetails"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            dsreq = obj.SmartService_InserLogRequest(Me.Fundparam, responsestring, "", "", "REQ", "Y")
            If responsestring <> "" Then
                Dim dscheck As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dtparam)
                If dscheck.Tables(0).Rows(0)("Error_Code").ToString = "500" And dscheck.Tables(0).Rows(0)("Error_Message").ToString = "Sucess" Then
                    ' The data call receives KMR_Slno followed by the decoded Fund, Scheme, Plan,
                    ' Opt and Folio, in that order.
                    encDataset = obj.GetPortfolioInvestmentDetails(dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), _
                                                            obj1.Decode(dtparam.Rows(0)("Fund").ToString()), _
                        obj1.Decode(dtparam.Rows(0)("Scheme").ToString()), _
                        obj1.Decode(dtparam.Rows(0)("Plan").ToString()), _
                        obj1.Decode(dtparam.Rows(0)("Opt").ToString()), _
                        obj1.Decode(dtparam.Rows(0)("Folio").ToString()))
                    ' Error_Code "0" returns the data with RES "Y". Any other code returns the
                    ' same JSON with RES "N" and an additional WriteLog entry.
                    If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString = "0" Then

                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(Me.Fundparam, "", Me.responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "Y")
                        Return (response)
                    ElseIf (encDataset.Tables(0).Rows(0).Item("Error_Code").ToString <> "0") Then
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(Me.Fundparam, "", Me.responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, System.DateTime.Now.ToString, methodname, Me.responsestring)
                        Return (response)
                    End If

                Else
                    ' The caller receives the validation result unchanged, so rejection codes come
                    ' from Checkvalidadmin_imei_1, not from this method.
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(dscheck))
                    respDataset = obj.SmartService_InserLogRequest(Me.Fundparam, "", Me.responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, System.DateTime.Now.ToString, methodname, Me.responsestring)
                    Return (response)
                End If
            End If
        Catch ex As Exception
            ' Any exception in decoding, validation, the data call or serialization ends here as
            ' error 115, with the exception message in the JSON.
            serialize = New JavaScriptSerializer
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Me.Fundparam, Me.responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Me.Fundparam, "", Me.responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, System.DateTime.Now.ToString, methodname, Me.responsestring)
            Return (response)
        Finally
        End Try
    End Function


End Class
