<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' RS232IO over the serial line COM9 (made by stubs/line.sh in the test's working folder) to the
''' board stand-in, which answers on board9 inside this process.
''' </summary>
Public Class SerialTests
    Implements IDisposable
    Const Com As Byte = 9
    ''' <summary>
    ''' Shared, so the board and its serving thread start once for the whole class and keep their
    ''' registers across tests; only Lost and Received are reset for each test.
    ''' </summary>
    Private Shared ReadOnly Board As Board = StartBoard()
    Private ReadOnly io As New ClassLibrary1.RS232IO()

    Private Shared Function StartBoard() As Board
        Dim started As New Board With {.Port0Input = &H5A, .Port2Input = &HA5, .Analog = {100, 1023, 512, 3, 700}}
        ' Background, so the endless Serve loop does not keep the test process alive after the
        ' last test.
        Dim thread As New Threading.Thread(Sub() started.Serve("board" & Com)) With {.IsBackground = True}
        thread.Start()
        Return started
    End Function

    Public Sub New()
        ' xUnit builds a new instance, and so a new control, for each test; this undoes a test
        ' that left the board silent, and clearing Received makes index 0 the first frame of this
        ' test.
        Board.Lost = False
        Board.Received.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit calls this after each test, so each test's control is stopped and disposed before
        ' the next test starts its own.
        io.StopIOConnection()
        io.Dispose()
    End Sub

    ''' <summary>Runs action, closing each message box that it opens, and returns their titles.</summary>
    Private Function Boxes(ByVal action As Action) As List(Of String)
        Dim titles As New List(Of String)
        Using timer As New Timer With {.Interval = 50}
            ' A WinForms timer ticks only while a message loop runs, as during a modal box, so
            ' each tick records and closes every open form and the blocked call can return.
            AddHandler timer.Tick, Sub()
                                       For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                           titles.Add(box.Text)
                                           box.Close()
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return titles
    End Function

    ''' <summary>StartIOConnection, showing no message, with P2.7 .. P2.0 plain inputs but for the modes given.</summary>
    Private Sub Start(Optional ByVal p2_5 As Byte = 1, Optional ByVal p2_4 As Byte = 1, Optional ByVal p2_3 As Byte = 1,
                      Optional ByVal p2_2 As Byte = 1, Optional ByVal p2_1 As Byte = 1, Optional ByVal p2_0 As Byte = 1)
        ' Wrapped in Assert.Empty, so any box fails the test; a start sends ten frames, which is
        ' why later checks begin at Sent(10).
        Assert.Empty(Boxes(Sub() io.StartIOConnection(Com, 1, 1, p2_5, p2_4, p2_3, p2_2, p2_1, p2_0)))
    End Sub

    Private Function Sent(ByVal from As Integer) As String()
        ' Frames received from index from on, counted from this test's first frame.
        Return Board.Received.Skip(from).ToArray()
    End Function

    <Fact>
    Public Sub StartConfiguresThePortsPwmAndServos()
        Assert.Empty(Boxes(Sub() io.StartIOConnection(Com, 0, 1, 2, 1, 0, 2, 2, 3)))
        ' The order is ping, TRIS0 to TRIS2, two PWM registers, then four servo registers. Only
        ' pins given 1 or 3 (P2.6, P2.4, P2.0) set TRIS2 bits, giving &H51. &H8000 appears only at
        ' &H52, &H74 and &H77, matching the mode-2 pins P2.1, P2.2 and P2.5.
        Assert.Equal({"#000000", "#3000FF", "#310000", "#320051", "#528000", "#530000",
                      "#748000", "#750000", "#760000", "#778000"}, Sent(0))
    End Sub

    <Fact>
    Public Sub StopEndsTheConnectionAndStartWorksAgain()
        Dim read As Byte
        Start()
        Assert.Empty(Boxes(Sub()
                               io.StopIOConnection()
                               io.WriteByteIOPort(1, 1)
                           End Sub))
        ' After the stop, the write shows no box and sends nothing, so the count stays at the ten
        ' start frames.
        Assert.Equal(10, Board.Received.Count)
        Start()
        Assert.Empty(Boxes(Sub() read = io.ReadByteIOPort(0)))
        ' Frame 10 is the ping of the second start.
        Assert.Equal("#000000", Board.Received(10))
        Assert.Equal(&H5A, read)
    End Sub

    <Fact>
    Public Sub OutputPortsBuildOnTheWrittenValue()
        Start()
        Assert.Empty(Boxes(Sub()
                               io.WriteByteIOPort(1, &H5)
                               io.WriteBitIOPort(1, 3, 1)
                               io.WriteBitIOPort(1, 2, 0)
                               io.ToggleBitIOPort(1, 0)
                               io.WriteByteIOPort(2, &HF)
                               io.WriteBitIOPort(2, 7, 1)
                               io.WriteBitIOPort(2, 0, 0)
                               io.ToggleBitIOPort(2, 1)
                           End Sub))
        ' Each bit call sends the whole port byte, built from the control's last written byte and
        ' not from a board read: &H05, set bit 3 gives &H0D, clear bit 2 gives &H09, toggle bit 0
        ' gives &H08.
        Assert.Equal({"#110005", "#11000D", "#110009", "#110008", "#12000F", "#12008F", "#12008E", "#12008C"}, Sent(10))
    End Sub

    <Fact>
    Public Sub InputPortsReadTheBoard()
        Dim bytes As New List(Of Byte)
        Assert.Empty(Boxes(Sub()
                               ' TRIS2 becomes &HF0, and the port 2 write is an eleventh frame,
                               ' hence Sent(11).
                               io.StartIOConnection(Com, 1, 1, 1, 1, 0, 0, 0, 0)
                               io.WriteByteIOPort(2, &H3)
                               bytes.Add(io.ReadByteIOPort(0))
                               bytes.Add(io.ReadBitIOPort(0, 1))
                               bytes.Add(io.ReadBitIOPort(0, 0))
                               bytes.Add(io.ReadByteIOPort(2))
                               bytes.Add(io.ReadBitIOPort(2, 5))
                               bytes.Add(io.ReadBitIOPort(2, 2))
                           End Sub))
        ' Port 2 reads (&H03 And Not &HF0) Or (&HA5 And &HF0) = &HA3, with bit 5 set and bit 2
        ' clear; &H5A has bit 1 set and bit 0 clear.
        Assert.Equal(New Byte() {&H5A, 1, 0, &HA3, 1, 0}, bytes)
        ' Bit reads send the same frame as byte reads, so the bit is picked from a whole-port
        ' read.
        Assert.Equal({"#200000", "#200000", "#200000", "#220000", "#220000", "#220000"}, Sent(11))
    End Sub

    <Fact>
    Public Sub AnalogChannelsReadTheBoard()
        Dim values As New List(Of Integer)
        Start()
        Assert.Empty(Boxes(Sub()
                               For channel As Byte = 0 To 4
                                   values.Add(io.ReadAnalogChannel(channel))
                               Next
                           End Sub))
        Assert.Equal(Board.Analog, values)
        ' Channel n is read at address &H60 + n.
        Assert.Equal({"#600000", "#610000", "#620000", "#630000", "#640000"}, Sent(10))
    End Sub

    <Fact>
    Public Sub PwmOutputsSendTheDutyOnceStarted()
        Start(p2_1:=2, p2_0:=2)
        Assert.Empty(Boxes(Sub()
                               io.PWM0_SetDutyCycleAsPercentage(50)
                               io.PWM0_Start()
                               io.PWM0_SetDutyCycleAs10bitValue(1020)
                               io.PWM0_Stop()
                               io.PWM1_SetDutyCycleAs10bitValue(3)
                               io.PWM1_Start()
                               io.PWM1_SetDutyCycleAsPercentage(25)
                               io.PWM1_Stop()
                           End Sub))
        ' A duty set while stopped sends nothing; Start sends it with bit 15 set, sets while
        ' running go out at once, and Stop resends it with bit 15 clear. 50% of 1020 is 510
        ' (&H1FE), so &H81FE; 25% is 255 (&HFF).
        Assert.Equal({"#5081FE", "#5083FC", "#5003FC", "#518003", "#5180FF", "#5100FF"}, Sent(10))
    End Sub

    <Fact>
    Public Sub ServoOutputsSendTheWidthOnceStarted()
        ' Mode 2 on P2.5 to P2.2 gives all four servo pins.
        Start(2, 2, 2, 2)
        Assert.Empty(Boxes(Sub()
                               io.SERVO0_SetPulse(1000)
                               io.SERVO0_Start()
                               io.SERVO0_SetPulse(2000)
                               io.SERVO0_Stop()
                               io.SERVO1_Start()
                               io.SERVO1_SetPulse(200)
                               io.SERVO1_Stop()
                               io.SERVO2_SetPulse(2800)
                               io.SERVO2_Start()
                               io.SERVO2_Stop()
                               io.SERVO3_Start()
                               io.SERVO3_SetPulse(1600)
                               io.SERVO3_Stop()
                           End Sub))
        ' The width in microseconds is sent with bit 15 while running: 1000 is &H3E8, so #7083E8.
        ' SERVO1 and SERVO3 start before any set and send 1500 (&H5DC).
        Assert.Equal({"#7083E8", "#7087D0", "#7007D0", "#7185DC", "#7180C8", "#7100C8",
                      "#728AF0", "#720AF0", "#7385DC", "#738640", "#730640"}, Sent(10))
    End Sub

    <Fact>
    Public Sub LostBoardStopsEveryCallUntilStartedAgain()
        Dim reads As New List(Of Integer)
        Start()
        Board.Lost = True
        ' An unanswered write shows one box titled just Error, unlike argument errors, whose title
        ' names the method.
        Assert.Equal({"Error"}, Boxes(Sub() io.WriteByteIOPort(1, 1)))
        Board.Lost = False
        Assert.Empty(Boxes(Sub()
                               io.WriteByteIOPort(1, 2)
                               reads.Add(io.ReadByteIOPort(0))
                               reads.Add(io.ReadAnalogChannel(1))
                           End Sub))
        Start()
        Assert.Empty(Boxes(Sub() reads.Add(io.ReadByteIOPort(0))))
        ' Until the next start, calls show nothing, send nothing and reads return 0; the lost
        ' write and the new ping are the only frames after the first start.
        Assert.Equal({0, 0, &H5A}, reads)
        Assert.Equal({"#110001", "#000000"}, Sent(10).Take(2))
    End Sub

    <Fact>
    Public Sub PortBitAndValueOutOfRangeSendNothing()
        Start()
        ' Each refused argument gives one box naming its method: port 0 written, bit 8, bit value
        ' 2, port 3, port 1 read, channel 5.
        Assert.Equal({"Error: WriteByteIOPort", "Error: WriteBitIOPort", "Error: WriteBitIOPort",
                      "Error: ToggleBitIOPort", "Error: ReadByteIOPort", "Error: ReadBitIOPort",
                      "Error: ReadAnalogChannel"},
                     Boxes(Sub()
                               io.WriteByteIOPort(0, 1)
                               io.WriteBitIOPort(2, 8, 1)
                               io.WriteBitIOPort(1, 0, 2)
                               io.ToggleBitIOPort(3, 0)
                               io.ReadByteIOPort(1)
                               io.ReadBitIOPort(0, 8)
                               io.ReadAnalogChannel(5)
                           End Sub))
        ' Refused calls send no frame.
        Assert.Empty(Sent(10))
    End Sub

    <Fact>
    Public Sub PinsNotConfiguredSendNothing()
        ' P2.2 and P2.1 are plain inputs, so SERVO0 and PWM0 calls are refused, SERVO0_Stop
        ' included.
        Start(2, 2, 2, 1, 1, 2)
        Assert.Equal({"Error: PWM0_Start", "Error: PWM0_SetDutyCycleAsPercentage", "Error: SERVO0_SetPulse", "Error: SERVO0_Stop"},
                     Boxes(Sub()
                               io.PWM0_Start()
                               io.PWM0_SetDutyCycleAsPercentage(10)
                               io.SERVO0_SetPulse(1500)
                               io.SERVO0_Stop()
                           End Sub))
        Assert.Empty(Sent(10))
    End Sub

    <Fact>
    Public Sub DutyAndWidthOutOfRangeKeepTheStoredValue()
        Start(p2_2:=2, p2_1:=2)
        ' Limits are 0 to 100 percent, 0 to 1020 for the 10-bit value and 200 to 2800
        ' microseconds.
        Assert.Equal({"Error: PWM0_SetDutyCycleAsPercentage", "Error: PWM0_SetDutyCycleAs10bitValue",
                      "Error: SERVO0_SetPulse", "Error: SERVO0_SetPulse"},
                     Boxes(Sub()
                               io.PWM0_SetDutyCycleAsPercentage(101)
                               io.PWM0_SetDutyCycleAs10bitValue(1021)
                               io.SERVO0_SetPulse(199)
                               io.SERVO0_SetPulse(2801)
                           End Sub))
        Assert.Empty(Sent(10))
        Assert.Empty(Boxes(Sub()
                               io.PWM0_Start()
                               io.SERVO0_Start()
                           End Sub))
        ' Refused values leave the stored ones, so the starts send the defaults 510 (&H1FE) and
        ' 1500 (&H5DC).
        Assert.Equal({"#5081FE", "#7085DC"}, Sent(10))
    End Sub

    <Fact>
    Public Sub StartRefusesAMissingPortASilentBoardAndASecondStart()
        Assert.Equal({"Error: StartIOConnection"}, Boxes(Sub() io.StartIOConnection(Com - 1, 1, 1, 1, 1, 1, 1, 1, 1)))
        ' No frame reaches the board through COM8.
        Assert.Empty(Sent(0))
        Board.Lost = True
        Assert.Equal({"Error: StartIOConnection"}, Boxes(Sub() io.StartIOConnection(Com, 1, 1, 1, 1, 1, 1, 1, 1)))
        ' With the board silent, the start sends only its ping and then gives up.
        Assert.Equal({"#000000"}, Sent(0))
        Board.Lost = False
        Start(p2_1:=2)
        Assert.Equal({"Error: StartIOConnection"}, Boxes(Sub() io.StartIOConnection(Com, 1, 1, 1, 1, 1, 1, 1, 1)))
        Assert.Empty(Boxes(Sub() io.PWM0_Start()))
        ' The second start is refused and the first connection keeps working: frame 0 is the
        ' unanswered ping and frames 1 to 10 the good start, so PWM0's start is frame 11.
        Assert.Equal({"#5081FE"}, Sent(11))
    End Sub
End Class
