' Stand-in for UPS's rate service: an HTTP listener on a loopback address that answers
' GET /?service=GND&zip=NNNNN&weight=N with the ground charge, computed from the ZIP code and weight.
Imports System.Net

Public NotInheritable Class UpsRateStandIn
    Private Shared listener As HttpListener

    ' Starts the listener once and answers its address
    Public Shared Function Start() As String
        If listener Is Nothing Then
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim intPort = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            listener = New HttpListener
            listener.Prefixes.Add("http://127.0.0.1:" & intPort & "/")
            listener.Start()
            Threading.Tasks.Task.Run(AddressOf Serve)
        End If
        Return listener.Prefixes.First()
    End Function

    ' Zone 2 to 6 by the ZIP code's first digit; 6.50 plus 0.35 a pound a zone
    Public Shared Function GroundCharge(ByVal strZip As String, ByVal intWeight As Integer) As Decimal
        Dim intZone = 2 + CInt(Val(Left(strZip, 1))) \ 2
        Return 6.5D + 0.35D * intZone * intWeight
    End Function

    Private Shared Sub Serve()
        Do
            Dim ctx = listener.GetContext()
            Dim query = ctx.Request.QueryString
            Dim strAnswer As String
            If query("service") = "GND" And IsNumeric(query("weight")) And Len(query("zip")) = 5 Then
                strAnswer = GroundCharge(query("zip"), CInt(query("weight"))).ToString(Globalization.CultureInfo.InvariantCulture)
            Else
                ctx.Response.StatusCode = 400
                strAnswer = "Error: service GND, a 5-digit zip and a weight are needed"
            End If
            Dim bytes = Text.Encoding.UTF8.GetBytes(strAnswer)
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub
End Class
