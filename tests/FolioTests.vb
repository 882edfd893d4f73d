Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Jobs 17-29 of ../shared/JOBS.md (investor folios and portfolio) through the started service
''' and the SQL Server stand-in's seeded investors: anita (PAN S1234567A, folios 1001 linked and
''' 1002 not) and vikram (PAN S7654321B, folios 2001 and 2002).
''' </summary>
Public Class FolioTests
    ''' <summary>
    ''' Each test drives one folio or portfolio operation through Post, then checks Error_Code of
    ''' the first answered table and columns of the second. Folio lists are compared after Distinct
    ''' and OrderBy, so duplicate rows per scheme and answer order don't matter. The online-PIN test
    ''' links folio 1002 and then deassociates it, so it ends with 1002 unlinked, as the seeded data
    ''' starts.
    ''' </summary>
    <Fact>
    Public Sub InvestorRegistrationListsTheFoliosUnderThePan()
        Dim result = Post("InvestorRegistration", Fields("PAN", "S1234567A"))
        Assert.Equal("0", ErrorCode(result))
        Assert.Equal({"1001", "1002"}, Column(result, "Folio").Distinct().OrderBy(Function(f) f))
    End Sub

    <Fact>
    Public Sub FundsListListsTheFoliosUnderThePanAndNoOthers()
        Dim result = Post("GetFundslistByNRIC", Fields("PAN", "S7654321B"))
        Assert.Equal("0", ErrorCode(result))
        Assert.Equal({"2001", "2002"}, Column(result, "Folio").Distinct().OrderBy(Function(f) f))
    End Sub

    <Fact>
    Public Sub FundsListOfAPanWithNoFoliosIsRefused()
        ' A PAN with no folios is refused rather than answered with an empty table.
        Assert.NotEqual("0", ErrorCode(Post("GetFundslistByNRIC", Fields("PAN", "S0000000X"))))
    End Sub

    <Fact>
    Public Sub PrimaryPanUpdateMakesThePanTheUsersPrimaryNric()
        ' A freshly signed-up user is used, so setting a primary NRIC leaves the seeded accounts
        ' unchanged.
        Dim id = AccountTests.SignUp("Pass@123")
        Assert.Equal("0", ErrorCode(Post("PrimaryPANUpdate", Fields("PAN", "S7654321B", "Userid", id))))
        ' The read-back sends the same PAN, and the answered PrimaryNRIC must equal it.
        Dim result = Post("GetPrimaryNRIC", Fields("PAN", "S7654321B", "UserId", id))
        Assert.Equal("0", ErrorCode(result))
        Assert.Equal({"S7654321B"}, Column(result, "PrimaryNRIC"))
    End Sub

    <Fact>
    Public Sub TransactionsByFundAreThoseOfTheUsersFolios()
        ' This operation names the user field UID, not UserId.
        Dim result = Post("GetTrxnDatabyFund", Fields("UID", "vikram"))
        Assert.Equal("0", ErrorCode(result))
        Assert.Equal({"2001", "2002"}, Column(result, "Folio").Distinct().OrderBy(Function(f) f))
    End Sub

    <Fact>
    Public Sub NavGraphAnswersTheHistoryOverThePeriodTheFlagNames()
        ' With the 6M flag the history must run in ascending order from 2026-05-31 to 2026-11-30,
        ' so First and Last are the ends of the window.
        Dim result = Post("GetNAVGraph", Fields("Scheme", "E", "Plan", "R", "flag", "6M"))
        Assert.Equal("0", ErrorCode(result))
        Dim dates = Column(result, "NavDate")
        Assert.Equal("2026-11-30", dates.Last())
        Assert.Equal("2026-05-31", dates.First())
    End Sub

    <Fact>
    Public Sub NavGraphOfAnUnknownSchemeIsRefused()
        Dim result = Post("GetNAVGraph", Fields("Scheme", "Z", "Plan", "R", "flag", "6M"))
        Assert.NotEqual("0", ErrorCode(result))
    End Sub

    <Fact>
    Public Sub AssetClassesShareTheFoliosValue()
        Dim result = Post("GetAssetclass", Fields("Folio", "1001"))
        Assert.Equal("0", ErrorCode(result))
        ' Classes are sorted before the comparison. The invariant-culture percentages must add up
        ' to 100, checked to one decimal.
        Assert.Equal({"Debt", "Equity"}, Column(result, "AssetClass").OrderBy(Function(c) c))
        Assert.Equal(100, Column(result, "Percentage").Sum(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)), 1)
    End Sub

    <Fact>
    Public Sub MasterForNewPurchaseAnswersTheSchemesOnOffer()
        Dim result = Post("GetMasterNewpur", Fields("Opt", "G", "SchemeType", "Equity", "Plantype", "Regular"))
        Assert.Equal("0", ErrorCode(result))
        Assert.Equal({"E"}, Column(result, "Scheme"))
    End Sub

    <Fact>
    Public Sub PortfolioDetailsAreComputedFromTheTransactionsAndTheLatestNav()
        Dim result = Post("PortfolioInvestmentDetails", Fields("Scheme", "E", "Plan", "R", "Opt", "G", "Folio", "1001"))
        Assert.Equal("0", ErrorCode(result))
        ' Reads the first row's value of a column as a number, so every figure below comes from
        ' that single row.
        Dim number = Function(name As String) Double.Parse(Column(result, name)(0), Globalization.CultureInfo.InvariantCulture)
        Assert.Equal(20000, number("InvestedAmount"), 2)
        Assert.Equal(number("Units") * number("Nav"), number("CurrentValue"), 1)
        ' The absolute return is a percentage of the 20000 invested. For example, a current value
        ' of 23000 gives 100 × 3000 / 20000 = 15.
        Assert.Equal(100 * (number("CurrentValue") - 20000) / 20000, number("AbsoluteReturn"), 1)
    End Sub

    <Fact>
    Public Sub OnlinePinLinksTheFoliosUntilOneIsDeassociated()
        Dim pin = Post("GetOnlinePIN", Fields("Userid", "anita", "PAN", "S1234567A", "Mobile", "9000000001", "Relation", "Self"))
        Assert.Equal("0", ErrorCode(pin))
        ' The answer carries only a reference number, so the OTP has to be found elsewhere.
        Dim refNo = Column(pin, "RefNo")(0)
        ' Takes the digits from the SqlLog text that names this reference. The reference goes into
        ' the pattern unescaped.
        Dim otp = Regex.Match(File.ReadAllText(SqlLog), "OTP for linking your folios is (\d+) \(ref " & refNo & "\)").Groups(1).Value

        ' The refused wrong OTP leaves the reference usable, because the correct OTP then succeeds
        ' with it.
        Assert.NotEqual("0", ErrorCode(Post("AssociateFolio", Fields("Refno", refNo, "OTP", "000000"))))
        Assert.Equal("0", ErrorCode(Post("AssociateFolio", Fields("Refno", refNo, "OTP", otp))))
        Dim byMobile = Fields("UserId", "anita", "Mobile", "9000000001", "PIN", "")
        ' After linking, 1002 must show both in the mobile lookup and in the user's transactions.
        Assert.Contains("1002", Column(Post("FolioByMobile", byMobile), "Folio"))
        Assert.Contains("1002", Column(Post("GetTrxnDatabyFund", Fields("UID", "anita")), "Folio"))

        Assert.Equal("0", ErrorCode(Post("Deassociate", Fields("Folio", "1002"))))
        ' The same request as before deassociation must no longer list 1002.
        Assert.DoesNotContain("1002", Column(Post("FolioByMobile", byMobile), "Folio"))
    End Sub
End Class
