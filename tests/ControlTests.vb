''' <summary>
''' Checks, on a shown form, that the control's first child is a visible 33-by-33 picture and that
''' GetVersion returns v2.0.1.
''' </summary>
Public Class ControlTests
    <Fact>
    Public Sub ShowsItsPictureAndVersion()
        Using form As New Form(), io As New ClassLibrary1.RS232IO()
            form.Controls.Add(io)
            form.Show()
            Dim picture = DirectCast(io.Controls(0), PictureBox)
            Assert.True(picture.Visible)
            Assert.Equal(New Drawing.Size(33, 33), picture.Image.Size)
            Assert.Equal("v2.0.1", io.GetVersion())
        End Using
    End Sub
End Class
