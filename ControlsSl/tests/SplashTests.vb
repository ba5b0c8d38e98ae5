''' <summary>
''' Checks that SetMessage sets the label text, and that SetProgress shows the bar with value 40 but
''' hides it for -1.
''' </summary>
Public Class SplashTests
    <Fact>
    Public Sub ShowsMessageAndProgress()
        Using splash As New FrmActionSplashScreen()
            splash.Show()
            splash.SetMessage("Downloading")
            Assert.Equal("Downloading", splash.lblMessage.Text)

            splash.SetProgress(40)
            Assert.True(splash.PbSplash.Visible)
            Assert.Equal(40, splash.PbSplash.Value)

            splash.SetProgress(-1)
            Assert.False(splash.PbSplash.Visible)
        End Using
    End Sub
End Class
