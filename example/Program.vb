' Runs GaldaLio's jobs against the database that stubs/db.sh starts
Module Program
    Private Const Server As String = "localhost", Login As String = "galdalio", Pwd As String = "galdalio"

    Function Main(ByVal args As String()) As Integer
        ' Flags are matched anywhere in the arguments, and the words left over are the command and
        ' its operands, so flags may come before or after them.
        Dim blnWS = args.Contains("--ws"), blnMiraLix = args.Contains("--miralix"), blnUPS = args.Contains("--ups")
        Dim astrArgs = args.Where(Function(a) Not a.StartsWith("--")).ToArray()
        Dim objFulfill As New GaldaLio.clsFulfillOrder
        If blnUPS Then Environment.SetEnvironmentVariable("UPS_RATE_URL", UpsRateStandIn.Start())

        Select Case If(astrArgs.Length > 0, astrArgs(0), "")
            Case "check", "commit"
                ' This needs the command plus whole SKU/QTY pairs: "check A 2 B 1" has length 5,
                ' which gives 2 items and an array with rows 0 to 2.
                If astrArgs.Length >= 3 And astrArgs.Length Mod 2 = 1 Then
                    ' one spare row, as CheckOrCommit expects
                    Dim astrItems(astrArgs.Length \ 2, 3) As String
                    For i = 0 To astrArgs.Length \ 2 - 1
                        astrItems(i, 0) = astrArgs(2 * i + 1)
                        astrItems(i, 1) = astrArgs(2 * i + 2)
                    Next
                    Console.WriteLine("Result: " & objFulfill.CheckOrCommit(Server, Login, Pwd, astrItems,
                                                      astrArgs(0) = "commit", blnWS, blnMiraLix, False))
                    ' CheckOrCommit fills columns 2 and 3 for each item, and the spare row is not
                    ' printed.
                    For i = 0 To astrArgs.Length \ 2 - 1
                        Console.WriteLine($"{astrItems(i, 0)} x {astrItems(i, 1)}: {astrItems(i, 2)}, weight {astrItems(i, 3)}")
                    Next
                    Return 0
                End If
            Case "ship"
                If astrArgs.Length = 3 Then
                    Console.WriteLine(objFulfill.ShipItems(Server, Login, Pwd, Server, Login, Pwd, "localhost", "merchant",
                                      "secret", "", CInt(astrArgs(1)), astrArgs(2), blnUPS, blnWS, blnMiraLix, False))
                    Return 0
                End If
        End Select
        ' Execution reaches this line for an unknown command or a wrong operand count.
        Console.WriteLine("usage: check SKU QTY [SKU QTY ...] | commit SKU QTY [SKU QTY ...] | ship ORDERID CARDNUMBER" _
                          & "  [--ws] [--miralix] [--ups]")
        Return 1
    End Function
End Module
