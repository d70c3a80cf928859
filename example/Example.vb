' A caller of T101_dll: dotnet run --project example -- PORT [BAUD], then one command a line:
' on N, off N (N from 1 to 4), inputs, reset, quit.
Module Example

    Sub Main(args As String())
        ' The BaudRate setter converts the text argument; a value such as "fast" throws
        ' InvalidCastException.
        Dim relay As New T101_dll With {.PortName = args(0)}
        If args.Length > 1 Then relay.BaudRate = args(1)
        Console.WriteLine("Connect: " & relay.Connect())
        Dim line = Console.ReadLine()
        While line IsNot Nothing AndAlso line.Trim() <> "quit"
            Dim words = line.Trim().Split(" "c)
            ' Only the first word picks the command; any other word is ignored without output.
            Select Case words(0)
                Case "on", "off"
                    Dim state = words(0) = "on"
                    ' The last word picks the relay, so a bare "on" or "off" matches no case and
                    ' prints nothing.
                    Select Case words.Last()
                        Case "1" : Console.WriteLine(relay.WriteOutput_1(state))
                        Case "2" : Console.WriteLine(relay.WriteOutput_2(state))
                        Case "3" : Console.WriteLine(relay.WriteOutput_3(state))
                        Case "4" : Console.WriteLine(relay.WriteOutput_4(state))
                    End Select
                Case "inputs"
                    Console.WriteLine($"inputs: {relay.ReadInput_1()} {relay.ReadInput_2()} {relay.ReadInput_3()} {relay.ReadInput_4()}")
                    Console.WriteLine("activity: " & relay.Activity)
                Case "reset"
                    Console.WriteLine(relay.Reset())
            End Select
            line = Console.ReadLine()
        End While
        ' Reached on "quit" or at the end of standard input.
        relay.Disconnect()
    End Sub

End Module
