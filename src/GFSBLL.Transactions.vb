Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports VB = Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports System.Web.Services.Protocols
Imports Newtonsoft.Json

Partial Public Class GFSBLL


    ''' <summary>
    ''' Saves a mobile redemption request. paramstr must be a JSON array whose first object holds
    ''' every column read below. Only row 0 is used and extra rows are ignored.
    ''' </summary>
    Public Function Save_MobileRedDetails(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
        ' Each outcome inside this Try either returns a serialized response or falls out of the If
        ' with Nothing, and the catch below turns any exception thrown here, including one from
        ' the parse on the next line, into a 115 response.
        Try
            ' Json.NET builds the table's columns from the JSON objects, so an empty array yields
            ' a table with no rows. The first Rows(0) read in this method then throws and ends in
            ' the 115 response. The parse runs before methodname is set, so a malformed paramstr
            ' is logged under the name left from an earlier call.
            Dim dtparam As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            ' methodname and responsestring are not locals of this method. Setting them here gives
            ' every WriteLog call below this method's name and request string.
            methodname = "Save_MobileRedDetails"
            ' The result of Preparereqrespstring does two jobs: a non-empty value lets the request
            ' go on, and the same value is the last argument of every log entry this method
            ' writes.
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)

            ' When responsestring is empty, no branch runs and no Return is reached, so the
            ' function returns Nothing and writes no log entry.
            If Not responsestring = "" Then
                ' The validator receives the parsed table along with the raw paramvalAry and
                ' paramtext. The DataSet it returns is what the caller gets back when validation
                ' fails.
                Dim validds As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dtparam)
                ' Validation passes only when the code is "500" and the message is exactly
                ' "Sucess", spelled as written here. And evaluates both sides, so validds must have a
                ' first row with both columns.
                If validds.Tables(0).Rows(0)("Error_Code").ToString = "500" And validds.Tables(0).Rows(0)("Error_Message").ToString = "Sucess" Then

                    ' Every value goes through obj1.Decode before it is saved. A column missing
                    ' from the first row throws and comes back as error 115. Date.Now is read
                    ' twice, so the two timestamps can differ slightly.
                    encDataset = obj.fn_Save_MobileRedData("100", obj1.Decode(dtparam.Rows(0)("Fund").ToString), obj1.Decode(dtparam.Rows(0)("Scheme").ToString), obj1.Decode(dtparam.Rows(0)("Plan").ToString), obj1.Decode(dtparam.Rows(0)("Opt").ToString), obj1.Decode(dtparam.Rows(0)("Acno").ToString), obj1.Decode(dtparam.Rows(0)("RedFlg").ToString), obj1.Decode(dtparam.Rows(0)("UntAmtFlg").ToString), obj1.Decode(dtparam.Rows(0)("UntAmtValue").ToString), obj1.Decode(dtparam.Rows(0)("UserId").ToString), obj1.Decode(dtparam.Rows(0)("Tpin").ToString), obj1.Decode(dtparam.Rows(0)("Mstatus").ToString), obj1.Decode(dtparam.Rows(0)("Fname").ToString), obj1.Decode(dtparam.Rows(0)("Mname").ToString), _
                        obj1.Decode(dtparam.Rows(0)("Lname").ToString), obj1.Decode(dtparam.Rows(0)("CutTime").ToString), obj1.Decode(dtparam.Rows(0)("PangNo").ToString), obj1.Decode(dtparam.Rows(0)("IP").ToString), Date.Now, obj1.Decode(dtparam.Rows(0)("BnkAcName").ToString), obj1.Decode(dtparam.Rows(0)("BnkAcNo").ToString), obj1.Decode(dtparam.Rows(0)("BnkIfsc").ToString), obj1.Decode(dtparam.Rows(0)("BnkAccType").ToString), obj1.Decode(dtparam.Rows(0)("BnkAdd1").ToString), _
                        obj1.Decode(dtparam.Rows(0)("BnkAdd2").ToString), obj1.Decode(dtparam.Rows(0)("BnkAdd3").ToString), obj1.Decode(dtparam.Rows(0)("BnkCity").ToString), obj1.Decode(dtparam.Rows(0)("BnkPin").ToString), obj1.Decode(dtparam.Rows(0)("MicrCode").ToString), obj1.Decode(dtparam.Rows(0)("OldIhno").ToString), obj1.Decode(dtparam.Rows(0)("InvDistFlag").ToString), obj1.Decode(dtparam.Rows(0)("ErrNo").ToString), obj1.Decode(dtparam.Rows(0)("ErrMsg").ToString), obj1.Decode(dtparam.Rows(0)("MultiBankDet").ToString), obj1.Decode(dtparam.Rows(0)("InstaRedFlg").ToString), _
                        obj1.Decode(dtparam.Rows(0)("ARNCode").ToString), obj1.Decode(dtparam.Rows(0)("loadoverride").ToString), obj1.Decode(dtparam.Rows(0)("overridepercentage").ToString), "", "", Date.Now, "")

                    ' Error_Code is checked only when the result has more than one table.
                    ' Otherwise the result is returned as it stands and logged as a failure.
                    If encDataset.Tables.Count > 1 Then

                        ' Codes "0" and "444" are returned without a log entry.
                        If encDataset.Tables(0).Rows(0)("Error_Code").ToString = "0" Then
                            ' The response is built from the whole result DataSet, in the same way
                            ' as on every other branch. Only the logging differs between the
                            ' branches.
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            Return response
                        ElseIf encDataset.Tables(0).Rows(0)("Error_Code").ToString = "444" Then
                            ' This branch returns exactly what the "0" branch returns, so a caller
                            ' can tell the two apart only by the Error_Code inside the response.
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            Return response
                        ElseIf Not encDataset.Tables(0).Rows(0)("Error_Code").ToString = "0" Then
                            ' This test is reached only after "0" and "444" have been ruled out,
                            ' so it holds for every other code. For example, a first-row
                            ' Error_Code of "12" lands here and is logged, then returned.
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))

                            ' The log receives the serialized response, a timestamp in the current
                            ' culture's Date.ToString format, the method name and the request
                            ' string, in that order.
                            Me.WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                            Return response
                        End If
                    Else
                        ' With zero or one table no status row is read, so even a single table
                        ' whose first row says "0" is logged here.
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))

                        Me.WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                        Return response
                    End If
                Else
                    ' On a validation failure the validation result itself is serialized and
                    ' returned, not a save result.
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(validds))
                    Me.WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                    Return response
                End If
            End If
        Catch ex As Exception
            ' Any exception becomes a response built from code 115 that includes ex.Message. It is
            ' logged with whatever methodname and responsestring hold at that moment.
            serialize = New JavaScriptSerializer
            ' GetErrorcode_refno receives the literal 115, the exception text and "1111". Its
            ' result goes through the same ToDictionary and serializer as every other branch.
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode_refno(115, ex.Message, "1111")))
            Me.WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
            ' Returning from the catch means an exception from the Try body does not reach the
            ' caller. Failures show up only as response text, or as Nothing when responsestring is
            ' empty.
            Return response
        End Try
    End Function

    ''' <summary>
    ''' Same flow and response rules as Save_MobileRedDetails, for a switch request. Row 0 must also
    ''' carry the T-prefixed columns, Agent, the EUIN and sub-broker columns, and the risk columns.
    ''' </summary>
    Public Function Save_MobileSwitchDetails(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
        Try
            ' Every value read below is turned into text with ToString before Decode. A JSON null
            ' arrives as DBNull, which ToString turns into an empty string, and numbers reach
            ' Decode in their string form.
            Dim dtparam As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            ' WriteLog records this name for every outcome of the method, including exceptions
            ' thrown after this line.
            methodname = "Save_MobileSwitchDetails"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)

            ' An empty responsestring skips validation and the save entirely, returning Nothing
            ' with no log entry, as in the redemption method.
            If Not responsestring = "" Then
                Dim validds As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dtparam)
                ' Both parts must match. A validator row with code "500" but any other message,
                ' such as "Success", takes the failure branch, and that validator result is
                ' returned.
                If validds.Tables(0).Rows(0)("Error_Code").ToString = "500" And validds.Tables(0).Rows(0)("Error_Message").ToString = "Sucess" Then

                    ' No server timestamp is passed here. TrnDate is taken from the request after
                    ' decoding.
                    encDataset = obj.fn_Save_MobileSwitchData("100", obj1.Decode(dtparam.Rows(0)("Fund").ToString), obj1.Decode(dtparam.Rows(0)("Scheme").ToString), obj1.Decode(dtparam.Rows(0)("Plan").ToString), obj1.Decode(dtparam.Rows(0)("Opt").ToString), obj1.Decode(dtparam.Rows(0)("Acno").ToString), obj1.Decode(dtparam.Rows(0)("RedFlg").ToString), obj1.Decode(dtparam.Rows(0)("UntAmtFlg").ToString), obj1.Decode(dtparam.Rows(0)("UntAmtValue").ToString), obj1.Decode(dtparam.Rows(0)("TFund").ToString), obj1.Decode(dtparam.Rows(0)("TScheme").ToString), obj1.Decode(dtparam.Rows(0)("TPlan").ToString), obj1.Decode(dtparam.Rows(0)("TOpt").ToString), obj1.Decode(dtparam.Rows(0)("TAcno").ToString), obj1.Decode(dtparam.Rows(0)("Agent").ToString), obj1.Decode(dtparam.Rows(0)("UserId").ToString), _
                        obj1.Decode(dtparam.Rows(0)("Tpin").ToString), obj1.Decode(dtparam.Rows(0)("Mstatus").ToString), obj1.Decode(dtparam.Rows(0)("Fname").ToString), obj1.Decode(dtparam.Rows(0)("Mname").ToString), obj1.Decode(dtparam.Rows(0)("Lname").ToString), obj1.Decode(dtparam.Rows(0)("PangNo").ToString), obj1.Decode(dtparam.Rows(0)("MapinId").ToString), obj1.Decode(dtparam.Rows(0)("Entby").ToString), obj1.Decode(dtparam.Rows(0)("TrnDate").ToString), obj1.Decode(dtparam.Rows(0)("EUINNo").ToString), obj1.Decode(dtparam.Rows(0)("EUINFlag").ToString), obj1.Decode(dtparam.Rows(0)("OldIhno").ToString), obj1.Decode(dtparam.Rows(0)("SubBroker").ToString), obj1.Decode(dtparam.Rows(0)("SubBrokerArn").ToString), obj1.Decode(dtparam.Rows(0)("EuinCode").ToString), obj1.Decode(dtparam.Rows(0)("EuinValid").ToString), obj1.Decode(dtparam.Rows(0)("InvDistFlag").ToString), obj1.Decode(dtparam.Rows(0)("Imeino").ToString), obj1.Decode(dtparam.Rows(0)("ErrNo").ToString), obj1.Decode(dtparam.Rows(0)("ErrMsg").ToString), obj1.Decode(dtparam.Rows(0)("loadoverride").ToString), obj1.Decode(dtparam.Rows(0)("overridepercentage").ToString), _
                        obj1.Decode(dtparam.Rows(0)("riskscore").ToString), obj1.Decode(dtparam.Rows(0)("risktolerance").ToString), obj1.Decode(dtparam.Rows(0)("SAFreviewdate").ToString), obj1.Decode(dtparam.Rows(0)("SAFreviewrequired").ToString))


                    ' A single-table result from fn_Save_MobileSwitchData goes straight to the
                    ' logged branch below without its first row being read.
                    If encDataset.Tables.Count > 1 Then

                        ' For example, a two-table result whose first row has Error_Code "0"
                        ' returns at once with nothing logged.
                        If encDataset.Tables(0).Rows(0)("Error_Code").ToString = "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            Return response
                        ElseIf encDataset.Tables(0).Rows(0)("Error_Code").ToString = "444" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            Return response
                        ElseIf Not encDataset.Tables(0).Rows(0)("Error_Code").ToString = "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))

                            Me.WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                            Return response
                        End If
                    Else
                        ' Here encDataset has at most one table. Its content is serialized
                        ' unchanged, whatever code it holds.
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))

                        Me.WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(validds))
                    ' A rejected switch is logged with the same arguments as a failed save. Only
                    ' the response text shows which stage refused it.
                    Me.WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                    Return response
                End If
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer
            ' The exception message goes into the response through GetErrorcode_refno, so the
            ' caller sees ex.Message text.
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode_refno(115, ex.Message, "1111")))
            Me.WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
            Return response
        End Try
    End Function

    ''' <summary>
    ''' Same validation, branching and logging as the save methods, for OTP generation. Row 0 needs
    ''' Fund, Folio, OtpPin, MobileNo and TranType.
    ''' </summary>
    Public Function GenerateOTP(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
        Try
            ' Deserializing here means the validator and the OTP call below work from the same
            ' parsed table.
            Dim dtparam As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "GenerateOTP"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)

            ' As in the save methods, an empty request string returns Nothing without touching obj
            ' or writing a log.
            If Not responsestring = "" Then
                Dim validds As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dtparam)
                ' Checkvalidadmin_imei_1 runs before obj.GenerateOtp, so no OTP call is made for a
                ' request the validator rejects.
                If validds.Tables(0).Rows(0)("Error_Code").ToString = "500" And validds.Tables(0).Rows(0)("Error_Message").ToString = "Sucess" Then

                    ' OtpPin and MobileNo are taken from the request after decoding. This method
                    ' makes no check of its own on them beyond the validator call above.
                    encDataset = obj.GenerateOtp("100", obj1.Decode(dtparam.Rows(0)("Fund").ToString), obj1.Decode(dtparam.Rows(0)("Folio").ToString), obj1.Decode(dtparam.Rows(0)("OtpPin").ToString), obj1.Decode(dtparam.Rows(0)("MobileNo").ToString), obj1.Decode(dtparam.Rows(0)("TranType").ToString))

                    ' The OTP result follows the same table-count rule. Fewer than two tables
                    ' means no status check and a logged response.
                    If encDataset.Tables.Count > 1 Then

                        If encDataset.Tables(0).Rows(0)("Error_Code").ToString = "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            Return response
                        ElseIf encDataset.Tables(0).Rows(0)("Error_Code").ToString = "444" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            Return response
                        ElseIf Not encDataset.Tables(0).Rows(0)("Error_Code").ToString = "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))

                            Me.WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                            Return response
                        End If
                    Else
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))

                        Me.WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(validds))
                    Me.WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                    Return response
                End If
            End If
        Catch ex As Exception
            ' An exception from Decode, from a missing column or from obj.GenerateOtp all end here
            ' as the same 115 response.
            serialize = New JavaScriptSerializer
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode_refno(115, ex.Message, "1111")))
            Me.WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
            Return response
        End Try
    End Function

    ''' <summary>
    ''' Same flow for generic updates. Only Fund and xmlParams are read from row 0, and xmlParams is
    ''' passed on after decoding without being parsed here.
    ''' </summary>
    Public Function fnInsertGenericUpdates(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
        Try
            Dim dtparam As DataTable = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            ' The name is set after deserializing, so it is in place for the validator call and
            ' for every log entry except one from a failed parse.
            methodname = "fnInsertGenericUpdates"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)

            If Not responsestring = "" Then
                ' The validator receives the whole parsed table, so columns in row 0 beyond Fund
                ' and xmlParams are still part of what it gets.
                Dim validds As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dtparam)
                If validds.Tables(0).Rows(0)("Error_Code").ToString = "500" And validds.Tables(0).Rows(0)("Error_Message").ToString = "Sucess" Then

                    ' Decode is applied to xmlParams as a whole string. Any structure inside it is
                    ' left to obj.GenericUpdates.
                    encDataset = obj.GenericUpdates("100", obj1.Decode(dtparam.Rows(0)("Fund").ToString), obj1.Decode(dtparam.Rows(0)("xmlParams").ToString))

                    ' As in the other methods, the first-row Error_Code of the result is read only
                    ' when GenericUpdates returns at least two tables.
                    If encDataset.Tables.Count > 1 Then

                        If encDataset.Tables(0).Rows(0)("Error_Code").ToString = "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            Return response
                        ElseIf encDataset.Tables(0).Rows(0)("Error_Code").ToString = "444" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            Return response
                        ElseIf Not encDataset.Tables(0).Rows(0)("Error_Code").ToString = "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))

                            Me.WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                            Return response
                        End If
                    Else
                        ' A result of zero or one table is logged even if it reports success.
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))

                        Me.WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                        Return response
                    End If
                Else
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(validds))
                    Me.WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                    Return response
                End If
            End If
        Catch ex As Exception
            ' methodname here is "fnInsertGenericUpdates" unless the exception came from the parse
            ' above, which runs before it is set.
            serialize = New JavaScriptSerializer
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode_refno(115, ex.Message, "1111")))
            Me.WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
            ' As with the other methods, returning here keeps exceptions from the Try body away
            ' from the caller.
            Return response
        End Try
    End Function

End Class
