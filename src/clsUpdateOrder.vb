Option Strict Off
Option Explicit On

Imports ADODB

Friend Class clsUpdateOrder

    Public Function UpdateOrderStatus(ByVal strServer As String, ByVal strUser As String, ByVal strPwd As String, _
                                      ByVal lngOrderID As Integer, ByVal intStatusID As Short, _
                                      ByVal strMessage As String, ByVal lngOption As Integer) As Short
        ' Sets the order's StatusID, LastStatusUpdate and LastStatusMessage in IXVERA_Cust
        ' (lngOption is passed 0 and not used)
        ' Returns the number of rows changed, -1 if error

        Dim cnnCust As New Connection, cmdUpdate As New Command
        Dim lngRecsAffected As Integer

        On Error GoTo UpdateError

        ' Each call opens its own connection to IXVERA_Cust on the given server and closes it
        ' before returning.
        cnnCust.Open("Provider=SQLOLEDB;Data Source=" & strServer & ";Initial Catalog=IXVERA_Cust;UID=" _
                     & strUser & ";PWD=" & strPwd)
        With cmdUpdate
            .ActiveConnection = cnnCust
            .CommandText = "UPDATE Orders SET StatusID = ?, LastStatusUpdate = ?, LastStatusMessage = ? WHERE OrderID = ?"
            ' The values fill the four ? marks in order, and the time goes as text in the current
            ' culture's format; lngRecsAffected is 0 when no order has that ID.
            .Execute(lngRecsAffected, New Object() {intStatusID, CStr(Now), strMessage, lngOrderID})
        End With
        UpdateOrderStatus = lngRecsAffected
        cnnCust.Close()
        Exit Function
UpdateError:
        UpdateOrderStatus = -1
        ' Open itself may be the step that failed, so the connection is closed only if it is open.
        If cnnCust.State = ObjectStateEnum.adStateOpen Then cnnCust.Close()
    End Function
End Class
