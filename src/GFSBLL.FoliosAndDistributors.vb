Imports System.Data.SqlClient
Imports System.Data.Common
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization

Partial Public Class GFSBLL

    ''' <summary>
    ''' Unlinks a folio from a fund. paramstr is a JSON array whose first row carries encoded Fund
    ''' and Folio. Returns the serialized result dataset, or Nothing when Preparereqrespstring
    ''' returns an empty string.
    ''' </summary>
    Public Function BDeassociate(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
        Try
            ' dtAry is read for the data call's arguments and is also handed whole to the rights
            ' check.
            Dim dtAry As DataTable
            ' Only Rows(0) is read below. An empty array or a missing column throws and is
            ' answered by the catch block.
            dtAry = JsonConvert.DeserializeObject(Of DataTable)(paramstr)

            ' methodname and responsestring are shared fields that are set only after the JSON
            ' parses. If parsing throws, the catch block logs whatever an earlier call left in
            ' them.
            methodname = "Deassociate"
            ' methodname must be assigned first because Preparereqrespstring takes it as an
            ' argument. The string it returns is stored as the REQ text and as the RES text of
            ' every log row for this call.
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            ' The request is logged before any rights check, so rejected calls still get a REQ
            ' row. Its KMR_Slno ties the data call and the RES log entry to this request.
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            ' With an empty request string no branch runs, no response is logged, and the function
            ' ends without a Return, giving Nothing.
            If responsestring <> "" Then
                Dim dsAdmincheck As DataSet
                ' For example, a check row of Error_Code "500" with Error_Message "Sucess" lets
                ' the data call run. A row of "0" with "Sucess", or "500" with "Success", sends
                ' the check set back unchanged.
                dsAdmincheck = Checkvalidadmin_imei_1(paramvalAry, paramtext, dtAry)
                ' A pass needs Error_Code "500" together with this exact message text. And
                ' evaluates both sides, so the row must carry both columns even when the code
                ' alone fails.
                If dsAdmincheck.Tables(0).Rows(0).Item("Error_Code").ToString() = "500" And dsAdmincheck.Tables(0).Rows(0).Item("Error_Message").ToString() = "Sucess" Then
                    ' Fund and Folio arrive encoded and are passed through Decode before reaching
                    ' the data layer.
                    encDataset = obj.fn_DeAssociateFolio(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, obj1.Decode(dtAry.Rows(0).Item("Fund").ToString), obj1.Decode(dtAry.Rows(0).Item("Folio").ToString))
                    ' "0" from the data layer means success. Every other code takes the failure
                    ' branch below, which also writes to WriteLog.
                    If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() = "0" Then
                        ' A new JavaScriptSerializer is built for each response and kept in the
                        ' shared serialize field. ToDictionary converts the result set into the
                        ' object that is serialized.
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        ' Success is recorded only in the database log, with flag "Y". WriteLog is
                        ' called only on failure paths.
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                        Return response
                    ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() <> "0" Then
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        ' Flag N marks the RES row as a failure. The row still carries the
                        ' request's KMR_Slno as its link back to the REQ row.
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                        ' WriteLog gets the serial of the RES row just inserted, not the request's
                        ' serial. Date.Now.ToString follows the server's culture format.
                        WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer
                    ' The rights-check dataset itself is returned, so the caller sees that check's
                    ' own code and message.
                    response = serialize.Serialize(ToDictionary(dsAdmincheck))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)

                    Return response
                End If
            End If
        Catch ex As Exception
            ' The catch block rebuilds serialize and response from scratch, because the failure
            ' may come before either was set in this call.
            serialize = New JavaScriptSerializer
            ' Any exception, including malformed JSON or a missing column, is answered as a JSON
            ' error built by GetErrorcode with the exception message, instead of propagating.
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            ' An exception thrown here or in WriteLog is not caught inside this method.
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            ' dsreq is re-inserted only when it has no tables. A set left in the field by an
            ' earlier call is reused, and its KMR_Slno is what this RES row links to.
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
            ' WriteLog runs after the RES insert because it takes that row's serial. On this path
            ' the reply is the 115 error built above.
            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
            Return response
        End Try
    End Function
    ''' <summary>
    ''' Finds folios by mobile number. Expects Fund, UserId, Mobile and PIN in the first row, each
    ''' decoded before use. Logging, rights check and error handling follow the same sequence as
    ''' BDeassociate.
    ''' </summary>
    Public Function BFolioByMobile(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
        Try
            Dim dtAry As DataTable
            dtAry = JsonConvert.DeserializeObject(Of DataTable)(paramstr)

            ' Deserialization comes before this assignment, so a malformed paramstr is logged
            ' under the name that an earlier call left in methodname.
            methodname = "FolioByMobile"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            If responsestring <> "" Then
                Dim dsAdmincheck As DataSet
                dsAdmincheck = Checkvalidadmin_imei_1(paramvalAry, paramtext, dtAry)
                If dsAdmincheck.Tables(0).Rows(0).Item("Error_Code").ToString() = "500" And dsAdmincheck.Tables(0).Rows(0).Item("Error_Message").ToString() = "Sucess" Then
                    ' The data call receives the request serial, Fund, UserId, Mobile and PIN, in
                    ' that order. Decode returns a value unchanged when it is not base64. For
                    ' example, a plain "12345" fails base64 parsing because its length is not a
                    ' multiple of four, so it reaches the data layer as sent.
                    encDataset = obj.fn_FolioByMobile(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, obj1.Decode(dtAry.Rows(0).Item("Fund").ToString), obj1.Decode(dtAry.Rows(0).Item("UserId").ToString), obj1.Decode(dtAry.Rows(0).Item("Mobile").ToString), obj1.Decode(dtAry.Rows(0).Item("PIN").ToString))
                    ' Only the first row of the first table decides the outcome. The whole set is
                    ' still serialized back to the caller on both branches.
                    If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() = "0" Then
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                        Return response
                    ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() <> "0" Then
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        ' A failing lookup writes the N row and then calls WriteLog, so each
                        ' failure appears in both logs. Success in the branch above is recorded
                        ' only once.
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer
                    ' A rejected check never reaches fn_FolioByMobile, so no Mobile or PIN value
                    ' is decoded on this path.
                    response = serialize.Serialize(ToDictionary(dsAdmincheck))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)

                    Return response
                End If
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer
            ' The exception message is placed, as it stands, in the JSON returned to the caller.
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
            Return response
        End Try
    End Function
    ''' <summary>
    ''' Expects Fund, PAN and UserId in the first row, each decoded before use. Logging, rights
    ''' check and error handling follow BDeassociate.
    ''' </summary>
    Public Function BGetPrimaryNRIC(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
        Try
            Dim dtAry As DataTable
            dtAry = JsonConvert.DeserializeObject(Of DataTable)(paramstr)

            methodname = "GetPrimaryNRIC"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            ' The REQ row here uses the shared Fundparam field, not the Fund value sent in this
            ' request.
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            If responsestring <> "" Then
                Dim dsAdmincheck As DataSet
                dsAdmincheck = Checkvalidadmin_imei_1(paramvalAry, paramtext, dtAry)
                If dsAdmincheck.Tables(0).Rows(0).Item("Error_Code").ToString() = "500" And dsAdmincheck.Tables(0).Rows(0).Item("Error_Message").ToString() = "Sucess" Then
                    ' The argument order is serial, Fund, PAN, UserId. All of them are strings, so
                    ' swapping PAN and UserId would still compile but send each value into the
                    ' other's place.
                    encDataset = obj.fn_GetPrimaryNRIC(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, obj1.Decode(dtAry.Rows(0).Item("Fund").ToString), obj1.Decode(dtAry.Rows(0).Item("PAN").ToString), obj1.Decode(dtAry.Rows(0).Item("UserId").ToString))
                    ' Success depends on Error_Code "0" alone, with no table-count test. A result
                    ' of a single table with code "0" is returned as success.
                    If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() = "0" Then
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                        Return response
                    ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() <> "0" Then
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer
                    ' The check's own dataset is the reply, so the caller sees why the check
                    ' failed rather than a result from fn_GetPrimaryNRIC.
                    response = serialize.Serialize(ToDictionary(dsAdmincheck))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)

                    Return response
                End If
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
            Return response
        End Try
    End Function
    ''' <summary>
    ''' Expects Fund, UserId and NRIC in the first row. The request and both response log calls in
    ''' the Try block use the decoded Fund from the request as their first argument, not Fundparam.
    ''' </summary>
    Public Function BGetDistributorDetailsbyNRIC(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
        Try
            Dim dtAry As DataTable
            dtAry = JsonConvert.DeserializeObject(Of DataTable)(paramstr)

            methodname = "GetDistributorDetailsbyNRIC"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            ' Fund is decoded here, before the request string is tested. A missing Fund column
            ' therefore throws at this point, and the catch block logs under Fundparam instead.
            dsreq = obj.SmartService_InserLogRequest(obj1.Decode(dtAry.Rows(0).Item("Fund").ToString), responsestring, "", "", "REQ", "Y")
            If responsestring <> "" Then
                Dim dsAdmincheck As DataSet
                dsAdmincheck = Checkvalidadmin_imei_1(paramvalAry, paramtext, dtAry)
                If dsAdmincheck.Tables(0).Rows(0).Item("Error_Code").ToString() = "500" And dsAdmincheck.Tables(0).Rows(0).Item("Error_Message").ToString() = "Sucess" Then
                    ' Fund is decoded again at each use. Decode returns the same text every time,
                    ' so the REQ row, the data call and the RES rows all see one value.
                    encDataset = obj.FN_GetDistributorDetailsbyNRIC(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, obj1.Decode(dtAry.Rows(0).Item("Fund").ToString), obj1.Decode(dtAry.Rows(0).Item("UserId").ToString), obj1.Decode(dtAry.Rows(0).Item("NRIC").ToString))
                    If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() = "0" Then
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(obj1.Decode(dtAry.Rows(0).Item("Fund").ToString), "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                        Return response
                    ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() <> "0" Then
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        ' Both RES rows in the Try block use the decoded Fund, so they are filed
                        ' under the same first argument as this call's REQ row.
                        respDataset = obj.SmartService_InserLogRequest(obj1.Decode(dtAry.Rows(0).Item("Fund").ToString), "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(dsAdmincheck))
                    respDataset = obj.SmartService_InserLogRequest(obj1.Decode(dtAry.Rows(0).Item("Fund").ToString), "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)

                    Return response
                End If
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            ' Only the catch block falls back to Fundparam. An exception raised after the REQ row
            ' was filed under the decoded Fund leaves a RES row under a different first argument.
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
            Return response
        End Try
    End Function
    ''' <summary>
    ''' Expects Fund, UserId and flag in the first row. Requests are logged under the methodname
    ''' "TrxnDetailsforPeriodinPrisavo", not under this method's own name.
    ''' </summary>
    Public Function BTrxnDetailsforPeriod(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
        Try
            Dim dtAry As DataTable
            dtAry = JsonConvert.DeserializeObject(Of DataTable)(paramstr)

            methodname = "TrxnDetailsforPeriodinPrisavo"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            If responsestring <> "" Then
                Dim dsAdmincheck As DataSet
                dsAdmincheck = Checkvalidadmin_imei_1(paramvalAry, paramtext, dtAry)
                If dsAdmincheck.Tables(0).Rows(0).Item("Error_Code").ToString() = "500" And dsAdmincheck.Tables(0).Rows(0).Item("Error_Message").ToString() = "Sucess" Then
                    ' The decoded "flag" item goes straight to the data call. The class field flag
                    ' is not set here.
                    encDataset = obj.FN_TrxnDetailsforPeriodinPrisavo(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, obj1.Decode(dtAry.Rows(0).Item("Fund").ToString), obj1.Decode(dtAry.Rows(0).Item("UserId").ToString), obj1.Decode(dtAry.Rows(0).Item("flag").ToString))
                    ' The ElseIf below is the complement of this test, so one of the two branches
                    ' always runs and returns.
                    If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() = "0" Then
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                        Return response
                    ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() <> "0" Then
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        ' The N row is written before WriteLog because WriteLog takes its serial
                        ' from that row through respDataset.
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(dsAdmincheck))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)

                    Return response
                End If
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
            Return response
        End Try
    End Function
    ''' <summary>
    ''' Expects Fund, UserId, Period1 and Period2 in the first row.
    ''' </summary>
    Public Function BSalesbyFund(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
        Try
            Dim dtAry As DataTable
            dtAry = JsonConvert.DeserializeObject(Of DataTable)(paramstr)

            ' The logged name keeps the B prefix, while the other methods in this file log names
            ' without it, so log queries for this method must use "BSalesbyFund".
            methodname = "BSalesbyFund"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            If responsestring <> "" Then
                Dim dsAdmincheck As DataSet
                dsAdmincheck = Checkvalidadmin_imei_1(paramvalAry, paramtext, dtAry)
                If dsAdmincheck.Tables(0).Rows(0).Item("Error_Code").ToString() = "500" And dsAdmincheck.Tables(0).Rows(0).Item("Error_Message").ToString() = "Sucess" Then
                    ' Period1 and Period2 are decoded and passed on as strings, with no date
                    ' parsing or range check in this method.
                    encDataset = obj.Fn_SalesbyFund(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, obj1.Decode(dtAry.Rows(0).Item("Fund").ToString), obj1.Decode(dtAry.Rows(0).Item("UserId").ToString), obj1.Decode(dtAry.Rows(0).Item("Period1").ToString), obj1.Decode(dtAry.Rows(0).Item("Period2").ToString))
                    ' Any rejection of the periods has to come back from Fn_SalesbyFund. It
                    ' arrives either as a non-zero Error_Code, handled by the branch below, or as
                    ' an exception, handled by the catch block.
                    If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() = "0" Then
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                        Return response
                    ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() <> "0" Then
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(dsAdmincheck))
                    ' As in every failure path here, the RES row carries flag N and the request's
                    ' KMR_Slno. WriteLog then records the response text alongside the request
                    ' text.
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)

                    Return response
                End If
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, Date.Now.ToString, methodname, responsestring)
            Return response
        End Try
    End Function
End Class
