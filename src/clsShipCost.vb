Option Strict Off
Option Explicit On

Friend Class clsShipCost

    Public Function GetUpsCost(ByVal strService As String, ByVal strZipCode As String, ByVal intWeight As Short) As String
        ' Asks the UPS rate service at the address in the setting UPS_RATE_URL for the charge
        ' Returns the charge as text, or an error text (whose Val is 0) on failure

        Dim objHttp As New System.Net.Http.HttpClient

        On Error GoTo ShipCostError

        GetUpsCost = objHttp.GetStringAsync(Environ("UPS_RATE_URL") & "?service=" & Uri.EscapeDataString(strService) _
                                            & "&zip=" & Uri.EscapeDataString(strZipCode) & "&weight=" & intWeight).Result
        Exit Function
ShipCostError:
        GetUpsCost = "Error: " & Err.Description
    End Function
End Class
