Imports System.Globalization
Imports Xunit

''' <summary>
''' Jobs 35-42 of ../shared/JOBS.md (distributors) through the started service and the SQL Server
''' stand-in's seeded agents: meera (ARN-1001, NRIC S1111111D, client folio 1001), over rahul
''' (ARN-1002, folio 2001), over Sana Khan (ARN-1003, folio 2002).
''' </summary>
Public Class DistributorTests
    ''' <summary>
    ''' Each test posts one distributor operation through Post, reads Error_Code of the first
    ''' answered table with ErrorCode and a column of the second with Column, and treats "0" as
    ''' success and any other code as a refusal. Amount parses answered numbers with the invariant
    ''' culture, so "15000.00" reads the same under any locale.
    ''' </summary>
    Private Shared Function Amount(ByVal text As String) As Double
        Return Double.Parse(text, CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Sub DistributorDetailsAreFoundByNric()
        ' The assertion expects exactly one row, so an NRIC that matched several agents would fail
        ' the array comparison.
        Dim result = Post("GetDistributorDetailsbyNRIC", Fields("UserId", "rahul", "NRIC", "S2222222E"))
        Assert.Equal("0", ErrorCode(result))
        Assert.Equal({"ARN-1002"}, Column(result, "AgentCode"))
    End Sub

    <Fact>
    Public Sub TransactionsForThePeriodAreTheClientsWithinTheFlagsPeriod()
        ' The expected dates run from 2025-03-31 to 2026-03-31, which is one year for the 1Y flag.
        ' Distinct over Folio checks that only folio 1001 appears.
        Dim result = Post("TrxnDetailsforPeriod", Fields("UserId", "meera", "flag", "1Y"))
        Assert.Equal("0", ErrorCode(result))
        Assert.Equal({"2025-03-31", "2025-06-30", "2026-03-31"}, Column(result, "TrxnDate"))
        Assert.Equal({"1001"}, Column(result, "Folio").Distinct())
    End Sub

    <Fact>
    Public Sub SalesByFundSumTheClientsPurchasesBetweenThePeriods()
        Dim result = Post("SalesbyFund", Fields("UserId", "meera", "Period1", "2025-01", "Period2", "2025-06"))
        Assert.Equal("0", ErrorCode(result))
        ' Pairs each Scheme with its parsed Sales by position and keys the pairs by scheme, so a
        ' scheme answered twice would make ToDictionary throw.
        Dim sales = Column(result, "Scheme").Zip(Column(result, "Sales"), Function(s, a) Tuple.Create(s, Amount(a))).ToDictionary(Function(x) x.Item1, Function(x) x.Item2)
        ' The last argument is a precision of 2 decimals, so 15000.004 would still pass.
        Assert.Equal(15000, sales("E"), 2)
        Assert.Equal(8000, sales("B"), 2)
    End Sub

    <Fact>
    Public Sub SalesByFundForAPeriodWithNoSalesIsRefused()
        ' A span with no purchases is answered with an error code rather than an empty table.
        Dim result = Post("SalesbyFund", Fields("UserId", "meera", "Period1", "2025-07", "Period2", "2025-12"))
        Assert.NotEqual("0", ErrorCode(result))
    End Sub

    <Fact>
    Public Sub MonthlyAumValuesTheClientsHoldingsMonthByMonth()
        Dim result = Post("MonthlyAUM", Fields("UserId", "meera", "Period1", "2025-01", "Period2", "2025-03"))
        Assert.Equal("0", ErrorCode(result))
        ' There is one row per month from Period1 to Period2 inclusive, in ascending order, so
        ' 2025-01 to 2025-03 gives three rows.
        Assert.Equal({"2025-01", "2025-02", "2025-03"}, Column(result, "Month"))
        Assert.Equal(10000, Amount(Column(result, "AUM")(0)), 2)
    End Sub

    <Fact>
    Public Sub CommissionsAreTheDistributorsInThePeriods()
        Dim result = Post("Commissiondetails", Fields("UserId", "meera", "Fimmno", "", "Period1", "2025-01", "Period2", "2025-12", "Flag", "D"))
        Assert.Equal("0", ErrorCode(result))
        ' The Amount values of every row are summed and must come to 57.5.
        Assert.Equal(57.5, Column(result, "Amount").Sum(Function(a) Amount(a)), 2)
    End Sub

    <Fact>
    Public Sub AgentDownlineListsTheAgentsUnderTheNricLevelByLevel()
        Dim result = Post("AgentDownline", Fields("Nric", "S1111111D"))
        Assert.Equal("0", ErrorCode(result))
        ' The agent with this NRIC is absent from its own downline, which is listed in order with
        ' ARN-1003 one level below ARN-1002.
        Assert.Equal({"ARN-1002", "ARN-1003"}, Column(result, "AgentCode"))
        Assert.Equal({"1", "2"}, Column(result, "Level"))
    End Sub

    <Fact>
    Public Sub AgentDetailsAnswerTheAgentWithTheCode()
        Dim result = Post("AgentDetails", Fields("AgentCode", "ARN-1003"))
        Assert.Equal("0", ErrorCode(result))
        Assert.Equal({"Sana Khan"}, Column(result, "AgentName"))
    End Sub

    <Fact>
    Public Sub AgentDetailsOfAnUnknownCodeAreRefused()
        Assert.NotEqual("0", ErrorCode(Post("AgentDetails", Fields("AgentCode", "ARN-9999"))))
    End Sub

    <Fact>
    Public Sub BrokerDetailsAnswerTheFoliosAgent()
        Dim result = Post("BrokerDetailsByFolio", Fields("Folio", "2001"))
        Assert.Equal("0", ErrorCode(result))
        Assert.Equal({"ARN-1002"}, Column(result, "AgentCode"))
    End Sub

    <Fact>
    Public Sub BrokerDetailsOfAFolioWithNoBrokerAreRefused()
        ' Folio 1002 has no broker, so the service answers an error code instead of an empty
        ' table.
        Assert.NotEqual("0", ErrorCode(Post("BrokerDetailsByFolio", Fields("Folio", "1002"))))
    End Sub
End Class
