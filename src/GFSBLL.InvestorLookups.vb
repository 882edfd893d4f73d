' Provides investor lookups: username recovery by mail id, transaction data by fund, NAV graph
' data, and a funds list by PAN. Each one follows the same pipeline. It builds and logs a request
' string through Preparereqrespstring and SmartService_InserLogRequest, checks the caller with a
' Checkvalidadmin_imei variant, fetches a DataSet from obj, and returns it as JSON through
' ToDictionary and JavaScriptSerializer. The first row's KMR_Slno in dsreq links each request to
' its response log row and WriteLog entries. Values such as methodname, responsestring, dsreq,
' encDataset, respDataset, serialize and response are members shared across these methods, so each
' call overwrites them. Caught exceptions become a JSON error with code 115 instead of being
' rethrown.
Imports System.Web
Imports System.Web.Services
Imports System.Data.Odbc
Imports System.Security.Cryptography
Imports System.Object
Imports System.Web.Script.Serialization
Imports System.Data
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports Newtonsoft.Json.Linq
Imports System.ServiceModel.Web
Imports System.Net.Mail

Partial Public Class GFSBLL

#Region "Forgot Username Function"

    ''' <summary>
    ''' The method decodes mailid, Fund, Reqfrm, ReqBy and Errno with obj1.Decode before use.
    ''' Adminusername, Adminpassword, IMEI, OS and APKVer are not read directly here and reach the
    ''' caller check only through paramvalAry.
    ''' </summary>
    Public Function GetForgotUsername(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal IMEI As String, ByVal OS As String, ByVal APKVer As String, ByVal Fund As String, ByVal mailid As String, ByVal Reqfrm As String, ByVal ReqBy As String, ByVal Errno As String) As String
        Try
            ' Fund is left out of this array and of paramtext, so it is not part of the logged
            ' request string and Checkvalidadmin_imei never sees it. paramtext lists the names in
            ' the same order as the array.
            Dim paramvalAry() As String = {Adminusername, Adminpassword, IMEI, OS, APKVer, mailid, Reqfrm, ReqBy, Errno}
            Dim paramtext As String = "Adminusername, Adminpassword, IMEI, OS, APKVer, mailid, Reqfrm, ReqBy, Errno"
            ' This is set before anything can throw, so the Catch block and WriteLog record the
            ' right method name.
            methodname = "GetForgotUsername"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            ' Logs the request with flag REQ and no link id. The KMR_Slno in the first row of the
            ' returned set is reused below to link the response row and any WriteLog entry to this
            ' request.
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            ' This is decoded only to test for emptiness; the data call below decodes mailid again
            ' for the lookup.
            Dim encUID As String = obj1.Decode(mailid)

            ' If the request string comes back empty, no branch returns, so the function ends with
            ' the default value Nothing instead of a JSON string.
            If Not responsestring = "" Then
                Dim validds As DataSet = Checkvalidadmin_imei(paramvalAry, paramtext)
                ' The caller is accepted only when the validator's first row has code 500 together
                ' with the exact message text Sucess. For example, code 500 with any other
                ' message, or code 0, falls to the Else branch, which returns the validator's own
                ' set as the error.
                If (validds.Tables(0).Rows(0)("Error_Code").ToString() = "500" And validds.Tables(0).Rows(0)("Error_Message").ToString() = "Sucess") Then
                    If (Not encUID = "") Then
                        ' Passes this request's KMR_Slno together with the decoded fund, mail id
                        ' and request fields; the first row of the result's first table carries
                        ' Error_Code.
                        encDataset = obj.getForgotUsernameData(dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), obj1.Decode(Fund), obj1.Decode(mailid), obj1.Decode(Reqfrm), obj1.Decode(ReqBy), obj1.Decode(Errno))
                        ' Code 0 means success: it gets a RES log row flagged Y and no WriteLog
                        ' entry. The ElseIf is the exact complement, so one of the two branches
                        ' always runs.
                        If encDataset.Tables(0).Rows(0)("Error_Code").ToString = "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "Y")
                            Return response
                        ElseIf encDataset.Tables(0).Rows(0)("Error_Code").ToString <> "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                            ' CDate(Date.Now.ToString()) round-trips the time through the current
                            ' culture's default string form, which drops fractional seconds; for
                            ' example, 10:15:30.742 is logged as 10:15:30.
                            WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
                            Return response
                        End If
                    Else
                        serialize = New JavaScriptSerializer
                        ' Code 131 is returned when the decoded mail id is empty, and the data
                        ' call is skipped entirely.
                        response = serialize.Serialize(ToDictionary(obj.GetErrorcode(131, "The Userid is empty")))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(validds))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
                    Return response
                End If
            End If
        Catch ex As Exception
            ' Any exception above lands here, including an index error from reading row 0 of an
            ' empty table, and becomes code 115 carrying the exception message.
            serialize = New JavaScriptSerializer
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            ' If the failure happened before the request was logged, a request row is written now
            ' so the response row and WriteLog still have a KMR_Slno to reference.
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
            Return response
        End Try
    End Function

#End Region

#Region "WebGFSLI-GetTransactionData-Validatinon Token"

    ''' <summary>
    ''' paramstr is a JSON array whose first row supplies Fund and UID. paramvalAry and paramtext
    ''' are used only for the request string and the caller check.
    ''' </summary>
    Public Function GetTrxnDatabyFund(ByVal paramstr As String, ByVal paramvalAry() As String, ByVal paramtext As String) As String
        Try
            Dim dt As DataTable
            ' Only row 0 of the deserialized table is read. An empty array makes every Rows(0)
            ' access below throw, and the Catch turns that into code 115.
            dt = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "GetTrxnDatabyFund"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            ' Unlike the other methods, this one logs the request row under the decoded Fund from
            ' the payload rather than under Fundparam.
            dsreq = obj.SmartService_InserLogRequest(obj1.Decode(dt.Rows(0)("Fund").ToString()), responsestring, "", "", "REQ", "Y")

            If Not responsestring = "" Then
                ' The _1 variant of the caller check also receives the payload table, so it can
                ' read values from dt as well as from the parameter array.
                Dim validds As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dt)
                If (validds.Tables(0).Rows(0)("Error_Code").ToString() = "500" And validds.Tables(0).Rows(0)("Error_Message").ToString() = "Sucess") Then

                    ' Here the log id itself also goes through obj1.Decode before the lookup,
                    ' while the other methods pass KMR_Slno unchanged.
                    encDataset = obj.GetTxndataByFund(obj1.Decode(dsreq.Tables(0).Rows(0)("KMR_Slno").ToString()), obj1.Decode(dt.Rows(0)("Fund").ToString()), obj1.Decode(dt.Rows(0)("UID").ToString()))

                    ' A result with more than one table is treated as a status table plus data,
                    ' and only then is Error_Code checked. With one table or fewer, for example a
                    ' status table alone, the set is returned as it stands.
                    If (encDataset.Tables.Count > 1) Then
                        If encDataset.Tables(0).Rows(0)("Error_Code").ToString = "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            respDataset = obj.SmartService_InserLogRequest(obj1.Decode(dt.Rows(0)("Fund").ToString()), "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "Y")
                            Return response
                        ElseIf encDataset.Tables(0).Rows(0)("Error_Code").ToString <> "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            respDataset = obj.SmartService_InserLogRequest(obj1.Decode(dt.Rows(0)("Fund").ToString()), "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                            ' Error entries here are keyed by the request row's KMR_Slno, whereas
                            ' the other methods key them by the response row's.
                            WriteLog(dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
                            Return response
                        End If
                    Else
                        ' This path and the failed caller check write no RES log row; only
                        ' WriteLog records the outcome.
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        WriteLog(dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(validds))
                    WriteLog(dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
                    Return response
                End If
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer
            ' This catch uses the refno form of the error builder with reference 1111 instead of
            ' GetErrorcode.
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode_refno(115, ex.Message, "1111")))
            ' This fallback logs under Fundparam, not under the payload's Fund used on the normal
            ' path.
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            ' No RES row is written in this Catch, unlike the other methods, so only the request
            ' row and WriteLog record the exception.
            WriteLog(dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
            Return response
        End Try
    End Function

#End Region

#Region "WebGFSLI-GetNAVGraph-valaidatoin TOken"

    ''' <summary>
    ''' Reads Fund, Scheme, Plan and flag from row 0 of the paramstr JSON, decodes each, and returns
    ''' the Get_NAVGraph result as JSON.
    ''' </summary>
    Public Function GetNAVGraph(ByVal paramstr As String, ByVal paramvalAry() As String, ByVal paramtext As String) As String
        Try
            Dim dt As DataTable
            dt = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "GetNAVGraph"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            ' The request is logged under Fundparam, even though the fund for the lookup comes
            ' from the payload.
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")

            If Not responsestring = "" Then
                Dim validds As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dt)
                If (validds.Tables(0).Rows(0)("Error_Code").ToString() = "500" And validds.Tables(0).Rows(0)("Error_Message").ToString() = "Sucess") Then

                    ' KMR_Slno is passed as it is here, unlike GetTrxnDatabyFund, which decodes
                    ' it.
                    encDataset = obj.Get_NAVGraph(dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), obj1.Decode(dt.Rows(0)("Fund").ToString()), obj1.Decode(dt.Rows(0)("Scheme").ToString()), obj1.Decode(dt.Rows(0)("Plan").ToString()), obj1.Decode(dt.Rows(0)("flag").ToString()))
                    ' As in GetTrxnDatabyFund, Error_Code is checked only when more than one table
                    ' comes back. A single-table result is still returned, but it is logged as a
                    ' failed response with flag N plus a WriteLog entry.
                    If (encDataset.Tables.Count > 1) Then
                        If encDataset.Tables(0).Rows(0)("Error_Code").ToString = "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "Y")
                            Return response
                        ElseIf encDataset.Tables(0).Rows(0)("Error_Code").ToString <> "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                            WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
                            Return response
                        End If
                    Else
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(validds))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
                    Return response
                End If
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
            Return response
        End Try
    End Function
#End Region


#Region "API functions to be used for Invester Master Registration"
    ''' <summary>
    ''' Declared As Object, but every path that returns hands back the JSON string. The body matches
    ''' BGetFundslistByNRIC except for methodname, so both end in obj.GetFundslistByNRIC keyed by
    ''' the PAN field.
    ''' </summary>
    Public Function InvRegistration(ByVal paramstr As String, ByVal paramvalAry() As String, ByVal paramtext As String) As Object
        Try
            Dim dt As DataTable
            ' Only row 0 of the payload is used; it must hold Fund and PAN columns, or the column
            ' lookups throw and the Catch returns code 115.
            dt = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "InvRegistration"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")

            If Not responsestring = "" Then
                Dim validds As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dt)
                If (validds.Tables(0).Rows(0)("Error_Code").ToString() = "500" And validds.Tables(0).Rows(0)("Error_Message").ToString() = "Sucess") Then
                    ' An empty decoded PAN is rejected with code 131 before any lookup. The PAN is
                    ' decoded here and again in the call.
                    If Not obj1.Decode(dt.Rows(0)("PAN").ToString()) = "" Then
                        ' The KMR_Slno of this request's log row is handed to the lookup, tying
                        ' the data call to the logged request.
                        encDataset = obj.GetFundslistByNRIC(dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), obj1.Decode(dt.Rows(0)("Fund").ToString()), obj1.Decode(dt.Rows(0)("PAN").ToString()))
                        If encDataset.Tables(0).Rows(0)("Error_Code").ToString = "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "Y")
                            Return response
                        ElseIf encDataset.Tables(0).Rows(0)("Error_Code").ToString <> "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                            WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
                            Return response
                        End If
                    Else
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(obj.GetErrorcode(131, "The Userid is empty")))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(validds))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
                    Return response
                End If
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
            Return response
        End Try
    End Function

    ''' <summary>
    ''' Same flow as InvRegistration: it decodes Fund and PAN from row 0 of paramstr and returns the
    ''' GetFundslistByNRIC result as JSON, or code 131 when PAN decodes to empty.
    ''' </summary>
    Public Function BGetFundslistByNRIC(ByVal paramstr As String, ByVal paramvalAry() As String, ByVal paramtext As String) As Object
        Try
            Dim dt As DataTable
            dt = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            ' The logged method name omits the leading B, so log entries from this method read as
            ' GetFundslistByNRIC.
            methodname = "GetFundslistByNRIC"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")

            If Not responsestring = "" Then
                Dim validds As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dt)
                ' As elsewhere, acceptance needs both code 500 and the exact text Sucess.
                ' Otherwise the validator's set is serialized, logged as a failed response and
                ' returned.
                If (validds.Tables(0).Rows(0)("Error_Code").ToString() = "500" And validds.Tables(0).Rows(0)("Error_Message").ToString() = "Sucess") Then
                    If Not obj1.Decode(dt.Rows(0)("PAN").ToString()) = "" Then
                        encDataset = obj.GetFundslistByNRIC(dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), obj1.Decode(dt.Rows(0)("Fund").ToString()), obj1.Decode(dt.Rows(0)("PAN").ToString()))
                        If encDataset.Tables(0).Rows(0)("Error_Code").ToString = "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "Y")
                            Return response
                        ElseIf encDataset.Tables(0).Rows(0)("Error_Code").ToString <> "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                            WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
                            Return response
                        End If
                    Else
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(obj.GetErrorcode(131, "The Userid is empty")))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(validds))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
                    Return response
                End If
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer
            ' Exceptions from deserializing a malformed paramstr also end here. If dsreq still
            ' holds a set from an earlier call, that set's KMR_Slno is reused, because the field
            ' was not reassigned before the failure.
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0)("KMR_Slno").ToString(), "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0)("KMR_Slno").ToString(), response, CDate(Date.Now.ToString()), methodname, responsestring)
            Return response
        End Try
    End Function
#End Region

End Class
