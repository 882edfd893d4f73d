' Each public method here is a service entry point that takes a JSON row of encoded values, checks
' the caller with Checkvalidadmin_imei_1, runs one data call on obj, and returns that call's
' DataSet as a JSON string. The three report methods log a "REQ" row through
' SmartService_InserLogRequest before the check and reuse its KMR_Slno as the reference for the
' data call and the closing "RES" row. The two login and device methods write no REQ/RES rows and
' pass the fixed reference "1111" instead. The class-level fields methodname, responsestring,
' dsreq, encDataset, respDataset, serialize and response are overwritten by each call, and
' WriteLog records failures.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports Newtonsoft.Json
Imports System.Data
Imports System.Web.Mail
Imports System.Net.Mail
Imports System.Web.Script.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization.Formatters
Imports System.Linq
Imports System.Web

Partial Public Class GFSBLL
    Implements ILorveRix

    ''' <summary>
    ''' Returns monthly AUM figures for a fund and user over the range Period1 to Period2. The order
    ''' of steps matters: the REQ row must exist before the data call, because its KMR_Slno is the
    ''' first argument to Fn_MonthlyAUM and also links the RES row back to the request.
    ''' </summary>
    Public Function BMonthlyAUM(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String Implements ILorveRix.BMonthlyAUM
        Try
            ' Only row 0 of the table is read, and each field on it is passed through obj1.Decode
            ' before use. Malformed JSON, or a missing column, throws and ends up in the Catch
            ' block.
            Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "BMonthlyAUM"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            ' The REQ row is written even when responsestring is empty. When it is empty, no
            ' branch below runs and the function ends without a Return, so it returns Nothing.
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            If responsestring <> "" Then
                Dim dsadmin = Checkvalidadmin_imei_1(paramvalAry, paramtext, dt)
                ' The check passes only when both values match exactly. For example, "500" with
                ' "Sucess" proceeds to the report, while "500" with any other message is rejected.
                If dsadmin.Tables(0).Rows(0).Item("Error_Code").ToString = "500" And dsadmin.Tables(0).Rows(0).Item("Error_Message").ToString = "Sucess" Then
                    encDataset = obj.Fn_MonthlyAUM(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, obj1.Decode(dt.Rows(0).Item("Fund").ToString), obj1.Decode(dt.Rows(0).Item("UserId").ToString), obj1.Decode(dt.Rows(0).Item("Period1").ToString), obj1.Decode(dt.Rows(0).Item("Period2").ToString))
                    ' Error_Code "0" on the first row counts as success. The RES row is then
                    ' flagged "Y", and nothing is sent to WriteLog.
                    If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString = "0" Then
                        serialize = New JavaScriptSerializer()
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                        Return response
                    ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString <> "0" Then
                        serialize = New JavaScriptSerializer()
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                        Return response
                    End If
                Else
                    ' On a failed check, the validation DataSet itself is serialized, so the
                    ' caller receives its Error_Code and Error_Message rather than report data.
                    serialize = New JavaScriptSerializer()
                    response = serialize.Serialize(ToDictionary(dsadmin))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                    Return response
                End If

            End If
        Catch ex As Exception

            serialize = New JavaScriptSerializer()
            ' Any exception becomes error code 115 carrying the exception message. A request that
            ' failed before its "REQ" row was written is logged here first.
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))

            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            ' In the Catch path, the RES row is always flagged "N", and the error response is also
            ' written to WriteLog.
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
            Return (response)

        End Try
    End Function
    ''' <summary>
    ''' Follows the same REQ, check, report, RES sequence as BMonthlyAUM, but Fn_Commissiondetails
    ''' also takes Fimmno and Flag.
    ''' </summary>
    Public Function BCommissiondetails(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String Implements ILorveRix.BCommissiondetails
        Try
            Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "BCommissiondetails"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            ' Here the REQ and RES rows carry the decoded Fund from the request rather than
            ' Fundparam. The Catch block uses Fundparam instead, since dt may not have been built
            ' when the exception was thrown.
            dsreq = obj.SmartService_InserLogRequest(obj1.Decode(dt.Rows(0).Item("Fund").ToString), responsestring, "", "", "REQ", "Y")
            If responsestring <> "" Then
                Dim dsadmin = Checkvalidadmin_imei_1(paramvalAry, paramtext, dt)
                If dsadmin.Tables(0).Rows(0).Item("Error_Code").ToString = "500" And dsadmin.Tables(0).Rows(0).Item("Error_Message").ToString = "Sucess" Then
                    ' The arguments are the REQ serial, then the decoded Fund, Fimmno, UserId,
                    ' Period1, Period2 and Flag, in that order.
                    encDataset = obj.Fn_Commissiondetails(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, obj1.Decode(dt.Rows(0).Item("Fund").ToString), obj1.Decode(dt.Rows(0).Item("Fimmno").ToString), obj1.Decode(dt.Rows(0).Item("UserId").ToString), obj1.Decode(dt.Rows(0).Item("Period1").ToString), obj1.Decode(dt.Rows(0).Item("Period2").ToString), obj1.Decode(dt.Rows(0).Item("Flag").ToString))
                    If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString = "0" Then
                        serialize = New JavaScriptSerializer()
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(obj1.Decode(dt.Rows(0).Item("Fund").ToString), "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                        Return response
                    ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString <> "0" Then
                        serialize = New JavaScriptSerializer()
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(obj1.Decode(dt.Rows(0).Item("Fund").ToString), "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer()
                    response = serialize.Serialize(ToDictionary(dsadmin))
                    respDataset = obj.SmartService_InserLogRequest(obj1.Decode(dt.Rows(0).Item("Fund").ToString), "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                    Return response
                End If

            End If
        Catch ex As Exception

            serialize = New JavaScriptSerializer()
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))

            ' Any exception becomes error code 115. A REQ row is created here only when none was
            ' written earlier in this call.
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
            Return (response)

        End Try
    End Function
    ''' <summary>
    ''' Follows the same REQ, check, report, RES sequence, returning the downline for the agent
    ''' identified by the decoded NRIC within the decoded Fund.
    ''' </summary>
    Public Function BAgentDownline(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String Implements ILorveRix.BAgentDownline
        Try
            Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "BAgentDownline"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            If responsestring <> "" Then
                Dim dsadmin = Checkvalidadmin_imei_1(paramvalAry, paramtext, dt)
                If dsadmin.Tables(0).Rows(0).Item("Error_Code").ToString = "500" And dsadmin.Tables(0).Rows(0).Item("Error_Message").ToString = "Sucess" Then
                    ' Only the REQ serial, Fund and NRIC are passed, so other columns in the
                    ' request row are not used by this report.
                    encDataset = obj.Fn_AgentDownline(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, obj1.Decode(dt.Rows(0).Item("Fund").ToString), obj1.Decode(dt.Rows(0).Item("NRIC").ToString))
                    If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString = "0" Then
                        serialize = New JavaScriptSerializer()
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                        Return response
                    ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString <> "0" Then
                        serialize = New JavaScriptSerializer()
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")

                        WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer()
                    response = serialize.Serialize(ToDictionary(dsadmin))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")

                    WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                    Return response
                End If

            End If
        Catch ex As Exception

            serialize = New JavaScriptSerializer()
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))

            ' Any exception becomes error code 115. A REQ row is created only when dsreq has no
            ' table yet, so the RES row below can still take a serial from it.
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")

            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
            Return (response)

        End Try
    End Function
    ''' <summary>
    ''' Logs a user in with credentials from the request row and returns the user data as JSON. No
    ''' REQ or RES rows are written, and "1111" stands in both as the data call's reference and as
    ''' the WriteLog key.
    ''' </summary>
    Public Function GetUserLoginnew_v17_Ver1(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String Implements ILorveRix.GetUserLoginnew_v17_Ver1
        Try
            Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            ' WriteLog entries for this method are recorded under "GetUserLoginnew", not under the
            ' full method name.
            methodname = "GetUserLoginnew"
            Dim Password, Login As String
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            If responsestring <> "" Then
                Dim dsadmin = Checkvalidadmin_imei_1(paramvalAry, paramtext, dt)
                If dsadmin.Tables(0).Rows(0).Item("Error_Code").ToString = "500" And dsadmin.Tables(0).Rows(0).Item("Error_Message").ToString = "Sucess" Then

                    Login = obj1.Decode(dt.Rows(0).Item("username").ToString)
                    ' The password is decoded and then passed through GetConvertedLogin before it
                    ' reaches GetUserData_New_Ver1. The login name is only decoded.
                    Password = obj1.Decode(dt.Rows(0).Item("password").ToString)
                    ' Token is passed as it arrives, without obj1.Decode, and "0" is a fixed
                    ' argument. The otp value is decoded like the other fields.
                    encDataset = obj.GetUserData_New_Ver1("1111", obj1.Decode(dt.Rows(0).Item("Fund").ToString), Login, GetConvertedLogin(Password), obj1.Decode(dt.Rows(0).Item("ReqBy").ToString), obj1.Decode(dt.Rows(0).Item("IMEI").ToString), obj1.Decode(dt.Rows(0).Item("OS").ToString), obj1.Decode(dt.Rows(0).Item("LoginMode").ToString), dt.Rows(0).Item("Token").ToString, "0", obj1.Decode(dt.Rows(0).Item("otp").ToString))

                    ' A result with fewer than two tables is treated as a failure whatever its
                    ' Error_Code, and it is logged and returned as it stands.
                    If encDataset.Tables.Count > 1 Then
                        If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString = "0" Then
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))

                            Return response
                        ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString = "444" Then
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))
                            Return response
                        ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString <> "0" Then

                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))

                            WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                            Return response
                        End If
                    Else

                        serialize = New JavaScriptSerializer()
                        response = serialize.Serialize(ToDictionary(encDataset))
                        WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer()
                    response = serialize.Serialize(ToDictionary(dsadmin))

                    WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                    Return response
                End If

            End If
        Catch ex As Exception

            serialize = New JavaScriptSerializer()
            ' GetErrorcode_refno builds the 115 error with "1111" as its reference, matching the
            ' reference used on the success path.
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode_refno(115, ex.Message, "1111")))

            WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
            Return (response)

        End Try
    End Function
    ''' <summary>
    ''' Updates the device IMEI stored for a user. The result handling is the same as the login
    ''' method: success on code "0", no log for "444", and a logged failure for anything else or for
    ''' a single-table result.
    ''' </summary>
    Public Function UpdateDeviceIMEI(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String Implements ILorveRix.UpdateDeviceIMEI
        Try
            Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "UpdateDeviceIMEI"
            Dim Login As String
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            If responsestring <> "" Then
                Dim dsadmin = Checkvalidadmin_imei_1(paramvalAry, paramtext, dt)
                If dsadmin.Tables(0).Rows(0).Item("Error_Code").ToString = "500" And dsadmin.Tables(0).Rows(0).Item("Error_Message").ToString = "Sucess" Then

                    Login = obj1.Decode(dt.Rows(0).Item("username").ToString)
                    ' The arguments to fn_updateIMEI are the decoded username, Fund, invdstflag
                    ' and IMEI, in that order. No "1111" reference is passed here, although
                    ' WriteLog still uses it.
                    encDataset = obj.fn_updateIMEI(Login, obj1.Decode(dt.Rows(0).Item("Fund").ToString), obj1.Decode(dt.Rows(0).Item("invdstflag").ToString), obj1.Decode(dt.Rows(0).Item("IMEI").ToString))


                    ' As in the login method, the DataSet must hold at least two tables before its
                    ' first row's Error_Code is consulted.
                    If encDataset.Tables.Count > 1 Then
                        If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString = "0" Then
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))

                            Return response
                        ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString = "444" Then
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))
                            Return response
                        ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString <> "0" Then

                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))

                            WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                            Return response
                        End If
                    Else

                        serialize = New JavaScriptSerializer()
                        response = serialize.Serialize(ToDictionary(encDataset))
                        WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer()
                    response = serialize.Serialize(ToDictionary(dsadmin))

                    WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                    Return response
                End If

            End If
        Catch ex As Exception

            serialize = New JavaScriptSerializer()
            ' Any exception becomes error code 115 with reference "1111" and is logged under
            ' methodname "UpdateDeviceIMEI".
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode_refno(115, ex.Message, "1111")))

            WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
            Return (response)

        End Try
    End Function

End Class
