''' <summary>
''' Tests Helper.GetDetails by building offer tables in memory and capturing the
''' AmazonDetailsResponse handed to ThreadComplete. Details reads that response right after
''' GetDetails returns, so each test relies on the event being raised within the call. ItemRow 7
''' checks that the request value is echoed back. The cases cover per-condition figures, the
''' condition order that picks our price, blank and apostrophe screen names, and error reporting.
''' </summary>
Public Class HelperTests
    Private Shared Function Offers(ByVal ParamArray Rows()() As Object) As DataTable
        Dim table As New DataTable
        table.Columns.Add("ScreenName")
        table.Columns.Add("Qty", GetType(Integer))
        table.Columns.Add("Condition")
        table.Columns.Add("Price", GetType(Integer))
        For Each row As Object() In Rows
            table.Rows.Add(row)
        Next
        Return table
    End Function

    Private Shared Function Details(ByVal ScreenName As String, ByVal Offers As DataTable) As EvvaVio.Amazon.Helper.AmazonDetailsResponse
        Dim request As New EvvaVio.Amazon.Helper.AmazonRequestParameters
        request.ScreenName = ScreenName
        request.ItemRow = 7
        Dim result As New EvvaVio.Amazon.Helper.AmazonDetailsResponse
        Dim helper As New EvvaVio.Amazon.Helper
        AddHandler helper.ThreadComplete, Sub(completed) result = completed
        helper.GetDetails(request, Offers)
        Return result
    End Function

    <Fact>
    Public Sub WorksOutTheItemsFiguresFromItsOffers()
        ' The like-new figures come from the three mint rows: lowest 9, and a count of 3 offers
        ' rather than their summed quantity of 6. The lowest very good price, 11, is ourshop's own
        ' offer, so rows from every seller feed the minima. QtyonHand 3 sums only ourshop's
        ' quantities, 2+1.
        Dim result = Details("ourshop", Offers(
            {"ourshop", 2, "verygood", 11}, {"ourshop", 1, "mint", 15}, {"other", 4, "mint", 12},
            {"other", 1, "mint", 9}, {"other", 3, "verygood", 13}, {"other", 1, "good", 10},
            {"other", 2, "good", 8}, {"other", 1, "acceptable", 5}))
        Assert.Equal(7, result.ItemRow)
        Assert.Equal(3, result.QtyonHand)
        Assert.Equal({9, 3}, {result.LowestLikeNew, result.TotalLikeNewQuantity})
        Assert.Equal({11, 2}, {result.LowestVeryGood, result.TotalVeryGoodQuantity})
        Assert.Equal({8, 2}, {result.LowestGood, result.TotalGoodQuantity})
        Assert.Equal({5, 1}, {result.LowestAcceptable, result.TotalAcceptableQuantity})
        ' Our price is 11 from the very good row, not 15 from mint, because very good ranks first.
        Assert.Equal(11, result.OurPrice)
    End Sub

    <Theory>
    <InlineData("new", "verygood")>
    <InlineData("verygood", "good")>
    <InlineData("good", "mint")>
    <InlineData("mint", "acceptable")>
    Public Sub OurPriceComesFromTheSellersFirstConditionInOrder(ByVal First As String, ByVal Later As String)
        ' The later condition's row comes first in the table, and the other seller undercuts at 3.
        ' A result of 20 therefore shows our price follows condition rank, not row order or lowest
        ' price. The four cases give the order new, very good, good, mint, acceptable.
        Dim result = Details("ourshop", Offers({"ourshop", 1, Later, 5}, {"ourshop", 1, First, 20}, {"other", 1, First, 3}))
        Assert.Equal(20, result.OurPrice)
    End Sub

    <Fact>
    Public Sub ABlankScreenNameLeavesOurPriceAndStockAtZero()
        Dim result = Details(" ", Offers({"ourshop", 2, "new", 11}))
        Assert.Equal({0, 0}, {result.OurPrice, result.QtyonHand})
    End Sub

    <Fact>
    Public Sub AScreenNameWithAnApostropheFindsItsRows()
        ' Both 9 and 2 must come from o'brien's row alone, so the apostrophe must not stop the
        ' name from matching.
        Dim result = Details("o'brien", Offers({"o'brien", 2, "good", 9}, {"other", 1, "good", 4}))
        Assert.Equal({9, 2}, {result.OurPrice, result.QtyonHand})
    End Sub

    <Fact>
    Public Sub AnErrorIsLoggedAndHandedOnInErrorString()
        Dim table = Offers({"ourshop", 2, "new", 11})
        ' Without a Price column, GetDetails fails. The test expects the message to reach
        ' ErrorString and to be logged to standard error, which is redirected to capture it.
        table.Columns.Remove("Price")
        Dim log As New IO.StringWriter
        Dim standardError = Console.Error
        Console.SetError(log)
        Try
            Assert.Contains("Price", Details("ourshop", table).ErrorString)
        Finally
            Console.SetError(standardError)
        End Try
        Assert.Contains("Price", log.ToString())
    End Sub
End Class
