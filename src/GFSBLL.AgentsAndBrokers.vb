' Agent and broker lookups exposed as JSON, each taking a JSON row of encoded parameters and
' returning a serialized dataset. Each function first builds a request string and validates the
' caller through Checkvalidadmin_imei_1, then decodes the row's values with obj1.Decode and
' queries obj. Results pass through ToDictionary and JavaScriptSerializer. Both functions share
' the class fields methodname, responsestring, encDataset, serialize and response, which every
' call overwrites. Non-success outcomes are logged with WriteLog under code "1111".
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Web.Script.Serialization
Imports System.Linq

Public Partial Class GFSBLL
    ''' <summary>
    ''' paramstr must deserialize to a table whose first row has Fund and AgentCode columns;
    ''' paramvalAry and paramtext feed both the request string and the validation check.
    ''' </summary>
    Public Function fnGetAgentDetails(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
        Try
            ' methodname is set first so that the catch block logs under this function's name.
            methodname = "fnGetAgentDetails"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            ' Only Rows(0) is read later, so an empty table raises an index error, which the catch
            ' block turns into error 115.
            Dim dt As DataTable = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            ' With an empty request string no branch returns, so the function ends without a
            ' Return and the caller receives Nothing.
            If Not responsestring = "" Then
                Dim ds As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dt)
                ' Validation passes only when the code is "500" and the message is exactly
                ' "Sucess". For example, code "500" with any other message takes the Else branch
                ' and returns the validation dataset.
                If ds.Tables(0).Rows(0).Item("Error_Code").ToString() = "500" And ds.Tables(0).Rows(0).Item("Error_Message").ToString() = "Sucess" Then
                    ' The constant "100" is always passed first. Fund and AgentCode reach the
                    ' query only after obj1.Decode.
                    encDataset = obj.GetAgentDetails("100", obj1.Decode(dt.Rows(0).Item("Fund").ToString()), obj1.Decode(dt.Rows(0).Item("AgentCode").ToString()))
                    ' A result with one table or none counts as failure and is logged in the Else
                    ' branch.
                    If encDataset.Tables.Count > 1 Then
                        ' Codes "0" and "444" are returned without logging. Any other code reaches
                        ' the third branch, whose condition is always true once the first test has
                        ' failed.
                        If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() = "0" Then
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))
                            Return response
                        ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() = "444" Then
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))
                            Return response
                        ElseIf Not encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() = "0" Then
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))
                            ' The log entry pairs the serialized response with the request string
                            ' built at entry.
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
                    ' The validation dataset itself is returned, so the caller sees the validation
                    ' error rather than query data.
                    response = serialize.Serialize(ToDictionary(ds))
                    WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                    Return response
                End If

            End If
        Catch ex As Exception
            ' Any exception, including missing columns or a failed decode, is mapped to error 115
            ' with the exception message.
            serialize = New JavaScriptSerializer()
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode_refno(115, ex.Message, "1111")))
            WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
            Return response
        End Try
    End Function

    ''' <summary>
    ''' Follows the same validate, query, serialize and log path as fnGetAgentDetails, but it is
    ''' keyed by Folio instead of AgentCode.
    ''' </summary>
    Public Function fnGetBrokerDetailsByFolio(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
        Try
            methodname = "fnGetBrokerDetailsByFolio"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            Dim dt As DataTable = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            If Not responsestring = "" Then
                Dim ds As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dt)
                If ds.Tables(0).Rows(0).Item("Error_Code").ToString() = "500" And ds.Tables(0).Rows(0).Item("Error_Message").ToString() = "Sucess" Then
                    ' The first row's Folio value is decoded in place of AgentCode. The Fund value
                    ' and the constant "100" are handled as in the agent lookup.
                    encDataset = obj.GetBrokerDetailsByFolio("100", obj1.Decode(dt.Rows(0).Item("Fund").ToString()), obj1.Decode(dt.Rows(0).Item("Folio").ToString()))
                    If encDataset.Tables.Count > 1 Then
                        If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() = "0" Then
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))
                            Return response
                        ElseIf encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() = "444" Then
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))
                            Return response
                        ElseIf Not encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() = "0" Then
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
                    response = serialize.Serialize(ToDictionary(ds))
                    WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
                    Return response
                End If

            End If
        Catch ex As Exception
            ' A failure here is reported with the same code 115 and log code "1111" as the agent
            ' lookup.
            serialize = New JavaScriptSerializer()
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode_refno(115, ex.Message, "1111")))
            WriteLog("1111", response, Date.Now.ToString, methodname, responsestring)
            Return response
        End Try
    End Function

End Class
