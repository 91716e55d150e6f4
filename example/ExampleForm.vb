''' <summary>
''' A program that uses the RS232IO control: Example.exe COM-PORT-NUMBER. The form holds the
''' control; once shown it starts the connection and calls the board, printing each result, and
''' closing it stops the connection.
''' </summary>
Public Class ExampleForm
    Inherits Form
    Private ReadOnly io As New ClassLibrary1.RS232IO()
    Private ReadOnly comPort As Byte

    Public Sub New(ByVal comPort As Byte)
        Me.comPort = comPort
        Text = "RS232IO example"
        Controls.Add(io)
    End Sub

    Private Sub ExampleForm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        ' P2.7 to P2.4 inputs, P2.3 and P2.0 outputs, P2.2 SERVO0 and P2.1 PWM0.
        io.StartIOConnection(comPort, 1, 1, 1, 1, 0, 2, 2, 0)
        io.WriteByteIOPort(1, &HA5)
        Console.WriteLine("Port 1 written: &HA5")
        Console.WriteLine("Port 0: &H" & Hex(io.ReadByteIOPort(0)))
        Console.WriteLine("Port 2: &H" & Hex(io.ReadByteIOPort(2)))
        For channel As Byte = 0 To 4
            Console.WriteLine("AN" & channel & ": " & io.ReadAnalogChannel(channel))
        Next
        io.PWM0_SetDutyCycleAsPercentage(50)
        io.PWM0_Start()
        Console.WriteLine("PWM0 started at 50%")
        io.SERVO0_SetPulse(1500)
        io.SERVO0_Start()
        Console.WriteLine("SERVO0 started at 1500 us")
    End Sub

    Private Sub ExampleForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        io.StopIOConnection()
    End Sub

    Shared Sub Main(ByVal args As String())
        Application.Run(New ExampleForm(CByte(args(0))))
    End Sub
End Class
