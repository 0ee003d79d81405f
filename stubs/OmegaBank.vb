' Stand-in for OmegaBank, the card processor (billing): its COM component (OmegaBank.clsOmegaBank)
' and its web services, local and remote. It answers unpaid unless a test's own call sets Approve.
Public MustInherit Class OmegaBankStandIn

    ' Set only by a test's own call; nothing else sets it
    Public Shared Property Approve As Boolean

    ' Answers "text (status) TRID digits ": status 32 and a new transaction number when approved;
    ' an error text for a card number that isn't 13 to 19 digits
    Public Function ChargeOrCredit(ByVal strServer As String, ByVal strUser As String, ByVal strPwd As String,
                                   ByVal lngMerchant As Integer, ByVal lngOrderID As Integer, ByVal strCardNumber As String,
                                   ByVal lngTransID As Integer, ByVal decAmount As Decimal, ByVal blnComplete As Boolean,
                                   ByVal blnCredit As Boolean, ByVal blnUseWS As Boolean) As String
        If Len(strCardNumber) < 13 Or Len(strCardNumber) > 19 Or strCardNumber Like "*[!0-9]*" Then
            Return "Error: invalid card number "
        End If
        If Approve Then Return "Approved (32) TRID " & Random.Shared.Next(1000000, 10000000) & " "
        Return "Declined (33) TRID " & lngTransID & " "
    End Function
End Class

Namespace OmegaBank
    Public Class clsOmegaBank : Inherits OmegaBankStandIn : End Class
End Namespace
Namespace GaldaLio.OmegaWS
    Public Class OmegaBank : Inherits OmegaBankStandIn : End Class
End Namespace
Namespace GaldaLio.OmegaWSRem
    Public Class OmegaBank : Inherits OmegaBankStandIn : End Class
End Namespace
