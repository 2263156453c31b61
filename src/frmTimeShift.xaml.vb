' Lets the user read and overwrite the displayed playback time as hours, minutes and seconds, with
' times held in hundredths of a second. Loading shows timerCnt + timeShiftCnt, and OK stores only
' the difference from timerCnt in timeShiftCnt, leaving timerCnt unchanged; Cancel writes nothing.
Imports System.Windows
Imports System.Windows.Controls
Public Class frmTimeShift
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim updateTime As Integer = CInt(timerCnt + timeShiftCnt)
        Try
            Dim sign = ""
            If updateTime < 0 Then
                sign = "-"
                updateTime = -updateTime
            End If
            ' Dividing by 100 turns hundredths into whole seconds; for example 366050 gives 3660
            ' seconds, shown as 01:01:00.
            Dim sec = CInt(Math.Floor(updateTime * 10 / 1000))
            Dim hour = CInt(Math.Floor(sec / 3600))
            Dim min = CInt(Math.Floor((sec - hour * 3600) / 60))
            sec = sec Mod 60
            txtHour.Text = sign & Right("00" & hour, 2)
            txtMin.Text = Right("00" & min, 2)
            txtSec.Text = Right("00" & sec, 2)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            Dim updateTime As Integer = CInt(txtHour.Text)
            ' Hours outside -99 to 99 go to the error message below, as does any text CInt cannot
            ' parse.
            If updateTime > 99 Or updateTime < -99 Then Throw New Exception
            updateTime *= 3600
            ' The text check catches "-0", whose value is zero, so minutes and seconds are still
            ' subtracted for negative times under one hour.
            If updateTime < 0 OrElse txtHour.Text.Trim().StartsWith("-") Then
                updateTime -= CDbl(txtMin.Text) * 60
                updateTime -= CDbl(txtSec.Text)
            Else
                updateTime += CDbl(txtMin.Text) * 60
                updateTime += CDbl(txtSec.Text)
            End If
            updateTime *= 100
            ' Subtracting timerCnt makes timerCnt + timeShiftCnt equal the entered time; entering
            ' 00:01:00 with timerCnt at 2000 stores 4000.
            updateTime -= timerCnt
            timeShiftCnt = updateTime
            Me.Close()
        Catch ex As Exception
            MsgBox("入力内容に誤りがあります。", MsgBoxStyle.Critical, "エラー")
        End Try
    End Sub


    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub txtHour_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtHour.GotFocus
        txtHour.SelectAll()
    End Sub

    Private Sub txtMin_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtMin.GotFocus
        txtMin.SelectAll()
    End Sub

    Private Sub txtSec_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtSec.GotFocus
        txtSec.SelectAll()
    End Sub
End Class
