' Each test runs T101_dll on one end of a socat pseudo-terminal pair and plays the board on the other.
' The tests of one class run one after another, so the capture of standard error does not race.
Public Class T101Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temporary folder for the two socat links, and Dispose
    ''' deletes it.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory("t101").FullName
    Private ReadOnly Socat As Process
    Private ReadOnly Board As SerialPort
    Private ReadOnly Relay As New CyreVel.T101_dll

    ''' <summary>
    ''' A frame starts with 16, its third byte is its length, its fifth a command code, and its last
    ''' two bytes are the high and low bytes of the sum of all earlier bytes: 16+07+FF+05 = 0x121,
    ''' giving 01 21.
    ''' </summary>
    Private Const ModelRequest = "16 00 07 FF 05 01 21"
    Private Const ModelReply = "16 00 08 00 06 11 00 35"
    Private Const InputRequest = "16 00 07 FF 03 01 1F"
    Private Const InputsOn1_3_4 = "16 00 0F 00 04 01 00 01 01 00 00 00 00 00 2C"
    Private Const AllOff = "16 00 0F FF 02 00 00 00 00 00 00 00 00 01 26"

    Public Sub New()
        ' The two link names appear only once socat has made the pseudo-terminals, so the
        ' constructor waits for them.
        Socat = Process.Start("socat", $"pty,raw,echo=0,link={Folder}/lib pty,raw,echo=0,link={Folder}/board")
        WaitUntil(Function() File.Exists(Folder & "/lib") AndAlso File.Exists(Folder & "/board"))
        ' With the five-second timeout a missing frame fails the test instead of blocking it.
        Board = New SerialPort(Folder & "/board", 115200) With {.ReadTimeout = 5000}
        Board.Open()
        Relay.PortName = Folder & "/lib"
    End Sub

    ''' <summary>
    ''' The library and board close their ends before socat is killed, and the folder holding the
    ''' links goes last.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Relay.Disconnect()
        Board.Close()
        Socat.Kill()
        Socat.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub

    ' Waits at most five seconds for the condition.
    Private Shared Sub WaitUntil(condition As Func(Of Boolean))
        Dim deadline = Date.Now.AddSeconds(5)
        ' When the deadline passes, this returns quietly and the caller's assertion reports the
        ' failure.
        While Not condition() AndAlso Date.Now < deadline
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Private Sub Send(frame As String)
        Dim bytes = Convert.FromHexString(frame.Replace(" ", ""))
        Board.Write(bytes, 0, bytes.Length)
    End Sub

    ' The next frame the library sent, its third byte giving its length.
    Private Function NextFrame() As String
        Dim frame As New List(Of Byte)
        Do
            ' This throws TimeoutException when no byte arrives within the board's ReadTimeout.
            frame.Add(CByte(Board.ReadByte()))
        Loop Until frame.Count >= 3 AndAlso frame.Count = frame(2)
        Return BitConverter.ToString(frame.ToArray()).Replace("-", " ")
    End Function

    ' Connects and answers the model request, leaving the input request unread.
    Private Sub Start()
        Assert.True(Relay.Connect())
        Assert.Equal(ModelRequest, NextFrame())
        Send(ModelReply)
        Assert.Equal(InputRequest, NextFrame())
    End Sub

    Private Sub AssertInputs(ParamArray states As Boolean())
        Assert.Equal(states, {Relay.ReadInput_1(), Relay.ReadInput_2(), Relay.ReadInput_3(), Relay.ReadInput_4()})
    End Sub

    <Fact>
    Public Sub ConnectSendsModelRequestAndFailsOnMissingPort()
        Assert.True(Relay.Connect())
        Assert.Equal(ModelRequest, NextFrame())
        Dim missing As New CyreVel.T101_dll With {.PortName = Folder & "/none"}
        ' Connect reports False rather than throwing when the port cannot be opened.
        Assert.False(missing.Connect())
    End Sub

    <Fact>
    Public Sub EachReplyGetsOneFrameAlternatingInputRequestAndOutputFrame()
        Start()
        ' Each board reply draws exactly one frame, and the library alternates between the output
        ' frame and the input request.
        For i = 1 To 2
            Send(InputsOn1_3_4)
            Assert.Equal(AllOff, NextFrame())
            Send(InputsOn1_3_4)
            Assert.Equal(InputRequest, NextFrame())
        Next
    End Sub

    <Fact>
    Public Sub InputReplySetsInputsUnlessItsBccFails()
        Start()
        Send(InputsOn1_3_4)
        Assert.Equal(AllOff, NextFrame())
        AssertInputs(True, False, True, True)
        ' The payload differs from InputsOn1_3_4 but the BCC does not: 16+0F+04+01 = 0x2A, not
        ' 0x2C, so the reply is dropped.
        Send("16 00 0F 00 04 00 01 00 00 00 00 00 00 00 2C")
        NextFrame()
        AssertInputs(True, False, True, True)
        Relay.Disconnect()
        ' Disconnect clears every input.
        AssertInputs(False, False, False, False)
    End Sub

    <Fact>
    Public Sub WrittenOutputGoesWithTheNextOutputFrame()
        Start()
        Assert.True(Relay.WriteOutput_2(True))
        Send(InputsOn1_3_4)
        ' Output 2 sets the sixth byte, which raises the BCC from 01 26 to 01 27.
        Assert.Equal("16 00 0F FF 02 00 01 00 00 00 00 00 00 01 27", NextFrame())
        Assert.False(Relay.WriteOutput_2(False))
        Send(InputsOn1_3_4)
        ' This frame is an input request, so the following reply draws the next output frame.
        NextFrame()
        Send(InputsOn1_3_4)
        Assert.Equal(AllOff, NextFrame())
    End Sub

    <Fact>
    Public Sub ResetSendsAllOffAndClearsTheOutputs()
        Start()
        Relay.WriteOutput_1(True)
        Send(InputsOn1_3_4)
        Assert.Equal("16 00 0F FF 02 01 00 00 00 00 00 00 00 01 27", NextFrame())
        Assert.True(Relay.Reset())
        ' Reset sends command 01, whose BCC is 16+07+FF+01 = 0x11D.
        Assert.Equal("16 00 07 FF 01 01 1D", NextFrame())
        Send(InputsOn1_3_4)
        Assert.Equal(InputRequest, NextFrame())
        Send(InputsOn1_3_4)
        ' After the reset, the output frame is all off again.
        Assert.Equal(AllOff, NextFrame())
        Relay.Disconnect()
        Assert.False(Relay.Reset())
    End Sub

    <Fact>
    Public Sub DisconnectThenConnectAgain()
        Start()
        Send(InputsOn1_3_4)
        NextFrame()
        Assert.True(Relay.Disconnect())
        Assert.False(Relay.ReadInput_1())
        Assert.True(Relay.Connect())
        Assert.Equal(ModelRequest, NextFrame())
    End Sub

    <Fact>
    Public Sub ActivityTurnsOnAfterTenReplies()
        Start()
        ' The model reply in Start counts as the first reply, so this loop brings the count to
        ' nine.
        For i = 2 To 9
            Send(InputsOn1_3_4)
            NextFrame()
        Next
        Assert.False(Relay.Activity)
        Send(InputsOn1_3_4)
        NextFrame()
        ' Activity may change after the frame has been read, hence the wait.
        WaitUntil(Function() Relay.Activity)
        Assert.True(Relay.Activity)
    End Sub

    <Fact>
    Public Sub PortSettingsConvertAndReachThePort()
        Relay.BaudRate = "9600"
        Relay.DataBits = 8
        Relay.Parity = 0
        Relay.StopBits = 1
        Relay.Handshake = 0
        Assert.True(Relay.Connect())
        ' stty reads the speed of the library's end, which shows that BaudRate reached the port.
        Dim stty = Process.Start(New ProcessStartInfo("stty", $"-F {Folder}/lib speed") With {.RedirectStandardOutput = True})
        Assert.Equal("9600", stty.StandardOutput.ReadToEnd().Trim())
        Assert.Throws(Of InvalidCastException)(Sub() Relay.BaudRate = "fast")
    End Sub

    <Fact>
    Public Sub OtherModelIsReportedAndInputsStayOff()
        Dim errors As New StringWriter
        ' Standard error is captured to catch the model message and is restored in Finally even
        ' when an assertion fails.
        Dim standardError = Console.Error
        Console.SetError(errors)
        Try
            Assert.True(Relay.Connect())
            NextFrame()
            ' Model byte 12 instead of 11; the BCC is recomputed to 36.
            Send("16 00 08 00 06 12 00 36")
            Assert.Equal(InputRequest, NextFrame())
            Send("16 00 0F 00 04 01 00 00 00 00 00 00 00 00 2A")
            Assert.Equal(AllOff, NextFrame())
            ' Input 1 was on in the reply, yet it stays off after a model mismatch.
            Assert.False(Relay.ReadInput_1())
        Finally
            Console.SetError(standardError)
        End Try
        Assert.Contains("Model error!!!", errors.ToString())
    End Sub

    <Fact>
    Public Sub FrameThatCannotBeSentEndsTheConnection()
        Start()
        Send(InputsOn1_3_4)
        NextFrame()
        Relay.Disconnect()
        ' With XOnXOff the board's XOFF (13) stops the library's output: the poll's next frame times out.
        Relay.Handshake = Handshake.XOnXOff
        Assert.True(Relay.Connect())
        NextFrame()
        ' The trailing 13 is XOFF.
        Send(InputsOn1_3_4 & " 13")
        ' The failed send ends the connection, which clears the inputs.
        WaitUntil(Function() Not Relay.ReadInput_1())
        Assert.False(Relay.ReadInput_1())
        Assert.False(Relay.Connect())
        Send("11") ' XON
        Assert.True(Relay.Connect())
        Assert.Equal(ModelRequest, NextFrame())
        ' A cut cable fails Reset's own write.
        Socat.Kill()
        Socat.WaitForExit()
        Assert.False(Relay.Reset())
    End Sub

End Class
