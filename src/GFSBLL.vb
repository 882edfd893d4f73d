Imports System
Imports System.Web
Imports System.IO
Imports System.Text
Imports System.Xml.XPath
Imports System.Configuration
Imports System.Collections.Generic
Imports System.Web.Script.Serialization
Imports System.Data
Imports IDEABIZ.SMSLIB
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Services.Protocols
Imports System.Linq
Imports Newtonsoft

Partial Public Class GFSBLL
    ''' <summary>
    ''' Holds the parameter trace built by Preparereqrespstring for the current login call; the
    ''' login methods pass it to WriteLog as the last argument and use an empty value to skip all
    ''' processing.
    ''' </summary>
    Private responsestring As String
    Private methodname As String
    Private response As String
    Private serialize As JavaScriptSerializer
    ''' <summary>
    ''' Supplies the DataSets the validators and login methods inspect: GetErrorcode results are
    ''' read through the Error_Code and Error_Message columns of row 0 of table 0.
    ''' </summary>
    Dim obj As New GetData
    Private obj1 As New EncodingDecoding
    ''' <summary>
    ''' Overwritten by each login call with the DataSet returned by GetUserData_New_V17, which is
    ''' then serialized as the response.
    ''' </summary>
    Private encDataset As New DataSet
    Private flag As String = String.Empty
    Private dsreq As New DataSet
    Private respDataset As New DataSet

    Private Fundparam As String = "MFS"
    ''' <summary>
    ''' Userdata and pass are reloaded from AppSettings on every validation call, so a configuration
    ''' change applies to the next request.
    ''' </summary>
    Dim Userdata As String = String.Empty
    Dim pass As String = String.Empty


    ''' <summary>
    ''' Builds a log line of "method : name : value" entries, pairing each comma-separated name in
    ''' paramtext with the value at the same index; with 10 names and 10 values it yields 10
    ''' entries, and any count mismatch yields an empty string.
    ''' </summary>
    Public Shared Function Preparereqrespstring(ByVal methodname As String, ByVal paramvalAry As System.Array, ByVal paramtext As String) As String
        Dim paramvalue As String

        Dim paramnames As String()
        Dim suffix As String
        Dim paramval As String
        Dim separators = New [Char](0) {","c} 'Split the string separated by commas 

        ' Only commas are split on, so the names keep the spaces that follow each comma in the
        ' caller's list, for example " Adminpassword".
        paramnames = paramtext.Split(separators)
        suffix = ""
        paramval = ""

        If paramnames.Length = paramvalAry.Length Then
            Dim i As Integer
            For i = 0 To paramnames.Length - 1

                If i = paramnames.Length - 1 Then
                    suffix = ""
                End If

                If paramvalAry(i) = Nothing Then
                    paramval = ""
                Else
                    paramval = paramvalAry(i).ToString()

                End If
                ' Any name containing "password" in any case, such as "Adminpassword", has its
                ' value replaced by "****", so credentials never reach the trace.
                If paramnames(i).ToLower().Contains("password") Then
                    paramval = "****"
                End If
                paramvalue = paramvalue & methodname & " : " & paramnames(i) & " : " & paramval & suffix
            Next
        Else
            paramvalue = ""
        End If
        Return paramvalue
    End Function

    ''' <summary>
    ''' Turns every table into a dictionary entry keyed by table name, so JavaScriptSerializer emits
    ''' a JSON object whose properties are table names and whose values are arrays of row objects.
    ''' </summary>
    Public Function ToDictionary(ByVal data As System.Data.DataSet) As Generic.Dictionary(Of String, Object)
        Return data.Tables.Cast(Of Data.DataTable)().ToDictionary(Of String, Object)( _
            Function(t) t.TableName _
            , Function(t) toRowDictionary(t) _
            )
    End Function

    ''' <summary>
    ''' Each row becomes a column-name to cell-value dictionary; Select is deferred, so the rows are
    ''' read only when the serializer enumerates them.
    ''' </summary>
    Public Function toRowDictionary(data As Data.DataTable)
        Dim c = data.Columns.Cast(Of Data.DataColumn)().ToArray()
        Return data.Rows.Cast(Of Data.DataRow)() _
            .Select(Function(row) c.ToDictionary(Function(f) f.ColumnName, Function(f) row(f)))
    End Function

    ''' <summary>
    ''' Appends one record to a per-day file named Error plus the date as two-digit day, abbreviated
    ''' month and four-digit year, under LogFile in the application base directory, creating the
    ''' folder on first use; the labels are fixed, so callers' "1111" lands under User Info, the
    ''' JSON response under Error Desc and the parameter trace under Parameter Info.
    ''' </summary>
    Public Sub WriteLog(ByVal ErrDesc As String, ByVal ErrSrc As String, ByVal DateTime As DateTime, ByVal ErrIn As String, ByVal callid As String)

        If Not Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "\LogFile") Then
            Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\LogFile")
        End If

        Dim RelPath As String = AppDomain.CurrentDomain.BaseDirectory
        Dim openFileRelative As StreamWriter = File.AppendText(RelPath & "\\LogFile\\Error" & Date.Now.ToString("ddMMMyyyy") & ".log")
        Dim logMsg As New StringBuilder("")
        logMsg.Append("Error Date      :" & vbTab & Now & vbCrLf)
        logMsg.Append("User Info       :" & ErrDesc & vbCrLf)
        logMsg.Append("Error Desc      :" & ErrSrc & vbCrLf)
        logMsg.Append("Other Info      :" & DateTime & vbCrLf)
        logMsg.Append("Error In        :" & ErrIn & vbCrLf)
        logMsg.Append("Parameter Info  :" & callid & vbCrLf)
        logMsg.Append("*********************************************************************")
        openFileRelative.WriteLine(logMsg.ToString)
        openFileRelative.Close()
        If (openFileRelative Is Nothing) Then
            openFileRelative.Close()
            openFileRelative = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Validates a positional array where index 0 and 1 are the admin user name and password and 2,
    ''' 3 and 4 are IMEI, OS and APK version, returning a DataSet coded 103 for empty credentials,
    ''' 101 for a mismatch, 104 for the first empty device field, or 500 "Sucess" when everything
    ''' passes.
    ''' </summary>
    Public Function Checkvalidadmin_imei(ByVal paramvalAry As System.Array, ByVal paramtext As String) As DataSet


        Userdata = ConfigurationManager.AppSettings("username").ToString()
        pass = ConfigurationManager.AppSettings("password").ToString()


        ' The configured password is stored in tamper-proof form; if its MAC does not verify, the
        ' result is the "invalid TamperProofString" text, which is then what the supplied password
        ' must match.
        Dim password As String = TamperProofStringDecode(pass, "TAMPER_PROOF_KEY_PLACEHOLDER")
        Dim adminusername As String
        Dim adminpassword As String
        adminusername = ""
        adminpassword = ""

        ' Both Nothing and an empty string count as missing here, since VB compares strings
        ' against Nothing as empty.
        If paramvalAry(0) <> Nothing Then
            adminusername = obj1.Decode(paramvalAry(0).ToString())

        End If


        If paramvalAry(1) <> Nothing Then
            adminpassword = obj1.Decode(paramvalAry(1).ToString())

        End If

        If adminusername <> "" And adminpassword <> "" Then
            ' The comparison is case-insensitive for both user name and password because both
            ' sides are upper-cased first.
            If ((adminusername.ToUpper() = Userdata.ToUpper()) And (adminpassword.ToUpper() = password.ToUpper())) Then
                ' Each device field is rejected both when absent and when it decodes to an empty
                ' string, checked in the order IMEI, OS, then APK version.
                If (paramvalAry(2) = Nothing) Then
                    Return obj.GetErrorcode(104, " IMEI is empty")
                ElseIf (obj1.Decode(paramvalAry(2).ToString()) = "") Then
                    Return obj.GetErrorcode(104, " IMEI is empty")
                ElseIf (paramvalAry(3) = Nothing) Then
                    Return obj.GetErrorcode(104, " OS is empty")
                ElseIf (obj1.Decode(paramvalAry(3).ToString()) = "") Then
                    Return obj.GetErrorcode(104, " OS is empty")
                ElseIf (paramvalAry(4) = Nothing) Then
                    Return obj.GetErrorcode(104, " APK Version is empty")
                ElseIf (obj1.Decode(paramvalAry(4).ToString()) = "") Then
                    Return obj.GetErrorcode(104, " APK Version is empty")
                Else
                    Return obj.GetErrorcode(500, "Sucess")
                End If
            Else
                Return obj.GetErrorcode(101, "Invalid Admin Login UserName/Password")
            End If
        Else
            Return obj.GetErrorcode(103, "The Login UserName/Password is Empty")
        End If

    End Function

    ''' <summary>
    ''' Same checks and codes as Checkvalidadmin_imei, but each array element is a column name whose
    ''' value is read from the first row of dt, so dt must have at least one row containing those
    ''' columns.
    ''' </summary>
    Public Function Checkvalidadmin_imei_1(ByVal paramvalAry As System.Array, ByVal paramtext As String, ByVal dt As DataTable) As DataSet


        Userdata = ConfigurationManager.AppSettings("username").ToString()
        pass = ConfigurationManager.AppSettings("password").ToString()


        Dim password As String = TamperProofStringDecode(pass, "TAMPER_PROOF_KEY_PLACEHOLDER")
        Dim adminusername As String
        Dim adminpassword As String
        adminusername = ""
        adminpassword = ""

        If paramvalAry(0) <> Nothing Then
            adminusername = obj1.Decode(dt.Rows(0)(paramvalAry(0).ToString()))

        End If


        If paramvalAry(1) <> Nothing Then
            adminpassword = obj1.Decode(dt.Rows(0)(paramvalAry(1).ToString()))
        End If

        If adminusername <> "" And adminpassword <> "" Then
            If ((adminusername.ToUpper() = Userdata.ToUpper()) And (adminpassword.ToUpper() = password.ToUpper())) Then
                If (paramvalAry(2) = Nothing) Then
                    Return obj.GetErrorcode(104, " IMEI is empty")
                ElseIf (obj1.Decode(dt.Rows(0)(paramvalAry(2).ToString())) = "") Then
                    Return obj.GetErrorcode(104, " IMEI is empty")
                ElseIf (paramvalAry(3) = Nothing) Then
                    Return obj.GetErrorcode(104, " OS is empty")
                ElseIf (obj1.Decode(dt.Rows(0)(paramvalAry(3).ToString())) = "") Then
                    Return obj.GetErrorcode(104, " OS is empty")

                ElseIf (paramvalAry(4) = Nothing) Then
                    Return obj.GetErrorcode(104, " APK Version is empty")
                ElseIf (obj1.Decode(dt.Rows(0)(paramvalAry(4).ToString())) = "") Then
                    Return obj.GetErrorcode(104, " APK Version is empty")
                Else
                    Return obj.GetErrorcode(500, "Sucess")
                End If
            Else
                Return obj.GetErrorcode(101, "Invalid Admin Login UserName/Password")
            End If
        Else
            Return obj.GetErrorcode(103, "The Login UserName/Password is Empty")
        End If

    End Function

    ''' <summary>
    ''' Expects value as "base64(text)-base64(mac)"; because the Base64 alphabet has no hyphen,
    ''' splitting on "-" cleanly separates the two halves.
    ''' </summary>
    Public Function TamperProofStringDecode(ByVal value As String, ByVal key As String) As String
        Dim DecodedString As String = ""
        Dim HashedDecodedString As String = ""
        Dim DecodedHashValue As String = ""
        Dim macHasher As New MACTripleDES
        Dim md5Hasher As New MD5CryptoServiceProvider
        ' The MD5 digest of the key string gives the 16-byte key MACTripleDES uses, so the same
        ' key string always reproduces the same MAC.
        macHasher.Key = md5Hasher.ComputeHash(Encoding.UTF8.GetBytes(key))
        Try
            DecodedString = Encoding.UTF8.GetString(Convert.FromBase64String(value.Split(New [Char]() {"-"c})(0)))
            DecodedHashValue = Encoding.UTF8.GetString(Convert.FromBase64String(value.Split(New [Char]() {"-"c})(1)))
            ' The MAC is recomputed over the decoded text, and both MACs are compared as UTF-8
            ' strings rather than byte arrays.
            HashedDecodedString = Encoding.UTF8.GetString(macHasher.ComputeHash(Encoding.UTF8.GetBytes(DecodedString)))
            If DecodedHashValue <> HashedDecodedString Then
                Throw New ArgumentException("Hash value does not match")
            End If
        Catch ex As Exception
            Return "invalid TamperProofString"
        End Try
        Return DecodedString
    End Function

    ''' <summary>
    ''' Applies XOR 0x54 and then XOR 200 to each character, which together equal a single XOR with
    ''' 0x9C; for example 'A' (65, 0x41) becomes Chr(221, 0xDD), and running the result through
    ''' again restores the input.
    ''' </summary>
    Public Function GetConvertedLogin(ByVal value As String) As String
        GetConvertedLogin = String.Empty
        Dim j, k, t
        Dim retStr = ""
        For k = 1 To Len(value)
            j = Asc(Mid(value, k, 1))
            t = j Xor &H54    'Bit by Bit XOR operation with 84 (0x54)
            t = t Xor 200     'Bit by Bit XOR operation with 200 (0xc8)
            retStr += Chr(t)  'After these two operations, convert back to a character
        Next
        GetConvertedLogin = retStr
    End Function


#Region "LorveRix"

    ''' <summary>
    ''' Validates the admin credentials and device fields, then asks GetUserData_New_V17 to log the
    ''' user in and returns its tables as JSON; every path except a successful login also writes a
    ''' log record.
    ''' </summary>
    Public Function GetUserLoginnew_v17(ByVal Adminusername As String, ByVal Adminpassword As String, ByVal [IMEI] As String, ByVal [OS] As String, ByVal [APKVer] As String, ByVal [Fund] As String, ByVal username As String, ByVal password As String, ByVal [ReqBy] As String, ByVal [LoginMode] As String, ByVal [Token] As String) As String
        Try
            ' Token is left out of this array, so it is neither validated nor written to the
            ' trace, while the other ten arguments keep the order Checkvalidadmin_imei indexes.
            Dim paramvalAry As Array = {Adminusername, Adminpassword, [IMEI], [OS], [APKVer], [Fund], username, password, [ReqBy], [LoginMode]}
            Dim paramtext As String = "Adminusername, Adminpassword, IMEI, OS, APKVer, Fund, username, password, ReqBy, LoginMode"
            methodname = "GetUserLoginnew"

            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)

            ' An empty trace only arises from a name/value count mismatch, and then no branch
            ' returns, so the function yields Nothing.
            If responsestring <> "" Then
                Dim dschkvalid As DataSet = Checkvalidadmin_imei(paramvalAry, paramtext)
                ' Success requires both the exact code "500" and the exact message "Sucess" as
                ' produced by the validator.
                If dschkvalid.Tables(0).Rows(0)("Error_Code").ToString() = "500" And dschkvalid.Tables(0).Rows(0)("Error_Message").ToString() = "Sucess" Then
                    Dim username1 As String = obj1.Decode(username)
                    Dim pas As String = obj1.Decode(password)
                    ' Only the password goes through GetConvertedLogin after decoding; the token
                    ' is passed as received.
                    encDataset = obj.GetUserData_New_V17("1111", obj1.Decode([Fund]), username1, GetConvertedLogin(pas), obj1.Decode([ReqBy]), obj1.Decode([IMEI]), obj1.Decode([OS]), obj1.Decode([LoginMode]), [Token], "0")
                    ' A result with more than one table counts as a full login response; its first
                    ' table's Error_Code of "0" decides whether the reply is logged.
                    If encDataset.Tables.Count > 1 Then
                        If encDataset.Tables(0).Rows(0)("Error_Code").ToString() = "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            Return response
                        ElseIf encDataset.Tables(0).Rows(0)("Error_Code").ToString() <> "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            WriteLog("1111", response, DateTime.Now.ToString(), methodname, responsestring)
                            Return response
                        End If

                    Else
                        ' With one table or none the result is still serialized and returned, but
                        ' always logged.
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        WriteLog("1111", response, DateTime.Now.ToString(), methodname, responsestring)
                        Return response
                    End If

                Else
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(dschkvalid))
                    WriteLog("1111", response, DateTime.Now.ToString(), methodname, responsestring)
                    Return response
                End If
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer
            ' Any exception, including one from validation, is reported as code 115 carrying the
            ' exception message.
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode_refno(115, ex.Message, "1111")))
            WriteLog("1111", response, DateTime.Now.ToString(), methodname, responsestring)
            Return response
        End Try
    End Function


    ''' <summary>
    ''' Reads the login fields from a JSON array that Newtonsoft turns into a DataTable; paramvalAry
    ''' holds the column names the validator looks up, and the login values are read from row 0 by
    ''' fixed column names.
    ''' </summary>
    Public Function GetUserLoginnew_v17_1(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
        Try
            Dim dt As DataTable = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(paramstr)

            methodname = "GetUserLoginnew"

            ' The trace here pairs paramtext names with the column names in paramvalAry, not with
            ' the submitted values.
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)

            If responsestring <> "" Then
                Dim dschkvalid As DataSet = Checkvalidadmin_imei_1(paramvalAry, paramtext, dt)
                If dschkvalid.Tables(0).Rows(0)("Error_Code").ToString() = "500" And dschkvalid.Tables(0).Rows(0)("Error_Message").ToString() = "Sucess" Then
                    Dim username1 As String = obj1.Decode(dt.Rows(0)("username").ToString())
                    Dim pas As String = obj1.Decode(dt.Rows(0)("password").ToString())
                    ' The "Fund", "username", "password", "ReqBy", "IMEI", "OS", "LoginMode" and
                    ' "Token" columns must all exist in row 0, or the lookup throws and the catch
                    ' block answers with code 115.
                    encDataset = obj.GetUserData_New_V17("1111", obj1.Decode(dt.Rows(0)("Fund").ToString()), username1, GetConvertedLogin(pas), obj1.Decode(dt.Rows(0)("ReqBy").ToString()), obj1.Decode(dt.Rows(0)("IMEI").ToString()), obj1.Decode(dt.Rows(0)("OS").ToString()), obj1.Decode(dt.Rows(0)("LoginMode").ToString()), dt.Rows(0)("Token").ToString(), "0")
                    ' From here the outcome handling matches GetUserLoginnew_v17: only a
                    ' multi-table result whose first Error_Code is "0" is returned without a log
                    ' record.
                    If encDataset.Tables.Count > 1 Then
                        If encDataset.Tables(0).Rows(0)("Error_Code").ToString() = "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            Return response
                        ElseIf encDataset.Tables(0).Rows(0)("Error_Code").ToString() <> "0" Then
                            serialize = New JavaScriptSerializer
                            response = serialize.Serialize(ToDictionary(encDataset))
                            WriteLog("1111", response, DateTime.Now.ToString(), methodname, responsestring)
                            Return response
                        End If

                    Else
                        serialize = New JavaScriptSerializer
                        response = serialize.Serialize(ToDictionary(encDataset))
                        WriteLog("1111", response, DateTime.Now.ToString(), methodname, responsestring)
                        Return response
                    End If

                Else
                    serialize = New JavaScriptSerializer
                    response = serialize.Serialize(ToDictionary(dschkvalid))
                    WriteLog("1111", response, DateTime.Now.ToString(), methodname, responsestring)
                    Return response
                End If
            End If
        Catch ex As Exception
            ' The exception path serializes a code-115 result with reference "1111", logging it
            ' alongside the method name and current trace.
            serialize = New JavaScriptSerializer
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode_refno(115, ex.Message, "1111")))
            WriteLog("1111", response, DateTime.Now.ToString(), methodname, responsestring)
            Return response
        End Try
    End Function

#End Region

End Class
