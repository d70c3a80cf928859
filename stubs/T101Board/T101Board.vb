' Stand-in for a USB-T101 relay board, for trying the library where no board is attached.
' Start: dotnet run --project stubs/T101Board -- PORT [INPUTS], PORT being the board end of a socat
' pseudo-terminal pair and INPUTS eight 0/1 digits; a line of eight 0/1 digits on standard input
' sets the inputs. It answers each frame whose BCC matches and prints its relays when they change.
Module T101Board

    Private Inputs(7) As Byte
    Private Relays(7) As Byte

    Sub Main(args As String())
        If args.Length > 1 Then SetInputs(args(1))
        Dim port As New SerialPort(args(0), 115200)
        port.Open()
        Task.Run(Sub()
                     Dim line = Console.ReadLine()
                     While line IsNot Nothing
                         SetInputs(line.Trim())
                         line = Console.ReadLine()
                     End While
                 End Sub)
        Dim received As New List(Of Byte)
        Dim chunk(255) As Byte
        Do
            Dim count = port.Read(chunk, 0, chunk.Length)
            received.AddRange(chunk.Take(count))
            Do
                Dim start = received.IndexOf(&H16)
                If start < 0 Then start = received.Count
                received.RemoveRange(0, start)
                If received.Count < 3 OrElse received.Count < received(2) Then Exit Do
                If received(2) < 7 Then
                    received.RemoveAt(0)
                    Continue Do
                End If
                Dim frame = received.GetRange(0, received(2)).ToArray()
                received.RemoveRange(0, frame.Length)
                Dim reply = Answer(frame)
                If reply IsNot Nothing Then port.Write(reply, 0, reply.Length)
            Loop
        Loop
    End Sub

    Private Sub SetInputs(digits As String)
        If digits.Length = 8 AndAlso digits.All(Function(c) c = "0"c OrElse c = "1"c) Then
            Inputs = digits.Select(Function(c) CByte(AscW(c) - AscW("0"c))).ToArray()
        End If
    End Sub

    ' The reply to a frame, or Nothing when its BCC does not match.
    Private Function Answer(frame As Byte()) As Byte()
        If Sum(frame, frame.Length - 2) <> frame(frame.Length - 2) * 256 + frame(frame.Length - 1) Then Return Nothing
        Select Case frame(4)
            Case 5
                Return {&H16, 0, 8, 0, 6, &H11, 0, &H35}
            Case 3
                Return Framed(4, Inputs)
            Case 2, 1
                Dim states(7) As Byte
                If frame(4) = 2 Then Array.Copy(frame, 5, states, 0, 8)
                If Not states.SequenceEqual(Relays) Then
                    Relays = states
                    Console.WriteLine("relays: " & String.Concat(Relays))
                End If
                Return Framed(2, Relays)
        End Select
        Return Nothing
    End Function

    Private Function Framed(code As Byte, states As Byte()) As Byte()
        Dim frame = New Byte() {&H16, 0, &HF, 0, code}.Concat(states).Concat(New Byte(1) {}).ToArray()
        Dim bcc = Sum(frame, 13)
        frame(13) = bcc \ 256
        frame(14) = bcc Mod 256
        Return frame
    End Function

    Private Function Sum(frame As Byte(), count As Integer) As Integer
        Return frame.Take(count).Sum(Function(b) CInt(b))
    End Function

End Module
