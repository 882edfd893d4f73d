Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web.Mail
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports System.IO
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Partial Public Class GFSBLL
    ''' <summary>
    ''' Builds an account statement PDF through the statement web service from fields in the
    ''' request, writes it into the AcStatement folder, and returns a URL to that file inside the
    ''' standard JSON envelope.
    ''' </summary>
    Function BGetAccountStatement_old(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String

        Dim InvestorDetailsList As DataTable
        Dim fund, frmdate, todate, branch, strBranchConfirm As String
        Dim acc As Integer
        Dim det, logoflag, LicTermFlag As Boolean
        Dim bName, pwd, scheme, plan As String
        Dim refno As Double
        Try
            InvestorDetailsList = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "GetAccountStatement"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            ' Every field is decoded from row 0 before validation, so a missing column throws
            ' before the caller is checked, and the Catch reports it as error 115.
            fund = obj1.Decode(InvestorDetailsList.Rows(0)("Fund").ToString)
            todate = obj1.Decode(InvestorDetailsList.Rows(0)("Todate").ToString)
            bName = obj1.Decode(InvestorDetailsList.Rows(0)("UserName").ToString)
            branch = obj1.Decode(InvestorDetailsList.Rows(0)("Branch").ToString)
            strBranchConfirm = obj1.Decode(InvestorDetailsList.Rows(0)("StrBranchConfirm").ToString)
            pwd = obj1.Decode(InvestorDetailsList.Rows(0)("Pwd").ToString)
            scheme = obj1.Decode(InvestorDetailsList.Rows(0)("Scheme").ToString)
            plan = obj1.Decode(InvestorDetailsList.Rows(0)("Plan").ToString)
            ' logoflag, LicTermFlag and det are Boolean and refno is Double. The decoded strings
            ' are converted implicitly, so text such as "yes" or "abc" throws InvalidCastException
            ' and ends in the Catch.
            logoflag = obj1.Decode(InvestorDetailsList.Rows(0)("logoflag").ToString)
            LicTermFlag = obj1.Decode(InvestorDetailsList.Rows(0)("LicTermFlag").ToString)
            det = obj1.Decode(InvestorDetailsList.Rows(0)("DetailFlag").ToString)
            refno = obj1.Decode(InvestorDetailsList.Rows(0)("Refno").ToString)
            If Not responsestring = "" Then
                Dim chklstdataset As DataSet
                ' Validation uses the same "500"/"Sucess" pair as the other methods. A rejection
                ' is copied into encDataset so it passes through the shared response branching
                ' below.
                chklstdataset = Checkvalidadmin_imei_1(paramvalAry, paramtext, InvestorDetailsList)
                If chklstdataset.Tables(0).Rows(0).Item("Error_Code").ToString = "500" And chklstdataset.Tables(0).Rows(0).Item("Error_Message").ToString = "Sucess" Then
                    Dim ws As New GFSUATAcStatement.AccountStatementService
                    ' Print_AccountStatement returns the statement as a byte array, and the code
                    ' treats it as PDF content.
                    Dim b() As Byte = ws.Print_AccountStatement(fund, refno, todate, acc, bName, branch, strBranchConfirm, logoflag, LicTermFlag, frmdate, det, pwd, scheme, plan)
                    If (b.Length > 0) Then
                        Dim path As String
                        Dim fs As FileStream
                        Dim filepath As String
                        Dim x1 As Integer
                        Dim filepathnew As String
                        ' Rnd(1) returns the next value in [0, 1). Multiplied by 10000 and rounded
                        ' by CInt it gives 0 to 10000, for example 0.12345 gives 1234.5, which
                        ' rounds to even as 1234.
                        x1 = CInt(Rnd(1) * 10000)
                        ' The file name is the trimmed fund, then the current time formatted as
                        ' ddMMyyyyHHmmss, then the random number, then ".pdf". StatementFilePath
                        ' throws if the result would resolve outside the AcStatement folder.
                        filepathnew = StatementFilePath(Trim(fund) & path & Format(Now, "ddMMyyyyHHmmss") & x1 & ".pdf")
                        ' A file already at the same generated name is deleted first, so the new
                        ' statement replaces it entirely.
                        If System.IO.File.Exists(filepathnew) Then
                            System.IO.File.Delete(filepathnew)
                        End If

                        fs = New FileStream(filepathnew, FileMode.Create)
                        fs.Write(b, 0, b.Length)
                        fs.Close()

                        Dim strArr As String()
                        ' Splitting on the backslash keeps only the last path segment, the bare
                        ' file name, which is appended to the public statement URL prefix.
                        strArr = Split(filepathnew, "\")
                        filepath = "https://statements.example/SYVELINApi/AcStatement/" & strArr(UBound(strArr))
                        ' Error code "0" makes PreparereturnDataSet put the URL into the Fdata
                        ' column of the second table.
                        encDataset = PreparereturnDataSet("0", "Success", "N", filepath)

                    End If
                Else
                    encDataset = chklstdataset
                End If
                ' The Error_Code here comes either from PreparereturnDataSet or from the
                ' validation DataSet. "0" logs RES "Y", anything else logs RES "N" plus WriteLog.
                If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() = "0" Then
                    serialize = New JavaScriptSerializer()
                    response = serialize.Serialize(ToDictionary(encDataset))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                    Return response
                Else
                    If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() <> "0" Then
                        serialize = New JavaScriptSerializer()
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                        WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, DateTime.Now.ToString, methodname, responsestring)
                        Return response
                    End If
                End If
            Else
                serialize = New JavaScriptSerializer()
                respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, DateTime.Now.ToString, methodname, responsestring)
                Return response
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer()
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, DateTime.Now.ToString, methodname, responsestring)
            Return response
        End Try
    End Function

    ''' <summary>
    ''' First registers the statement request through fngetAccountstatement_Byacno, which returns a
    ''' reference number. It then prints the statement under that reference, saves the PDF under
    ''' AcStatement, and returns its URL in the JSON envelope.
    ''' </summary>
    Function BGetAccountStatement(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String

        Dim InvestorDetailsList As DataTable
        Dim fund, todate, frmdate, remarks, detail, pwd, scheme, plan, macid, macip, branch, otherbranch, Language, SOAtype, sort As String
        Dim acc As String
        Dim acno As Integer
        Dim det, logoflag, LicTermFlag As Boolean
        Dim bName As String
        Dim refno As Double

        Dim Option1, requestedby, IdProof, Idproofsubmitted, Source As String
        Try
            InvestorDetailsList = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "GetAccountStatement"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            ' The REQ log uses the decoded Fund column, so a bad Fund value throws before any
            ' request is logged, and the Catch logs it under Fundparam.
            dsreq = obj.SmartService_InserLogRequest(obj1.Decode(InvestorDetailsList.Rows(0)("Fund").ToString), responsestring, "", "", "REQ", "Y")
            fund = obj1.Decode(InvestorDetailsList.Rows(0)("Fund").ToString)
            ' The account number is kept as a string and is also embedded in the saved file name
            ' below.
            acc = obj1.Decode(InvestorDetailsList.Rows(0)("ACno").ToString)
            scheme = obj1.Decode(InvestorDetailsList.Rows(0)("Scheme").ToString)
            plan = obj1.Decode(InvestorDetailsList.Rows(0)("Plan").ToString)
            Option1 = obj1.Decode(InvestorDetailsList.Rows(0)("Option").ToString)
            bName = obj1.Decode(InvestorDetailsList.Rows(0)("Userid").ToString)
            frmdate = obj1.Decode(InvestorDetailsList.Rows(0)("FrmDt").ToString)
            todate = obj1.Decode(InvestorDetailsList.Rows(0)("ToDt").ToString)
            remarks = obj1.Decode(InvestorDetailsList.Rows(0)("Remarks").ToString)
            detail = obj1.Decode(InvestorDetailsList.Rows(0)("Detail").ToString)
            ' refno is Double, so the decoded Refno text must be numeric or the implicit
            ' conversion throws into the Catch.
            refno = obj1.Decode(InvestorDetailsList.Rows(0)("Refno").ToString)
            requestedby = obj1.Decode(InvestorDetailsList.Rows(0)("RequestedBy").ToString)
            IdProof = obj1.Decode(InvestorDetailsList.Rows(0)("IdProof").ToString)
            Idproofsubmitted = obj1.Decode(InvestorDetailsList.Rows(0)("IDproofSubmitted").ToString)
            Source = obj1.Decode(InvestorDetailsList.Rows(0)("Source").ToString)
            macid = obj1.Decode(InvestorDetailsList.Rows(0)("MacId").ToString)
            macip = obj1.Decode(InvestorDetailsList.Rows(0)("MacIp").ToString)
            branch = obj1.Decode(InvestorDetailsList.Rows(0)("Branch").ToString)
            Language = obj1.Decode(InvestorDetailsList.Rows(0)("Language").ToString)
            SOAtype = obj1.Decode(InvestorDetailsList.Rows(0)("SOAtype").ToString)
            If Not responsestring = "" Then
                Dim chklstdataset As DataSet
                chklstdataset = Checkvalidadmin_imei_1(paramvalAry, paramtext, InvestorDetailsList)
                If chklstdataset.Tables(0).Rows(0).Item("Error_Code").ToString = "500" And chklstdataset.Tables(0).Rows(0).Item("Error_Message").ToString = "Sucess" Then

                    ' The data layer validates and records the statement request. Its first table
                    ' carries the status, and on success its second table carries the reference
                    ' number to print.
                    Dim ds As DataSet = obj.fngetAccountstatement_Byacno(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, fund, acc, scheme, plan, Option1, bName, frmdate, todate, remarks, detail, refno, requestedby, IdProof, Idproofsubmitted, Source, macid, macip, branch, Language, SOAtype)

                    ' This lookup uses "Error_code" while the checks below use "Error_Code". Both
                    ' resolve to the same column because DataRow name lookup ignores case.
                    If ds.Tables(0).Rows(0).Item("Error_code").ToString = "0" Then
                        Dim ws As New GFSUATAcStatement.AccountStatementService
                        Dim refno1 As String

                        ' Requires the second table to exist with at least one row. Otherwise an
                        ' exception sends the call to the Catch with error 115.
                        refno1 = ds.Tables(1).Rows(0)("refno").ToString
                        logoflag = True
                        ' The reference number returned by the data layer is used for printing,
                        ' not the Refno sent in the request, and logoflag is forced to True just
                        ' above.
                        Dim b() As Byte = ws.Print_AccountStatement(fund, refno1, todate, acno, bName, branch, otherbranch, logoflag, LicTermFlag, sort, det, pwd, scheme, plan)
                        ' Convert.ToString of a Nothing array returns an empty string, so this
                        ' branch catches a service that returned no array and reports error "1",
                        ' "Invalid file". A real array converts to its type name and falls through
                        ' to the length test.
                        If (System.Convert.ToString(b) = "") Then
                            encDataset = PreparereturnDataSet("1", "Invalid file", "N", "")
                        ElseIf (b.Length > 0) Then
                            Dim x1 As Integer
                            Dim fs As FileStream
                            Dim filepath As String
                            x1 = CInt(Rnd(1) * 10000)
                            Dim filepathnew As String
                            ' The file name is built from the trimmed fund, then the account
                            ' number, then the timestamp, then the random number, so two requests
                            ' for different accounts in the same second get different names.
                            filepathnew = StatementFilePath(Trim(fund) & acc & Format(Now, "ddMMyyyyHHmmss") & x1 & ".pdf")
                            If System.IO.File.Exists(filepathnew) Then
                                System.IO.File.Delete(filepathnew)
                            End If
                            fs = New FileStream(filepathnew, FileMode.Create)
                            fs.Write(b, 0, b.Length)
                            fs.Close()
                            Dim strArr As String()
                            strArr = Split(filepathnew, "\")
                            ' The URL contains only the bare file name, which StatementFilePath
                            ' has already confined to the AcStatement folder.
                            filepath = "https://statements.example/SYVELINApi/AcStatement/" & Path.GetFileName(strArr(UBound(strArr)))
                            encDataset = PreparereturnDataSet("0", "Success", "N", filepath)
                        End If
                    Else
                        ' A data-layer error is returned to the caller unchanged through the
                        ' failure branch below.
                        encDataset = ds
                    End If
                    If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() = "0" Then
                        serialize = New JavaScriptSerializer()
                        response = serialize.Serialize(ToDictionary(encDataset))
                        ' Success and data-layer failures are logged under the decoded fund, while
                        ' validation failures and exceptions are logged under Fundparam.
                        respDataset = obj.SmartService_InserLogRequest(fund, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                        Return response
                    Else
                        If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() <> "0" Then
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))
                            respDataset = obj.SmartService_InserLogRequest(fund, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, DateTime.Now.ToString, methodname, responsestring)
                            Return response
                        End If
                    End If
                Else
                    ' A rejected caller receives the validation DataSet serialized as it is.
                    serialize = New JavaScriptSerializer()
                    response = serialize.Serialize(ToDictionary(chklstdataset))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, DateTime.Now.ToString, methodname, responsestring)
                    Return response
                End If
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer()
            ' Exceptions from file I/O, the web service or StatementFilePath's ArgumentException
            ' all end up here as error 115 with the exception message.
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, DateTime.Now.ToString, methodname, responsestring)
            Return response
        End Try
    End Function
    ''' <summary>
    ''' Builds the two-table response used for file results. Table 0 holds one status row, and table
    ''' 1 holds one file row. For example, ("0","Success","N",url) gives Fdata = url, while
    ''' ("1","Invalid file","N","") gives Fdata = "". Fpath is always "".
    ''' </summary>
    Public Function PreparereturnDataSet(ByVal errcode As String, ByVal ermsg As String, ByVal EncryptionFlag As String, ByVal FileData As String) As DataSet
        PreparereturnDataSet = New DataSet
        Dim dt1 As New DataTable
        Dim dt2 As New DataTable

        dt1.Columns.Add("Error_code", GetType(String))
        dt1.Columns.Add("Error_Message", GetType(String))
        dt1.Columns.Add("EncryptionFlag", GetType(String))
        dt1.Rows.Add(errcode, ermsg, EncryptionFlag)

        dt2.Columns.Add("Fdata", GetType(String))
        dt2.Columns.Add("Fpath", GetType(String))
        PreparereturnDataSet.Tables.Add(dt1)
        PreparereturnDataSet.Tables.Add(dt2)


        ' The lower-case "error_code" still finds the Error_code column because lookup ignores
        ' case. Only the exact code "1" blanks Fdata; any other code, for example "2", keeps
        ' FileData.
        If (dt1.Rows(0)("error_code") <> "1") Then
            dt2.Rows.Add(FileData, "")
        Else
            dt2.Rows.Add("", "")
        End If


        Return PreparereturnDataSet

    End Function
    ''' <summary>
    ''' Resolves a file name to a full path inside the application's AcStatement folder. The
    ''' result's parent directory must equal that folder, compared ignoring case, otherwise
    ''' ArgumentException is thrown.
    ''' </summary>
    Private Function StatementFilePath(ByVal fileName As String) As String
        Dim baseDir As String = Path.GetFullPath(Path.Combine(System.Web.Hosting.HostingEnvironment.ApplicationPhysicalPath.ToString, "AcStatement"))
        ' GetFullPath collapses "..", so "..\x.pdf" resolves to the application root and fails the
        ' check below. "sub\x.pdf" fails too, because its parent is AcStatement\sub, and so does a
        ' rooted name, which Path.Combine returns as it is.
        Dim fullPath As String = Path.GetFullPath(Path.Combine(baseDir, fileName))
        ' TrimEnd removes any trailing separator from baseDir so that it compares equal to
        ' GetDirectoryName, which never returns one for a file path.
        If Not String.Equals(Path.GetDirectoryName(fullPath), baseDir.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid statement file name.")
        End If
        Return fullPath
    End Function
    ''' <summary>
    ''' Uses the same request pipeline to retrieve an investor PIN from the decoded Fund, Relation,
    ''' pan and UserId fields, logging every entry under Fundparam.
    ''' </summary>
    Function BGetOnlinePIN(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String

        Dim InvestorDetailsList As DataTable
        Try
            InvestorDetailsList = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "GetOnlinePIN"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            If Not responsestring = "" Then
                Dim chklstdataset As DataSet
                chklstdataset = Checkvalidadmin_imei_1(paramvalAry, paramtext, InvestorDetailsList)
                If chklstdataset.Tables(0).Rows(0).Item("Error_Code").ToString = "500" And chklstdataset.Tables(0).Rows(0).Item("Error_Message").ToString = "Sucess" Then
                    ' fn_GetInvpin receives the request's KMR_Slno first, so its own records can
                    ' be matched to the REQ log entry.
                    encDataset = obj.fn_GetInvpin(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, obj1.Decode(InvestorDetailsList.Rows(0)("Fund").ToString), obj1.Decode(InvestorDetailsList.Rows(0)("Relation").ToString), obj1.Decode(InvestorDetailsList.Rows(0)("pan").ToString), obj1.Decode(InvestorDetailsList.Rows(0)("UserId").ToString))
                    ' Error_Code "0" returns the PIN result with RES "Y". Any other code returns
                    ' the same JSON with RES "N" and a WriteLog entry.
                    If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() = "0" Then
                        serialize = New JavaScriptSerializer()
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                        Return response
                    Else
                        If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() <> "0" Then
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))
                            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, DateTime.Now.ToString, methodname, responsestring)
                            Return response
                        End If
                    End If
                Else
                    ' Validation rejection is returned as the validation DataSet itself, logged
                    ' RES "N".
                    serialize = New JavaScriptSerializer()
                    response = serialize.Serialize(ToDictionary(chklstdataset))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, DateTime.Now.ToString, methodname, responsestring)
                    Return response
                End If
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer()
            ' The exception message is passed into the JSON response through GetErrorcode with
            ' code 115.
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, DateTime.Now.ToString, methodname, responsestring)
            Return response
        End Try
    End Function
    ''' <summary>
    ''' Uses the same request pipeline to link a folio, passing the decoded Fund, refno and otp to
    ''' fn_AssociateFolio, with every log entry under Fundparam.
    ''' </summary>
    Function BAssociateFolio(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String

        Dim InvestorDetailsList As DataTable

        Try
            InvestorDetailsList = JsonConvert.DeserializeObject(Of DataTable)(paramstr)
            methodname = "AssociateFolio"
            responsestring = Preparereqrespstring(methodname, paramvalAry, paramtext)
            dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            If Not responsestring = "" Then
                Dim chklstdataset As DataSet
                chklstdataset = Checkvalidadmin_imei_1(paramvalAry, paramtext, InvestorDetailsList)
                If chklstdataset.Tables(0).Rows(0).Item("Error_Code").ToString = "500" And chklstdataset.Tables(0).Rows(0).Item("Error_Message").ToString = "Sucess" Then
                    ' refno and otp are passed as decoded strings. Any check of the OTP against an
                    ' earlier request happens inside fn_AssociateFolio, and its outcome arrives as
                    ' the Error_Code tested below.
                    encDataset = obj.fn_AssociateFolio(dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, obj1.Decode(InvestorDetailsList.Rows(0)("Fund").ToString), obj1.Decode(InvestorDetailsList.Rows(0)("refno").ToString), obj1.Decode(InvestorDetailsList.Rows(0)("otp").ToString))
                    If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() = "0" Then
                        serialize = New JavaScriptSerializer()
                        response = serialize.Serialize(ToDictionary(encDataset))
                        respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "Y")
                        Return response
                    Else
                        If encDataset.Tables(0).Rows(0).Item("Error_Code").ToString() <> "0" Then
                            serialize = New JavaScriptSerializer()
                            response = serialize.Serialize(ToDictionary(encDataset))
                            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, DateTime.Now.ToString, methodname, responsestring)
                            Return response
                        End If
                    End If
                Else
                    ' A rejected caller receives the validation DataSet unchanged, with RES "N"
                    ' and a WriteLog entry.
                    serialize = New JavaScriptSerializer()
                    response = serialize.Serialize(ToDictionary(chklstdataset))
                    respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
                    WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, DateTime.Now.ToString, methodname, responsestring)
                    Return response
                End If
            End If
        Catch ex As Exception
            serialize = New JavaScriptSerializer()
            ' As in the other methods, a missing REQ entry is created before the RES entry so that
            ' WriteLog has a KMR_Slno to use.
            response = serialize.Serialize(ToDictionary(obj.GetErrorcode(115, ex.Message)))
            If dsreq.Tables.Count = 0 Then dsreq = obj.SmartService_InserLogRequest(Fundparam, responsestring, "", "", "REQ", "Y")
            respDataset = obj.SmartService_InserLogRequest(Fundparam, "", responsestring, dsreq.Tables(0).Rows(0).Item("KMR_Slno").ToString, "RES", "N")
            WriteLog(respDataset.Tables(0).Rows(0).Item("KMR_Slno").ToString, response, DateTime.Now.ToString, methodname, responsestring)
            Return response
        End Try
    End Function
End Class
