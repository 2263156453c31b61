' Handles mouse, keyboard and drag-and-drop input for the main comment-player window: window
' resizing, the seek bar, the transport and window buttons, the right-click menu and the key
' shortcuts that jump the playback position. Dropped .dat files are parsed into an XML document of
' chat elements, which loadCommentXml takes in before playback starts. Every seek follows the same
' steps: set baseTimeCnt, then Restart the stopwatch sw and Stop it again when not playing, so
' elapsed time counts from the new base. Many handlers only set shared flags or fields (bPrevDown,
' bNextDown, bHoverTimeDisp, hoverLabel, bNgCommentSearch) that other code reads.
Imports Microsoft.Win32
Imports System.IO
Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Markup
Imports System.Xaml
Imports System.Data
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Windows.Threading
Imports System.Text

Partial Public Class frmMain
    Inherits Window


    ''' <summary>
    ''' Ends an edge or corner resize drag. The layout is recomputed once on release rather than on
    ''' every size step, and all eight edge flags are cleared whichever one was active.
    ''' </summary>
    Private Sub Window1_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonUp

        'ウィンドウを変更中だった場合、ウィンドウ再表示
        If prevWindowChange = True Then
            recompute()
            ' The new size becomes the baseline that the next resize drag is compared against.
            prevWindowWidth = ActualWidth
            prevWindowHeight = ActualHeight
            prevWindowChange = False
        End If

        bFrameLeftChange = False
        bFrameRightChange = False
        bFrameTopChange = False
        bFrameBottomChange = False
        bFrameLeftTopChange = False
        bFrameRightTopChange = False
        bFrameLeftBottomChange = False
        bFrameRightBottomChange = False

        bMouseLeftDown = False

        ' Pairs with the CaptureMouse taken when the drag or right press began.
        ReleaseMouseCapture()


    End Sub

    ''' <summary>
    ''' Moves playback to the value the seek bar now holds and clears the speech queue, so speech
    ''' does not carry on from the old position.
    ''' </summary>
    Private Sub barPosChanged()

        'タイマ表示更新
        baseTimeCnt = barValue
        ' Restart zeroes the stopwatch so elapsed time counts from the new base; when paused, Stop
        ' leaves it at zero so the position stays put.
        sw.Restart()
        If bPlay = False Then sw.Stop()

        bouyomichanClear()

    End Sub


    ''' <summary>
    ''' Lays out the bottom control row: play, stop, prev and next run left to right from x=15 with
    ''' 5-pixel gaps, then the speed label, and the time label sits against the right edge. The seek
    ''' bar fills the space between them, and the window buttons sit at the top right. Any exception
    ''' leaves the controls where they were.
    ''' </summary>
    Private Sub controlPositionReset()

        Try

            ' TOP_MARGIN is not used here; a maximized window has no caption strip to leave room
            ' for.
            If Me.WindowState = Windows.WindowState.Maximized Then
                TOP_MARGIN = 5
            Else
                TOP_MARGIN = CAPTION_HEIGHT + 5
            End If

            ' Both margins are zero, so every offset below is the plain layout.
            Dim V_MARGIN As Double = 0
            Dim H_MARGIN As Double = 0

            'ロケーター処理
            Canvas.SetLeft(lblPlay, 15 + H_MARGIN)
            Canvas.SetTop(lblPlay, Me.ActualHeight - lblPlay.Height - 3 + V_MARGIN)

            Canvas.SetLeft(lblStop, lblPlay.Width + 5 + 15 + H_MARGIN)
            Canvas.SetTop(lblStop, Me.ActualHeight - lblPlay.Height - 3 + V_MARGIN)

            Canvas.SetLeft(lblPrev, lblPlay.Width + 5 + lblStop.Width + 5 + 15 + H_MARGIN)
            Canvas.SetTop(lblPrev, Me.ActualHeight - lblPlay.Height - 3 + V_MARGIN)

            Canvas.SetLeft(lblNext, lblPlay.Width + 5 + lblStop.Width + 5 + lblPrev.Width + 5 + 15 + H_MARGIN)
            Canvas.SetTop(lblNext, Me.ActualHeight - lblPlay.Height - 3 + V_MARGIN)

            Canvas.SetLeft(lblSpeed, lblPlay.Width + 5 + lblStop.Width + 5 + lblPrev.Width + 5 + lblNext.Width + 5 + 15 + H_MARGIN)
            Canvas.SetTop(lblSpeed, Me.ActualHeight - lblPlay.Height - 3 + V_MARGIN)

            Canvas.SetLeft(lblTime, Me.ActualWidth - lblTime.Width - 5 - 10 + H_MARGIN)
            Canvas.SetTop(lblTime, Me.ActualHeight - lblTime.Height - 3 + V_MARGIN)

            ' The bar takes whatever width the buttons, speed and time labels leave. In a very
            ' narrow window it keeps 1, since WPF rejects a negative Width and the seek maths
            ' divides by it.
            lblBarBack.Width = Math.Max(1, Me.ActualWidth - (lblPlay.Width + 5 + lblStop.Width + 5 + lblPrev.Width + 5 + lblNext.Width + 5 + lblSpeed.Width + lblTime.Width + 15 + 15) - 10 - 5)
            ' Example: play, stop, prev and next each 30 wide, speed 50, time 100, window 800. The
            ' bar width is 800-320-10-5=465 and its left is 140+50+10+15=215, so it ends at 680,
            ' just before the time label at 800-100-15=685.
            Canvas.SetLeft(lblBarBack, lblPlay.Width + 5 + lblStop.Width + 5 + lblPrev.Width + 5 + lblNext.Width + 5 + lblSpeed.Width + 10 + 15 + H_MARGIN)
            Canvas.SetTop(lblBarBack, Me.ActualHeight - lblBarBack.Height - 10 + V_MARGIN)

            ' Puts the thumb at the bar's left edge; the drag and click handlers below move it
            ' along the bar.
            Canvas.SetLeft(lblBarPos, lblPlay.Width + 5 + lblStop.Width + 5 + lblPrev.Width + 5 + lblNext.Width + 5 + lblSpeed.Width + 10 + 15 + H_MARGIN)
            Canvas.SetTop(lblBarPos, Me.ActualHeight - lblBarPos.Height - 5 + V_MARGIN)

            ' The close, maximize and minimize buttons are placed right to left, each flush
            ' against the previous one.
            Canvas.SetLeft(lblCloseBtn, Me.ActualWidth - lblCloseBtn.Width)
            Canvas.SetTop(lblCloseBtn, 0)

            Canvas.SetLeft(lblMaxBtn, Me.ActualWidth - lblCloseBtn.Width - lblMaxBtn.Width)
            Canvas.SetTop(lblMaxBtn, 0)

            Canvas.SetLeft(lblMinBtn, Me.ActualWidth - lblCloseBtn.Width - lblMaxBtn.Width - lblMinBtn.Width)
            Canvas.SetTop(lblMinBtn, 0)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Relayout runs on every size change. recompute runs only when WindowState itself changes to
    ''' Maximized or Normal, so minimizing skips it; drag resizes are recomputed on mouse up
    ''' instead.
    ''' </summary>
    Private Sub Window1_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged

        controlPositionReset()

        '画面幅変更描画
        If Me.WindowState <> prevWindowState Then

            prevWindowState = Me.WindowState

            If (Me.WindowState = WindowState.Maximized Or Me.WindowState = WindowState.Normal) Then
                recompute()
            End If

        End If

    End Sub

    Private Sub Canvas1_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Canvas1.MouseDown

    End Sub

    ''' <summary>
    ''' Starts a right press: it captures the mouse, records where the press happened and starts a
    ''' comment lookup by setting bNgCommentSearch and clearing ngComment. ngCommentX/Y give the
    ''' point to search at, and the lookup that clears the flag runs outside this file.
    ''' </summary>
    Private Sub Window1_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseRightButtonDown

        '右ボタン押下処理

        'ローカル（iOS用）
        prevMouseRightDownXforiOS = e.GetPosition(Me).X

        CaptureMouse()

        bMouseRightDown = True
        ' Resets the horizontal drag state that a right-drag builds on.
        iOSx = 0

        bScrollOn = False

        prevMouseRightDownX = e.GetPosition(Me).X
        prevMouseRightDownY = e.GetPosition(Me).Y

        bNgCommentSearch = True
        ngComment = Nothing

        ngCommentX = e.GetPosition(Me).X
        ngCommentY = e.GetPosition(Me).Y


    End Sub

    ''' <summary>
    ''' A right release more than 10 pixels from the press counts as a drag, not a click. Example:
    ''' press at x=200, release at x=215, distance 15, so no menu is shown.
    ''' </summary>
    Private Sub Window1_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseRightButtonUp

        bMouseRightDown = False
        ReleaseMouseCapture()

        If Math.Abs(e.GetPosition(Me).X - prevMouseRightDownX) > 10 Then
            ContextMenu = Nothing
            Exit Sub
        End If

        '右ボタンアップ、メニュー表示
        While bNgCommentSearch = True
            ' Pumps window messages until the lookup started on the right press clears
            ' bNgCommentSearch. This relies on other code clearing the flag.
            System.Windows.Forms.Application.DoEvents()

        End While

        ' The four comment-specific items appear only when the lookup found a comment under the
        ' pointer.
        If ngComment Is Nothing Then

            userCommentListMenu.Visibility = Visibility.Hidden
            ngUserMenu.Visibility = Visibility.Hidden
            ngCommentMenu.Visibility = Visibility.Hidden
            commentDetailMenu.Visibility = Visibility.Hidden

        Else
            userCommentListMenu.Visibility = Visibility.Visible
            ngUserMenu.Visibility = Visibility.Visible
            ngCommentMenu.Visibility = Visibility.Visible
            commentDetailMenu.Visibility = Visibility.Visible
        End If

        'ファイル読込メニュー表示
        ContextMenu = mainMenu

    End Sub


    ''' <summary>
    ''' Same item visibility rule as the right-click path, but it opens the menu at once and does
    ''' not wait on a lookup.
    ''' </summary>
    Private Sub showMainMenu()

        If ngComment Is Nothing Then

            userCommentListMenu.Visibility = Visibility.Hidden
            ngUserMenu.Visibility = Visibility.Hidden
            ngCommentMenu.Visibility = Visibility.Hidden
            commentDetailMenu.Visibility = Visibility.Hidden

        Else
            userCommentListMenu.Visibility = Visibility.Visible
            ngUserMenu.Visibility = Visibility.Visible
            ngCommentMenu.Visibility = Visibility.Visible
            commentDetailMenu.Visibility = Visibility.Visible
        End If

        'ファイル読込メニュー表示
        ContextMenu = mainMenu
        ContextMenu.IsOpen = True

    End Sub

    ''' <summary>
    ''' FileDrop data is Nothing when the drop holds no files. The .dat files (extension checked
    ''' case-insensitively) are collected, and the first other file is loaded by loadCommentFile,
    ''' which stops the scan. Example: dropping a.dat, b.xml, c.dat loads b.xml, ignores c.dat, then
    ''' runs loadDatFile on a.dat alone, which clears commentList first.
    ''' </summary>
    Private Sub Window1_Drop(sender As Object, e As DragEventArgs) Handles Me.Drop

        'ドロップ時、ファイル読み込み
        Dim files As String() =
            DirectCast(e.Data.GetData(DataFormats.FileDrop), String())

        If files Is Nothing Then Exit Sub

        datFileList.Clear()

        For Each file As String In files

            If Path.GetExtension(file).ToLower = ".dat" Then

                datFileList.Add(file)
            Else

                loadCommentFile(file)
                Exit For

            End If

        Next

        If datFileList.Count > 0 Then
            loadDatFile()
        End If


    End Sub

    ''' <summary>
    ''' Converts the collected .dat files to XML, loads it and starts playback. It returns False if
    ''' either step fails. The title uses the first file in datFileList.
    ''' </summary>
    Private Function loadDatFile() As Boolean

        commentList.Clear()
        ngComment = Nothing

        Dim xmlText As String = ""

        If datToXmlString(xmlText) = False Then Return False

        If loadCommentXml(xmlText) = True Then

            Me.Title = System.IO.Path.GetFileName(drawCommentFileName) & " - commenomi"
            playStart()
            Return True

        Else
            Return False

        End If

    End Function

    ''' <summary>
    ''' Builds commentDoc from every file in datFileList. Each file is read as Shift_JIS and split
    ''' on LF into lines, and each line is split on "&lt;&gt;". Field 3 holds the post time and
    ''' "ID:" user, and field 4 holds the body. Each good line becomes a chat with date, a per-file
    ''' no starting at 1, and user_id. A second pass sets vpos from the earliest date across all
    ''' files. Any exception shows its message and returns False.
    ''' </summary>
    Private Function datToXmlString(ByRef xmlText As String) As Boolean

        Try

            xmlText = "<?xml version=""1.0"" encoding=""UTF-8"" ?><packet>"
            xmlText += "</packet>"
            commentDoc.LoadXml(xmlText)

            ' Zero means unset; the first parsed date replaces it.
            Dim minPostUnixTime As Long = 0

            drawCommentFileName = Nothing
            drawCommentFileNameImage = Nothing

            For Each commentFile As String In datFileList

                If drawCommentFileName Is Nothing Then
                    drawCommentFileName = commentFile
                End If

                Dim commentBuffer As String

                Dim sr As New System.IO.StreamReader(commentFile, System.Text.Encoding.GetEncoding("shift_jis"))

                commentBuffer = sr.ReadToEnd()

                sr.Close()

                Dim seq As Integer = 0

                For Each cl As String In commentBuffer.Split(New Char() {vbLf})

                    Dim post As String = Nothing
                    ' Set per line so one line's values never carry into the next.
                    Dim postDate As DateTime = Nothing

                    Dim postUnixTime As Long = 0

                    Dim userId As String = Nothing
                    Dim comment As String = Nothing
                    Dim bError As Boolean = False

                    Dim cnt As Integer = 0

                    For Each cs As String In Split(cl, "<>")

                        cnt += 1
                        If cnt = 3 Then
                            ' Everything before "ID:" is the time stamp.
                            post = Split(cs, "ID:")(0)

                            Try
                                ' Takes chars 0-9 as the date and 14-21 as the time, skipping the
                                ' four in between, as in "yyyy/mm/dd(x) hh:mm:ss". A parse failure
                                ' or a field too short for Substring marks the line bad. The
                                ' remaining fields are still scanned, but no chat is added.
                                postDate = DateTime.Parse(post.Substring(0, 10) & " " & post.Substring(14, 8))
                            Catch ex As Exception
                                bError = True
                                Continue For
                            End Try

                            postUnixTime = getUnixTime(postDate)

                            If minPostUnixTime = 0 Or minPostUnixTime > postUnixTime Then
                                minPostUnixTime = postUnixTime
                            End If

                            'userid
                            If Split(cs, "ID:").Length > 1 Then
                                userId = Split(cs, "ID:")(1)
                            End If


                        End If

                        If cnt = 4 Then
                            comment = cs
                            ' Line breaks are kept before tags are stripped. &gt; and &lt; are
                            ' unescaped only after the strip, so escaped brackets in the text are
                            ' not taken for tags.
                            comment = comment.Replace("<br>", vbCrLf)
                            comment = System.Text.RegularExpressions.Regex.Replace(comment, "<.*?>", "")
                            comment = comment.Replace("&gt;", ">")
                            comment = comment.Replace("&lt;", "<")

                        End If

                    Next

                    ' A blank or short line has no date field and adds no chat.
                    If bError = False AndAlso cnt >= 3 Then

                        seq += 1

                        Dim chatElement As XmlElement = commentDoc.CreateElement("chat")
                        commentDoc.DocumentElement.AppendChild(chatElement)

                        chatElement.SetAttribute("mail", "")
                        chatElement.SetAttribute("vpos", "")
                        chatElement.SetAttribute("date", postUnixTime)
                        chatElement.SetAttribute("no", seq)
                        chatElement.SetAttribute("user_id", userId)

                        Dim utext As XmlText = commentDoc.CreateTextNode(comment)

                        chatElement.AppendChild(utext)

                    End If


                Next

            Next

            'ROOTのVPOS先頭に設定
            For Each posterElement As XmlElement In commentDoc.DocumentElement.SelectNodes("chat")

                ' vpos is hundredths of a second after the earliest post. Example: a post 90
                ' seconds after the earliest gets vpos 9000. The date attribute string is
                ' converted to a number implicitly.
                posterElement.SetAttribute("vpos", (posterElement.GetAttribute("date") - minPostUnixTime) * 100)

            Next


            xmlText = commentDoc.OuterXml

            Return True

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' e.LeftButton is a MouseButtonState, and nonzero means Pressed. Capturing keeps MouseMove
    ''' events coming while the pointer leaves the thumb.
    ''' </summary>
    Private Sub lblBarPos_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        If e.LeftButton <> 0 Then
            lblBarPos.CaptureMouse()
            bBarButtonDown = True

            hoverTimeDisp()
        End If

    End Sub

    ''' <summary>
    ''' While dragging, the thumb is centred under the cursor, and moves that would put its centre
    ''' past either end of the bar are ignored. The hover time is refreshed on every move, dragging
    ''' or not.
    ''' </summary>
    Private Sub lblBarPos_MouseMove(sender As Object, e As MouseEventArgs)

        If bBarButtonDown = True Then

            Dim tempLeft As Double = e.GetPosition(Me).X - lblBarPos.Width / 2

            If tempLeft < Canvas.GetLeft(lblBarBack) - lblBarPos.Width / 2 Or tempLeft > Canvas.GetLeft(lblBarBack) + lblBarBack.Width - lblBarPos.Width / 2 Then

            Else

                Canvas.SetLeft(lblBarPos, tempLeft)

                ' Maps the thumb centre linearly onto the bar range. Example: bar left 215, width
                ' 465, thumb 10, range 0-93000. Cursor at 447.5 gives left 442.5 and centre 447.5,
                ' and (447.5-215)/465=0.5 gives barValue 46500.
                barValue = (Canvas.GetLeft(lblBarPos) - Canvas.GetLeft(lblBarBack) + lblBarPos.Width / 2) / lblBarBack.Width * (barMaxValue - barMinValue) + barMinValue
                baseTimeCnt = barValue

                barPosChanged()

            End If

        End If

        hoverTimeDisp()

    End Sub

    Private Sub lblBarPos_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)

        bBarButtonDown = False
        lblBarPos.ReleaseMouseCapture()

    End Sub

    ''' <summary>
    ''' Previews the time under the cursor without seeking. The shown time includes the timeShiftCnt
    ''' offset, as the thumb's hover does.
    ''' </summary>
    Private Sub lblBarBack_MouseMove(sender As Object, e As MouseEventArgs)

        Dim vp As Double = (e.GetPosition(lblBarBack).X) / lblBarBack.Width * (barMaxValue - barMinValue) + barMinValue
        hoverTimeContent = getFormatTime(vp + timeShiftCnt)
        hoverTimeX = Canvas.GetLeft(lblBarBack) + e.GetPosition(lblBarBack).X
        hoverTimeY = Canvas.GetTop(lblPlay)

        bHoverTimeDisp = True

    End Sub

    ''' <summary>
    ''' Seeks to the click point by centring the thumb there. The click lands on the bar, so the
    ''' centre stays within it, and the same mapping as the drag gives barValue.
    ''' </summary>
    Private Sub lblBarBack_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)

        'クリック位置にバーを移動
        Canvas.SetLeft(lblBarPos, e.GetPosition(Me).X - lblBarPos.Width / 2)
        barValue = (Canvas.GetLeft(lblBarPos) - Canvas.GetLeft(lblBarBack) + lblBarPos.Width / 2) / lblBarBack.Width * (barMaxValue - barMinValue) + barMinValue
        baseTimeCnt = barValue

        barPosChanged()

    End Sub

    ''' <summary>
    ''' Shows the thumb's time centred over it, at the height of the control row.
    ''' </summary>
    Private Sub hoverTimeDisp()

        '時刻表示HOVER
        hoverTimeContent = getFormatTime(barValue + timeShiftCnt)
        hoverTimeX = Canvas.GetLeft(lblBarPos) + lblBarPos.Width / 2
        hoverTimeY = Canvas.GetTop(lblPlay)

        bHoverTimeDisp = True
    End Sub

    Private Sub lblBarBack_MouseLeave(sender As Object, e As EventArgs)

        '時刻表示HOVER
        bHoverTimeDisp = False

    End Sub

    Private Sub lblBarPos_MouseLeave(sender As Object, e As EventArgs)

        '時刻表示HOVER
        bHoverTimeDisp = False

    End Sub

    ''' <summary>
    ''' Capturing makes the matching button-up arrive here even if the pointer leaves the label. The
    ''' grey is 64/255 alpha as a pressed look.
    ''' </summary>
    Private Sub lblPlay_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        lblPlay.CaptureMouse()
        lblPlay.Background = New SolidColorBrush(Color.FromArgb(64, 128, 128, 128))

    End Sub

    ''' <summary>
    ''' Because of the capture, the action runs on release even when the pointer is outside the
    ''' label.
    ''' </summary>
    Private Sub lblPlay_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)

        lblPlay.ReleaseMouseCapture()
        lblPlay.Background = New SolidColorBrush(Colors.Transparent)

        playComment()

    End Sub


    Private Sub lblStop_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        lblStop.CaptureMouse()
        lblStop.Background = New SolidColorBrush(Color.FromArgb(64, 128, 128, 128))

    End Sub

    Private Sub lblStop_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        lblStop.ReleaseMouseCapture()
        lblStop.Background = New SolidColorBrush(Colors.Transparent)

        playStop()

    End Sub

    ''' <summary>
    ''' bPrevDown stays True while the button is held, and other code reads it. The Left arrow key
    ''' sets the same flag.
    ''' </summary>
    Private Sub lblPrev_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        lblPrev.CaptureMouse()
        bPrevDown = True

        lblPrev.Background = New SolidColorBrush(Color.FromArgb(64, 128, 128, 128))

    End Sub

    Private Sub lblPrev_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        lblPrev.ReleaseMouseCapture()
        bPrevDown = False

        lblPrev.Background = New SolidColorBrush(Colors.Transparent)

    End Sub

    ''' <summary>
    ''' Same held-flag pattern as prev; the Right arrow key sets bNextDown too.
    ''' </summary>
    Private Sub lblNext_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        lblNext.CaptureMouse()
        bNextDown = True

        lblNext.Background = New SolidColorBrush(Color.FromArgb(64, 128, 128, 128))

    End Sub

    Private Sub lblNext_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        lblNext.ReleaseMouseCapture()
        bNextDown = False

        lblNext.Background = New SolidColorBrush(Colors.Transparent)

    End Sub


    Private Sub lblSpeed_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        lblSpeed.CaptureMouse()
        lblSpeed.Background = New SolidColorBrush(Color.FromArgb(64, 128, 128, 128))

    End Sub

    ''' <summary>
    ''' Opens the speed menu on release. The header shows the current speed to two decimals, and an
    ''' item is checked only when MY_SPEED equals its value exactly, so any other speed leaves all
    ''' ten unchecked.
    ''' </summary>
    Private Sub lblSpeed_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)

        lblSpeed.ReleaseMouseCapture()
        lblSpeed.Background = New SolidColorBrush(Colors.Transparent)

        'メニュー表示

        currentSpeedMenu.Header = "現在 " & MY_SPEED.ToString("0.00") & "倍"

        speed20xMenu.IsChecked = False
        speed15xMenu.IsChecked = False
        speed14xMenu.IsChecked = False
        speed12xMenu.IsChecked = False
        speed11xMenu.IsChecked = False
        speed10xMenu.IsChecked = False
        speed08xMenu.IsChecked = False
        speed05xMenu.IsChecked = False
        speed03xMenu.IsChecked = False
        speed01xMenu.IsChecked = False

        If MY_SPEED = 2.0 Then
            speed20xMenu.IsChecked = True
        End If
        If MY_SPEED = 1.5 Then
            speed15xMenu.IsChecked = True
        End If
        If MY_SPEED = 1.4 Then
            speed14xMenu.IsChecked = True
        End If
        If MY_SPEED = 1.2 Then
            speed12xMenu.IsChecked = True
        End If
        If MY_SPEED = 1.1 Then
            speed11xMenu.IsChecked = True
        End If
        If MY_SPEED = 1.0 Then
            speed10xMenu.IsChecked = True
        End If
        If MY_SPEED = 0.8 Then
            speed08xMenu.IsChecked = True
        End If
        If MY_SPEED = 0.5 Then
            speed05xMenu.IsChecked = True
        End If
        If MY_SPEED = 0.3 Then
            speed03xMenu.IsChecked = True
        End If
        If MY_SPEED = 0.1 Then
            speed01xMenu.IsChecked = True
        End If

        speedMenu.IsOpen = True

    End Sub


    Private Sub lblCloseBtn_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

    End Sub

    Private Sub lblCloseBtn_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Me.Close()

    End Sub

    ''' <summary>
    ''' hoverLabel records which window button the pointer is over; the three Enter and Leave pairs
    ''' only set or clear it.
    ''' </summary>
    Private Sub lblCloseBtn_MouseEnter(sender As Object, e As MouseEventArgs)

        hoverLabel = sender

    End Sub

    Private Sub lblCloseBtn_MouseLeave(sender As Object, e As MouseEventArgs)

        hoverLabel = Nothing

    End Sub

    Private Sub lblMaxBtn_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

    End Sub

    ''' <summary>
    ''' Toggles between maximized and normal. The SizeChanged handler then sees the state change and
    ''' recomputes.
    ''' </summary>
    Private Sub lblMaxBtn_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else

            Me.WindowState = Windows.WindowState.Maximized

        End If

    End Sub

    Private Sub lblMaxBtn_MouseEnter(sender As Object, e As MouseEventArgs)

        hoverLabel = sender

    End Sub

    Private Sub lblMaxBtn_MouseLeave(sender As Object, e As MouseEventArgs)

        hoverLabel = Nothing

    End Sub

    Private Sub lblMinBtn_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

    End Sub

    Private Sub lblMinBtn_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Me.WindowState = Windows.WindowState.Minimized

    End Sub

    Private Sub lblMinBtn_MouseEnter(sender As Object, e As MouseEventArgs)

        hoverLabel = sender

    End Sub

    Private Sub lblMinBtn_MouseLeave(sender As Object, e As MouseEventArgs)

        hoverLabel = Nothing

    End Sub

    ''' <summary>
    ''' Opens a modeless search window owned by this one. Each call creates a new window.
    ''' </summary>
    Private Sub searchComment()

        Dim cms As New frmCommentSearch()

        cms.Owner = Me
        cms.Show()

    End Sub

    ''' <summary>
    ''' Ctrl+F is taken only when Control is the sole modifier. Other Ctrl combinations fall through
    ''' to plain key handling, so Ctrl+A still jumps to the next "A" comment.
    ''' </summary>
    Private Sub Window1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        If Keyboard.Modifiers = ModifierKeys.Control AndAlso e.Key = Key.F Then
            searchComment()
            ' The Ctrl keydown set bCtrlDown, and it is cleared here because the search window
            ' takes focus.
            bCtrlDown = False

        Else

            ' Arrow keys set the same held flags as the prev/next buttons. Left and Right also
            ' clear the speech queue because the position will jump.
            If e.Key = Key.Left Then
                bPrevDown = True
                bouyomichanClear()
            End If
            If e.Key = Key.Right Then
                bNextDown = True
                bouyomichanClear()
            End If

            If e.Key = Key.Up Then
                bUpDown = True

            End If
            If e.Key = Key.Down Then
                bDownDown = True
            End If

            ' Or is not short-circuited here, but both sides are plain comparisons.
            If e.Key = Key.LeftCtrl Or e.Key = Key.RightCtrl Then bCtrlDown = True

            'ESCAPEキーの処理
            If e.Key = Key.Escape Then
                If Me.WindowState = WindowState.Maximized Then
                    Me.WindowState = WindowState.Normal
                End If
            End If

            If e.Key = Key.F5 Then
                MoveCommentPlayer()
            End If

            If e.Key = Key.A Then
                movePartComment("A", "Ａ")
            End If
            If e.Key = Key.B Then
                movePartComment("B", "Ｂ")
            End If
            If e.Key = Key.C Then
                movePartComment("C", "Ｃ")
            End If
            If e.Key = Key.K Then
                moveKitaComment("ｷﾀ", "キタ")
            End If

            If e.Key = Key.F9 Then
                'コメント移動開始
                vposRecompute()
            End If

            If e.Key = Key.D2 OrElse e.Key = Key.NumPad2 Then
                '30秒前
                move30secBefore()
            End If

            If e.Key = Key.D3 OrElse e.Key = Key.NumPad3 Then
                '30秒後ろ
                move30secAfter()
            End If

            If e.Key = Key.D0 OrElse e.Key = Key.NumPad0 Then
                '先頭
                moveZero()
            End If

            If e.Key = Key.T Then
                'ポスト時間の表示切り替え
                bPostDateDisplay = Not bPostDateDisplay

                ' Adds or removes the same amount, so two presses of T cancel out. Only shown
                ' times, which add timeShiftCnt, change; the playback position does not.
                If bPostDateDisplay = True Then
                    timeShiftCnt = timeShiftCnt + minPostDate / 10
                Else

                    timeShiftCnt = timeShiftCnt - minPostDate / 10
                End If

            End If

        End If


    End Sub

    ''' <summary>
    ''' Jumps to the first comment in commentList order that is past the current time and whose
    ''' whole text equals the half-width or full-width keyword. With no match nothing changes.
    ''' keywordComment keeps the hit.
    ''' </summary>
    Private Sub movePartComment(narrow As String, wide As String)

        '指定キーワードのコメントを探して移動する

        Dim keyComment As clsComment = Nothing

        For Each comment As clsComment In commentList
            If comment.vpos > timerCnt Then
                If comment.comment = narrow OrElse comment.comment = wide Then
                    keyComment = comment
                    Exit For
                End If
            End If
        Next

        If Not keyComment Is Nothing Then
            baseTimeCnt = keyComment.vpos

            keywordComment = keyComment

            sw.Restart()
            If bPlay = False Then sw.Stop()

        End If

    End Sub

    ''' <summary>
    ''' Same as movePartComment, but it matches text that starts with either form of the keyword.
    ''' </summary>
    Private Sub moveKitaComment(narrow As String, wide As String)

        '指定キーワードのコメントを探して移動する

        Dim keyComment As clsComment = Nothing

        For Each comment As clsComment In commentList
            If comment.vpos > timerCnt Then
                If comment.comment.StartsWith(narrow) OrElse comment.comment.StartsWith(wide) Then
                    keyComment = comment
                    Exit For
                End If
            End If
        Next

        If Not keyComment Is Nothing Then
            baseTimeCnt = keyComment.vpos

            keywordComment = keyComment

            sw.Restart()
            If bPlay = False Then sw.Stop()

        End If

    End Sub

    Private Sub move30secBefore()

        ' Stamps the moment of the jump from fpsTimer for the display code.
        iOSdisplay = fpsTimer.ElapsedMilliseconds

        ' 30*100 is 30 seconds in the hundredths used by vpos. Example: timerCnt 2000 gives -1000,
        ' which is clamped up to barMinValue.
        baseTimeCnt = timerCnt - 30 * 100

        If baseTimeCnt < barMinValue Then
            baseTimeCnt = barMinValue
        End If

        sw.Restart()
        If bPlay = False Then sw.Stop()

    End Sub
    Private Sub move30secAfter()

        iOSdisplay = fpsTimer.ElapsedMilliseconds

        ' Clamped to barMaxValue, so a jump near the end stops at the last position.
        baseTimeCnt = timerCnt + 30 * 100

        If baseTimeCnt > barMaxValue Then
            baseTimeCnt = barMaxValue
        End If

        sw.Restart()
        If bPlay = False Then sw.Stop()

    End Sub

    Private Sub moveZero()

        iOSdisplay = fpsTimer.ElapsedMilliseconds

        ' Jumps to 0, not barMinValue, so no clamp applies.
        baseTimeCnt = 0

        sw.Restart()
        If bPlay = False Then sw.Stop()

    End Sub


End Class
