''' <summary>
''' Builds an in-memory table of offers from several sellers and asks Helper.GetDetails to summarize
''' one item for the seller "ourshop", printing the result in ShowDetails when ThreadComplete is
''' raised. It then asks the art buyer service for the waiting list of art code A100, type CD, and
''' prints each returned row.
''' </summary>
Module Program
    Sub Main()
        Dim offers As New DataTable
        offers.Columns.Add("ScreenName")
        offers.Columns.Add("Qty", GetType(Integer))
        offers.Columns.Add("Condition")
        offers.Columns.Add("Price", GetType(Decimal))
        ' Going by what HelperTests expects, these rows give on hand 3 (ourshop's 2+1) and our
        ' price 11, since very good ranks before mint.
        offers.Rows.Add("ourshop", 2, "verygood", 11)
        offers.Rows.Add("ourshop", 1, "mint", 14)
        offers.Rows.Add("other", 4, "mint", 12)
        offers.Rows.Add("other", 1, "good", 8)

        Dim request As New EvvaVio.Amazon.Helper.AmazonRequestParameters
        request.ItemCodeType = "ASIN"
        request.ItemID = "B000TEST01"
        request.ScreenName = "ourshop"
        Dim helper As New EvvaVio.Amazon.Helper
        ' The handler must be attached before GetDetails runs, because the tests read the result
        ' as soon as GetDetails returns.
        AddHandler helper.ThreadComplete, AddressOf ShowDetails
        helper.GetDetails(request, offers)

        Dim service As New EvvaVio.Amazon.ArtService.Service
        For Each row As DataRow In service.GetBuyerWaitingList("A100", "CD").Tables(0).Rows
            Console.WriteLine("Waiting: {0} x{1} at {2} since {3}", row("ARTCode"), row("Qty"), row("Amount"), row("WaitingFrom"))
        Next
    End Sub

    Sub ShowDetails(ByVal details As EvvaVio.Amazon.Helper.AmazonDetailsResponse)
        Console.WriteLine("{0} {1}: on hand {2}, our price {3}", details.ItemCodeType, details.ItemID, details.QtyonHand, details.OurPrice)
        Console.WriteLine("LikeNew {0} ({1}), VeryGood {2} ({3}), Good {4} ({5}), Acceptable {6} ({7})",
            details.LowestLikeNew, details.TotalLikeNewQuantity, details.LowestVeryGood, details.TotalVeryGoodQuantity,
            details.LowestGood, details.TotalGoodQuantity, details.LowestAcceptable, details.TotalAcceptableQuantity)
    End Sub
End Module
