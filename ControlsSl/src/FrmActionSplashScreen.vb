Public Class FrmActionSplashScreen
    Private Const HeightNoPb As Integer = 223
    Private Const HeightWithPb As Integer = 265

    Public Sub SetMessage(ByVal msg As String)
        lblMessage.Text = msg
        RefreshUi()
    End Sub

    Public Sub ShowProgressBar(Optional ByVal showPb As Boolean = True, Optional ByVal progress As Integer = 0)
        If showPb Then
            Size = New Size(Size.Width, HeightWithPb)
            PbSplash.Value = progress
        Else
            Size = New Size(Size.Width, HeightNoPb)
        End If

        PbSplash.Visible = showPb
    End Sub

    ''' <summary>
    ''' Negative values hide the bar; other values must fall within the bar's range, 0 to 100 by
    ''' default.
    ''' </summary>
    Public Sub SetProgress(ByVal progress As Integer)
        If progress < 0 Then
            ShowProgressBar(False, 0)
            Return
        End If

        If Not PbSplash.Visible Then
            ShowProgressBar(True, progress)
        Else
            PbSplash.Value = progress
        End If
        RefreshUi()
    End Sub

#Region "Ui Refresh"
    ''' <summary>
    ''' Invalidate then Update paints synchronously, so changes show while the UI thread is busy
    ''' with the long operation; the label is a window of its own, so it is updated too.
    ''' </summary>
    Private Sub RefreshUi()
        Invalidate()
        Update()
        lblMessage.Update()
    End Sub

#End Region
End Class
