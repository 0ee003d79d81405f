Imports MySqlConnector
Imports Xunit

' One class, so the tests run one at a time on the one database; each starts from the loaded sample
Public Class FulfillOrderTests
    Implements IDisposable

    Private Const Server As String = "localhost", Login As String = "galdalio", Pwd As String = "galdalio"
    Private ReadOnly objFulfill As New GaldaLio.clsFulfillOrder

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test: it climbs from
    ''' the build folder to the folder that holds src/Schema.sql, then runs the schema and the
    ''' sample data as one batch.
    ''' </summary>
    Public Sub New()
        Dim strDir = AppContext.BaseDirectory
        Do Until IO.File.Exists(IO.Path.Combine(strDir, "src", "Schema.sql"))
            strDir = IO.Path.GetDirectoryName(strDir.TrimEnd(IO.Path.DirectorySeparatorChar))
        Loop
        Query(IO.File.ReadAllText(IO.Path.Combine(strDir, "src", "Schema.sql")) _
              & IO.File.ReadAllText(IO.Path.Combine(strDir, "stubs", "Sample.sql")))
    End Sub

    ''' <summary>
    ''' Approve is shared, so without this reset after each test, a test that sets it would leave
    ''' later tests approving.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        OmegaBankStandIn.Approve = False
    End Sub

    ''' <summary>
    ''' The connection names no database, so every statement must qualify its tables; the answer is
    ''' the first column of the first row as text.
    ''' </summary>
    Private Shared Function Query(ByVal strSQL As String) As String
        Using cnn As New MySqlConnection($"Server={Server};User ID={Login};Password={Pwd}"),
              cmd As New MySqlCommand(strSQL, cnn)
            cnn.Open()
            Return CStr(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' This builds the SKU/quantity array the way CheckOrCommit's callers do: four pairs give rows
    ''' 0 to 4, with columns 0 and 1 filled.
    ''' </summary>
    Private Function Items(ParamArray astrPairs As String()) As String(,)
        ' one spare row, as the callers of CheckOrCommit dim it
        Dim astrItems(astrPairs.Length \ 2, 3) As String
        For i = 0 To astrPairs.Length \ 2 - 1
            astrItems(i, 0) = astrPairs(2 * i)
            astrItems(i, 1) = astrPairs(2 * i + 1)
        Next
        Return astrItems
    End Function

    ''' <summary>
    ''' The defaults are sample order 1001 and a 16-digit card that passes the bank stub's length
    ''' check; blnRemoteWS fills both flags after blnUPS.
    ''' </summary>
    Private Function Ship(Optional ByVal lngOrderID As Integer = 1001, Optional ByVal blnUPS As Boolean = False,
                          Optional ByVal blnRemoteWS As Boolean = False, Optional ByVal strCard As String = "4111111111111111") As String
        Return objFulfill.ShipItems(Server, Login, Pwd, Server, Login, Pwd, "localhost", "merchant", "secret", "",
                                    lngOrderID, strCard, blnUPS, blnRemoteWS, blnRemoteWS, False)
    End Function

    <Fact>
    Public Sub CheckStockAnswersYesNoOrTheDistributorWithMostStock()
        Dim astrItems = Items("HS-100", "5", "HS-200", "2", "OUT-300", "1", "OUT-400", "1")
        ' The return is the item count; column 2 gets Yes or No, or the distributor with most
        ' stock, and column 3 gets a weight with two decimals.
        Assert.Equal(4S, objFulfill.CheckOrCommit(Server, Login, Pwd, astrItems, False, False, False, False))
        Assert.Equal({"Yes", "No", "BETA", "No"}, {astrItems(0, 2), astrItems(1, 2), astrItems(2, 2), astrItems(3, 2)})
        Assert.Equal({"2.00", "12.00", "18.00", "9.00"}, {astrItems(0, 3), astrItems(1, 3), astrItems(2, 3), astrItems(3, 3)})
        ' A check leaves CommittedNow at the sample's 2, while the commit test below raises it to
        ' 5.
        Assert.Equal("2", Query("SELECT CommittedNow FROM IXVERA_Prod.Products WHERE SKU = 'HS-100'"))

        ' ALPH's database can't be reached: BETA still answers
        Query("UPDATE IXVERA_Prod.Distributors SET `Database` = 'NoSuchDist' WHERE DistID = 'ALPH'")
        astrItems = Items("OUT-300", "1")
        Assert.Equal(1S, objFulfill.CheckOrCommit(Server, Login, Pwd, astrItems, False, False, False, False))
        Assert.Equal("BETA", astrItems(0, 2))
    End Sub

    <Fact>
    Public Sub CheckStockOverTheWebServicesReadsTheXmlAnswer()
        ' The same answer is expected from both the local and the remote web-service classes.
        For Each blnRemote In {False, True}
            Dim astrItems = Items("OUT-300", "1")
            Assert.Equal(1S, objFulfill.CheckOrCommit(Server, Login, Pwd, astrItems, False, True, blnRemote, False))
            Assert.Equal("BETA", astrItems(0, 2))
        Next
    End Sub

    <Fact>
    Public Sub CommitAddsToCommittedNowAndAnUnknownSkuChangesNothing()
        Dim astrItems = Items("HS-100", "3", "HS-200", "1")
        ' Committing 3 of HS-100 takes CommittedNow from 2 to 5.
        Assert.Equal(2S, objFulfill.CheckOrCommit(Server, Login, Pwd, astrItems, True, False, False, False))
        Assert.Equal("5 1", Query("SELECT GROUP_CONCAT(CommittedNow ORDER BY SKU SEPARATOR ' ') FROM IXVERA_Prod.Products WHERE SKU LIKE 'HS-%'"))

        astrItems = Items("HS-100", "1", "NO-SUCH", "1")
        ' One unknown SKU gives -3 and nothing is committed, not even the valid HS-100 line, so it
        ' stays at 5 rather than 6.
        Assert.Equal(-3S, objFulfill.CheckOrCommit(Server, Login, Pwd, astrItems, True, False, False, False))
        Assert.Equal("5", Query("SELECT CommittedNow FROM IXVERA_Prod.Products WHERE SKU = 'HS-100'"))
    End Sub

    <Fact>
    Public Sub ShipUnpaidMovesTheItemsAndSetsTheOrderTo99()
        ' The bank stub declines by default, so the invoice step fails and the message reports a
        ' rollback, yet the line-item statuses, the stock counts, the BETA purchase order and
        ' status 99 all stay.
        Assert.Equal("Error: Can't generate invoice Error: Order status <> 32 (transaction rolled back)", Ship())
        Assert.Equal("41 42 40", Query("SELECT GROUP_CONCAT(StatusID ORDER BY ItemID SEPARATOR ' ') FROM IXVERA_Cust.LineItems WHERE OrderID = 1001"))
        Assert.Equal("0 5", Query("SELECT CONCAT(CommittedNow, ' ', ShippedInPeriod) FROM IXVERA_Prod.Products WHERE SKU = 'HS-100'"))
        Assert.Equal("BETA 1001 1 OUT-300 70.00", Query("SELECT CONCAT_WS(' ', p.DistID, p.ReferenceID, l.Quantity, l.SKU, l.UnitCost) " _
            & "FROM IXVERA_Prod.PurchaseOrders p JOIN IXVERA_Prod.POLineItems l ON l.PurchID = p.PurchID"))
        Assert.Equal("99 1001 Error: Order status <> 32", Query("SELECT CONCAT(StatusID, ' ', LastStatusMessage) FROM IXVERA_Cust.Orders WHERE OrderID = 1001"))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM IXVERA_Cust.Invoices"))
    End Sub

    <Fact>
    Public Sub ShipPaidIssuesInvoicesAndSendsThePurchaseOrder()
        OmegaBankStandIn.Approve = True
        ' 48.00 + 2.88 tax + 1.00 freight in house; 120.00 + 7.20 tax + 9.00 freight from BETA
        Assert.Equal("2 invoices  issued for $188.08; card charged (partial shipment)", Ship())
        Assert.Equal("51 Partial Shipment 1", Query("SELECT CONCAT(StatusID, ' ', LastStatusMessage) FROM IXVERA_Cust.Orders WHERE OrderID = 1001"))
        ' Both invoices must carry the order's new transaction number, not the sample's 5550001.
        Assert.Equal("2", Query("SELECT COUNT(*) FROM IXVERA_Cust.Invoices i JOIN IXVERA_Cust.OrdersInvoices o ON o.InvoiceID = i.InvoiceID " _
            & "JOIN IXVERA_Cust.Orders r ON r.OrderID = 1001 AND r.CCTransactionID = i.CCTransactionID AND r.CCTransactionID <> 5550001"))
        Assert.Contains("<Description>Ceiling fan</Description>", Query("SELECT CustInvoice FROM IXVERA_Prod.PurchaseOrders"))
        Dim strSent = Query("SELECT PurchaseOrder FROM BetaDist.Orders")
        Assert.StartsWith("<PurchaseOrder>", strSent)
        Assert.Contains("<ShipCity>Dallas</ShipCity>", strSent)
        Assert.Contains("<CustomerInvoice>", strSent)
    End Sub

    <Fact>
    Public Sub ShipPaidPutsEachItemOnTheInvoiceOfItsSource()
        ' HS-200 in house after BETA's item, then an item from GAMM and a second one from BETA
        Query("UPDATE IXVERA_Cust.LineItems SET StatusID = 31 WHERE ItemID = 3; INSERT INTO IXVERA_Cust.LineItems VALUES " _
              & "(1001, 4, 1, 'OUT-400', '', 60.00, 31, 1, 'GAMM'), (1001, 5, 1, 'OUT-300', '', 120.00, 31, 1, 'BETA')")
        OmegaBankStandIn.Approve = True
        ' Tax at 6 percent implies goods of 128, 240 and 60, and 428 plus 29.50 freight plus 25.68
        ' tax comes to 483.18.
        Assert.Equal("3 invoices  issued for $483.18; card charged (order complete)", Ship())
        Assert.Equal("7.00 7.68 18.00 14.40 4.50 3.60", Query("SELECT GROUP_CONCAT(ShippingCharge, ' ', SalesTax " _
            & "ORDER BY InvoiceID SEPARATOR ' ') FROM IXVERA_Cust.Invoices"))
        Dim strBeta = Query("SELECT CustInvoice FROM IXVERA_Prod.PurchaseOrders WHERE DistID = 'BETA'")
        Assert.Contains("Ceiling fan", strBeta)
        ' Each distributor's purchase order lists only its own items.
        Assert.DoesNotContain("Wall fan", strBeta)
        Assert.Contains("Wall fan", Query("SELECT CustInvoice FROM IXVERA_Prod.PurchaseOrders WHERE DistID = 'GAMM'"))
    End Sub

    <Fact>
    Public Sub ShipWithACardTheBankRejectsReturnsTheBankError()
        OmegaBankStandIn.Approve = True
        ' The bank stub rejects a 4-digit number, so its text is returned unchanged and no invoice
        ' is written.
        Assert.Equal("Error: invalid card number ", Ship(strCard:="4111"))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM IXVERA_Cust.Invoices"))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub ShipWithUpsChargeOverTheRemoteServicesTakesTheFreightFromTheRateService(ByVal blnServiceUp As Boolean)
        ' Setting Nothing removes the variable, so the rate request fails and freight falls back
        ' to the per-pound rate.
        Environment.SetEnvironmentVariable("UPS_RATE_URL", If(blnServiceUp, UpsRateStandIn.Start(), Nothing))
        OmegaBankStandIn.Approve = True
        Ship(blnUPS:=True, blnRemoteWS:=True)
        ' ZIP 73301 is zone 5: 6.50 + 0.35 * 5 * (weight + 1) for 2 and 18 pounds; without the service, 0.50 a pound
        Assert.Equal(If(blnServiceUp, "11.75 39.75", "1.00 9.00"), Query("SELECT GROUP_CONCAT(ShippingCharge ORDER BY InvoiceID SEPARATOR ' ') FROM IXVERA_Cust.Invoices"))
        ' The purchase order reaches BETA whether or not the rate service answers.
        Assert.Equal("1", Query("SELECT COUNT(*) FROM BetaDist.Orders"))
    End Sub

    <Fact>
    Public Sub ShipAnOrderThatDoesNotExistReturnsTheError()
        Assert.Equal("Error: Can't generate invoice Order not found (transaction rolled back)", Ship(9999))
        ' The failed order leaves sample order 1001 untouched at status 31.
        Assert.Equal("31", Query("SELECT StatusID FROM IXVERA_Cust.Orders WHERE OrderID = 1001"))
    End Sub
End Class
