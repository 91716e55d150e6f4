''' <summary>
''' Stand-in for the IO controller board (a device, not rebuilt here). It opens the board end of
''' the serial line and answers each 7-character request frame with one reply, from registers that
''' it keeps: the ping, the values written to ports 1 and 2, TRIS, PWM and servo (echoed back), the
''' input levels of ports 0 and 2 and the five analog values given when it starts.
''' </summary>
Public Class Board
    Public Port0Input As Integer
    Public Port2Input As Integer
    Public Analog(4) As Integer
    ''' <summary>The last value (byte1 and byte0) written at each address.</summary>
    Public Written(&H7F) As Integer
    Public Received As New List(Of String)
    ''' <summary>A lost board reads the requests and answers none.</summary>
    Public Lost As Boolean

    Public Function Answer(ByVal request As String) As String
        Dim address As Integer = Convert.ToInt32(request.Substring(1, 2), 16)
        Select Case address
            Case &H0
                Return "#000000"
            Case &H20
                Return Reply(address, Port0Input)
            Case &H22
                ' Output pins (TRIS2 bit clear) show the written latch, input pins the given levels.
                Dim tris As Integer = Written(&H32)
                Return Reply(address, (Written(&H12) And Not tris) Or (Port2Input And tris))
            Case &H60 To &H64
                Return Reply(address, Analog(address - &H60))
            Case Else
                Written(address) = Convert.ToInt32(request.Substring(3, 4), 16)
                Return request
        End Select
    End Function

    Private Function Reply(ByVal address As Integer, ByVal value As Integer) As String
        Return "#" & address.ToString("X2") & (value And &HFFFF).ToString("X4")
    End Function

    ''' <summary>Answers the requests that come in on the serial port portName, for ever.</summary>
    Public Sub Serve(ByVal portName As String)
        Dim line As New SerialPort(portName, 19200)
        Dim request As String = ""
        line.Open()
        Do
            request &= Chr(line.ReadByte())
            If request.Length = 7 Then
                Received.Add(request)
                Dim reply As String = If(Lost, "(lost)", Answer(request))
                Console.WriteLine(request & " -> " & reply)
                If Not Lost Then line.Write(reply)
                request = ""
            End If
        Loop
    End Sub
End Class
