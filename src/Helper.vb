' Works out per-item offer figures from a DataTable of offers and reports them through the
' ThreadComplete event. GetDetails copies the item identity and seller ScreenName into the
' DetailsResponse field and then calls FilterLowest. FilterLowest applies successive RowFilter
' strings to the table's DefaultView to total the seller's quantity, count each condition's offers
' with its lowest price, and choose the seller's own price. ThreadComplete then receives the
' structure by value. DetailsResponse is instance state that is never reset between calls, so
' QtyonHand keeps adding up and fields with no matching rows keep earlier values.
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports Amazon
Imports System.Security.Cryptography
Imports Helper.Functions
Imports Helper.Functions._2005.Logging
Imports Helper.Database._2005.SqlProcs
Imports System.Web.HttpContext
Imports System.Data.OleDb
Imports System.Xml.XPath

Public Class Helper
    ''' <summary>
    ''' Receives any exception caught in FilterLowest, with its message and stack trace.
    ''' </summary>
    Dim hfloggerHelp As New Global.Helper.Functions._2005.Logging.Logger
    ''' <summary>
    ''' A structure held by value, so handlers of ThreadComplete get a copy, and later changes here
    ''' do not reach them.
    ''' </summary>
    Dim DetailsResponse As AmazonDetailsResponse

    ''' <summary>
    ''' Only numeric fields are set here; string fields such as ScreenName stay Nothing until
    ''' GetDetails copies them from the request, before FilterLowest reads them.
    ''' </summary>
    Public Sub New()
        DetailsResponse.NumberOfDiscs = 0
        DetailsResponse.LowestAcceptable = 0
        DetailsResponse.SalesRank = 0
        DetailsResponse.LowestGood = 0
        DetailsResponse.LowestLikeNew = 0
        DetailsResponse.LowestNew = 0
        DetailsResponse.LowestUsed = 0
        DetailsResponse.LowestVeryGood = 0
        DetailsResponse.TotalAcceptableQuantity = 0
        DetailsResponse.TotalGoodQuantity = 0
        DetailsResponse.TotalLikeNewQuantity = 0
        DetailsResponse.TotalNewQuantity = 0
        DetailsResponse.TotalUsedQuantity = 0
        DetailsResponse.TotalVeryGoodQuantity = 0
        DetailsResponse.QtyonHand = 0
        DetailsResponse.ListPrice = 0
        DetailsResponse.OurPrice = 0
    End Sub

    ''' <summary>
    ''' In this class, GetDetails writes ItemCodeType, ItemID, ItemRow and ScreenName. FilterLowest
    ''' writes QtyonHand, the Total and Lowest figures for mint, verygood, good and acceptable,
    ''' OurPrice and ErrorString. The other fields are not written here.
    ''' </summary>
    Public Structure AmazonDetailsResponse
        Dim SalesRank As Integer
        Dim HomePageURL As String
        Dim LowestNew As Integer
        Dim LowestUsed As Integer
        Dim LowestLikeNew As Integer
        Dim LowestVeryGood As Integer
        Dim LowestGood As Integer
        Dim LowestAcceptable As Integer
        Dim Category As String
        Dim Format As String
        Dim NumberOfDiscs As Integer
        Dim Artist As String
        Dim Title As String
        Dim ErrorString As String
        Dim ItemCodeType As String
        Dim ItemID As String
        Dim ItemRow As Integer
        Dim Market As String
        Dim LargeImageURL As String
        Dim ScreenName As String
        Dim Authors As String
        Dim PublicationDate As DateTime
        Dim SKU As String
        Dim ASIN As String
        Dim UPCRES As String
        Dim ReleaseDate As DateTime
        Dim Manufacturer As String
        Dim Language As String
        Dim ProdDimension As String
        Dim Publisher As String
        Dim ShipInfo As String
        Dim Availablity As String
        Dim ListPrice As Integer
        Dim OurPrice As Integer
        Dim TotalNewQuantity As Integer
        Dim TotalUsedQuantity As Integer
        Dim TotalLikeNewQuantity As Integer
        Dim TotalVeryGoodQuantity As Integer
        Dim TotalGoodQuantity As Integer
        Dim TotalAcceptableQuantity As Integer
        Dim QtyonHand As Integer
        Dim BuyerWaitingListQty As Integer
        Dim wlAmount As Decimal
        Dim WaitingFrom As DateTime
        Dim MinAcceptable As String
    End Structure
    ''' <summary>
    ''' Expects the table to have ScreenName, Qty, Condition and Price columns. Condition values are
    ''' matched exactly, so "Mint" would not match 'mint'. On return the view keeps its last filter
    ''' and its sort.
    ''' </summary>
    Private Sub FilterLowest(ByRef Offers As DataTable)
        Dim i As Integer
        Try
            Offers.DefaultView.RowFilter = ""
            ' Doubling single quotes keeps the filter expression valid for names that contain an
            ' apostrophe; for example, a'b becomes a''b.
            Offers.DefaultView.RowFilter = "ScreenName='" & Replace(Me.DetailsResponse.ScreenName, "'", "''") & "'"
            If Offers.DefaultView.Count > 0 Then
                For i = 0 To Offers.DefaultView.Count - 1
                    ' Adds to whatever QtyonHand already holds. For example, seller rows with Qty
                    ' 2 and 3 raise a previous 4 to 9, and a DBNull Qty throws into the Catch.
                    Me.DetailsResponse.QtyonHand += Offers.DefaultView(i)("Qty")
                Next
            Else
                ' The total is reset to zero only when the seller has no rows.
                Me.DetailsResponse.QtyonHand = 0
            End If
            Offers.DefaultView.RowFilter = ""

            Offers.DefaultView.RowFilter = "Condition='mint'"
            ' An ascending sort makes row 0 the cheapest offer. A fractional Price is rounded when
            ' stored in the Integer field, so 4.99 becomes 5.
            Offers.DefaultView.Sort = "Price ASC"
            Me.DetailsResponse.TotalLikeNewQuantity = Offers.DefaultView.Count
            If Offers.DefaultView.Count > 0 Then
                ' With no mint rows, LowestLikeNew keeps its previous value; it is 0 only until an
                ' earlier call has set it.
                Me.DetailsResponse.LowestLikeNew = Offers.DefaultView(0)("Price")
            End If

            Offers.DefaultView.RowFilter = ""

            Offers.DefaultView.RowFilter = "Condition='verygood'"
            Offers.DefaultView.Sort = "Price ASC"
            ' Count is read after the filter is applied, so it counts offers in this condition,
            ' not units of Qty.
            Me.DetailsResponse.TotalVeryGoodQuantity = Offers.DefaultView.Count
            If Offers.DefaultView.Count > 0 Then
                Me.DetailsResponse.LowestVeryGood = Offers.DefaultView(0)("Price")
            End If

            Offers.DefaultView.RowFilter = ""

            Offers.DefaultView.RowFilter = "Condition='good'"
            Offers.DefaultView.Sort = "Price ASC"
            Me.DetailsResponse.TotalGoodQuantity = Offers.DefaultView.Count
            If Offers.DefaultView.Count > 0 Then
                Me.DetailsResponse.LowestGood = Offers.DefaultView(0)("Price")
            End If

            Offers.DefaultView.RowFilter = ""

            Offers.DefaultView.RowFilter = "Condition='acceptable'"
            Offers.DefaultView.Sort = "Price ASC"
            Me.DetailsResponse.TotalAcceptableQuantity = Offers.DefaultView.Count
            If Offers.DefaultView.Count > 0 Then
                Me.DetailsResponse.LowestAcceptable = Offers.DefaultView(0)("Price")
            End If
            ' A ScreenName of Nothing makes Trim throw, which lands in the Catch. A blank name
            ' skips the own-price search, leaving OurPrice unchanged.
            If Me.DetailsResponse.ScreenName.Trim <> "" Then
                Offers.DefaultView.RowFilter = ""
                ' Conditions are tried in the order new, verygood, good, mint, acceptable, and the
                ' first one with any seller row wins. The earlier Price ASC sort still applies, so
                ' row 0 is the seller's cheapest offer in that condition. For example, verygood at
                ' 12 and good at 9 gives OurPrice 12.
                Offers.DefaultView.RowFilter = "ScreenName='" & Replace(Me.DetailsResponse.ScreenName, "'", "''") & "' AND Condition='new'"
                If Offers.DefaultView.Count > 0 Then
                    Me.DetailsResponse.OurPrice = Offers.DefaultView(0)("Price")
                Else
                    Offers.DefaultView.RowFilter = ""
                    Offers.DefaultView.RowFilter = "ScreenName='" & Replace(Me.DetailsResponse.ScreenName, "'", "''") & "' AND Condition='verygood'"
                    If Offers.DefaultView.Count > 0 Then
                        Me.DetailsResponse.OurPrice = Offers.DefaultView(0)("Price")
                    Else
                        Offers.DefaultView.RowFilter = ""
                        Offers.DefaultView.RowFilter = "ScreenName='" & Replace(Me.DetailsResponse.ScreenName, "'", "''") & "' AND Condition='good'"
                        If Offers.DefaultView.Count > 0 Then
                            Me.DetailsResponse.OurPrice = Offers.DefaultView(0)("Price")
                        Else
                            Offers.DefaultView.RowFilter = ""
                            Offers.DefaultView.RowFilter = "ScreenName='" & Replace(Me.DetailsResponse.ScreenName, "'", "''") & "' AND Condition='mint'"
                            If Offers.DefaultView.Count > 0 Then
                                Me.DetailsResponse.OurPrice = Offers.DefaultView(0)("Price")
                            Else
                                Offers.DefaultView.RowFilter = ""
                                Offers.DefaultView.RowFilter = "ScreenName='" & Replace(Me.DetailsResponse.ScreenName, "'", "''") & "' AND Condition='acceptable'"
                                If Offers.DefaultView.Count > 0 Then
                                    Me.DetailsResponse.OurPrice = Offers.DefaultView(0)("Price")
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' The error is logged and not rethrown; its message goes to ErrorString so the caller
            ' knows that fields filled before the failure are new and the rest keep their old ones.
            Me.DetailsResponse.ErrorString = ex.Message
            hfloggerHelp.Log("Exception", "Exception" & ex.Message & vbCrLf & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' GetDetails reads only ItemCodeType, ItemID, ItemRow and ScreenName from this structure.
    ''' </summary>
    Public Structure AmazonRequestParameters
        Dim AmazonID As String
        Dim Amazon_Secret_ID As String
        Dim DESTINATION As String
        Dim ItemCodeType As String
        Dim ItemID As String
        Dim ItemRow As Integer
        Dim ScreenName As String
        Dim arrContent() As String
    End Structure
    ''' <summary>
    ''' Handlers receive a copy of DetailsResponse taken at the moment it is raised.
    ''' </summary>
    Event ThreadComplete(ByVal AmazonDetailsResult As AmazonDetailsResponse)

    ''' <summary>
    ''' Works out one item's figures from its offers table and hands them on through ThreadComplete.
    ''' </summary>
    Public Sub GetDetails(ByVal Parameters As AmazonRequestParameters, ByVal Offers As DataTable)
        ' These assignments overwrite the previous item's identity, but the computed figures are
        ' not cleared first.
        DetailsResponse.ItemCodeType = Parameters.ItemCodeType
        DetailsResponse.ItemID = Parameters.ItemID
        DetailsResponse.ItemRow = Parameters.ItemRow
        DetailsResponse.ScreenName = Parameters.ScreenName
        ' FilterLowest catches its own exceptions, so the event is raised even after a failure,
        ' with ErrorString set; ErrorString is also never cleared between calls.
        FilterLowest(Offers)
        RaiseEvent ThreadComplete(DetailsResponse)
    End Sub

End Class
