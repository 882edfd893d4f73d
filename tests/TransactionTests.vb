Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' Jobs 30-34 of ../shared/JOBS.md (transactions and statements) through the started service, the
''' SQL Server stand-in and the account-statement stand-in.
''' </summary>
Public Class TransactionTests
    ''' <summary>
    ''' Tests that save transactions, mail an OTP or build statements, each through Post with
    ''' Fields' admin defaults. Redemption and Statement fill in every field their operations take,
    ''' so a test varies only the units or the start date. Record numbers answered by a save are
    ''' only checked to be non-empty. The statement test opens the PDF that the answer links, under
    ''' src/AcStatement, and the bad-date test depends on the good request before it succeeding.
    ''' </summary>
    Private Shared Function Redemption(ByVal units As String) As Dictionary(Of String, String)
        Return Fields("Scheme", "B", "Plan", "R", "Opt", "G", "Acno", "2001", "RedFlg", "P", "UntAmtFlg", "U", "UntAmtValue", units,
                      "UserId", "vikram", "Tpin", "", "Mstatus", "", "Fname", "Vikram", "Mname", "", "Lname", "Shah", "CutTime", "15:00",
                      "PangNo", "S7654321B", "IP", "127.0.0.1", "BnkAcName", "Vikram Shah", "BnkAcNo", "12345678", "BnkIfsc", "BANK0001",
                      "BnkAccType", "SB", "BnkAdd1", "", "BnkAdd2", "", "BnkAdd3", "", "BnkCity", "Mumbai", "BnkPin", "400001",
                      "MicrCode", "", "OldIhno", "0", "InvDistFlag", "I", "ErrNo", "0", "ErrMsg", "", "MultiBankDet", "",
                      "InstaRedFlg", "N", "ARNCode", "", "loadoverride", "N", "overridepercentage", "")
    End Function

    ''' <summary>
    ''' Fixes the statement to folio 1001, scheme E, up to 2026-11-30, so only FrmDt varies between
    ''' requests.
    ''' </summary>
    Private Shared Function Statement(ByVal fromDate As String) As Dictionary(Of String, String)
        Return Fields("ACno", "1001", "Scheme", "E", "Plan", "R", "Option", "G", "Userid", "anita", "FrmDt", fromDate, "ToDt", "2026-11-30",
                      "Remarks", "", "Detail", "N", "Refno", "0", "RequestedBy", "I", "IdProof", "N", "IDproofSubmitted", "N",
                      "Source", "App", "MacId", "", "MacIp", "127.0.0.1", "Branch", "Main", "Language", "EN", "SOAtype", "N")
    End Function

    <Fact>
    Public Sub RedemptionWithinTheHoldingIsRecorded()
        ' Redeems ten units of scheme B from folio 2001, which the holding covers.
        Dim result = Post("RedemptionSave", Redemption("10"))
        Assert.Equal("0", ErrorCode(result))
        Assert.NotEmpty(Column(result, "IHNo")(0))
    End Sub

    <Fact>
    Public Sub RedemptionOfMoreUnitsThanTheFolioHoldsIsRefused()
        ' A million units exceeds the folio's holding, so the save is refused.
        Assert.NotEqual("0", ErrorCode(Post("RedemptionSave", Redemption("1000000"))))
    End Sub

    <Fact>
    Public Sub SwitchWithinTheHoldingIsRecorded()
        ' Moves 1000 from scheme E of folio 2002 to scheme B of the same fund. UntAmtFlg is A
        ' here, where Redemption sends U.
        Dim switch = Fields("Scheme", "E", "Plan", "R", "Opt", "G", "Acno", "2002", "RedFlg", "P", "UntAmtFlg", "A", "UntAmtValue", "1000",
                            "TFund", Fund, "TScheme", "B", "TPlan", "R", "TOpt", "G", "TAcno", "0", "Agent", "ARN-1003", "UserId", "vikram",
                            "Tpin", "", "Mstatus", "", "Fname", "Vikram", "Mname", "", "Lname", "Shah", "PangNo", "S7654321B", "MapinId", "",
                            "Entby", "vikram", "TrnDate", "2026-12-01", "EUINNo", "", "EUINFlag", "N", "OldIhno", "0", "SubBroker", "",
                            "SubBrokerArn", "", "EuinCode", "", "EuinValid", "N", "InvDistFlag", "I", "Imeino", "1", "ErrNo", "0", "ErrMsg", "",
                            "loadoverride", "N", "overridepercentage", "", "riskscore", "", "risktolerance", "", "SAFreviewdate", "2026-12-01",
                            "SAFreviewrequired", "N")
        Dim result = Post("SwitchSave", switch)
        Assert.Equal("0", ErrorCode(result))
        Assert.NotEmpty(Column(result, "SwitchNo")(0))
    End Sub

    <Fact>
    Public Sub GenerateOtpMailsTheOtpToTheFoliosEmail()
        ' Random.Next gives 100000 to 999998, always six digits, and MailTo matches this exact
        ' value to find the mail.
        Dim otp = New Random().Next(100000, 999999).ToString()
        Dim result = Post("GenerateOtp", Fields("Folio", "1001", "OtpPin", otp, "MobileNo", "9000000001", "TranType", "RED"))
        Assert.Equal("0", ErrorCode(result))
        ' The mail is expected at folio 1001's address, not at the mobile number that was sent.
        Assert.NotNull(MailTo("anita@example.com", otp))
    End Sub

    <Fact>
    Public Sub GenericUpdateIsRecorded()
        ' The XML travels as one field, base64-encoded by Post like every other value.
        Dim xml = "<Update><Folio>1001</Folio><Field>Mobile</Field><Value>9000000009</Value></Update>"
        Assert.Equal("0", ErrorCode(Post("InsertGenericUpdates", Fields("xmlParams", xml))))
    End Sub

    <Fact>
    Public Sub AccountStatementLinksAPdfOfTheFoliosFundAndTheUser()
        Dim result = Post("GetAccountStatement", Statement("2025-01-01"))
        Assert.Equal("0", ErrorCode(result))
        ' The PDF's file name is the link's last path segment: ".../s.pdf" reads
        ' src/AcStatement/s.pdf.
        Dim link = Column(result, "Fdata")(0)
        Dim pdf = File.ReadAllBytes(Path.Combine(SourceDir, "AcStatement", link.Substring(link.LastIndexOf("/"c) + 1)))
        ' ASCII decoding suffices, since the header and the checked lines are ASCII bytes in the
        ' file.
        Dim text = Encoding.ASCII.GetString(pdf)
        Assert.StartsWith("%PDF", text)
        Assert.Contains("Fund: MFS", text)
        Assert.Contains("Investor: anita", text)
    End Sub

    ' Right after a statement that succeeded, so that the answer is the refused request's own:
    ' the data layer's 100.
    <Fact>
    Public Sub AccountStatementWithABadFromDateIsRefused()
        Assert.Equal("0", ErrorCode(Post("GetAccountStatement", Statement("2025-01-01"))))
        ' Month 13 and day 45 make the start date invalid, and the data layer answers 100.
        Assert.Equal("100", ErrorCode(Post("GetAccountStatement", Statement("2025-13-45"))))
    End Sub
End Class
