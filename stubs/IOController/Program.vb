''' <summary>
''' Runs the IO controller board stand-in:
''' IOController.exe BOARD-PORT PORT0 PORT2 AN0 AN1 AN2 AN3 AN4
''' with the input levels of ports 0 and 2 and the five analog values (decimal, or &amp;H hex).
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim board As New Board With {.Port0Input = CInt(args(1)), .Port2Input = CInt(args(2))}
        For i = 0 To 4
            board.Analog(i) = CInt(args(3 + i))
        Next
        board.Serve(args(0))
    End Sub
End Module
