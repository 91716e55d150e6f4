' Drives an IO controller board over a serial port with a seven-character ASCII protocol: each
' request is '#' plus three two-digit hex fields (request ID, high data byte, low data byte), and
' each request is followed at once by reading one seven-character reply. StartIOConnection must
' run first. It opens the COM port at 19200 baud and sends a ping, and the ping's reply is the
' only thing that sets m_connected. It then programs the port directions, the port 2 pin functions
' and the PWM and servo enable flags. All the IO, PWM and servo methods check m_connected first
' and do nothing when it is false; ReadPacket decodes replies into private fields that the read
' methods return, while output ports, duty cycles and pulse widths are kept here as shadow values
' and always sent whole.
Imports System.IO.Ports

''' <summary>
''' Each request and its reply use SerialPort1 back to back with no locking, so two threads calling
''' these methods at once could read each other's replies.
''' </summary>
Public Class RS232IO

#Region " REQUEST IDs "
    'THESE REQUEST IDs SHOULD NOT BE CHANGED !!
    Const UART_ID_Ping As Byte = &H0
    ''' <summary>
    ''' IDs group by high nibble: &amp;H1x writes output ports, &amp;H2x reads ports, &amp;H3x sets
    ''' pin directions, &amp;H4x is the frequency counters, &amp;H5x PWM, &amp;H6x analog channels
    ''' and &amp;H7x servos, with the low nibble mostly picking the channel. ReadPacket matches
    ''' reply addresses as two-character text, so a new reply ID also needs a Case string there.
    ''' </summary>
    Const UART_ID_ONLINE_READY As Byte = &H1
    Const UART_ID_WRITE_PORT0 As Byte = &H10
    Const UART_ID_WRITE_PORT1 As Byte = &H11
    Const UART_ID_WRITE_PORT2 As Byte = &H12
    Const UART_ID_WRITE_PORT10 As Byte = &H13
    Const UART_ID_READ_PORT0 As Byte = &H20
    Const UART_ID_READ_PORT1 As Byte = &H21
    Const UART_ID_READ_PORT2 As Byte = &H22
    Const UART_ID_READ_PORT10 As Byte = &H23
    Const UART_ID_WRITE_TRIS0 As Byte = &H30
    Const UART_ID_WRITE_TRIS1 As Byte = &H31
    Const UART_ID_WRITE_TRIS2 As Byte = &H32
    Const UART_ID_READ_F_Cntr0 As Byte = &H40
    Const UART_ID_READ_F_Cntr1 As Byte = &H41
    Const UART_ID_WRITE_F_TBS As Byte = &H42
    ''' <summary>
    ''' Reply-only IDs: ReadPacket turns a reply with one of these addresses into -1 in the matching
    ''' frequency counter field, so -1 there means the board answered with an error rather than a
    ''' count.
    ''' </summary>
    Const UART_ID_ERR_F_Cntr0 As Byte = &H4E
    Const UART_ID_ERR_F_Cntr1 As Byte = &H4F
    Const UART_ID_PWM1_CONFIG As Byte = &H50
    Const UART_ID_PWM2_CONFIG As Byte = &H51
    Const UART_ID_PWM1_ENABLE As Byte = &H52
    Const UART_ID_PWM2_ENABLE As Byte = &H53
    Const UART_ID_READ_AN_0 As Byte = &H60
    Const UART_ID_READ_AN_1 As Byte = &H61
    Const UART_ID_READ_AN_2 As Byte = &H62
    Const UART_ID_READ_AN_3 As Byte = &H63
    Const UART_ID_READ_AN_4 As Byte = &H64
    Const UART_ID_SERVO0_CONFIG As Byte = &H70
    Const UART_ID_SERVO1_CONFIG As Byte = &H71
    Const UART_ID_SERVO2_CONFIG As Byte = &H72
    Const UART_ID_SERVO3_CONFIG As Byte = &H73
    Const UART_ID_SERVO0_ENABLE As Byte = &H74
    Const UART_ID_SERVO1_ENABLE As Byte = &H75
    Const UART_ID_SERVO2_ENABLE As Byte = &H76
    Const UART_ID_SERVO3_ENABLE As Byte = &H77
#End Region


#Region " RS232IO executable (v3.0.0 or higher) "
    ''' <summary>
    ''' Shadow port values. m_Port0 is changed only by read replies. m_Port1 is changed only by the
    ''' write methods here, and every write sends the whole byte built from it. m_Port2 is changed
    ''' by both reads and writes.
    ''' </summary>
    Private m_Port0 As Byte
    Private m_Port1 As Byte
    Private m_Port2 As Byte
    ''' <summary>
    ''' Last analog readings decoded by ReadPacket from a reply's two data bytes; a read method
    ''' returns whatever is here after its reply, so a lost reply returns the previous reading.
    ''' </summary>
    Private m_Analog0 As Integer
    Private m_Analog1 As Integer
    Private m_Analog2 As Integer
    Private m_Analog3 As Integer
    Private m_Analog4 As Integer
    ''' <summary>
    ''' Duty values on the 0 to 1020 scale, 510 (50 percent) after connect; kept while the output is
    ''' stopped so Start can resend them.
    ''' </summary>
    Private m_PWM0_DUTY As Integer
    Private m_PWM1_DUTY As Integer
    ''' <summary>
    ''' True between Start and Stop; the SetDutyCycle methods send at once only while this is true,
    ''' otherwise they just store the value for the next Start.
    ''' </summary>
    Private m_PWM0_START As Boolean
    Private m_PWM1_START As Boolean
    ''' <summary>
    ''' Set only by StartIOConnection, from pin mode 2 on P2_1 (PWM0) or P2_0 (PWM1); every PWM
    ''' method shows a message box and sends nothing when its flag is false.
    ''' </summary>
    Private m_PWM0_enabled As Boolean
    Private m_PWM1_enabled As Boolean
    ''' <summary>
    ''' 16-bit counts from the last counter reply, or -1 after an error reply with ID &amp;H4E or
    ''' &amp;H4F.
    ''' </summary>
    Private m_FreqCounter0 As Long
    Private m_FreqCounter1 As Long
    Private m_FreqCounterTimeBase As Integer
    ''' <summary>
    ''' Set from pin mode 2 on P2_2 to P2_5 for servos 0 to 3; gates every servo method the same way
    ''' as the PWM flags.
    ''' </summary>
    Private m_SERVO0_enabled As Boolean
    Private m_SERVO1_enabled As Boolean
    Private m_SERVO2_enabled As Boolean
    Private m_SERVO3_enabled As Boolean
    ''' <summary>
    ''' Pulse widths in microseconds, 200 to 2800 accepted by the setters, 1500 after connect.
    ''' </summary>
    Private m_SERVO0_PULSE As Integer
    Private m_SERVO1_PULSE As Integer
    Private m_SERVO2_PULSE As Integer
    Private m_SERVO3_PULSE As Integer
    ''' <summary>
    ''' True between a servo's Start and Stop; decides whether SetPulse sends immediately or only
    ''' stores.
    ''' </summary>
    Private m_SERVO0_START As Boolean
    Private m_SERVO1_START As Boolean
    Private m_SERVO2_START As Boolean
    Private m_SERVO3_START As Boolean
    Private m_comport As Integer
    ''' <summary>
    ''' Becomes True only when ReadPacket sees a reply with address 00, the ping reply. It is
    ''' cleared by StopIOConnection and by any communication error.
    ''' </summary>
    Private m_connected As Boolean
    ''' <summary>
    ''' Fixed text returned by GetVersion; nothing reads it from the board.
    ''' </summary>
    Private m_version As String = "v2.0.1"

    ''' <summary>
    ''' Runs InitializeComponent before any connection method can use SerialPort1; StartIOConnection
    ''' later sets the port name, baud rate and read timeout itself.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Function GetVersion() As String
        Return m_version
    End Function

    'This is the connection method to be used with RS232IO.exe v3.0.0 or higher
    Sub StartIOConnection(ByVal ComPortNumber As Byte, ByVal P2_7_mode As Byte, ByVal P2_6_mode As Byte, ByVal P2_5_mode As Byte, ByVal P2_4_mode As Byte, ByVal P2_3_mode As Byte, ByVal P2_2_mode As Byte, ByVal P2_1_mode As Byte, ByVal P2_0_mode As Byte)
        ' Every bit starts set, and each pin mode below then keeps or clears one bit, with P2_7 in
        ' bit 7 down to P2_0 in bit 0. A set bit matches the &HFF input marking sent for port 0.
        Dim TrisData As Byte = 255
        m_comport = ComPortNumber
        ' The reset and setup run only when not yet connected, so a second call without
        ' StopIOConnection just shows a message and leaves the open port alone.
        If m_connected = False Then
            m_Port0 = 0
            m_Port1 = 0
            m_Port2 = 0
            m_Analog0 = 0
            m_Analog1 = 0
            m_Analog2 = 0
            m_Analog3 = 0
            m_Analog4 = 0
            m_PWM0_DUTY = 510
            m_PWM1_DUTY = 510
            m_PWM0_START = False
            m_PWM1_START = False
            m_PWM0_enabled = False
            m_PWM1_enabled = False
            m_SERVO0_enabled = False
            m_SERVO1_enabled = False
            m_SERVO2_enabled = False
            m_SERVO3_enabled = False
            m_SERVO0_PULSE = 1500
            m_SERVO1_PULSE = 1500
            m_SERVO2_PULSE = 1500
            m_SERVO3_PULSE = 1500
            m_SERVO0_START = False
            m_SERVO1_START = False
            m_SERVO2_START = False
            m_SERVO3_START = False
            m_FreqCounter0 = 0
            m_FreqCounter1 = 0
            m_FreqCounterTimeBase = 20
            Try
                ' The name is built from the number, so ComPortNumber 3 opens COM3.
                SerialPort1.PortName = "COM" & m_comport
                SerialPort1.BaudRate = 19200
                ' Bounds each of the seven ReadByte calls in ReadPacket, so a silent board makes a
                ' reply read fail after about one second.
                SerialPort1.ReadTimeout = 1000
                SerialPort1.Open()
                ' Short pause, then anything the driver already buffered is discarded, so the
                ' first seven-byte reply read starts on a packet boundary.
                System.Threading.Thread.Sleep(20)
                SerialPort1.DiscardInBuffer()
            Catch ex As Exception
                ' Every exception from the lines above gets this same message, not only a missing
                ' port.
                MsgBox("COM Port does not exist", vbExclamation + vbOKOnly, "Error: StartIOConnection")
            Finally
                ' Finally also runs after a failed Open; IsOpen is then false, so no ping is sent.
                If SerialPort1.IsOpen Then
                    'Test COM port
                    SendPacket(UART_ID_Ping, 0, 0)
                    ' The ping goes out as #000000, and a reply with address 00 sets m_connected.
                    ' A timeout is silent inside ReadPacket because m_connected is still false, so
                    ' the check below is the only error shown.
                    ReadPacket()
                    If m_connected = False Then
                        'Couldn't communicate through COM port
                        MsgBox("RS232 IO Controller Not Found", vbCritical + vbOKOnly, "Error: StartIOConnection")
                        SerialPort1.Close()
                    Else
                        'Set Port 0 as input port
                        SendPacket(UART_ID_WRITE_TRIS0, 0, &HFF) '&HFF denotes Port 0 as an input
                        ' Every request is followed by ReadPacket even when the reply is not used,
                        ' which consumes the board's seven-byte answer so later reads stay in
                        ' step.
                        ReadPacket()
                        SendPacket(UART_ID_WRITE_TRIS1, 0, &H0) '&H0 denotes Port 1 as an output
                        ReadPacket()
                        'Configure Port 2 pins
                        If P2_7_mode = 0 Then
                            ' Mode 0 clears the pin's bit and mode 1 sets it. Mode 2 clears it
                            ' and, on P2_0 to P2_5, marks the pin for PWM or servo use. Any other
                            ' value sets it. P2_7 and P2_6 have no mode 2, so a 2 there also sets
                            ' the bit.
                            TrisData = TrisData And (Not &H80)
                        ElseIf P2_7_mode = 1 Then
                            TrisData = TrisData Or &H80
                        Else
                            TrisData = TrisData Or &H80
                        End If
                        If P2_6_mode = 0 Then
                            TrisData = TrisData And (Not &H40)
                        ElseIf P2_6_mode = 1 Then
                            TrisData = TrisData Or &H40
                        Else
                            TrisData = TrisData Or &H40
                        End If
                        If P2_5_mode = 0 Then
                            TrisData = TrisData And (Not &H20)
                        ElseIf P2_5_mode = 1 Then
                            TrisData = TrisData Or &H20
                        ElseIf P2_5_mode = 2 Then
                            ' Mode 2 clears the bit as for an output and enables a servo: P2_5
                            ' maps to SERVO3, P2_4 to SERVO2, P2_3 to SERVO1 and P2_2 to SERVO0.
                            TrisData = TrisData And (Not &H20)
                            m_SERVO3_enabled = True
                        Else
                            TrisData = TrisData Or &H20
                        End If
                        If P2_4_mode = 0 Then
                            TrisData = TrisData And (Not &H10)
                        ElseIf P2_4_mode = 1 Then
                            TrisData = TrisData Or &H10
                        ElseIf P2_4_mode = 2 Then
                            TrisData = TrisData And (Not &H10)
                            m_SERVO2_enabled = True
                        Else
                            TrisData = TrisData Or &H10
                        End If
                        If P2_3_mode = 0 Then
                            TrisData = TrisData And (Not &H8)
                        ElseIf P2_3_mode = 1 Then
                            TrisData = TrisData Or &H8
                        ElseIf P2_3_mode = 2 Then
                            TrisData = TrisData And (Not &H8)
                            m_SERVO1_enabled = True
                        Else
                            TrisData = TrisData Or &H8
                        End If
                        If P2_2_mode = 0 Then
                            TrisData = TrisData And (Not &H4)
                        ElseIf P2_2_mode = 1 Then
                            TrisData = TrisData Or &H4
                        ElseIf P2_2_mode = 2 Then
                            TrisData = TrisData And (Not &H4)
                            m_SERVO0_enabled = True
                        Else
                            TrisData = TrisData Or &H4
                        End If
                        If P2_1_mode = 0 Then
                            TrisData = TrisData And (Not &H2)
                        ElseIf P2_1_mode = 1 Then
                            TrisData = TrisData Or &H2
                        ElseIf P2_1_mode = 2 Then
                            ' In mode 2, P2_1 becomes PWM0 and P2_0 becomes PWM1.
                            TrisData = TrisData And (Not &H2)
                            m_PWM0_enabled = True
                        Else
                            TrisData = TrisData Or &H2
                        End If
                        If P2_0_mode = 0 Then
                            TrisData = TrisData And (Not &H1)
                        ElseIf P2_0_mode = 1 Then
                            TrisData = TrisData Or &H1
                        ElseIf P2_0_mode = 2 Then
                            TrisData = TrisData And (Not &H1)
                            m_PWM1_enabled = True
                        Else
                            TrisData = TrisData Or &H1
                        End If
                        ' Example: modes 1,1,0,0,2,2,2,2 for P2_7 down to P2_0 keep bits 7 and 6
                        ' and clear the rest, giving &HC0 and the packet #3200C0, with SERVO1,
                        ' SERVO0, PWM0 and PWM1 enabled.
                        SendPacket(UART_ID_WRITE_TRIS2, 0, TrisData)
                        ReadPacket()
                        'Enable PWM0 if configured
                        If m_PWM0_enabled = True Then
                            ' The enable packet carries &H80 in the high data byte to turn a
                            ' channel on and 0 to turn it off. Each channel is sent either way, so
                            ' every channel is set explicitly on each connect. PWM0 uses the PWM1
                            ' request IDs and PWM1 uses the PWM2 IDs.
                            SendPacket(UART_ID_PWM1_ENABLE, &H80, 0)
                            ReadPacket()
                        Else
                            SendPacket(UART_ID_PWM1_ENABLE, &H0, 0)
                            ReadPacket()
                        End If
                        'Enable PWM1 if configured
                        If m_PWM1_enabled = True Then
                            SendPacket(UART_ID_PWM2_ENABLE, &H80, 0)
                            ReadPacket()
                        Else
                            SendPacket(UART_ID_PWM2_ENABLE, &H0, 0)
                            ReadPacket()
                        End If
                        'Enable SERVO0 if configured
                        If m_SERVO0_enabled = True Then
                            ' The servo enables follow the same &H80 or 0 pattern, one packet per
                            ' servo from SERVO0 to SERVO3.
                            SendPacket(UART_ID_SERVO0_ENABLE, &H80, 0)
                            ReadPacket()
                        Else
                            SendPacket(UART_ID_SERVO0_ENABLE, &H0, 0)
                            ReadPacket()
                        End If
                        'Enable SERVO1 if configured
                        If m_SERVO1_enabled = True Then
                            SendPacket(UART_ID_SERVO1_ENABLE, &H80, 0)
                            ReadPacket()
                        Else
                            SendPacket(UART_ID_SERVO1_ENABLE, &H0, 0)
                            ReadPacket()
                        End If
                        'Enable SERVO2 if configured
                        If m_SERVO2_enabled = True Then
                            SendPacket(UART_ID_SERVO2_ENABLE, &H80, 0)
                            ReadPacket()
                        Else
                            SendPacket(UART_ID_SERVO2_ENABLE, &H0, 0)
                            ReadPacket()
                        End If
                        'Enable SERVO3 if configured
                        If m_SERVO3_enabled = True Then
                            SendPacket(UART_ID_SERVO3_ENABLE, &H80, 0)
                            ReadPacket()
                        Else
                            SendPacket(UART_ID_SERVO3_ENABLE, &H0, 0)
                            ReadPacket()
                        End If
                    End If
                End If
            End Try
        Else
            MsgBox("RS-232 IO Connection already started", vbExclamation + vbOKOnly, "Error: StartIOConnection")
        End If
    End Sub

    ''' <summary>
    ''' Closes the port only when connected, since a failed connect already closed it. Nothing is
    ''' sent to stop running PWM or servo outputs first, and their flags stay as they are until the
    ''' next StartIOConnection resets them.
    ''' </summary>
    Sub StopIOConnection()
        If m_connected = True Then
            SerialPort1.Close()
            m_connected = False
        End If
    End Sub

    ''' <summary>
    ''' Builds a request as '#' plus address, byte1 and byte0, each as two hex digits; Hex drops
    ''' leading zeros, so each field is padded. Example: address &amp;H50, byte1 &amp;H81, byte0
    ''' &amp;HFE give #5081FE.
    ''' </summary>
    Private Sub SendPacket(ByVal address As Byte, ByVal byte1 As Byte, ByVal byte0 As Byte)
        Dim AddressHex As String
        Dim Byte1Hex As String
        Dim Byte0Hex As String
        AddressHex = Hex(address)
        If Len(AddressHex) < 2 Then AddressHex = "0" & AddressHex
        Byte1Hex = Hex(byte1)
        If Len(Byte1Hex) < 2 Then Byte1Hex = "0" & Byte1Hex
        Byte0Hex = Hex(byte0)
        If Len(Byte0Hex) < 2 Then Byte0Hex = "0" & Byte0Hex
        Try
            ' On a write failure the port is closed and m_connected cleared. The caller still goes
            ' on to ReadPacket, which then fails silently because m_connected is already false.
            SerialPort1.Write("#" & AddressHex & Byte1Hex & Byte0Hex)
        Catch ex As Exception
            MsgBox("RS-232 Communication Error!  IO Connection will now be stopped. Restart IO Connection manually with StartIOConnection method OR Restart Application to resume proper communication with IO Controller", vbOKOnly + vbExclamation, "Error")
            If SerialPort1.IsOpen = True Then
                SerialPort1.Close()
            End If
            m_connected = False
        End Try
    End Sub

    ''' <summary>
    ''' Reads exactly seven bytes, one at a time, and decodes them as one reply. Only the reply
    ''' addresses listed below change state; replies to writes and configuration requests are read
    ''' and dropped.
    ''' </summary>
    Private Sub ReadPacket()
        Dim ReceivedByte As Byte
        Dim Data As String = ""
        Dim Addr As String = ""
        Dim byte1 As String = ""
        Dim byte0 As String = ""
        Dim ValueHex As String
        Dim i As Integer = 0
        Try
            ' Each ReadByte waits up to ReadTimeout; a timeout throws into the Catch, and any
            ' partial data is dropped.
            For i = 1 To 7
                ReceivedByte = SerialPort1.ReadByte
                Data = Data & Chr(ReceivedByte)
            Next
            ' Data is always seven characters after the loop, so the test that decides is the
            ' leading '#'; a reply without it changes nothing.
            If (Data.Substring(0, 1) = "#" And Data.Length = 7) Then
                Addr = Data.Substring(1, 2)
                byte1 = Data.Substring(3, 2)
                byte0 = Data.Substring(5, 2)
                ' The address is matched as text, so letter digits must match the case the board
                ' sends; the cases here use uppercase.
                Select Case Addr
                    Case "00"
                        ' The ping reply is the only path that sets m_connected to True.
                        m_connected = True
                    Case "20" 'UART_ID_READ_PORT0
                        ' Port levels use only the low data byte, and two hex digits always fit a
                        ' Byte.
                        m_Port0 = CInt("&h" & byte0)
                    Case "22" 'UART_ID_READ_PORT2
                        m_Port2 = CInt("&h" & byte0)
                    Case "40" 'UART_ID_READ_F_Cntr0
                        ValueHex = byte1 & byte0
                        ' Counts join byte1 and byte0 as high and low bytes: byte1 01 and byte0 F4
                        ' give &H01F4, which is 500.
                        m_FreqCounter0 = CLng("&h" & ValueHex)
                    Case "41"  'UART_ID_READ_F_Cntr1
                        ValueHex = byte1 & byte0
                        m_FreqCounter1 = CLng("&h" & ValueHex)
                    Case "4E" 'UART_ID_ERR_F_Cntr0
                        ' -1 marks the board's error reply, so a caller can tell it from a real
                        ' count of 0.
                        m_FreqCounter0 = -1
                    Case "4F" 'UART_ID_ERR_F_Cntr1
                        m_FreqCounter1 = -1
                    Case "60" 'UART_ID_READ_AN_0
                        ValueHex = byte1 & byte0
                        ' Analog readings join the two data bytes the same way: byte1 03 and byte0
                        ' FF give &H03FF, which is 1023.
                        m_Analog0 = Val("&h" & ValueHex)
                    Case "61" 'UART_ID_READ_AN_1
                        ValueHex = byte1 & byte0
                        m_Analog1 = Val("&h" & ValueHex)
                    Case "62" 'UART_ID_READ_AN_2
                        ValueHex = byte1 & byte0
                        m_Analog2 = Val("&h" & ValueHex)
                    Case "63" 'UART_ID_READ_AN_3
                        ValueHex = byte1 & byte0
                        m_Analog3 = Val("&h" & ValueHex)
                    Case "64" 'UART_ID_READ_AN_4
                        ValueHex = byte1 & byte0
                        m_Analog4 = Val("&h" & ValueHex)
                End Select
            End If
        Catch ex As Exception
            ' Errors are reported and the port closed only while connected. Before the ping
            ' succeeds, a timeout is silent and StartIOConnection reports it instead.
            If m_connected = True Then
                MsgBox("RS-232 Communication Error!  IO Connection will now be stopped. Restart IO Connection manually with StartIOConnection method OR Restart Application to resume proper communication with IO Controller", vbOKOnly + vbExclamation, "Error")
                If SerialPort1.IsOpen = True Then
                    SerialPort1.Close()
                End If
                m_connected = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Stores Value as the new shadow for port 1 or 2 and sends it whole. Port 0 is refused because
    ''' StartIOConnection sets it as input. Each failed check shows its own message before anything
    ''' is sent.
    ''' </summary>
    Sub WriteByteIOPort(ByVal PortNumber As Byte, ByVal Value As Byte)
        Dim OK As Boolean = True
        If m_connected = True Then
            If Not (PortNumber = 1 Or PortNumber = 2) Then
                MsgBox("Invalid Write PortNumber parameter (use 1 or 2)", vbOKOnly + vbExclamation, "Error: WriteByteIOPort")
                OK = False
            End If
            If Not (Value >= 0 And Value <= 255) Then
                MsgBox("Invalid Value parameter (use 0 to 255)", vbOKOnly + vbExclamation, "Error: WriteByteIOPort")
                OK = False
            End If
            If OK = True Then
                If PortNumber = 1 Then
                    m_Port1 = Value
                    SendPacket(UART_ID_WRITE_PORT1, 0, m_Port1)
                    ReadPacket()
                End If
                If PortNumber = 2 Then
                    m_Port2 = Value
                    SendPacket(UART_ID_WRITE_PORT2, 0, m_Port2)
                    ReadPacket()
                End If
            End If
        End If
    End Sub 'PortNumber (1-2), Value (0-255)

    ''' <summary>
    ''' Changes one bit of the shadow byte and sends the full byte, so the other seven bits go out
    ''' as last stored here. Example: m_Port1 = &amp;H05, Bit 3, Value 1 gives &amp;H05 Or 8 =
    ''' &amp;H0D; Value 0 then gives &amp;H0D And 247 = &amp;H05.
    ''' </summary>
    Sub WriteBitIOPort(ByVal PortNumber As Byte, ByVal Bit As Byte, ByVal Value As Byte)
        Dim OK As Boolean = True
        If m_connected = True Then
            If Not (PortNumber = 1 Or PortNumber = 2) Then
                MsgBox("Invalid Write PortNumber parameter (use 1 or 2)", vbOKOnly + vbExclamation, "Error: WriteBitIOPort")
                OK = False
            End If
            If Not (Bit >= 0 And Bit <= 7) Then
                MsgBox("Invalid Bit parameter (use 0 to 7)", vbOKOnly + vbExclamation, "Error: WriteBitIOPort")
                OK = False
            End If
            If Not (Value = 0 Or Value = 1) Then
                MsgBox("Invalid Value parameter (use 0 or 1)", vbOKOnly + vbExclamation, "Error: WriteBitIOPort")
                OK = False
            End If
            If OK = True Then
                If PortNumber = 1 Then
                    If Value = 1 Then
                        m_Port1 = m_Port1 Or (2 ^ Bit)
                    Else
                        m_Port1 = m_Port1 And (255 - (2 ^ Bit))
                    End If
                    SendPacket(UART_ID_WRITE_PORT1, 0, m_Port1)
                    ReadPacket()
                End If
                If PortNumber = 2 Then
                    If Value = 1 Then
                        ' For port 2 the shadow is also overwritten by ReadByteIOPort and
                        ' ReadBitIOPort, so after a read the byte sent back includes the levels
                        ' just read.
                        m_Port2 = m_Port2 Or (2 ^ Bit)
                    Else
                        m_Port2 = m_Port2 And (255 - (2 ^ Bit))
                    End If
                    SendPacket(UART_ID_WRITE_PORT2, 0, m_Port2)
                    ReadPacket()
                End If
            End If
        End If
    End Sub 'PortNumber (1-2), Bit(0-7), Value (0-1)

    ''' <summary>
    ''' Flips one bit with Xor and sends the whole byte: &amp;H05 with Bit 2 becomes &amp;H01, and
    ''' the same call again restores &amp;H05.
    ''' </summary>
    Sub ToggleBitIOPort(ByVal PortNumber As Byte, ByVal Bit As Byte)
        Dim OK As Boolean = True
        If m_connected = True Then
            If Not (PortNumber = 1 Or PortNumber = 2) Then
                MsgBox("Invalid Write PortNumber parameter (use 1 or 2)", vbOKOnly + vbExclamation, "Error: ToggleBitIOPort")
                OK = False
            End If
            If Not (Bit >= 0 And Bit <= 7) Then
                MsgBox("Invalid Bit parameter (use 0 to 7)", vbOKOnly + vbExclamation, "Error: ToggleBitIOPort")
                OK = False
            End If
            If OK = True Then
                If PortNumber = 1 Then
                    m_Port1 = m_Port1 Xor (2 ^ Bit)
                    SendPacket(UART_ID_WRITE_PORT1, 0, m_Port1)
                    ReadPacket()
                End If
                If PortNumber = 2 Then
                    m_Port2 = m_Port2 Xor (2 ^ Bit)
                    SendPacket(UART_ID_WRITE_PORT2, 0, m_Port2)
                    ReadPacket()
                End If
            End If
        End If
    End Sub 'PortNumber (1-2), Bit(0-7)

    ''' <summary>
    ''' Sends a read request, lets ReadPacket refresh the cached field, then returns that field. A
    ''' timed-out or unmatched reply leaves the previous value. When not connected or PortNumber is
    ''' invalid, nothing is returned explicitly, so the caller gets 0.
    ''' </summary>
    Function ReadByteIOPort(ByVal PortNumber As Byte) As Byte
        Dim OK As Boolean = True
        If m_connected = True Then
            If Not (PortNumber = 0 Or PortNumber = 2) Then
                MsgBox("Invalid Read PortNumber parameter (use 0 or 2)", vbOKOnly + vbExclamation, "Error: ReadByteIOPort")
                OK = False
            End If
            If OK = True Then
                If PortNumber = 0 Then
                    SendPacket(UART_ID_READ_PORT0, 0, 0)
                    ReadPacket()
                    Return m_Port0
                End If
                If PortNumber = 2 Then
                    SendPacket(UART_ID_READ_PORT2, 0, 0)
                    ReadPacket()
                    Return m_Port2
                End If
            End If
        End If
    End Function 'PortNumber (0 or 2)

    ''' <summary>
    ''' Makes the same request as ReadByteIOPort, then tests one bit: m_Port0 = &amp;H24 with Bit 2
    ''' gives &amp;H24 And 4 = 4, nonzero, so 1, while Bit 0 gives 0. It also returns 0 when not
    ''' connected or an argument is invalid, so 0 alone does not prove a low pin.
    ''' </summary>
    Function ReadBitIOPort(ByVal PortNumber As Byte, ByVal Bit As Byte) As Byte
        Dim OK As Boolean = True
        If m_connected = True Then
            If Not (PortNumber = 0 Or PortNumber = 2) Then
                MsgBox("Invalid Read PortNumber parameter (use 0 or 2)", vbOKOnly + vbExclamation, "Error: ReadBitIOPort")
                OK = False
            End If
            If Not (Bit >= 0 And Bit <= 7) Then
                MsgBox("Invalid Bit parameter (use 0 to 7)", vbOKOnly + vbExclamation, "Error: ReadBitIOPort")
                OK = False
            End If
            If OK = True Then
                If PortNumber = 0 Then
                    SendPacket(UART_ID_READ_PORT0, 0, 0)
                    ReadPacket()
                    If m_Port0 And (2 ^ Bit) Then
                        Return 1
                    Else
                        Return 0
                    End If
                End If
                If PortNumber = 2 Then
                    SendPacket(UART_ID_READ_PORT2, 0, 0)
                    ReadPacket()
                    If m_Port2 And (2 ^ Bit) Then
                        Return 1
                    Else
                        Return 0
                    End If
                End If
            End If
        End If
    End Function 'PortNumber (0 or 2), Bit (0-7)

    ''' <summary>
    ''' Channels 0 to 4 map to request IDs &amp;H60 to &amp;H64, and each returns the matching
    ''' cached reading after ReadPacket. Like the port reads, it returns 0 when not connected or
    ''' Channel is out of range, and the previous reading when the reply is lost.
    ''' </summary>
    Function ReadAnalogChannel(ByVal Channel As Byte) As Integer
        Dim OK As Boolean = True
        If m_connected Then
            If Not (Channel >= 0 And Channel <= 4) Then
                MsgBox("Invalid Channel parameter (use 0 to 4)", vbOKOnly + vbExclamation, "Error: ReadAnalogChannel")
                OK = False
            End If
            If OK = True Then
                If Channel = 0 Then 'AN0
                    SendPacket(UART_ID_READ_AN_0, 0, 0)
                    ReadPacket()
                    Return m_Analog0
                End If
                If Channel = 1 Then 'AN1
                    SendPacket(UART_ID_READ_AN_1, 0, 0)
                    ReadPacket()
                    Return m_Analog1
                End If
                If Channel = 2 Then 'AN12
                    SendPacket(UART_ID_READ_AN_2, 0, 0)
                    ReadPacket()
                    Return m_Analog2
                End If
                If Channel = 3 Then 'AN13
                    SendPacket(UART_ID_READ_AN_3, 0, 0)
                    ReadPacket()
                    Return m_Analog3
                End If
                If Channel = 4 Then 'AN4
                    SendPacket(UART_ID_READ_AN_4, 0, 0)
                    ReadPacket()
                    Return m_Analog4
                End If
            End If
        End If
    End Function 'Channel (0-4)

    ''' <summary>
    ''' Scales 0 to 100 percent onto the 0 to 1020 duty scale by 10.2. The Double product is rounded
    ''' when stored in the Integer: 50 gives 510, and 33 gives 336.6, stored as 337. The value is
    ''' sent only while PWM0 is running; otherwise PWM0_Start sends it later.
    ''' </summary>
    Sub PWM0_SetDutyCycleAsPercentage(ByVal DutyCyclePercentage As Byte)
        Dim HighByte As Byte
        Dim LowByte As Byte
        Dim OK As Boolean = True
        If m_connected Then
            If m_PWM0_enabled Then
                If Not (DutyCyclePercentage >= 0 And DutyCyclePercentage <= 100) Then
                    MsgBox("Invalid DutyCyclePercentage parameter (use 0 to 100)", vbOKOnly + vbExclamation, "Error: PWM0_SetDutyCycleAsPercentage")
                    OK = False
                End If
                If OK = True Then
                    Dim pwmw As Integer
                    m_PWM0_DUTY = 10.2 * DutyCyclePercentage
                    If m_PWM0_START = True Then
                        ' Bit 15 (&H8000) marks the output as running, and the duty fills the low
                        ' bits. For example, 510 = &H01FE becomes &H81FE, split into HighByte &H81
                        ' and LowByte &HFE and sent as #5081FE.
                        pwmw = m_PWM0_DUTY + &H8000
                        LowByte = pwmw And &HFF
                        ' Masking, then dividing by 256, takes bits 8 to 15. The result is whole
                        ' and at most 131 for a duty of 1020, so it fits a Byte.
                        HighByte = (pwmw And &HFF00) / 256
                        SendPacket(UART_ID_PWM1_CONFIG, HighByte, LowByte)
                        ReadPacket()
                    End If
                End If
            Else
                MsgBox("The IO Pin is not configured for PWM0", vbOKOnly + vbExclamation, "Error: PWM0_SetDutyCycleAsPercentage")
            End If
        End If
    End Sub 'Duty Cycle Percentage (0-100)

    ''' <summary>
    ''' Same scaling and rules as PWM0_SetDutyCycleAsPercentage, but sent with config ID &amp;H51
    ''' and gated by the PWM1 flags.
    ''' </summary>
    Sub PWM1_SetDutyCycleAsPercentage(ByVal DutyCyclePercentage As Byte)
        Dim HighByte As Byte
        Dim LowByte As Byte
        Dim OK As Boolean = True
        If m_connected Then
            If m_PWM1_enabled Then
                If Not (DutyCyclePercentage >= 0 And DutyCyclePercentage <= 100) Then
                    MsgBox("Invalid DutyCyclePercentage parameter (use 0 to 100)", vbOKOnly + vbExclamation, "Error: PWM1_SetDutyCycleAsPercentage")
                    OK = False
                End If
                If OK = True Then
                    Dim pwmw As Integer
                    m_PWM1_DUTY = 10.2 * DutyCyclePercentage
                    If m_PWM1_START = True Then
                        pwmw = m_PWM1_DUTY + &H8000
                        LowByte = pwmw And &HFF
                        HighByte = (pwmw And &HFF00) / 256
                        SendPacket(UART_ID_PWM2_CONFIG, HighByte, LowByte)
                        ReadPacket()
                    End If
                End If
            Else
                MsgBox("The IO Pin is not configured for PWM1", vbOKOnly + vbExclamation, "Error: PWM1_SetDutyCycleAsPercentage")
            End If
        End If
    End Sub 'Duty Cycle Percentage (0-100)

    ''' <summary>
    ''' Takes the duty directly on the 0 to 1020 scale; 1020 is the same value that 100 percent
    ''' gives in the percentage method.
    ''' </summary>
    Sub PWM0_SetDutyCycleAs10bitValue(ByVal DutyCycle10bitValue As Integer)
        Dim HighByte As Byte
        Dim LowByte As Byte
        Dim OK As Boolean = True
        If m_connected Then
            If m_PWM0_enabled Then
                If Not (DutyCycle10bitValue >= 0 And DutyCycle10bitValue <= 1020) Then
                    MsgBox("Invalid DutyCycle10bitValue parameter (use 0 to 1020)", vbOKOnly + vbExclamation, "Error: PWM0_SetDutyCycleAs10bitValue")
                    OK = False
                End If
                If OK = True Then
                    Dim pwmw As Integer
                    m_PWM0_DUTY = DutyCycle10bitValue
                    If m_PWM0_START = True Then
                        pwmw = m_PWM0_DUTY + &H8000
                        LowByte = pwmw And &HFF
                        HighByte = (pwmw And &HFF00) / 256
                        SendPacket(UART_ID_PWM1_CONFIG, HighByte, LowByte)
                        ReadPacket()
                    End If
                End If
            Else
                MsgBox("The IO Pin is not configured for PWM0", vbOKOnly + vbExclamation, "Error: PWM0_SetDutyCycleAs10bitValue")
            End If
        End If
    End Sub 'Duty Cycle 10-bit value (0-1020)

    ''' <summary>
    ''' The 10-bit setter for PWM1: the same range check and storing rule, sent with ID &amp;H51
    ''' only while PWM1 is running.
    ''' </summary>
    Sub PWM1_SetDutyCycleAs10bitValue(ByVal DutyCycle10bitValue As Integer)
        Dim HighByte As Byte
        Dim LowByte As Byte
        Dim OK As Boolean = True
        If m_connected Then
            If m_PWM1_enabled Then
                If Not (DutyCycle10bitValue >= 0 And DutyCycle10bitValue <= 1020) Then
                    MsgBox("Invalid DutyCycle10bitValue parameter (use 0 to 1020)", vbOKOnly + vbExclamation, "Error: PWM1_SetDutyCycleAs10bitValue")
                    OK = False
                End If
                If OK = True Then
                    Dim pwmw As Integer
                    m_PWM1_DUTY = DutyCycle10bitValue
                    If m_PWM1_START = True Then
                        pwmw = m_PWM1_DUTY + &H8000
                        LowByte = pwmw And &HFF
                        HighByte = (pwmw And &HFF00) / 256
                        SendPacket(UART_ID_PWM2_CONFIG, HighByte, LowByte)
                        ReadPacket()
                    End If
                End If
            Else
                MsgBox("The IO Pin is not configured for PWM1", vbOKOnly + vbExclamation, "Error: PWM1_SetDutyCycleAs10bitValue")
            End If
        End If
    End Sub 'Duty Cycle 10-bit value (0-1020)

    ''' <summary>
    ''' Sends the stored duty with bit 15 set, then marks PWM0 as started so later duty changes go
    ''' out at once. Calling it again just resends the same packet.
    ''' </summary>
    Sub PWM0_Start()
        Dim HighByte As Byte
        Dim LowByte As Byte
        If m_connected = True Then
            If m_PWM0_enabled Then
                Dim pwmw As Integer
                pwmw = m_PWM0_DUTY + &H8000
                LowByte = pwmw And &HFF
                HighByte = (pwmw And &HFF00) / 256
                SendPacket(UART_ID_PWM1_CONFIG, HighByte, LowByte)
                ReadPacket()
                m_PWM0_START = True
            Else
                MsgBox("The IO Pin is not configured for PWM0", vbOKOnly + vbExclamation, "Error: PWM0_Start")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the PWM2 config ID &amp;H51; with the default duty of 510 it sends #5181FE.
    ''' </summary>
    Sub PWM1_Start()
        Dim HighByte As Byte
        Dim LowByte As Byte
        If m_connected = True Then
            If m_PWM1_enabled Then
                Dim pwmw As Integer
                pwmw = m_PWM1_DUTY + &H8000
                LowByte = pwmw And &HFF
                HighByte = (pwmw And &HFF00) / 256
                SendPacket(UART_ID_PWM2_CONFIG, HighByte, LowByte)
                ReadPacket()
                m_PWM1_START = True
            Else
                MsgBox("The IO Pin is not configured for PWM1", vbOKOnly + vbExclamation, "Error: PWM1_Start")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the started flag after sending, so later duty changes are only stored until the next
    ''' PWM0_Start.
    ''' </summary>
    Sub PWM0_Stop()
        Dim HighByte As Byte
        Dim LowByte As Byte
        If m_connected = True Then
            If m_PWM0_enabled Then
                Dim pwmw As Integer
                ' Adding &H0 leaves bit 15 clear, which tells the board to stop. The stored duty
                ' is kept, and PWM0_Start sends it again.
                pwmw = m_PWM0_DUTY + &H0
                LowByte = pwmw And &HFF
                HighByte = (pwmw And &HFF00) / 256
                SendPacket(UART_ID_PWM1_CONFIG, HighByte, LowByte)
                ReadPacket()
                m_PWM0_START = False
            Else
                MsgBox("The IO Pin is not configured for PWM0", vbOKOnly + vbExclamation, "Error: PWM0_Stop")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same stop packet for PWM1 on ID &amp;H51: a duty of 510 goes out as #5101FE, with bit 15
    ''' clear.
    ''' </summary>
    Sub PWM1_Stop()
        Dim HighByte As Byte
        Dim LowByte As Byte
        If m_connected = True Then
            If m_PWM1_enabled Then
                Dim pwmw As Integer
                pwmw = m_PWM1_DUTY + &H0
                LowByte = pwmw And &HFF
                HighByte = (pwmw And &HFF00) / 256
                SendPacket(UART_ID_PWM2_CONFIG, HighByte, LowByte)
                ReadPacket()
                m_PWM1_START = False
            Else
                MsgBox("The IO Pin is not configured for PWM1", vbOKOnly + vbExclamation, "Error: PWM1_Stop")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Accepts 200 to 2800 microseconds and stores the value unscaled, so 1500 is &amp;H05DC. The
    ''' packet is sent only while SERVO0 is running.
    ''' </summary>
    Sub SERVO0_SetPulse(ByVal PulseWidthInMicroSeconds As Integer)
        Dim HighByte As Byte
        Dim LowByte As Byte
        Dim OK As Boolean = True
        If m_connected Then
            If m_SERVO0_enabled Then
                If Not (PulseWidthInMicroSeconds >= 200 And PulseWidthInMicroSeconds <= 2800) Then
                    MsgBox("Invalid PulseWidthInMicroSeconds parameter (use 200 to 2800)", vbOKOnly + vbExclamation, "Error: SERVO0_SetPulse")
                    OK = False
                End If
                If OK = True Then
                    Dim sw As Integer
                    m_SERVO0_PULSE = PulseWidthInMicroSeconds
                    If m_SERVO0_START Then
                        ' Bit 15 marks the servo as running: 1500 becomes &H85DC, sent as #7085DC.
                        ' The largest accepted pulse, 2800 = &H0AF0, stays well below bit 15.
                        sw = m_SERVO0_PULSE + &H8000
                        LowByte = sw And &HFF
                        HighByte = (sw And &HFF00) / 256
                        SendPacket(UART_ID_SERVO0_CONFIG, HighByte, LowByte)
                        ReadPacket()
                    End If
                End If
            Else
                MsgBox("The IO Pin is not configured for SERVO0", vbOKOnly + vbExclamation, "Error: SERVO0_SetPulse")
            End If
        End If
    End Sub 'PulseWidthInMicroSeconds (200-2800)

    ''' <summary>
    ''' Same rules as SERVO0_SetPulse, sent with config ID &amp;H71 and gated by the SERVO1 flags.
    ''' </summary>
    Sub SERVO1_SetPulse(ByVal PulseWidthInMicroSeconds As Integer)
        Dim HighByte As Byte
        Dim LowByte As Byte
        Dim OK As Boolean = True
        If m_connected Then
            If m_SERVO1_enabled Then
                If Not (PulseWidthInMicroSeconds >= 200 And PulseWidthInMicroSeconds <= 2800) Then
                    MsgBox("Invalid PulseWidthInMicroSeconds parameter (use 200 to 2800)", vbOKOnly + vbExclamation, "Error: SERVO1_SetPulse")
                    OK = False
                End If
                If OK = True Then
                    Dim sw As Integer
                    m_SERVO1_PULSE = PulseWidthInMicroSeconds
                    If m_SERVO1_START Then
                        sw = m_SERVO1_PULSE + &H8000
                        LowByte = sw And &HFF
                        HighByte = (sw And &HFF00) / 256
                        SendPacket(UART_ID_SERVO1_CONFIG, HighByte, LowByte)
                        ReadPacket()
                    End If
                End If
            Else
                MsgBox("The IO Pin is not configured for SERVO1", vbOKOnly + vbExclamation, "Error: SERVO1_SetPulse")
            End If
        End If
    End Sub 'PulseWidthInMicroSeconds (200-2800)

    ''' <summary>
    ''' Same rules for SERVO2, using config ID &amp;H72.
    ''' </summary>
    Sub SERVO2_SetPulse(ByVal PulseWidthInMicroSeconds As Integer)
        Dim HighByte As Byte
        Dim LowByte As Byte
        Dim OK As Boolean = True
        If m_connected Then
            If m_SERVO2_enabled Then
                If Not (PulseWidthInMicroSeconds >= 200 And PulseWidthInMicroSeconds <= 2800) Then
                    MsgBox("Invalid PulseWidthInMicroSeconds parameter (use 200 to 2800)", vbOKOnly + vbExclamation, "Error: SERVO2_SetPulse")
                    OK = False
                End If
                If OK = True Then
                    Dim sw As Integer
                    m_SERVO2_PULSE = PulseWidthInMicroSeconds
                    If m_SERVO2_START Then
                        sw = m_SERVO2_PULSE + &H8000
                        LowByte = sw And &HFF
                        HighByte = (sw And &HFF00) / 256
                        SendPacket(UART_ID_SERVO2_CONFIG, HighByte, LowByte)
                        ReadPacket()
                    End If
                End If
            Else
                MsgBox("The IO Pin is not configured for SERVO2", vbOKOnly + vbExclamation, "Error: SERVO2_SetPulse")
            End If
        End If
    End Sub 'PulseWidthInMicroSeconds (200-2800)

    ''' <summary>
    ''' Same rules for SERVO3, using config ID &amp;H73.
    ''' </summary>
    Sub SERVO3_SetPulse(ByVal PulseWidthInMicroSeconds As Integer)
        Dim HighByte As Byte
        Dim LowByte As Byte
        Dim OK As Boolean = True
        If m_connected Then
            If m_SERVO3_enabled Then
                If Not (PulseWidthInMicroSeconds >= 200 And PulseWidthInMicroSeconds <= 2800) Then
                    MsgBox("Invalid PulseWidthInMicroSeconds parameter (use 200 to 2800)", vbOKOnly + vbExclamation, "Error: SERVO3_SetPulse")
                    OK = False
                End If
                If OK = True Then
                    Dim sw As Integer
                    m_SERVO3_PULSE = PulseWidthInMicroSeconds
                    If m_SERVO3_START Then
                        sw = m_SERVO3_PULSE + &H8000
                        LowByte = sw And &HFF
                        HighByte = (sw And &HFF00) / 256
                        SendPacket(UART_ID_SERVO3_CONFIG, HighByte, LowByte)
                        ReadPacket()
                    End If
                End If
            Else
                MsgBox("The IO Pin is not configured for SERVO3", vbOKOnly + vbExclamation, "Error: SERVO3_SetPulse")
            End If
        End If
    End Sub 'PulseWidthInMicroSeconds (200-2800)

    ''' <summary>
    ''' Sends the stored pulse, 1500 unless changed, with bit 15 set, then marks the servo started
    ''' so SetPulse sends at once.
    ''' </summary>
    Sub SERVO0_Start()
        Dim HighByte As Byte
        Dim LowByte As Byte
        If m_connected = True Then
            If m_SERVO0_enabled Then
                Dim sw As Integer
                sw = m_SERVO0_PULSE + &H8000
                LowByte = sw And &HFF
                HighByte = (sw And &HFF00) / 256
                SendPacket(UART_ID_SERVO0_CONFIG, HighByte, LowByte)
                ReadPacket()
                m_SERVO0_START = True
            Else
                MsgBox("The IO Pin is not configured for SERVO0", vbOKOnly + vbExclamation, "Error: SERVO0_Start")
            End If
        End If
    End Sub

    ''' <summary>
    ''' SERVO1 start on ID &amp;H71; the default pulse gives #7185DC.
    ''' </summary>
    Sub SERVO1_Start()
        Dim HighByte As Byte
        Dim LowByte As Byte
        If m_connected = True Then
            If m_SERVO1_enabled Then
                Dim sw As Integer
                sw = m_SERVO1_PULSE + &H8000
                LowByte = sw And &HFF
                HighByte = (sw And &HFF00) / 256
                SendPacket(UART_ID_SERVO1_CONFIG, HighByte, LowByte)
                ReadPacket()
                m_SERVO1_START = True
            Else
                MsgBox("The IO Pin is not configured for SERVO1", vbOKOnly + vbExclamation, "Error: SERVO1_Start")
            End If
        End If
    End Sub

    ''' <summary>
    ''' SERVO2 start on ID &amp;H72; the default pulse gives #7285DC.
    ''' </summary>
    Sub SERVO2_Start()
        Dim HighByte As Byte
        Dim LowByte As Byte
        If m_connected = True Then
            If m_SERVO2_enabled Then
                Dim sw As Integer
                sw = m_SERVO2_PULSE + &H8000
                LowByte = sw And &HFF
                HighByte = (sw And &HFF00) / 256
                SendPacket(UART_ID_SERVO2_CONFIG, HighByte, LowByte)
                ReadPacket()
                m_SERVO2_START = True
            Else
                MsgBox("The IO Pin is not configured for SERVO2", vbOKOnly + vbExclamation, "Error: SERVO2_Start")
            End If
        End If
    End Sub

    ''' <summary>
    ''' SERVO3 start on ID &amp;H73; the default pulse gives #7385DC.
    ''' </summary>
    Sub SERVO3_Start()
        Dim HighByte As Byte
        Dim LowByte As Byte
        If m_connected = True Then
            If m_SERVO3_enabled Then
                Dim sw As Integer
                sw = m_SERVO3_PULSE + &H8000
                LowByte = sw And &HFF
                HighByte = (sw And &HFF00) / 256
                SendPacket(UART_ID_SERVO3_CONFIG, HighByte, LowByte)
                ReadPacket()
                m_SERVO3_START = True
            Else
                MsgBox("The IO Pin is not configured for SERVO3", vbOKOnly + vbExclamation, "Error: SERVO3_Start")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the stored pulse with bit 15 clear, as PWM0_Stop does, so 1500 goes out as #7005DC.
    ''' The pulse is kept for the next Start, and SetPulse only stores until then.
    ''' </summary>
    Sub SERVO0_Stop()
        Dim HighByte As Byte
        Dim LowByte As Byte
        If m_connected = True Then
            If m_SERVO0_enabled Then
                Dim sw As Integer
                sw = m_SERVO0_PULSE + &H0
                LowByte = sw And &HFF
                HighByte = (sw And &HFF00) / 256
                SendPacket(UART_ID_SERVO0_CONFIG, HighByte, LowByte)
                ReadPacket()
                m_SERVO0_START = False
            Else
                MsgBox("The IO Pin is not configured for SERVO0", vbOKOnly + vbExclamation, "Error: SERVO0_Stop")
            End If
        End If
    End Sub

    ''' <summary>
    ''' SERVO1 stop on ID &amp;H71: the stored pulse with bit 15 clear, then the started flag is
    ''' cleared.
    ''' </summary>
    Sub SERVO1_Stop()
        Dim HighByte As Byte
        Dim LowByte As Byte
        If m_connected = True Then
            If m_SERVO1_enabled Then
                Dim sw As Integer
                sw = m_SERVO1_PULSE + &H0
                LowByte = sw And &HFF
                HighByte = (sw And &HFF00) / 256
                SendPacket(UART_ID_SERVO1_CONFIG, HighByte, LowByte)
                ReadPacket()
                m_SERVO1_START = False
            Else
                MsgBox("The IO Pin is not configured for SERVO1", vbOKOnly + vbExclamation, "Error: SERVO1_Stop")
            End If
        End If
    End Sub

    ''' <summary>
    ''' SERVO2 stop on ID &amp;H72, following the same pattern.
    ''' </summary>
    Sub SERVO2_Stop()
        Dim HighByte As Byte
        Dim LowByte As Byte
        If m_connected = True Then
            If m_SERVO2_enabled Then
                Dim sw As Integer
                sw = m_SERVO2_PULSE + &H0
                LowByte = sw And &HFF
                HighByte = (sw And &HFF00) / 256
                SendPacket(UART_ID_SERVO2_CONFIG, HighByte, LowByte)
                ReadPacket()
                m_SERVO2_START = False
            Else
                MsgBox("The IO Pin is not configured for SERVO2", vbOKOnly + vbExclamation, "Error: SERVO2_Stop")
            End If
        End If
    End Sub

    ''' <summary>
    ''' SERVO3 stop on ID &amp;H73, following the same pattern.
    ''' </summary>
    Sub SERVO3_Stop()
        Dim HighByte As Byte
        Dim LowByte As Byte
        If m_connected = True Then
            If m_SERVO3_enabled Then
                Dim sw As Integer
                sw = m_SERVO3_PULSE + &H0
                LowByte = sw And &HFF
                HighByte = (sw And &HFF00) / 256
                SendPacket(UART_ID_SERVO3_CONFIG, HighByte, LowByte)
                ReadPacket()
                m_SERVO3_START = False
            Else
                MsgBox("The IO Pin is not configured for SERVO3", vbOKOnly + vbExclamation, "Error: SERVO3_Stop")
            End If
        End If
    End Sub


#End Region

End Class
