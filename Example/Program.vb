' Shows a Downloader's progress on the splash, then prints the last status.
Module Program
    Sub Main()
        Dim splash As New ControlsSl.FrmActionSplashScreen()
        Dim downloader As New UpdateIxmenex.Downloader()
        AddHandler downloader.ProgressChanged,
            Sub(e)
                splash.SetMessage(e.UserState)
                splash.SetProgress(e.ProgressPercentage)
                ' An event arriving once the downloader is idle is taken as the final status.
                If Not downloader.IsBusy() Then
                    Console.WriteLine(e.UserState)
                    ' Closing the splash ends Application.Run, so Main returns.
                    splash.Close()
                End If
            End Sub
        ' Starting from Shown means the splash is already visible when progress events arrive.
        AddHandler splash.Shown,
            Sub()
                Try
                    downloader.DownloadCurrentVersionIfMissing()
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                    splash.Close()
                End Try
            End Sub
        Application.Run(splash)
    End Sub
End Module
