' Stand-in for the distributors Alpha, Beta and Gamma: their COM components (AlphaDist, BetaDist,
' GammaDist) and their web services, local (GaldaLio.*WS) and remote (GaldaLio.*WSRem). One shared
' piece reads and writes each distributor's own database in MariaDB; the nine classes are thin.
Imports MySqlConnector

Public MustInherit Class DistributorStandIn

    ' Answers the SKU's quantity in stock: XML with a QuantityInStock element for a web service,
    ' else text that ends in InStock=n
    Public Function CheckStock(ByVal strServer As String, ByVal strDatabase As String, ByVal strUser As String,
                               ByVal strPwd As String, ByVal strSKU As String, ByVal blnUseWS As Boolean) As String
        Dim intStock As Integer
        Using cnn = Connect(strServer, strDatabase, strUser, strPwd),
              cmd As New MySqlCommand("SELECT QuantityInStock FROM Inventory WHERE SKU = @sku", cnn)
            cmd.Parameters.AddWithValue("@sku", strSKU)
            intStock = CInt(If(cmd.ExecuteScalar(), 0))
        End Using
        If blnUseWS Then
            Return "<StockCheck><SKU>" & Security.SecurityElement.Escape(strSKU) & "</SKU><QuantityInStock>" _
                   & intStock & "</QuantityInStock></StockCheck>"
        End If
        Return "SKU=" & strSKU & " InStock=" & intStock
    End Function

    ' Stores the purchase order and answers with its number: in XML, an OrderID element, for a web service
    Public Function PlaceOrder(ByVal strServer As String, ByVal strDatabase As String, ByVal strUser As String,
                               ByVal strPwd As String, ByVal strPurchOrder As String, ByVal blnUseWS As Boolean) As String
        Using cnn = Connect(strServer, strDatabase, strUser, strPwd),
              cmd As New MySqlCommand("INSERT INTO Orders (PurchaseOrder) VALUES (@po)", cnn)
            cmd.Parameters.AddWithValue("@po", strPurchOrder)
            cmd.ExecuteNonQuery()
            If blnUseWS Then Return "<OrderReceived><OrderID>" & cmd.LastInsertedId & "</OrderID></OrderReceived>"
            Return CStr(cmd.LastInsertedId)
        End Using
    End Function

    Private Shared Function Connect(ByVal strServer As String, ByVal strDatabase As String, ByVal strUser As String,
                                    ByVal strPwd As String) As MySqlConnection
        Dim cnn As New MySqlConnection(New MySqlConnectionStringBuilder With {.Server = strServer,
            .Database = strDatabase, .UserID = strUser, .Password = strPwd}.ConnectionString)
        cnn.Open()
        Return cnn
    End Function
End Class

Namespace AlphaDist
    Public Class clsAlphaDist : Inherits DistributorStandIn : End Class
End Namespace
Namespace BetaDist
    Public Class clsBetaDist : Inherits DistributorStandIn : End Class
End Namespace
Namespace GammaDist
    Public Class clsGammaDist : Inherits DistributorStandIn : End Class
End Namespace
Namespace GaldaLio.AlphaWS
    Public Class AlphaDist : Inherits DistributorStandIn : End Class
End Namespace
Namespace GaldaLio.AlphaWSRem
    Public Class AlphaDist : Inherits DistributorStandIn : End Class
End Namespace
Namespace GaldaLio.BetaWS
    Public Class BetaDist : Inherits DistributorStandIn : End Class
End Namespace
Namespace GaldaLio.BetaWSRem
    Public Class BetaDist : Inherits DistributorStandIn : End Class
End Namespace
Namespace GaldaLio.GammaWS
    Public Class GammaDist : Inherits DistributorStandIn : End Class
End Namespace
Namespace GaldaLio.GammaWSRem
    Public Class GammaDist : Inherits DistributorStandIn : End Class
End Namespace
