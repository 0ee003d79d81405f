Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Xml
Imports MSXML2
Imports MSSOAPLib
Imports Microsoft.VisualBasic.Compatibility
Imports GaldaLio.AlphaWSRem
Imports GaldaLio.AlphaWS
Imports GaldaLio.BetaWSRem
Imports GaldaLio.BetaWS
Imports GaldaLio.GammaWSRem
Imports GaldaLio.GammaWS


''' <summary>
''' Fulfils customer orders against SQL Server databases through ADO: it checks or reserves stock,
''' ships line items, charges the card, and writes invoices and purchase orders. CheckOrCommit reads
''' stock counters from Products, and for outsourced SKUs it calls GetDistInventory, which asks each
''' distributor linked to the product's brand how many units it has. ShipItems walks an order's line
''' items, updates their status and the product counters, and groups shipped items into invoices:
''' one for all in-house items and one per distributor. It then charges the total and inserts the
''' invoices in one transaction, and for each distributor invoice it calls SerializeCustInvoice and
''' SendPurchaseOrder to store and transmit the purchase order. Every method runs under On Error
''' Resume Next, opens and closes its own connections from the server, user and password it is
''' given, and reports failure through return codes or message strings rather than exceptions.
''' </summary>
Friend Class clsFulfillOrder

    ''' <summary>
    ''' Each row of astrLineItems is one line item: column 0 holds the SKU and column 1 the
    ''' quantity. Column 2 receives Yes or No for in-house stock, or a distributor ID or No for
    ''' outsourced stock, and column 3 receives the product's ShipWeight. The method processes rows
    ''' 0 through UBound-1 and returns the loop counter as it stands after the loop. For example,
    ''' with UBound 3 it handles rows 0, 1 and 2 and returns 3.
    ''' </summary>
    Public Function CheckOrCommit(ByVal strServer As String, ByVal strUser As String, ByVal strPwd As String, ByRef astrLineItems As System.Array, ByVal blnCommit As Boolean, ByVal blnUseWS As Boolean, ByVal blnUseMiraLix As Boolean, ByVal blnUseCom As Boolean) As Short
        ' Receives items to check the stock or to commit to ship (if blnCommit = True)
        ' Expects SKU in astrLineItems(intLine, 0) and quantity in astrLineItems(intLine, 1)
        ' Returns values to astrLineItems(intLine, 2) ("No" or "Yes"); 
        '   if blnCommit, updates CommittedNow in Products table for each item

        ' Returns the number of line items if successful, -1 if error,
        ' -3 if SKU not found on server, -4 if commit failed

        Dim cnnProd As New Connection, lngRecsAffected As Integer
        ' The row counter is a Byte, so it can only index rows 0 to 255.
        Dim bytLine As Byte
        Dim intStock As Short
        Dim strCnnProd As String, strSelect As String, strSQL As String, strUpdate As String
        Dim rstProd As New Recordset

        Dim ocxOmegaBank As New MSSOAPLib.SoapClient ' the SOAP object

        On Error Resume Next

        ' The string ends in an open quote; each row appends its SKU and the closing quote. Later
        ' code reads fields by position, so this column order matters: Fields(1) is ShipWeight,
        ' Fields(2) is Outsourced, and Fields(3) to Fields(6) are the four stock counters.
        strSelect = "SELECT NetPrice, ShipWeight, Outsourced, BeginningInventory, ReceivedInPeriod, " _
                    & "ShippedInPeriod, CommittedNow FROM Products WHERE SKU = '"
        strCnnProd = "Provider=SQLOLEDB;Data Source=" & strServer & ";Initial Catalog=IXVERA_Prod;UID=" _
                     & strUser & ";PWD=" & strPwd
        cnnProd.Open(strCnnProd)

        If Err.Number <> 0 Then CheckOrCommit = -1

        ' A single transaction spans every row. When a later row triggers a rollback for -3 or -4,
        ' the CommittedNow increments already made for earlier rows are undone as well.
        If blnCommit Then cnnProd.BeginTrans()

        For bytLine = 0 To UBound(astrLineItems, 1) - 1
            ' Single quotes in the SKU are doubled so they stay inside the SQL literal; for
            ' example, AB'C is sent as 'AB''C'.
            strSQL = strSelect & Replace(CStr(astrLineItems(bytLine, 0)), "'", "''") & "'"
            rstProd = cnnProd.Execute(strSQL, , CommandTypeEnum.adCmdText)
            If Err.Number <> 0 Then
                CheckOrCommit = -1
                GoTo FulfillError
            End If
            With rstProd
                ' An unknown SKU ends the whole call with -3, and later rows are not examined.
                ' Both branches jump to the cleanup label; only the commit branch first undoes the
                ' transaction.
                If .EOF Then
                    CheckOrCommit = -3
                    If blnCommit Then
                        cnnProd.RollbackTrans()
                        GoTo FulfillError
                    Else
                        GoTo FulfillError
                    End If
                End If
                ' For outsourced products, stock is held by distributors, so column 2 gets the
                ' distributor ID with the most stock, or No, from GetDistInventory. This branch
                ' never touches CommittedNow.
                If .Fields(2).Value Then
                    astrLineItems(bytLine, 2) = GetDistInventory(strServer, strUser, strPwd, _
                          astrLineItems(bytLine, 0), astrLineItems(bytLine, 1), blnUseWS, _
                          blnUseMiraLix, blnUseCom)
                Else
                    ' On-hand stock is BeginningInventory + ReceivedInPeriod - ShippedInPeriod -
                    ' CommittedNow. For example, 100 + 20 - 30 - 15 = 75. A request for 80 then
                    ' gets No, and a request for 75 gets Yes.
                    intStock = CShort(.Fields(3).Value) + CShort(.Fields(4).Value) _
                               - CShort(.Fields(5).Value) - CShort(.Fields(6).Value)
                    If intStock >= CByte(astrLineItems(bytLine, 1)) Then
                        astrLineItems(bytLine, 2) = "Yes"
                    Else
                        astrLineItems(bytLine, 2) = "No"
                    End If

                    ' The reservation is applied to every in-house row when committing, whether
                    ' the row was just marked Yes or No.
                    If blnCommit Then
                        strUpdate = "UPDATE Products SET CommittedNow = CommittedNow + " _
                                    & CByte(astrLineItems(bytLine, 1)) & " WHERE SKU = '" _
                                    & Replace(CStr(astrLineItems(bytLine, 0)), "'", "''") & "'"
                        cnnProd.Execute(strUpdate, lngRecsAffected, CommandTypeEnum.adCmdText)
                        ' The update must touch exactly one product row. Zero rows, or any error,
                        ' rolls back every reservation made in this call and returns -4.
                        If Err.Number <> 0 Or lngRecsAffected <> 1 Then
                            cnnProd.RollbackTrans()
                            CheckOrCommit = -4
                            GoTo FulfillError
                        End If
                    End If
                End If

                ' Column 3 gets ShipWeight as text for every row whose SKU was found, for
                ' outsourced and in-house products alike.
                astrLineItems(bytLine, 3) = CStr(.Fields(1).Value)
            End With
        Next

        ' The commit happens only after every row has passed, so reservations land all together or
        ' not at all.
        If blnCommit Then cnnProd.CommitTrans()
        CheckOrCommit = bytLine
' Every exit, whether success, -3 or -4, ends here. The cleanup closes only the recordset and
' connection that are still open.
FulfillError:
        With rstProd
            If .State = ObjectStateEnum.adStateOpen Then .Close()
        End With

        With cnnProd
            If .State = ObjectStateEnum.adStateOpen Then .Close()
        End With
    End Function

    ''' <summary>
    ''' Finds which distributor can supply a SKU. It looks up the product's BrandID, lists that
    ''' brand's distributors in BrandDistributor, and calls CheckStock on the matching distributor
    ''' object for each one. It then parses each reply into a quantity and returns the DistID of the
    ''' distributor with the highest quantity, or No when no distributor reports stock above zero.
    ''' </summary>
    Private Function GetDistInventory(ByVal strProdServer As String, ByVal strProdUser As String, _
       ByVal strProdPwd As String, ByVal strSKU As String, ByVal bytQuan As Byte, _
       ByVal blnUseWS As Boolean, ByVal blnUseMiraLix As Boolean, _
       ByVal blnUseCom As Boolean) As String

        Dim objAlphaDist As New AlphaDist.clsAlphaDist
        Dim objExtAlpha As Object
        Dim objBetaDist As New BetaDist.clsBetaDist
        Dim objExtBeta As Object
        Dim objGammaDist As New GammaDist.clsGammaDist
        Dim objExtGamma As Object
        Dim objAlphaDistWS As New AlphaWS.AlphaDist
        Dim objAlphaDistRem As New AlphaWSRem.AlphaDist
        Dim objBetaDistWS As New BetaWS.BetaDist
        Dim objBetaDistRem As New BetaWSRem.BetaDist
        Dim objGammaDistWS As New GammaWS.GammaDist
        Dim objGammaDistRem As New GammaWSRem.GammaDist

        Dim cnnProd As New Connection
        Dim rstProd As New Recordset, rstBrandDist As New Recordset, rstDist As New Recordset
        Dim strCnnProd As String, strSQL As String, strInStock As String
        Dim xdocSoapResult As New MSXML2.DOMDocument40
        Dim xnlsStock As MSXML2.IXMLDOMNodeList
        Dim xnd As MSXML2.IXMLDOMNode
        Dim bytLine As Byte, bytDist As Byte
        ' Layout of strStock: column 0 holds the parsed quantity, column 1 the DistID (or NONE on
        ' error), and column 2 the raw reply or error text. Row 0 takes the errors that occur
        ' before any distributor is read, and rows 1 to 3 hold one distributor each, in the order
        ' the BrandDistributor rows arrive.
        Dim strStock(3, 2) As String

        On Error Resume Next

        ' The three distributor slots are declared As Object and bound late. This lets the same
        ' CheckStock call below reach whichever implementation set the two flags select.
        If blnUseWS Then
            If blnUseMiraLix Then
                objExtAlpha = objAlphaDistRem
                objExtBeta = objBetaDistRem
                objExtGamma = objGammaDistRem
            Else
                objExtAlpha = objAlphaDistWS
                objExtBeta = objBetaDistWS
                objExtGamma = objGammaDistWS
            End If
        Else
            objExtAlpha = objAlphaDist
            objExtBeta = objBetaDist
            objExtGamma = objGammaDist
        End If

        strCnnProd = "Provider=SQLOLEDB;Data Source=" & strProdServer & ";Initial Catalog=IXVERA_Prod;UID=" _
                     & strProdUser & ";PWD=" & strProdPwd
        cnnProd.Open(strCnnProd)
        ' If the Products connection fails, the SKU is reported as No without asking any
        ' distributor.
        If Err.Number = 0 Then
            strSQL = "SELECT BrandID, Cost FROM Products WHERE SKU = '" & Replace(strSKU, "'", "''") & "'"
            rstProd = cnnProd.Execute(strSQL, , CommandTypeEnum.adCmdText)
            ' A SKU that is missing from Products is recorded in row 0, and no distributor is
            ' polled.
            If rstProd.EOF Then
                strStock(bytDist, 1) = "NONE"
                strStock(bytDist, 2) = "Error: No record for SKU " & strSKU
            Else
                strSQL = "SELECT DistID FROM BrandDistributor WHERE BrandID = '" _
                         & Replace(CStr(rstProd.Fields(0).Value), "'", "''") & "'"
                rstBrandDist = cnnProd.Execute(strSQL, , CommandTypeEnum.adCmdText)

                With rstBrandDist
                    If .EOF Then
                        strStock(bytDist, 1) = "NONE"
                        strStock(bytDist, 2) = "Error: No distributor for BrandID " _
                                      & CStr(rstProd.Fields(0).Value)
                    Else
                        ' For each BrandDistributor row, the distributor's connection details are
                        ' fetched. Positions 2 to 5 (ServerName, Database, UserName, Password) are
                        ' passed to CheckStock together with the SKU and the blnUseWS flag.
                        bytDist = 0
                        Do While Not .EOF
                            strSQL = "SELECT DistID, InventoryWS, ServerName, [Database], " _
                                     & "UserName, Password, InventoryWS FROM Distributors WHERE " _
                                     & "DistID = '" & Replace(CStr(.Fields(0).Value), "'", "''") & "'"
                            rstDist = cnnProd.Execute(strSQL, , CommandTypeEnum.adCmdText)

                            ' The counter is incremented before any write, so the first
                            ' distributor lands in row 1 and row 0 stays free for the earlier
                            ' error messages.
                            bytDist += 1

                            With rstDist
                                If .EOF Then
                                    strStock(bytDist, 1) = "NONE"
                                    strStock(bytDist, 2) = "Error: No distributor for SKU " & strSKU
                                Else
                                    strStock(bytDist, 1) = CStr(.Fields(0).Value)
                                    ' The distributor object is chosen by the four-letter DistID.
                                    ' For any other code, column 2 stays empty, so that
                                    ' distributor's stock later counts as zero.
                                    Select Case CStr(.Fields(0).Value)

                                        ' The following three lines call the appropriate Stock-checking function
                                        ' CStr converts the field values to strings
                                        Case "ALPH"
                                            strStock(bytDist, 2) = objExtAlpha.CheckStock(CStr(.Fields(2).Value), _
                                                CStr(.Fields(3).Value), CStr(.Fields(4).Value), CStr(.Fields(5).Value), strSKU, _
                                                blnUseWS)
                                        Case "BETA"
                                            strStock(bytDist, 2) = objExtBeta.CheckStock(CStr(.Fields(2).Value), _
                                                CStr(.Fields(3).Value), CStr(.Fields(4).Value), CStr(.Fields(5).Value), strSKU, _
                                                blnUseWS)
                                        Case "GAMM"
                                            strStock(bytDist, 2) = objExtGamma.CheckStock(CStr(.Fields(2).Value), _
                                                CStr(.Fields(3).Value), CStr(.Fields(4).Value), CStr(.Fields(5).Value), strSKU, _
                                                blnUseWS)
                                    End Select
                                End If

                                ' A call error is attributed to this distributor only if the row
                                ' was not already marked NONE. Clearing Err keeps the next
                                ' distributor's check from seeing this failure.
                                If Err.Number <> 0 And strStock(bytDist, 1) <> "NONE" Then
                                    strStock(bytDist, 1) = "NONE"
                                    strStock(bytDist, 2) = "ERROR: " & Err.Description
                                    Err.Clear()
                                End If

                                ' Only the distributor recordset is closed here. The MoveNext
                                ' below belongs to the outer With and advances the
                                ' BrandDistributor rows.
                                .Close()
                            End With

                            .MoveNext()
                        Loop

                        If bytDist > 0 Then
                            For bytLine = 1 To bytDist
                                ' The reply format depends on the mode. Web-service replies are
                                ' XML, and the text of the first QuantityInStock element becomes
                                ' the quantity. Other replies are plain strings, and a quantity is
                                ' read only when the string contains InStock. Rows holding errors
                                ' match neither case, so column 0 stays empty and counts as zero.
                                If blnUseWS Then
                                    ' Load the returned XML stream into an XML DOM object
                                    ' Check for parse errors
                                    With xdocSoapResult
                                        .loadXML(strStock(bytLine, 2))
                                        If .parseError.errorCode = 0 Then
                                            ' Find the XML element with the quantity in stock
                                            xnlsStock = .getElementsByTagName("QuantityInStock")
                                            If xnlsStock.length > 0 Then
                                                xnd = xnlsStock.item(0)
                                                strStock(bytLine, 0) = xnd.text
                                            End If
                                        End If
                                    End With
                                ElseIf InStr(strStock(bytLine, 2), "InStock") <> 0 Then
                                    'Parse the string to get the number in stock
                                    strInStock = strStock(bytLine, 2)
                                    ' The quantity is everything after the last equals sign; for
                                    ' example, a reply ending in InStock=12 yields 12.
                                    strInStock = Mid(strInStock, InStrRev(strInStock, "=") + 1)
                                    strStock(bytLine, 0) = strInStock
                                End If
                            Next bytLine

                            ' Find the highest stock of the distributors and return the
                            ' distributor that has it, or "No" if none has stock
                            strInStock = "0"
                            ' strInStock starts at "0", and the first pass keeps the largest Val
                            ' of column 0. For example, rows holding 5, 12 and 12 leave strInStock
                            ' at "12".
                            If bytDist > 1 Then
                                For bytLine = 1 To bytDist
                                    If Val(strStock(bytLine, 0)) > Val(strInStock) Then strInStock = strStock(bytLine, 0)
                                Next bytLine
                                For bytLine = 1 To bytDist
                                    ' The numeric Val is compared with the text maximum, which is
                                    ' converted to a number. Every row equal to the maximum
                                    ' overwrites the result, so on a tie the last matching row
                                    ' wins; in the 5, 12, 12 example, row 3's DistID is returned.
                                    ' When the maximum is 0, every row matches and the result is
                                    ' No.
                                    If Val(strStock(bytLine, 0)) = strInStock Then
                                        If Val(strInStock) > 0 Then
                                            GetDistInventory = strStock(bytLine, 1)
                                        Else
                                            GetDistInventory = "No"
                                        End If
                                    End If
                                Next bytLine
                            Else
                                ' With one distributor, its own quantity decides: any positive
                                ' amount returns its DistID, and anything else returns No.
                                If Val(strStock(bytDist, 0)) > 0 Then
                                    GetDistInventory = strStock(bytDist, 1)
                                Else
                                    GetDistInventory = "No"
                                End If
                            End If
                        Else
                            GetDistInventory = "No"
                        End If
                    End If
                End With
            End If
        Else
            GetDistInventory = "No"
        End If

        ' The cleanup closes each recordset and the connection only if it is still open, because
        ' earlier branches can leave any of them unopened.
        With rstProd
            If .State = ObjectStateEnum.adStateOpen Then .Close()
        End With

        With rstBrandDist
            If .State = ObjectStateEnum.adStateOpen Then .Close()
        End With

        With rstDist
            If .State = ObjectStateEnum.adStateOpen Then .Close()
        End With

        With cnnProd
            If .State = ObjectStateEnum.adStateOpen Then .Close()
        End With
    End Function

    ''' <summary>
    ''' Ships one order. It validates the order, customer and ship-to rows, then walks the line
    ''' items. In-house items waiting at status 31 are shipped from stock, outsourced items become
    ''' purchase-order lines, and the remaining items mark the shipment partial. Shipped items are
    ''' then grouped into invoices, the total is charged, and the invoices are inserted. For each
    ''' distributor invoice, the customer invoice is attached to its PO and the PO is sent. Any
    ''' recorded error sets the order to status 99 through clsUpdateOrder and produces an error
    ''' string.
    ''' </summary>
    Public Function ShipItems(ByVal strCustServer As String, _
                              ByVal strCustUser As String, _
                              ByVal strCustPwd As String, _
                              ByVal strProdServer As String, _
                              ByVal strProdUser As String, _
                              ByVal strProdPwd As String, _
                              ByVal strNetServer As String, _
                              ByVal strNetUser As String, _
                              ByVal strNetPwd As String, _
                              ByVal strNetIP As String, _
                              ByVal lngOrderID As Integer, _
                              ByVal strCardNumber As String, _
                              ByVal blnGetUPSCharge As Boolean, _
                              ByVal blnUseWS As Boolean, _
                              ByVal blnUseMiraLix As Boolean, _
                              ByVal blnUseCom As Boolean) As String

        ' Ship all in-stock items in an order (set status of correct ones to 
        ' 51 (partially shipped) or 59 (shipped complete)

        ' Update CommittedNow and ShippedInPeriod in the Products table

        Dim bytPOLine As Byte, bytInvoices As Byte, bytInvoice As Byte, bytInHouse As Byte
        Dim decTotal As Decimal
        Dim lngPurchID As Integer, lngRecsAffected As Integer, lngInvoiceID As Integer, lngTransID As Integer
        Dim intStatus As Short
        Dim strDistID As String, strDistList As String, strError As String
        Dim strSQL As String, strStatus As String, strTransID As String, strInvoice As String
        Dim strCnnProd As String, strNetServerName As String
        Dim objUpdateOrder As clsUpdateOrder

        Dim cnnCust As New Connection
        Dim cnnProd As New Connection
        Dim cnnInvoice As New Connection
        Dim cnnPO As New Connection
        Dim rstCust As New Recordset
        Dim rstShipTo As New Recordset
        Dim rstOrder As New Recordset
        Dim rstLineItems As New Recordset
        Dim rstProd As New Recordset
        Dim rstInvoice As New Recordset
        Dim rstPO As New Recordset
        Dim objOmegaBank As New OmegaBank.clsOmegaBank
        Dim objOmegaBankWS As New OmegaWS.OmegaBank
        Dim objOmegaBankRem As New OmegaWSRem.OmegaBank
        ' These arrays are indexed by invoice number. Numbering starts at 1, so index 0 is never
        ' used, and at most 10 invoices fit.
        Dim decSubtotal(10) As Decimal
        Dim decSalesTax(10) As Decimal
        Dim decFreight(10) As Decimal
        Dim strTrackingID(10) As String
        Dim strShipTypeID(10) As String
        Dim strDistIDs(10) As String
        Dim decCharge(10) As Decimal
        ' lngIDs(n, 1) holds the PurchID created for invoice n, and lngIDs(n, 2) holds the
        ' InvoiceID inserted for it. The PO step after the commit uses both.
        Dim lngIDs(10, 3) As Integer
        ' blnComplete turns False as soon as any in-house item is not in the shippable status.
        ' That makes the shipment partial, which sets the order status, the message and each
        ' invoice's PartialShipment flag.
        Dim blnComplete As Boolean = True
        Dim blnShipped As Boolean = False
        Dim strResult As String, strCnnCust As String, strMessage As String
        Dim strPartial As String = "0"

        On Error Resume Next

        strCnnCust = "Provider=SQLOLEDB;Data Source=" & strCustServer & ";Initial Catalog=IXVERA_Cust;UID=" _
                     & strCustUser & ";PWD=" & strCustPwd
        cnnCust.Open(strCnnCust)
        strCnnProd = "Provider=SQLOLEDB;Data Source=" & strProdServer & ";Initial Catalog=IXVERA_Prod;UID=" _
                     & strProdUser & ";PWD=" & strProdPwd
        cnnProd.Open(strCnnProd)

        ' A single Err test covers both opens, because the error from the first open is not
        ' cleared before the second one.
        If Err.Number <> 0 Then
            strError = "Can't open connections"
        Else
            strSQL = "SELECT * FROM Orders WHERE OrderID = " & lngOrderID
            rstOrder = cnnCust.Execute(strSQL, , CommandTypeEnum.adCmdText)
            If rstOrder.EOF Then
                strError = "Order not found"
            ElseIf IsDBNull(rstOrder.Fields("CCTransactionID").Value) Then
                strError = "No transaction ID"
            Else
                lngTransID = CInt(rstOrder.Fields("CCTransactionID").Value)
                strSQL = "SELECT * FROM LineItems WHERE OrderID = " & lngOrderID
                rstLineItems = cnnCust.Execute(strSQL, , CommandTypeEnum.adCmdText)
                If rstLineItems.EOF Then
                    strError = "No line items found"
                Else
                    strSQL = "SELECT * FROM Customers WHERE CustID = " & CStr(rstOrder.Fields("CustID").Value)
                    rstCust = cnnCust.Execute(strSQL, , CommandTypeEnum.adCmdText)
                    If rstCust.EOF Then
                        strError = "No customer record found"
                    Else
                        strSQL = "SELECT * FROM ShipAddresses WHERE CustID = " & CStr(rstOrder.Fields("CustID").Value) _
                                 & " AND ShipToID = " & CStr(rstOrder.Fields("ShipToID").Value)
                        rstShipTo = cnnCust.Execute(strSQL, , CommandTypeEnum.adCmdText)
                        If rstShipTo.EOF Then
                            strError = "No customer shipping address record found"
                        Else
                            ' bytInvoices counts the invoices allocated so far. bytInHouse
                            ' remembers which invoice number the in-house items share, with 0
                            ' meaning none has been allocated yet.
                            bytInvoices = 0
                            bytInHouse = 0
                            With rstLineItems
                                Do While Not .EOF
                                    strStatus = ""
                                    strSQL = "SELECT ShipWeight, Cost FROM Products WHERE SKU = '" _
                                             & Replace(CStr(.Fields("SKU").Value), "'", "''") & "'"
                                    rstProd = cnnProd.Execute(strSQL, , CommandTypeEnum.adCmdText)
                                    If rstProd.EOF Then
                                        strError = "No product record found"
                                        GoTo ShipError
                                    End If
                                    ' Only non-outsourced items at status 31 ship from stock. The
                                    ' quantity moves from CommittedNow to ShippedInPeriod; for
                                    ' example, shipping 3 changes CommittedNow from 10 to 7 and
                                    ' ShippedInPeriod from 4 to 7.
                                    If CByte(.Fields("StatusID").Value) = 31 And Not CBool(.Fields("Outsourced").Value) Then
                                        strSQL = "UPDATE LineItems SET StatusID = 41 WHERE OrderID = " & lngOrderID _
                                                 & " AND ItemID = " & CStr(.Fields("ItemID").Value)
                                        cnnCust.Execute(strSQL, lngRecsAffected, CommandTypeEnum.adCmdText)
                                        If lngRecsAffected = 1 Then
                                            strStatus = "41"
                                            strSQL = "UPDATE Products SET CommittedNow = CommittedNow - " _
                                                     & CStr(.Fields("Quantity").Value) _
                                                     & ", ShippedInPeriod = ShippedInPeriod + " _
                                                     & CStr(.Fields("Quantity").Value) & " WHERE SKU = '" _
                                                     & Replace(CStr(.Fields("SKU").Value), "'", "''") & "'"
                                            cnnProd.Execute(strSQL, lngRecsAffected, CommandTypeEnum.adCmdText)
                                            ' The first in-house item allocates the next invoice
                                            ' number, and every later in-house item reuses it.
                                            If bytInHouse = 0 Then
                                                bytInvoices += 1
                                                bytInHouse = bytInvoices
                                            End If
                                        Else
                                            strError = "Committed to ship update failed"
                                            GoTo ShipError
                                        End If
                                    Else
                                        ' Outsourced items get status 42 whatever their current
                                        ' status. A new invoice number is allocated only when this
                                        ' item's OrderFrom distributor is not yet in strDistList.
                                        ' A non-outsourced item that is not at status 31 gets 40
                                        ' and makes the shipment partial.
                                        If CBool(.Fields("Outsourced").Value) Then
                                            strSQL = "UPDATE LineItems SET StatusID = 42 "
                                            strStatus = "42"
                                            ' Membership is tested with InStr, so this is a
                                            ' substring match against the space-separated list.
                                            If InStr(strDistList, CStr(.Fields("OrderFrom").Value)) = 0 Then
                                                bytInvoices += 1
                                            End If
                                        Else
                                            blnComplete = False
                                            strPartial = "1"
                                            strSQL = "UPDATE LineItems SET StatusID = 40 "
                                            strStatus = "40"
                                        End If
                                        strSQL = strSQL & "WHERE OrderID = " & lngOrderID & " AND ItemID = " _
                                                 & CStr(.Fields("ItemID").Value)
                                        cnnCust.Execute(strSQL, lngRecsAffected, CommandTypeEnum.adCmdText)
                                        If lngRecsAffected <> 1 Then
                                            strError = "Update line item status failed"
                                            GoTo ShipError
                                        End If
                                    End If

                                    ' Only items at status 41 or 42 add to invoice totals and
                                    ' tracking IDs; items at 40 are left out of every invoice.
                                    If strStatus = "41" Or strStatus = "42" Then
                                        bytInvoice = bytInvoices
                                        If strStatus = "41" Then bytInvoice = bytInHouse
                                        ' strDistList holds pairs of the form "DistID invoiceNo ".
                                        ' For example, with "ALPH 2 BETA 3 " and OrderFrom BETA,
                                        ' Mid gives "BETA 3 ", Split on spaces gives BETA, 3 and
                                        ' an empty entry, and element (1) makes the invoice number
                                        ' 3. A distributor that is not listed yet uses the number
                                        ' just allocated.
                                        If strStatus = "42" And InStr(strDistList, CStr(.Fields("OrderFrom").Value)) > 0 Then _
                                            bytInvoice = CByte(Split(Mid(strDistList, InStr(strDistList, CStr(.Fields("OrderFrom").Value))))(1))
                                        decSubtotal(bytInvoice) = decSubtotal(bytInvoice) _
                                            + CShort(.Fields("Quantity").Value) * CDec(.Fields("UnitPrice").Value)
                                        If CBool(rstOrder.Fields("SalesTaxApplies").Value) Then
                                            ' Tax is recalculated from the running subtotal on
                                            ' every item, so it always equals 6 percent of the
                                            ' invoice's whole subtotal, rounded to cents. For
                                            ' example, 24.99 gives 1.4994, which is stored as
                                            ' 1.50.
                                            decSalesTax(bytInvoice) = Math.Round(0.06D * decSubtotal(bytInvoice), 2)
                                        Else
                                            decSalesTax(bytInvoice) = 0
                                        End If
                                        ' Freight is computed once per line item from the
                                        ' product's ShipWeight and added to the invoice's total;
                                        ' the line's quantity does not enter the calculation.
                                        decFreight(bytInvoice) = decFreight(bytInvoice) _
                                            + GetItemFreight(CStr(rstCust.Fields("ZIPCode").Value), _
                                                             CSng(rstProd.Fields("ShipWeight").Value), blnGetUPSCharge)
                                        Randomize()
                                        ' Products over 50 get ship type 33 and a bare random
                                        ' number. Others get ship type 11 and a 1Z prefix. Each
                                        ' number is followed by a space, so several items build a
                                        ' space-separated list, which is trimmed when the invoice
                                        ' is inserted. The invoice keeps the ship type of its last
                                        ' item.
                                        If CShort(rstProd.Fields("ShipWeight").Value) > 50 Then
                                            strShipTypeID(bytInvoice) = "33"
                                            strTrackingID(bytInvoice) = strTrackingID(bytInvoice) _
                                                & CInt(10000000 * Rnd()) & " "
                                        Else
                                            strShipTypeID(bytInvoice) = "11"
                                            strTrackingID(bytInvoice) = strTrackingID(bytInvoice) & "1Z" _
                                                & CInt(10000000 * Rnd()) & " "
                                        End If
                                    End If

                                    If strStatus = "42" Then
                                        ' And binds tighter than Or, so a new PO is created when
                                        ' no PO exists yet, or when this distributor is not yet in
                                        ' strDistList. A failed PO leaves the distributor out of
                                        ' the list, so the next item from it tries again.
                                        If lngPurchID = 0 Or lngPurchID > 0 _
                                                And InStr(strDistList, CStr(.Fields("OrderFrom").Value)) = 0 Then
                                            ' The PO header and its first line go through a
                                            ' separate connection with its own transaction, so
                                            ' they are committed or rolled back together without
                                            ' involving the other connections.
                                            cnnPO.Open(strCnnProd)
                                            cnnPO.BeginTrans()
                                            strDistID = CStr(.Fields("OrderFrom").Value)
                                            strSQL = "INSERT PurchaseOrders(OrderDate, DistID, ShipToCustomer, ReferenceID, " _
                                                     & "RequiredShipDate, ShipName, ShipAddress, ShipCity, ShipState, " _
                                                     & "ShipZIPCode, ShipPhone, ShipByID, PartialShipOK) VALUES('" _
                                                     & Now & "', '" & Replace(strDistID, "'", "''") & "', 1, " _
                                                     & lngOrderID & ", '" & Now & "', '" _
                                                     & Replace(CStr(rstShipTo.Fields(2).Value), "'", "''") & "', '" _
                                                     & Replace(CStr(rstShipTo.Fields(3).Value), "'", "''") & "', '" _
                                                     & Replace(CStr(rstShipTo.Fields(4).Value), "'", "''") & "', '" _
                                                     & Replace(CStr(rstShipTo.Fields(5).Value), "'", "''") & "', '" _
                                                     & Replace(CStr(rstShipTo.Fields(6).Value), "'", "''") & "', '" _
                                                     & Replace(CStr(rstCust.Fields("Phone").Value), "'", "''") & "', " _
                                                     & strShipTypeID(bytInvoices) & ", 0)"
                                            ' ShipByID takes the ship type just recorded for this
                                            ' distributor's invoice number.
                                            cnnPO.Execute(strSQL, lngRecsAffected, CommandTypeEnum.adCmdText)
                                            If lngRecsAffected = 0 Then
                                                cnnPO.RollbackTrans()
                                                strSQL = "UPDATE LineItems SET StatusID = 99 "
                                                strStatus = "99"
                                            Else
                                                ' @@identity is read on the same connection that ran
                                                ' the insert, so it returns the new PurchID.
                                                strSQL = "SELECT @@identity"
                                                rstPO = cnnPO.Execute(strSQL, , CommandTypeEnum.adCmdText)
                                                If .EOF Then
                                                    cnnPO.RollbackTrans()
                                                    strSQL = "UPDATE LineItems SET StatusID = 99 "
                                                    strStatus = "99"
                                                Else
                                                    lngPurchID = CInt(rstPO.Fields(0).Value)
                                                    ' The PurchID and distributor are stored under the
                                                    ' invoice number. After the invoices commit, they
                                                    ' are used to attach the customer invoice and send
                                                    ' the PO.
                                                    lngIDs(bytInvoices, 1) = lngPurchID
                                                    strDistIDs(bytInvoices) = strDistID
                                                    ' The first line of a new PO gets line number 1 and
                                                    ' is priced at the product's Cost from Products.
                                                    strSQL = "INSERT POLineItems VALUES(" & lngPurchID & ", 1, " _
                                                             & CStr(.Fields("Quantity").Value) & ", '" _
                                                             & Replace(CStr(.Fields("SKU").Value), "'", "''") & "', " _
                                                             & CStr(rstProd.Fields("Cost").Value) & ", 0, 0, 0, 0, 32)"
                                                    cnnPO.Execute(strSQL, lngRecsAffected, CommandTypeEnum.adCmdText)
                                                    If lngRecsAffected = 0 Then
                                                        cnnPO.RollbackTrans()
                                                        strSQL = "UPDATE LineItems SET StatusID = 99 "
                                                        strStatus = "99"
                                                    Else
                                                        cnnPO.CommitTrans()
                                                        strSQL = "UPDATE LineItems SET StatusID = 42 "
                                                        strStatus = "42"
                                                        ' The distributor is added to the list only after
                                                        ' the PO commits, as "DistID invoiceNo ", which is
                                                        ' the form the Split above parses.
                                                        strDistList = strDistList & CStr(.Fields("OrderFrom").Value) _
                                                                      & " " & bytInvoices & " "
                                                    End If
                                                End If
                                                rstPO.Close()
                                            End If
                                            cnnPO.Close()
                                        ElseIf InStr(strDistList, CStr(.Fields("OrderFrom").Value)) > 0 Then
                                            strSQL = "SELECT PurchID FROM PurchaseOrders WHERE ReferenceID = " _
                                                     & lngOrderID & " AND DistID = '" _
                                                     & Replace(CStr(.Fields("OrderFrom").Value), "'", "''") & "'"
                                            rstPO = cnnProd.Execute(strSQL, lngRecsAffected, CommandTypeEnum.adCmdText)
                                            If Not rstPO.EOF Then
                                                lngPurchID = CInt(rstPO.Fields(0).Value)
                                                strSQL = "SELECT COUNT(PurchID) FROM POLineItems WHERE PurchID = " _
                                                         & lngPurchID
                                                rstPO = cnnProd.Execute(strSQL, , CommandTypeEnum.adCmdText)
                                                If Not rstPO.EOF Then
                                                    bytPOLine = CByte(rstPO.Fields(0).Value)
                                                    bytPOLine += 1
                                                End If
                                                rstPO.Close()
                                            End If
                                            ' If no PO or line number could be found, the item is
                                            ' set to status 99 instead of getting a PO line.
                                            If lngPurchID = 0 Or bytPOLine = 0 Then
                                                strSQL = "UPDATE LineItems SET StatusID = 99 "
                                            Else
                                                strSQL = "INSERT POLineItems VALUES(" & lngPurchID & ", " & bytPOLine _
                                                         & ", " & CStr(.Fields("Quantity").Value) & ", '" _
                                                         & Replace(CStr(.Fields("SKU").Value), "'", "''") & "', " _
                                                         & CStr(rstProd.Fields("Cost").Value) & ", 0, 0, 0, 0, 32)"
                                                cnnProd.Execute(strSQL, lngRecsAffected, CommandTypeEnum.adCmdText)
                                                If lngRecsAffected = 0 Then
                                                    strSQL = "UPDATE LineItems SET StatusID = 99 "
                                                    strStatus = "99"
                                                Else
                                                    strSQL = "UPDATE LineItems SET StatusID = 42 "
                                                    strStatus = "42"
                                                End If
                                            End If
                                        End If
                                        ' This completes whichever status UPDATE the branches
                                        ' above began (42 or 99) and applies it to this one item.
                                        strSQL = strSQL & "WHERE OrderID = " & lngOrderID & " AND ItemID = " _
                                                 & CStr(.Fields("ItemID").Value)
                                        cnnCust.Execute(strSQL, lngRecsAffected, CommandTypeEnum.adCmdText)
                                    End If
                                    .MoveNext()
                                Loop
                                .Close()
                            End With

                            ' The charge total adds subtotal, freight and tax for invoices 1 to
                            ' bytInvoices. For example, invoices of 20+5+1.20 and 10+3+0.60 give
                            ' 39.80.
                            decTotal = 0
                            For bytInvoice = 1 To bytInvoices
                                decTotal = decTotal + (decSubtotal(bytInvoice) + decFreight(bytInvoice) _
                                           + Math.Round(decSalesTax(bytInvoice), 2))
                            Next bytInvoice

                            ' The two flags choose among three ChargeOrCredit implementations. The
                            ' remote one gets a fixed server name and the Decimal total; the other
                            ' two get the caller's server and the total as Single. All three
                            ' receive blnComplete.
                            If blnUseWS Then
                                If blnUseMiraLix Then
                                    strNetServerName = "bankserver.example"
                                    strResult = objOmegaBankRem.ChargeOrCredit(strNetServerName, strNetUser, strNetPwd, _
                                        151203, lngOrderID, strCardNumber, lngTransID, decTotal, blnComplete, False, blnUseWS)
                                Else
                                    strNetServerName = strNetServer
                                    strResult = objOmegaBankWS.ChargeOrCredit(strNetServerName, strNetUser, strNetPwd, _
                                        151203, lngOrderID, strCardNumber, lngTransID, CSng(decTotal), blnComplete, False, blnUseWS)
                                End If
                            Else
                                strResult = objOmegaBank.ChargeOrCredit(strNetServer, strNetUser, strNetPwd, _
                                    151203, lngOrderID, strCardNumber, lngTransID, CSng(decTotal), blnComplete, False, blnUseWS)
                            End If

                            ' A reply containing ERROR in any letter case is returned unchanged.
                            ' An Err raised by the call is turned into an ERROR: message. In both
                            ' cases no invoice is written.
                            If InStr(UCase(strResult), "ERROR") <> 0 Then
                                ShipItems = strResult
                            ElseIf Err.Number <> 0 Then
                                ShipItems = "ERROR: " & Err.Description
                            Else
                                ' The reply must carry a status in parentheses and an ID after "
                                ' TRID " that is followed by a space. For example, "OK (32) TRID
                                ' 4471 done" yields status 32 and transaction ID 4471. A reply
                                ' that breaks any of these rules fails with the same error text.
                                If InStr(strResult, "(") <> 0 Then
                                    strStatus = Mid(strResult, InStr(strResult, "(") + 1)
                                    If InStr(strStatus, ")") <> 0 Then
                                        strStatus = Left(strStatus, InStr(strStatus, ")") - 1)
                                        strResult = Mid(strResult, InStr(strResult, " ") + 1)
                                        If InStr(strResult, " TRID ") <> 0 Then
                                            strTransID = Mid(strResult, InStr(strResult, " TRID ") + 6)
                                            strTransID = Left(strTransID, InStr(strTransID, " ") - 1)
                                            ' The ID is accepted only if it is made entirely of
                                            ' digits; empty or mixed text fails. This check
                                            ' matters because the ID is placed unquoted into the
                                            ' UPDATE and INSERT statements below.
                                            If Len(strTransID) = 0 Or strTransID Like "*[!0-9]*" Then
                                                strError = "Invalid OmegaBank status value"
                                                GoTo ShipError
                                            End If
                                        Else
                                            strError = "Invalid OmegaBank status value"
                                            GoTo ShipError
                                        End If
                                    Else
                                        strError = "Invalid OmegaBank status value"
                                        GoTo ShipError
                                    End If
                                Else
                                    strError = "Invalid OmegaBank status value"
                                    GoTo ShipError
                                End If

                                lngRecsAffected = 0
                                ' Only bank status 32 lets the order advance. blnComplete then
                                ' chooses between status 59 and 51, and the new transaction ID
                                ' replaces the stored one.
                                If strStatus = "32" Then
                                    If blnComplete Then
                                        strStatus = "59"
                                        strMessage = "Shipment Complete"
                                    Else
                                        strStatus = "51"
                                        strMessage = "Partial Shipment 1"
                                    End If
                                    strSQL = "UPDATE Orders SET StatusID = " & strStatus & ", LastStatusUpdate = '" _
                                             & Now & "', LastStatusMessage = '" & strMessage _
                                             & "', CCTransactionID = " & strTransID & " WHERE OrderID = " & lngOrderID
                                    cnnCust.Execute(strSQL, lngRecsAffected, CommandTypeEnum.adCmdText)
                                    If lngRecsAffected = 0 Then
                                        strError = "Couldn't update record for order " & lngOrderID
                                    ElseIf bytInvoices > 0 Then
                                        ' All invoices are inserted in one transaction on a third
                                        ' connection with a 10-second command timeout. Any failed
                                        ' insert rolls back every invoice in the batch.
                                        With cnnInvoice
                                            .Open(strCnnCust)
                                            .CommandTimeout = 10
                                            .BeginTrans()
                                        End With
                                        With rstOrder
                                            For bytInvoice = 1 To bytInvoices
                                                ' The loop stops at the first invoice number that
                                                ' has no ship type recorded, so later numbers are
                                                ' not inserted either.
                                                If strShipTypeID(bytInvoice) = "" Then Exit For
                                                strSQL = "INSERT Invoices(OrderID, CustID, OrderDate, ShipDate, ShipTypeID, " _
                                                         & "TrackingID, ShippingCharge, SalesTax, PartialShipment, CardDigits, " _
                                                         & "ShipToID, StatusID, CCTransactionID) VALUES(" _
                                                         & CStr(.Fields("OrderID").Value) & ", " _
                                                         & CStr(.Fields("CustID").Value) & ", '" _
                                                         & CStr(.Fields("OrderDate").Value) & "', '" _
                                                         & Now & "', " & strShipTypeID(bytInvoice) & ", '" _
                                                         & Trim(strTrackingID(bytInvoice)) & "', " _
                                                         & decFreight(bytInvoice) & ", " _
                                                         & decSalesTax(bytInvoice) & ", " & strPartial & ", '" _
                                                         & Replace(Right(strCardNumber, 4), "'", "''") & "', " _
                                                         & CStr(.Fields("ShipToID").Value) & ", " _
                                                         & strStatus & ", " & strTransID & ")"
                                                ' Each invoice row repeats the order's OrderID,
                                                ' CustID, OrderDate and ShipToID. It also stores the
                                                ' last four card digits, the final order status and
                                                ' the new transaction ID.
                                                cnnInvoice.Execute(strSQL, lngRecsAffected, CommandTypeEnum.adCmdText)
                                                If lngRecsAffected = 1 Then
                                                    strSQL = "SELECT @@identity"
                                                    rstInvoice = cnnInvoice.Execute(strSQL, lngRecsAffected, CommandTypeEnum.adCmdText)
                                                    If rstInvoice.EOF Then
                                                        cnnInvoice.RollbackTrans()
                                                        strError = "Couldn't obtain InvoiceID for invoice " & bytInvoice
                                                        GoTo ShipError
                                                    End If
                                                    ' The InvoiceID is kept under the invoice number so
                                                    ' the PO step below can find the distributor's
                                                    ' invoice.
                                                    lngInvoiceID = CInt(rstInvoice.Fields(0).Value)
                                                    lngIDs(bytInvoice, 2) = lngInvoiceID
                                                    strSQL = "INSERT OrdersInvoices VALUES(" _
                                                             & CStr(rstOrder.Fields("OrderID").Value) & ", " _
                                                             & lngInvoiceID & ")"
                                                    cnnInvoice.Execute(strSQL, lngRecsAffected, CommandTypeEnum.adCmdText)
                                                    If lngRecsAffected <> 1 Then
                                                        cnnInvoice.RollbackTrans()
                                                        strError = "Couldn't add OrdersInvoices record for invoice " & bytInvoice
                                                        GoTo ShipError
                                                    End If
                                                    rstInvoice.Close()
                                                Else
                                                    cnnInvoice.RollbackTrans()
                                                    strError = "Couldn't add invoice " & bytInvoice
                                                    GoTo ShipError
                                                End If
                                            Next bytInvoice
                                        End With
                                        ' Purchase orders are touched only after the invoices
                                        ' commit, so a PO is never sent for an invoice that was
                                        ' rolled back.
                                        cnnInvoice.CommitTrans()

                                        ' Only invoice numbers that received a PurchID belong to
                                        ' distributors; the in-house invoice never has one.
                                        For bytInvoice = 1 To bytInvoices
                                            If lngIDs(bytInvoice, 1) > 0 Then
                                                lngPurchID = lngIDs(bytInvoice, 1)
                                                lngInvoiceID = lngIDs(bytInvoice, 2)
                                                strSQL = "SELECT * FROM Invoices WHERE InvoiceID = " & lngInvoiceID
                                                rstInvoice = cnnCust.Execute(strSQL, , CommandTypeEnum.adCmdText)
                                                strInvoice = SerializeCustInvoice(lngInvoiceID, lngOrderID, cnnCust, _
                                                    cnnProd, rstInvoice, rstCust, rstShipTo, strDistIDs(bytInvoice))
                                                If InStr(strInvoice, "Error:") = 0 Then
                                                    ' Quotes are doubled so the XML text fits in the SQL
                                                    ' literal. The PO's CustInvoice field is updated
                                                    ' only when serialization returned no Error: text,
                                                    ' and the PO is sent only if that update changed
                                                    ' exactly one row.
                                                    strInvoice = Replace(strInvoice, "'", "''")
                                                    strSQL = "UPDATE PurchaseOrders SET CustInvoice = '" & strInvoice _
                                                             & "' WHERE PurchID = " & lngPurchID
                                                    cnnProd.Execute(strSQL, lngRecsAffected, CommandTypeEnum.adCmdText)
                                                    If lngRecsAffected = 1 Then
                                                        strInvoice = SendPurchaseOrder(strProdServer, strProdUser, strProdPwd, _
                                                            lngPurchID, blnUseWS, blnUseMiraLix, blnUseCom)
                                                    End If
                                                End If
                                            End If
                                        Next bytInvoice
                                    End If
                                Else
                                    strError = "Error: Order status <> 32"
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

' Every path reaches this label. Any recorded error sets the order to status 99 with the order ID
' and the error as its message, and replaces the return value with the error string.
ShipError:
        objUpdateOrder = New clsUpdateOrder
        If Len(strError) <> 0 Then
            intStatus = objUpdateOrder.UpdateOrderStatus(strCustServer, strCustUser, strCustPwd, lngOrderID, 99, _
                                                         lngOrderID & " " & strError, 0)
            ShipItems = "Error: Can't generate invoice " & strError & " (transaction rolled back)"
        ElseIf bytInvoices > 0 And Len(ShipItems) = 0 Then
            If bytInvoices > 1 Then
                ShipItems = bytInvoices & " invoices "
            Else
                ShipItems = "Invoice "
            End If
            ShipItems = ShipItems & " issued for " & VB6.Format(decTotal, "$#,##0.00") & "; card charged"
            If blnComplete Then
                ShipItems &= " (order complete)"
            Else
                ShipItems &= " (partial shipment)"
            End If
        End If

        ' Each recordset and connection is closed only if it is open, because an early error can
        ' leave any of them unopened.
        With rstCust
            If .State = ObjectStateEnum.adStateOpen Then .Close()
        End With
        With rstOrder
            If .State = ObjectStateEnum.adStateOpen Then .Close()
        End With
        With rstLineItems
            If .State = ObjectStateEnum.adStateOpen Then .Close()
        End With
        With rstProd
            If .State = ObjectStateEnum.adStateOpen Then .Close()
        End With
        With rstShipTo
            If .State = ObjectStateEnum.adStateOpen Then .Close()
        End With
        With rstPO
            If .State = ObjectStateEnum.adStateOpen Then .Close()
        End With
        With rstInvoice
            If .State = ObjectStateEnum.adStateOpen Then .Close()
        End With
        With cnnCust
            If .State = ObjectStateEnum.adStateOpen Then .Close()
        End With
        With cnnProd
            If .State = ObjectStateEnum.adStateOpen Then .Close()
        End With
        With cnnInvoice
            If .State = ObjectStateEnum.adStateOpen Then .Close()
        End With
        With cnnPO
            If .State = ObjectStateEnum.adStateOpen Then .Close()
        End With
    End Function

    ''' <summary>
    ''' Returns freight for one item. Items over 50, or calls where no live rate is wanted, are
    ''' priced at 0.5 per unit of weight. Otherwise GetUpsCost is asked for a ground rate, with the
    ''' same weight formula as the fallback when the reply is not a positive number.
    ''' </summary>
    Private Function GetItemFreight(ByVal strZipCode As String, _
                                    ByVal sngWeight As Single, _
                                    ByVal blnGetUPSCharge As Boolean) As Decimal

        Dim decCharge As Decimal
        Dim strCharge As String

        Dim objShipCost As New clsShipCost

        On Error Resume Next

        ' A ZIP+4 code is cut to its first part; for example, 12345-6789 becomes 12345. The
        ' nonzero InStr result serves as True.
        If InStr(strZipCode, "-") Then strZipCode = Left(strZipCode, InStr(strZipCode, "-") - 1)
        decCharge = 0
        ' For example, a weight of 60 gives a freight charge of 30.
        If sngWeight > 50 Or Not blnGetUPSCharge Then
            decCharge = CDec(0.5 * sngWeight)
            GoTo FreightError
        End If
        ' The weight is rounded by CShort, which rounds halves to even, and then 1 is added. So
        ' 10.4 is sent as 11 and 2.5 as 3.
        strCharge = objShipCost.GetUpsCost("GND", strZipCode, CShort(sngWeight) + 1)

        ' A reply that Val reads as 0 or less, including text that doesn't start with a number,
        ' falls back to the weight formula.
        If Val(strCharge) > 0 Then
            decCharge = CDec(Val(strCharge))
        Else
            decCharge = CDec(0.5 * sngWeight)
        End If

FreightError:
        GetItemFreight = decCharge
    End Function

    ''' <summary>
    ''' Builds the customer invoice as indented XML text. The Header comes from the invoice row,
    ''' BillingAddr from the customer row, and ShippingAddr from the ship-to row. LineItems lists
    ''' only the order's outsourced items whose OrderFrom equals strDistID, each enriched with
    ''' BrandID, Model and Description from Products. The text starts with Error: when the invoice
    ''' or a product is missing, and ShipItems checks for that marker.
    ''' </summary>
    Private Function SerializeCustInvoice(ByVal lngInvoiceID As Integer, _
            ByVal lngOrderID As Integer, ByRef cnnCust As Connection, _
            ByRef cnnProd As Connection, ByRef rstInvoice As Recordset, _
            ByRef rstCust As Recordset, ByRef rstShipTo As Recordset, _
            ByRef strDistID As String) As String

        ' Called by routine that issues invoice
        ' Sends back to the distributor (for placement in PurchaseOrders.CustInvoice)
        ' a string with the invoice to be mailed to the shipto address

        Dim strInvoice As String, strSQL As String
        Dim rstLineItems As New Recordset, rstProd As New Recordset
        Dim intCol As Short

        On Error Resume Next

        With rstInvoice
            If .EOF Then
                strInvoice = "Error: Can't find invoice " & lngInvoiceID
            Else
                strInvoice = "   <CustomerInvoice>" & vbCrLf & Space(6) & "<Header>" & vbCrLf
                ' The loop stops at Count-2, so the invoice row's last column is left out of the
                ' header.
                For intCol = 0 To .Fields.Count - 2
                    strInvoice = strInvoice & Space(9) & "<" & .Fields(intCol).Name _
                        & ">" & CStr(.Fields(intCol).Value) & "</" _
                        & .Fields(intCol).Name & ">" & vbCrLf
                Next intCol

                strInvoice = strInvoice & Space(6) & "</Header>" & vbCrLf & Space(6) _
                             & "<BillingAddr>" & vbCrLf

                With rstCust
                    ' The Name element joins customer columns 1 and 2 with a space. Columns 3 to 6
                    ' follow, each tagged with its own column name.
                    strInvoice = strInvoice & Space(9) & "<Name>" & CStr(.Fields(1).Value) _
                                 & " " & CStr(.Fields(2).Value) & "</Name>" & vbCrLf
                    For intCol = 3 To 6
                        strInvoice = strInvoice & Space(9) & "<" & .Fields(intCol).Name _
                            & ">" & CStr(.Fields(intCol).Value) & "</" _
                            & .Fields(intCol).Name & ">" & vbCrLf
                    Next intCol
                End With

                strInvoice = strInvoice & Space(6) & "</BillingAddr>" & vbCrLf & Space(6) _
                             & "<ShippingAddr>" & vbCrLf

                With rstShipTo
                    ' Ship-to columns from position 2 onward are written with a Ship prefix on
                    ' their column names.
                    For intCol = 2 To .Fields.Count - 1
                        strInvoice = strInvoice & Space(9) & "<Ship" & .Fields(intCol).Name _
                            & ">" & CStr(.Fields(intCol).Value) & "</Ship" _
                            & .Fields(intCol).Name & ">" & vbCrLf
                    Next intCol
                End With

                strInvoice = strInvoice & Space(6) & "</ShippingAddr>" & vbCrLf & Space(6) _
                             & "<LineItems>" & vbCrLf

                strSQL = "SELECT * FROM LineItems WHERE OrderID = " & lngOrderID
                rstLineItems = cnnCust.Execute(strSQL, , CommandTypeEnum.adCmdText)

                With rstLineItems
                    Do While Not .EOF
                        If .Fields("Outsourced").Value Then
                            If CStr(.Fields("OrderFrom").Value) = strDistID Then
                                strSQL = "SELECT BrandID, Model, Description FROM Products WHERE SKU = '" _
                                         & Replace(CStr(.Fields(3).Value), "'", "''") & "'"
                                rstProd = cnnProd.Execute(strSQL, , CommandTypeEnum.adCmdText)

                                If rstProd.EOF Then
                                    ' A missing product replaces the whole text with the error.
                                    ' Later items append to that text, and the Error: check below
                                    ' then leaves the closing tags off.
                                    strInvoice = "Error: Can't find product record"
                                Else
                                    strInvoice = strInvoice & Space(9) & "<Item>" & vbCrLf
                                    ' Each item lists line-item columns 1 to 3, then the three
                                    ' product columns, then line-item columns 5 to Count-4, so
                                    ' column 4 and the last three columns are omitted.
                                    For intCol = 1 To 3
                                        strInvoice = strInvoice & Space(12) & "<" _
                                            & .Fields(intCol).Name & ">" _
                                            & CStr(.Fields(intCol).Value) & "</" _
                                            & .Fields(intCol).Name & ">" & vbCrLf
                                    Next intCol

                                    For intCol = 0 To 2
                                        strInvoice = strInvoice & Space(12) & "<" _
                                            & rstProd.Fields(intCol).Name & ">" _
                                            & CStr(rstProd.Fields(intCol).Value) & "</" _
                                            & rstProd.Fields(intCol).Name & ">" & vbCrLf
                                    Next intCol

                                    For intCol = 5 To .Fields.Count - 4
                                        strInvoice = strInvoice & Space(12) & "<" _
                                            & .Fields(intCol).Name & ">" _
                                            & CStr(.Fields(intCol).Value) & "</" _
                                            & .Fields(intCol).Name & ">" & vbCrLf
                                    Next intCol
                                    strInvoice = strInvoice & Space(9) & "</Item>" & vbCrLf
                                End If
                            End If
                        End If
                        .MoveNext()
                    Loop
                End With

                'XML (used in purchase orders sent to distributors) does not allow ampersands
                'in non-CDATA text
                If InStr(strInvoice, "Error:") = 0 Then
                    ' For example, R&D becomes RandD. The closing tags are added only on this
                    ' success path.
                    strInvoice = Replace(strInvoice, "&", "and")
                    strInvoice = strInvoice & Space(6) & "</LineItems> " & vbCrLf & _
                                 "   </CustomerInvoice>"
                End If
            End If
        End With

        SerializeCustInvoice = strInvoice
    End Function

    ''' <summary>
    ''' Loads the PO, its distributor and its line items from the Products database and builds the
    ''' PO as XML. For customer-direct POs, it appends the stored customer invoice. It checks that
    ''' the document parses, then calls PlaceOrder on the distributor object named by the
    ''' distributor's Database value. The result is the distributor's reply or an Error text.
    ''' </summary>
    Private Function SendPurchaseOrder(ByVal strProdServer As String, ByVal strProdUser As String, _
            ByVal strProdPwd As String, ByVal lngPurchID As Integer, ByVal blnUseWS As Boolean, _
            ByVal blnUseMiraLix As Boolean, ByVal blnUseCom As Boolean) As String
        ' Expects PO ID to send and parameters for a connection to the Products database
        ' Returns a string from the distributor want to be put in PurchaseOrders.StatusMessage

        Dim cnnProd As New Connection
        Dim rstPO As New Recordset, rstLineItems As New Recordset, rstDist As New Recordset
        Dim xdocSoapResult As New MSXML2.DOMDocument40

        Dim objAlphaDist As New AlphaDist.clsAlphaDist
        Dim objBetaDist As New BetaDist.clsBetaDist
        Dim objGammaDist As New GammaDist.clsGammaDist
        Dim objAlphaDistWS As New AlphaWS.AlphaDist
        Dim objAlphaDistRem As New AlphaWSRem.AlphaDist
        Dim objBetaDistWS As New BetaWS.BetaDist
        Dim objBetaDistRem As New BetaWSRem.BetaDist
        Dim objGammaDistWS As New GammaWS.GammaDist
        Dim objGammaDistRem As New GammaWSRem.GammaDist
        Dim objExtAlpha As Object
        Dim objExtBeta As Object
        Dim objExtGamma As Object

        Dim intCol As Short

        Dim strCnnProd As String, strSQL As String, strTranResult As String

        Dim strServer As String, strUser As String, strDist As String
        Dim strOrderWS As String, strPwd As String, strReply As String, strPurchOrder As String

        On Error Resume Next
        ' This uses the same late-bound selection as GetDistInventory, so the PlaceOrder calls
        ' below need no type-specific code.
        If blnUseWS Then
            If blnUseMiraLix Then
                objExtAlpha = objAlphaDistRem
                objExtBeta = objBetaDistRem
                objExtGamma = objGammaDistRem
            Else
                objExtAlpha = objAlphaDistWS
                objExtBeta = objBetaDistWS
                objExtGamma = objGammaDistWS
            End If
        Else
            objExtAlpha = objAlphaDist
            objExtBeta = objBetaDist
            objExtGamma = objGammaDist
        End If

        strCnnProd = "Provider=SQLOLEDB;Data Source=" & strProdServer & ";Initial Catalog=IXVERA_Prod;UID=" _
                     & strProdUser & ";PWD=" & strProdPwd
        cnnProd.Open(strCnnProd)

        With cnnProd
            strSQL = "SELECT * FROM PurchaseOrders WHERE PurchID = " & lngPurchID
            rstPO = .Execute(strSQL, , CommandTypeEnum.adCmdText)
            If rstPO.EOF Then
                strTranResult = "Error: Can't find PO# " & lngPurchID
            Else
                ' The PO row's third column is used as the distributor code for this lookup.
                strSQL = "SELECT ServerName, [Database], UserName, Password, " & _
                         "OrderWS FROM Distributors WHERE " & _
                         "DistID = '" & Replace(CStr(rstPO.Fields(2).Value), "'", "''") & "'"
                rstDist = .Execute(strSQL, , CommandTypeEnum.adCmdText)

                If rstDist.EOF Then
                    strTranResult = "Error: Can't find distributor code " & CStr(rstPO.Fields(2).Value)
                Else
                    With rstDist
                        strServer = .Fields(0).Value
                        ' The distributor's Database value is also the key that chooses the
                        ' PlaceOrder implementation below.
                        strDist = .Fields(1).Value
                        strUser = .Fields(2).Value
                        strPwd = .Fields(3).Value
                        strOrderWS = .Fields(4).Value
                    End With

                    strSQL = "SELECT * FROM POLineItems WHERE PurchID = " & lngPurchID
                    rstLineItems = .Execute(strSQL, , CommandTypeEnum.adCmdText)

                    If rstLineItems.EOF Then
                        strTranResult = "Error: Can't find line items for PO# " & lngPurchID
                    Else
                        With rstPO
                            strPurchOrder = "<PurchaseOrder>" & vbCrLf & _
                                            "   <Header>" & vbCrLf
                            For intCol = 0 To .Fields.Count - 2
                                ' The header includes columns 0, 1 and 3, column 5, and every
                                ' column from 11 up to Count-2. Columns 2, 4 and 6 to 10 are left
                                ' out, and columns 6 to 10 reappear in the shipping address.
                                If intCol < 2 Or intCol = 3 Or intCol = 5 _
                                        Or intCol > 10 Then
                                    strPurchOrder = strPurchOrder & _
                                             Space(6) & "<" & .Fields(intCol).Name & ">"

                                    ' Column 5 is written as an empty element that keeps only its
                                    ' tags.
                                    If intCol <> 5 Then
                                        strPurchOrder = strPurchOrder & CStr(.Fields(intCol).Value)
                                    End If

                                    strPurchOrder = strPurchOrder & "</" & .Fields(intCol).Name _
                                                    & ">" & vbCrLf
                                End If
                            Next intCol
                            strPurchOrder = strPurchOrder & "   </Header>" & vbCrLf

                            strPurchOrder = strPurchOrder & "   <BillingAddr>" & vbCrLf
                            strPurchOrder = strPurchOrder & Space(6) & "<CompanyName>Example Trading Co." & _
                                            "</CompanyName>" & vbCrLf
                            strPurchOrder = strPurchOrder & Space(6) & "<Attention>Accounts Payable</Attention>" & vbCrLf
                            strPurchOrder = strPurchOrder & Space(6) & "<Address>100 Main St.</Address>" & vbCrLf
                            strPurchOrder = strPurchOrder & Space(6) & "<City>Springfield</City>" & vbCrLf
                            strPurchOrder = strPurchOrder & Space(6) & "<State>TX</State>" & vbCrLf
                            strPurchOrder = strPurchOrder & Space(6) & "<ZIPCode>12345</ZIPCode>" & vbCrLf
                            strPurchOrder = strPurchOrder & Space(6) & "<Phone>555-555-0100</Phone>" & vbCrLf
                            strPurchOrder = strPurchOrder & "   </BillingAddr>" & vbCrLf

                            strPurchOrder = strPurchOrder & "   <ShippingAddr>" & vbCrLf
                            ' Customer-direct POs take PO columns 6 to 10 as the shipping address,
                            ' with an empty ShipAttn inserted after the first of them. Other POs
                            ' ship to a fixed receiving address.
                            If .Fields("ShipToCustomer").Value Then
                                For intCol = 6 To 10
                                    strPurchOrder = strPurchOrder & Space(6) & "<" _
                                               & .Fields(intCol).Name & ">" _
                                               & CStr(.Fields(intCol).Value) & "</" _
                                               & .Fields(intCol).Name & ">" & vbCrLf
                                    If intCol = 6 Then _
                                        strPurchOrder = strPurchOrder & Space(6) & "<ShipAttn></ShipAttn>" & vbCrLf
                                Next intCol
                            Else
                                strPurchOrder = strPurchOrder & Space(6) & "<ShipName>Example Trading Co.</ShipName>" & vbCrLf
                                strPurchOrder = strPurchOrder & Space(6) & "<ShipAttn>Receiving Dept.</ShipAttn>" & vbCrLf
                                strPurchOrder = strPurchOrder & Space(6) & "<ShipAddress>200 Main St.</ShipAddress>" & vbCrLf
                                strPurchOrder = strPurchOrder & Space(6) & "<ShipCity>Springfield</ShipCity>" & vbCrLf
                                strPurchOrder = strPurchOrder & Space(6) & "<ShipState>TX</ShipState>" & vbCrLf
                                strPurchOrder = strPurchOrder & Space(6) & "<ShipZIPCode>12345</ShipZIPCode>" & vbCrLf
                                strPurchOrder = strPurchOrder & Space(6) & "<ShipPhone>555-555-0101</ShipPhone>" & vbCrLf
                            End If
                            strPurchOrder = strPurchOrder & "   </ShippingAddr>" & vbCrLf

                            strPurchOrder = strPurchOrder & "   <LineItems>" & vbCrLf

                            With rstLineItems
                                Do While Not .EOF
                                    strPurchOrder = strPurchOrder & Space(6) & "<Item>" & vbCrLf
                                    ' Line-item columns start at 1, which leaves the PurchID
                                    ' column out of each item.
                                    For intCol = 1 To .Fields.Count - 1
                                        strPurchOrder = strPurchOrder & Space(9) & "<" _
                                                   & .Fields(intCol).Name & ">" _
                                                   & CStr(.Fields(intCol).Value) & "</" _
                                                   & .Fields(intCol).Name & ">" & vbCrLf
                                    Next intCol
                                    strPurchOrder = strPurchOrder & Space(6) & "</Item>" & vbCrLf
                                    .MoveNext()
                                Loop
                            End With  'rstLineItems

                            strPurchOrder = strPurchOrder & "   </LineItems>" & vbCrLf

                            'Make sure each invoice includes the shipto address only
                            If .Fields("ShipToCustomer").Value Then strPurchOrder = strPurchOrder _
                                & Replace(CStr(.Fields("CustInvoice").Value), "''", "'")
                            strPurchOrder = strPurchOrder & vbCrLf & "</PurchaseOrder>" & vbCrLf
                        End With   'rstPO
                    End If 'LineItems EOF
                End If 'Distributor EOF
            End If 'PO EOF
        End With 'cnnProd

        'XML (used in purchase orders sent to distributors) does not allow ampersands
        'in non-CDATA text
        strPurchOrder = Replace(strPurchOrder, "&", "and")

        With xdocSoapResult
            .loadXML(strPurchOrder)
            ' The PO is sent only if its text parses as XML. An unparsable PO returns the parser's
            ' reason instead.
            If .parseError.errorCode = 0 Then
                ' Add handling for all servers running the new PO functionality
                ' and send them the XML PO.
                Select Case strDist
                    ' The dispatch key is the distributor's Database name. Any other name sends
                    ' nothing, so strReply stays empty.
                    Case "AlphaDist"
                        strReply = objExtAlpha.PlaceOrder(strServer, strDist, strUser, strPwd, strPurchOrder, _
                                                          blnUseWS)
                    Case "BetaDist"
                        strReply = objExtBeta.PlaceOrder(strServer, strDist, strUser, strPwd, strPurchOrder, _
                                                         blnUseWS)
                    Case "GammaDist"
                        strReply = objExtGamma.PlaceOrder(strServer, strDist, strUser, strPwd, strPurchOrder, _
                                                          blnUseWS)
                End Select

                ' In web-service mode the reply must itself parse as XML before it is returned;
                ' otherwise a parse-error message is returned. An earlier error text is kept
                ' unless the call raised an error.
                If blnUseWS Then
                    If Err.Number = 0 And Len(strTranResult) = 0 Then
                        .loadXML(strReply)
                        If .parseError.errorCode = 0 Then
                            strTranResult = strReply
                        Else
                            strTranResult = "Error: Parse error '" & .parseError.reason & _
                                            "' in response document from " & strDist & "."
                        End If
                    ElseIf Err.Number <> 0 Then
                        strTranResult = "ERROR: " & Err.Description
                    End If
                Else
                    ' Outside web-service mode, the reply is returned as it is, or the call's
                    ' error description if the call raised one.
                    If Err.Number = 0 Then
                        strTranResult = strReply
                    Else
                        strTranResult = "ERROR: " & Err.Description
                    End If
                End If
            Else
                strTranResult = "Error: Parse error '" & .parseError.reason & _
                                "' in order document."
            End If
        End With

        ' ShipItems calls this method after storing the customer invoice in the PO row. The
        ' returned string is either the distributor's reply or text starting with Error or ERROR.
        SendPurchaseOrder = strTranResult
    End Function
End Class
