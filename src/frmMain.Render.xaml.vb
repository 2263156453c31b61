' Paints every frame of a window that overlays scrolling comments on a time bar, and moves the
' playback position forward on each render. OnRender runs one pass per frame. It derives the
' current position timerCnt from baseTimeCnt plus the stopwatch, then draws the visible comments
' through drawComment, and then adds the overlays: seek message, density graph, hover tooltip and
' frame-rate text. computeForceList runs on a background thread and hands its results back through
' shared fields, setting bForceBmpRedraw last. drawComment also hit-tests comments for NG
' selection and queues newly shown comments on a lock-guarded speech list. Cached bitmaps are
' built at windowDpi scale and reused across frames until they are set to Nothing.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Net.Sockets
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.Windows.Media.Effects
Imports System.Windows.Controls.Primitives

Partial Public Class frmMain
    Inherits Window

    ''' <summary>
    ''' Everything on screen is redrawn here from shared fields, so draw order sets the stacking:
    ''' the background, then the comments, then the overlays on top.
    ''' </summary>
    Protected Overrides Sub OnRender(drawingContext As DrawingContext)

        ' Guards against a nested render; the flag is cleared only at the very end, so an
        ' exception partway through would leave later renders skipped.
        If bRendering = True Then
            Return
        End If

        bRendering = True

        ' An alpha of 1 is close to invisible, but it still gives the window a painted area, which
        ' keeps the window's shape visible and hit-testable.
        If bAeroGlass = False AndAlso bNoTransparent = False Then
            '透過塗（ウィンドウ外形がわかるように）
            drawingContext.DrawRectangle(New SolidColorBrush(Color.FromArgb(1, 1, 0, 0)), Nothing, New Rect(0, 0, ActualWidth, ActualHeight))
        End If

        'コメント非透過
        If bNoTransparent = True Then
            drawingContext.DrawRectangle(New SolidColorBrush(backgroundColor), Nothing, New Rect(0, 0, ActualWidth, ActualHeight))
        End If

        '操作パネル表示
        If lblPlay.Visibility = Windows.Visibility.Visible Then
            ' Fills a strip from 28 units above the bottom edge as the control panel backdrop,
            ' then a darker band inset 2 units top and bottom inside the seek bar's rectangle.
            drawingContext.DrawRectangle(New SolidColorBrush(Color.FromArgb(64, 128, 128, 128)), Nothing,
                                         New Rect(0, ActualHeight - 28, ActualWidth, ActualHeight))

            drawingContext.DrawRectangle(New SolidColorBrush(Color.FromArgb(128, 128, 128, 128)), Nothing,
                                         New Rect(Canvas.GetLeft(lblBarBack), Canvas.GetTop(lblBarBack) + 2, lblBarBack.Width, lblBarBack.Height - 4))
        End If

        ' The cursor is read in screen pixels through WinForms and converted into window
        ' coordinates, so it is tracked even when the window gets no mouse events.
        Dim movePoint As System.Drawing.Point = System.Windows.Forms.Cursor.Position
        Dim p As System.Windows.Point
        p = Me.PointFromScreen(New Point(movePoint.X, System.Windows.Forms.Cursor.Position.Y))

        ' Any movement inside the window restarts the 2000 ms idle clock and shows the panel. A
        ' cursor that stays still for over 2000 ms is hidden, and the panel is hidden too unless
        ' CONTROL_PANEL_DISPLAY pins it.
        If p.X <> savePointX OrElse p.Y <> savePointY Then
            savePointX = p.X
            savePointY = p.Y
            If p.X > 0 AndAlso p.X < ActualWidth AndAlso p.Y > 0 AndAlso p.Y < ActualHeight Then
                savePointCnt = fpsTimer.ElapsedMilliseconds
                If CONTROL_PANEL_DISPLAY = False Then
                    refreshControlPanel(True)
                End If
            End If
        Else
            If fpsTimer.ElapsedMilliseconds - savePointCnt > 2000 Then
                Cursor = Cursors.None
                If CONTROL_PANEL_DISPLAY = False Then
                    refreshControlPanel(False)
                End If
            End If
        End If

        'カーソルが下の方にある場合リフレッシュ
        If CONTROL_PANEL_DISPLAY = False Then
            ' Within 100 units of the bottom edge the panel is reshown on every frame, even when
            ' the cursor is still.
            If p.Y > ActualHeight - 100 AndAlso p.X > 0 AndAlso p.X < ActualWidth AndAlso p.Y > 0 AndAlso p.Y < ActualHeight Then
                refreshControlPanel(True)
            End If
        End If

        ' Only on a change of hovered caption button are all three backgrounds reset, so only the
        ' newly hovered one is highlighted.
        If hoverLabel IsNot prevHoverLabel Then
            prevHoverLabel = hoverLabel
            lblMinBtn.Background = New SolidColorBrush(Colors.Transparent)
            lblMaxBtn.Background = New SolidColorBrush(Colors.Transparent)
            lblCloseBtn.Background = New SolidColorBrush(Colors.Transparent)

            If hoverLabel IsNot Nothing Then
                hoverLabel.Background = New SolidColorBrush(Color.FromArgb(128, 192, 192, 192))
            End If
        End If

        ' The caption strip, the border and the title are drawn only when the window is not
        ' maximized.
        If WindowState = WindowState.Maximized Then
            '何もしない
        Else
            drawingContext.DrawRectangle(New SolidColorBrush(Color.FromArgb(64, 128, 128, 128)), Nothing,
                                         New Rect(0, 0, ActualWidth, CAPTION_HEIGHT))

            drawingContext.DrawRectangle(Nothing, New Pen(New SolidColorBrush(Color.FromArgb(128, 128, 128, 128)), 2),
                                         New Rect(0, 0, ActualWidth, ActualHeight))

            Dim s As String

            ' The title bitmap is built once, after the window has loaded, and reused until
            ' something clears drawCommentFileNameImage. Without a file name the title is just the
            ' fixed string.
            If drawCommentFileNameImage Is Nothing Then
                If bWindowLoaded Then
                    If drawCommentFileName Is Nothing Then
                        s = "commenomi"
                    Else
                        s = Path.GetFileName(drawCommentFileName) & " - commenomi"
                    End If

                    Dim formattedText As New FormattedText(s, Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Meiryo UI"), 14, New SolidColorBrush(Colors.White))

                    Dim bmp As New DrawingVisual()
                    Dim dc = bmp.RenderOpen()
                    dc.PushOpacity(0.8)
                    dc.DrawText(formattedText, New Point(0, 0))
                    dc.Pop()
                    dc.Close()

                    ' The pixel size is the text size times windowDpi, and the DPI is 96 times
                    ' windowDpi, so the bitmap keeps its size in device-independent units. For
                    ' example, at windowDpi 1.5 a 100-unit-wide text becomes 150 pixels at 144 DPI
                    ' and still draws 100 units wide.
                    drawCommentFileNameImage = New RenderTargetBitmap(CInt(formattedText.Width * windowDpi), CInt(formattedText.Height * windowDpi), 96 * windowDpi, 96 * windowDpi, PixelFormats.Pbgra32)
                    drawCommentFileNameImage.Render(bmp)
                    drawCommentFileNameImage.Freeze()

                End If
            End If

            If drawCommentFileNameImage IsNot Nothing Then
                drawingContext.DrawImage(drawCommentFileNameImage,
                            New Rect(5, 5, drawCommentFileNameImage.Width, drawCommentFileNameImage.Height))
            End If
        End If

        If lblSpeed.Visibility = Windows.Visibility.Visible Then
            ' The speed label bitmap is rebuilt only when the text (MY_SPEED followed by "x")
            ' changes. Otherwise the cached bitmap is centered inside lblSpeed's rectangle.
            If speedBtnTextBmp Is Nothing OrElse prevSpeedBtnText <> MY_SPEED & "x" Then
                prevSpeedBtnText = MY_SPEED & "x"

                Dim bmp2 As New DrawingVisual()
                Dim dc2 = bmp2.RenderOpen()

                Dim formattedText As New FormattedText(prevSpeedBtnText, Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(New FontFamily("Meiryo UI"), FontStyles.Normal, FontWeights.Bold, FontStretches.Normal), 14, New SolidColorBrush(Color.FromArgb(128, 255, 255, 255)))
                dc2.DrawText(formattedText, New Point(0, 0))
                dc2.Close()

                speedBtnTextBmp = New RenderTargetBitmap(CInt(formattedText.Width * windowDpi), CInt(formattedText.Height * windowDpi), 96 * windowDpi, 96 * windowDpi, PixelFormats.Pbgra32)
                speedBtnTextBmp.Render(bmp2)
                speedBtnTextBmp.Freeze()
            Else
                drawingContext.DrawImage(speedBtnTextBmp,
                                         New Rect(Canvas.GetLeft(lblSpeed) + (lblSpeed.Width - speedBtnTextBmp.Width) / 2, Canvas.GetTop(lblSpeed) + (lblSpeed.Height - speedBtnTextBmp.Height) / 2, speedBtnTextBmp.Width, speedBtnTextBmp.Height))
            End If
        End If

        ' Held seek keys move baseTimeCnt by wait*2 per frame, or wait*40 with Ctrl. The bound
        ' check uses timerCnt from the previous frame, so one step can overshoot, and the clamp
        ' further down catches it.
        If bPrevDown = True Then
            iOSdisplay = fpsTimer.ElapsedMilliseconds
            If timerCnt > barMinValue Then
                If bCtrlDown = True Then
                    baseTimeCnt -= wait * 40
                Else
                    baseTimeCnt -= wait * 2
                End If
            End If
        End If

        If bNextDown = True Then
            iOSdisplay = fpsTimer.ElapsedMilliseconds
            If timerCnt < barMaxValue Then
                If bCtrlDown = True Then
                    baseTimeCnt += wait * 40
                Else
                    baseTimeCnt += wait * 2
                End If
            End If
        End If

        ' The up and down keys change only timeShiftCnt, which offsets the time shown in lblTime
        ' and leaves playback where it is.
        If bUpDown = True Then
            If bCtrlDown = True Then
                timeShiftCnt += wait * 40
            Else
                timeShiftCnt += wait * 2
            End If
        End If

        If bDownDown = True Then
            If bCtrlDown = True Then
                timeShiftCnt -= wait * 40
            Else
                timeShiftCnt -= wait * 2
            End If
        End If

        ' iOSx is a seek velocity. Each frame subtracts it from baseTimeCnt and then moves it one
        ' step toward zero. For example, iOSx = 3 shifts the position back by 3, 2 and 1 over
        ' three frames, 6 in all. Reaching either end of the bar stops the motion at once.
        If iOSx <> 0 Then
            '早送りメッセージを表示するために押下時刻保持
            iOSdisplay = fpsTimer.ElapsedMilliseconds
            baseTimeCnt -= iOSx
            If baseTimeCnt < barMinValue Then
                baseTimeCnt = barMinValue
                iOSx = 0
            End If
            If baseTimeCnt > barMaxValue Then
                baseTimeCnt = barMaxValue
                iOSx = 0
            End If
            If iOSx > 0 Then iOSx -= 1
            If iOSx < 0 Then iOSx += 1
        End If

        ' The position is counted in units of TIMER_INTERVAL ms. For example, if TIMER_INTERVAL
        ' were 10, 1000 ms of stopwatch time at MY_SPEED 2 would add 200 to baseTimeCnt.
        timerCnt = baseTimeCnt + (sw.ElapsedMilliseconds * MY_SPEED / TIMER_INTERVAL)

        If timerCnt < barMinValue Then
            timerCnt = barMinValue
        End If
        If timerCnt > barMaxValue Then
            timerCnt = barMaxValue
        End If

        ' With an empty range the thumb is centered on the bar's left edge; the non-empty formula
        ' would divide by a zero-width range.
        If barMaxValue = 0 Then
            barValue = 0
            Canvas.SetLeft(lblBarPos, Canvas.GetLeft(lblBarBack) - (lblBarPos.Width / 2))
        Else
            barValue = timerCnt
            ' Maps the position linearly onto the bar: left = (barValue - barMinValue) * width /
            ' range + bar left - half the thumb. For example, with range 0 to 1000, width 200 and
            ' value 250, the thumb center sits 50 units into the bar.
            Canvas.SetLeft(lblBarPos, (barValue * (lblBarBack.Width / (barMaxValue - barMinValue))) - barMinValue * (lblBarBack.Width / (barMaxValue - barMinValue)) + Canvas.GetLeft(lblBarBack) - (lblBarPos.Width / 2))
        End If

        lblTime.Content = getFormatTime(timerCnt + timeShiftCnt)

        Dim winWidth As Double
        winWidth = ActualWidth
        Dim winHeight = ActualHeight
        ' formClientHeight is the comment area between the top and bottom margins, and it is
        ' passed to every drawComment call.
        formClientHeight = winHeight - TOP_MARGIN - BOTTOM_MARGIN

        Dim permCommentRow = 0
        Dim bFindNgComment As Boolean = False
        ' bFindNgComment is True only while no NG comment is picked; drawComment then hit-tests
        ' each drawn comment against ngCommentX/Y. A later hit overwrites an earlier one, so the
        ' comment drawn on top wins.
        If ngComment Is Nothing Then
            bFindNgComment = True
        End If

        Dim dispCnt = 0

        Dim lastDrawnComment As clsComment = Nothing

        ' Screen-wide opacity comes from the comment count of the previous frame, through
        ' screenCommentCnt, and is undone by the Pop after the loop.
        If OPACITY_SCREEN = True Then
            drawingContext.PushOpacity(getScreenOpacity() / 100)
        End If

        ' Comments are drawn in list order, so later entries cover earlier ones, and
        ' lastDrawnComment ends as the last visible entry.
        For Each comment In commentList
            ' Setting img to Nothing for hidden comments drops their cached image. drawComment
            ' also uses an img of Nothing to decide that a comment is newly shown.
            If comment.isNg Then
                comment.img = Nothing
                Continue For
            End If

            ' Permanent comments, other than BSP ones, stay on screen from vpos through
            ' permCommentDeleteVpos. They stack down from the top-left at TOP_MARGIN, each placed
            ' below the one before it.
            If comment.isPerm AndAlso comment.isBSP = False Then
                If timerCnt >= comment.vpos AndAlso timerCnt <= comment.permCommentDeleteVpos Then
                    Dim permCommentX = 0.0
                    Dim permCommentY = 0.0 + TOP_MARGIN
                    Dim permCommentH = comment.height

                    lastDrawnComment = comment

                    drawComment(drawingContext, permCommentX, permCommentY + permCommentRow, comment, bFindNgComment, formClientHeight)
                    dispCnt += 1
                    permCommentRow += permCommentH
                Else
                    comment.img = Nothing
                End If
                Continue For
            End If

            ' Fixed-position comments last 3000 ms, or 5000 ms for BSP comments. Dividing by
            ' TIMER_INTERVAL converts this to position units.
            Dim timeoutValue As Integer
            If comment.isBSP Then
                timeoutValue = 5000
            Else
                timeoutValue = 3000
            End If

            If timerCnt >= comment.vpos AndAlso timerCnt < comment.vpos + timeoutValue / TIMER_INTERVAL Then
                If comment.isUe OrElse comment.isShita Then
                    ' Top and bottom comments are centered horizontally at the y they already
                    ' carry. Once their time runs out they fall through to the scroll test below,
                    ' which does not draw them.
                    Dim rectX As Double = (winWidth - comment.width) / 2
                    Dim rectY As Double = comment.y

                    lastDrawnComment = comment

                    drawComment(drawingContext, rectX, rectY, comment, bFindNgComment, formClientHeight)
                    dispCnt += 1

                    Continue For
                End If
            End If

            ' A scrolling comment starts at the right edge and moves left by inc per unit of
            ' position. It stays visible until its right end passes x = 0.
            Dim rectX2 = winWidth - (timerCnt - comment.vpos) * comment.inc
            '画面スクロールでタイマー処理が止まった場合に残りのコメントを流す対策を入れるとバグる
            If timerCnt >= comment.vpos AndAlso rectX2 > -1 * comment.width Then
                If comment.isUe = False AndAlso comment.isShita = False Then
                    Dim rectX = rectX2
                    Dim rectY = comment.y
                    Dim rectH = comment.height

                    ' isPermUser comments skip the scroll and join the permanent stack on the
                    ' left, using the same running permCommentRow offset.
                    If comment.isPermUser Then
                        rectX = 0
                        rectY = 0 + TOP_MARGIN

                        lastDrawnComment = comment

                        drawComment(drawingContext, rectX, rectY + permCommentRow, comment, bFindNgComment, formClientHeight)
                        dispCnt += 1
                        permCommentRow += rectH
                    Else
                        lastDrawnComment = comment

                        drawComment(drawingContext, rectX, rectY, comment, bFindNgComment, formClientHeight)
                        dispCnt += 1
                    End If
                End If
            Else
                comment.img = Nothing
            End If

        Next

        If OPACITY_SCREEN = True Then
            drawingContext.Pop()
        End If

        ' The comment list window is told, by a posted WM_USER + 5, only when the last visible
        ' comment changes, not on every frame.
        ensureComment = lastDrawnComment
        If ensureComment IsNot prevEnsureComment Then
            If fCommentList IsNot Nothing AndAlso fCommentList.IsVisible Then
                PostMessage(fCommentList.winHandle, WM_USER + 5, 0, 0)
            End If
            prevEnsureComment = ensureComment
        End If

        ' An NG hit-test request applies to a single frame, and is cleared after every comment has
        ' had its chance to match.
        bNgCommentSearch = False

        ' When the seek message first appears or goes away, the speech queue is cleared so that
        ' comments already passed are not read out.
        If iOSflg <> iOSflgSave Then
            '読み上げ済み元に戻し時、棒読みちゃんのキューをクリア
            bouyomichanClear()
            iOSflgSave = iOSflg
        End If
        iOSflg = False
        ' The message lasts 2000 ms from the last seek input. It draws the time at a tenth of the
        ' window height, as a dark copy offset 2 units under a white copy, centered and aligned to
        ' the bottom of the client area.
        If iOSdisplay > 0 And fpsTimer.ElapsedMilliseconds - iOSdisplay < 2000 Then
            'キーボードによる早送りメッセージを表示
            ' Create the initial formatted text string.
            iOSflg = True
            iOSdisplay -= 1
            Dim formattedText As New FormattedText((lblTime.Content), Globalization.CultureInfo.CurrentCulture,
                                                   FlowDirection.LeftToRight,
                                                   New Typeface("MS UI Gothic"),
                                                   ActualHeight / 10, New SolidColorBrush(Color.FromArgb(192, 0, 0, 0)))
            ' Draw the formatted text string to the DrawingContext of the DrawingVisual.
            drawingContext.DrawText(formattedText, New Point((ActualWidth - formattedText.Width) / 2 + 2, formClientHeight - formattedText.Height + TOP_MARGIN + 2))

            Dim formattedText2 As New FormattedText((lblTime.Content), Globalization.CultureInfo.CurrentCulture,
                       FlowDirection.LeftToRight,
                       New Typeface("MS UI Gothic"),
                       ActualHeight / 10, New SolidColorBrush(Color.FromArgb(192, 255, 255, 255)))
            ' Draw the formatted text string to the DrawingContext of the DrawingVisual.
            drawingContext.DrawText(formattedText2, New Point((ActualWidth - formattedText2.Width) / 2, formClientHeight - formattedText2.Height + TOP_MARGIN))

        End If


        ' A pending recompute discards both graph bitmaps and starts computeForceList in the
        ' background. The graph reappears after that thread sets bForceBmpRedraw.
        If bHoverTimeDisp OrElse COMMENT_GRAPH_ALWAYS_DISPLAY Then
            If bForceRecompute = True Then
                bForceRecompute = False
                bForceBmpRedraw = False
                forceBmp = Nothing
                commentCountBmp = Nothing
                Dim forceThread As New Thread(AddressOf computeForceList)
                forceThread.IsBackground = True
                forceThread.Start()
            End If

            If bForceBmpRedraw Then
                ' The graph height is forceMax, capped to the window height, and the bitmap is at
                ' least 1x1 so that a zero width or count still gives a valid size.
                If forceMax > ActualHeight Then
                    forceMax = CInt(ActualHeight)
                End If

                Dim w = CInt(lblBarBack.ActualWidth)
                Dim h = forceMax
                If w < 1 Then w = 1
                If h < 1 Then h = 1
                forceBmp = New RenderTargetBitmap(CInt(w * windowDpi), CInt(h * windowDpi), 96 * windowDpi, 96 * windowDpi, PixelFormats.Pbgra32)
                Dim bmp As New DrawingVisual()
                Dim dc = bmp.RenderOpen()
                dc.PushOpacity(0.5)
                Dim x As Double = 0
                For Each y In forceList
                    If y > forceMax Then y = forceMax
                    ' Each sample becomes one bar with its foot on the bottom edge. The extra 1
                    ' unit of width makes neighbouring bars overlap and closes the gaps left by
                    ' fractional widths.
                    dc.DrawRectangle(New SolidColorBrush(Colors.Aqua), Nothing, New Rect(x, forceMax - y, lblBarBack.ActualWidth / forceList.Count + 1, y))
                    x += lblBarBack.ActualWidth / forceList.Count
                Next
                dc.Pop()
                dc.Close()
                dc = Nothing
                forceBmp.Render(bmp)
                bForceBmpRedraw = False
            End If

            ' The graph sits 3 units above the seek bar, its bottom touching that gap.
            If forceBmp IsNot Nothing Then
                drawingContext.DrawImage(forceBmp, New Rect(Canvas.GetLeft(lblBarBack), Canvas.GetTop(lblBarBack) - forceMax - 3, forceBmp.Width, forceBmp.Height))
            End If
        End If

        If bHoverTimeDisp Then
            If forceBmp IsNot Nothing Then
                If commentCountBmp Is Nothing Then
                    ' The statistics text is drawn twice into one bitmap: black, blurred and
                    ' offset 1 unit as a shadow, then white on top. The bitmap is built only once
                    ' the graph exists, since it needs the computed statistics.
                    Dim bmp As New DrawingVisual()
                    Dim dc = bmp.RenderOpen()
                    Dim blurEffect As New BlurEffect
                    blurEffect.Radius = 5

                    bmp.Effect = blurEffect
                    dc.PushOpacity(0.7)

                    Dim sz = "total " & commentList.Count & " ｺﾒ" & vbCrLf
                    sz &= "max " & forceCommePerMin & " ｺﾒ/分" & vbCrLf
                    sz &= "avg " & forceAvg & " ｺﾒ/分"

                    Dim formattedText As New FormattedText(sz, Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(New FontFamily("メイリオ"), FontStyles.Normal, FontWeights.Bold, FontStretches.Normal), 12, New SolidColorBrush(Colors.Black))
                    dc.DrawText(formattedText, New Point(1, 1))
                    dc.Pop()
                    dc.Close()

                    Dim bmp2 As New DrawingVisual()
                    Dim dc2 = bmp2.RenderOpen()
                    dc2.PushOpacity(0.7)

                    Dim formattedText2 As New FormattedText(sz, Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(New FontFamily("メイリオ"), FontStyles.Normal, FontWeights.Bold, FontStretches.Normal), 12, New SolidColorBrush(Colors.White))
                    dc2.DrawText(formattedText2, New Point(0, 0))
                    dc2.Pop()
                    dc2.Close()

                    commentCountBmp = New RenderTargetBitmap(CInt(formattedText2.Width * windowDpi), CInt(formattedText2.Height * windowDpi), 96 * windowDpi, 96 * windowDpi, PixelFormats.Pbgra32)
                    commentCountBmp.Render(bmp)
                    commentCountBmp.Render(bmp2)
                    commentCountBmp.Freeze()
                Else
                    drawingContext.DrawImage(commentCountBmp,
                    New Rect(ActualWidth - commentCountBmp.Width - 20, Canvas.GetTop(lblTime) - commentCountBmp.Height, commentCountBmp.Width, commentCountBmp.Height))
                End If
            End If

            ' The hover tooltip is a yellow box, padded by 2 units on each side, centered on
            ' hoverTimeX and ending 2 units above hoverTimeY.
            Dim hoverFormattedText As New FormattedText(hoverTimeContent, Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("MS UI Gothic"), 12, New SolidColorBrush(Colors.Black))
            drawingContext.PushOpacity(0.7)
            drawingContext.DrawRectangle(New SolidColorBrush(Colors.Yellow), Nothing, New Rect(hoverTimeX - (hoverFormattedText.Width / 2) - 2, hoverTimeY - hoverFormattedText.Height - 2 - 2, hoverFormattedText.Width + 4, hoverFormattedText.Height + 4))
            drawingContext.DrawText(hoverFormattedText, New Point(hoverTimeX - (hoverFormattedText.Width / 2), hoverTimeY - hoverFormattedText.Height - 2))
            drawingContext.Pop()
        End If

        frameCnt += 1


        ' About every 500 ms the frame rate is worked out as frames over elapsed seconds. For
        ' example, 30 frames in 600 ms gives 50 fps. rnd is reseeded at the same point.
        If fpsTimer.ElapsedMilliseconds - lastTickCount > 500 Then
            fpsCnt = frameCnt / ((fpsTimer.ElapsedMilliseconds - lastTickCount) / 1000)
            frameCnt = 0
            lastTickCount = fpsTimer.ElapsedMilliseconds
            rnd = New Random(Environment.TickCount)
        End If


        If FPS_DISPLAY = True Then
            'デバッグ用
            Dim s2 As String = dispCnt & "ｺﾒ " & fpsCnt & "fps"
            Dim formattedText As New FormattedText(s2, Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("MS UI Gothic"), 20, New SolidColorBrush(Colors.Red))
            drawingContext.DrawText(formattedText, New Point(ActualWidth - formattedText.Width - 10, TOP_MARGIN))
        End If

        ' This frame's visible count becomes the input to getScreenOpacity on the next frame.
        screenCommentCnt = dispCnt

        MyBase.OnRender(drawingContext)

        bRendering = False

    End Sub

    ''' <summary>
    ''' Computes the comment-density statistics away from the UI thread. It first copies every vpos,
    ''' then samples the bar range.
    ''' </summary>
    Private Sub computeForceList()
        Dim cList = New List(Of Long)
        For Each c In commentList
            cList.Add(c.vpos)
        Next

        Dim MAX As Integer = 0
        Dim MAX_KOMEPM As Integer = 0
        Dim KOMEPM_AVG As Integer = 0
        Dim force = New List(Of Integer)
        Dim forcePerMin = New List(Of Integer)

        ' The step is chosen to give about 3600 samples across the range. For example, range 0 to
        ' 36000 gives a step of 100, over 0..360000 scaled by 10.
        Dim delta = (barMaxValue - barMinValue) * 10 / 3600
        ' An empty range would give a zero step, which never ends the loop; it takes one sample.
        If delta = 0 Then delta = 1

        Dim yieldTimer = New System.Diagnostics.Stopwatch
        yieldTimer.Start()

        ' Positions are scaled by 10 on both sides so they compare with MSG_SHOW_TIME and with
        ' 60000 as milliseconds. Each sample counts the comments strictly inside the window that
        ' ends at it.
        For i As Double = barMinValue * 10 To barMaxValue * 10 Step delta
            Dim cnt = 0
            Dim cntPerMin = 0
            For Each val As Long In cList
                ' The work is samples times comments, so large lists take a long time. The short
                ' sleep every 100 ms yields the CPU while the loop runs.
                If val * 10 < i AndAlso val * 10 > i - MSG_SHOW_TIME Then
                    cnt += 1
                End If
                If val * 10 < i AndAlso val * 10 > i - 60000 Then
                    cntPerMin += 1
                End If
            Next
            force.Add(cnt)
            forcePerMin.Add(cntPerMin)
            If MAX < cnt Then
                MAX = cnt
            End If
            KOMEPM_AVG += cntPerMin
            If MAX_KOMEPM < cntPerMin Then
                MAX_KOMEPM = cntPerMin
            End If

            If yieldTimer.ElapsedMilliseconds > 100 Then
                Thread.Sleep(1)
                yieldTimer.Restart()
            End If
        Next
        ' All results are published first and bForceBmpRedraw is set last, so OnRender never
        ' builds the graph from lists that are only partly assigned.
        forceList = force
        forcePerMinList = forcePerMin
        forceMax = MAX
        forceCommePerMin = MAX_KOMEPM
        If force.Count > 0 Then
            forceAvg = KOMEPM_AVG / force.Count
        Else
            forceAvg = 0
        End If

        bForceBmpRedraw = True
    End Sub

    ''' <summary>
    ''' Draws one comment at (x, y) and, before that, adds outlines, runs the NG hit test and queues
    ''' speech.
    ''' </summary>
    Private Sub drawComment(drawingContext As DrawingContext, x As Double, y As Double, ByRef comment As clsComment, bFindNgComment As Boolean, formClientHeight As Double)

        ' A keyword match gets an aqua outline and the selected NG comment a red one; both can
        ' appear on the same comment.
        If comment Is keywordComment Then
            drawingContext.DrawRectangle(Nothing, New Pen(Brushes.Aqua, 3), New Rect(x, y, comment.width, comment.height))
        End If

        If comment Is ngComment Then
            drawingContext.DrawRectangle(Nothing, New Pen(Brushes.Red, 3), New Rect(x, y, comment.width, comment.height))
        Else
            ' Matches only when a search is pending and no NG comment exists yet, and only when
            ' the click point lies strictly inside this comment's rectangle.
            If bNgCommentSearch Then
                If bFindNgComment Then
                    If ngCommentX > x AndAlso ngCommentX < x + comment.width AndAlso ngCommentY > y AndAlso ngCommentY < y + comment.height Then
                        ngComment = comment
                    End If
                End If
            End If
        End If

        ' A comment is queued for reading only while it has no cached image and is not marked
        ' bDrawing. Since OnRender clears img for hidden comments, a comment that scrolls back
        ' into view can be queued again.
        If comment.img Is Nothing AndAlso comment.bDrawing = False AndAlso BOUYOMICHAN_CONNECT = True Then
            Dim lockTaken As Boolean = False
            Try
                ' lockTaken records whether the lock was acquired, so the Catch releases it only
                ' if Add threw while the lock was held.
                Monitor.Enter(syncBouyomichanCommentList, lockTaken)
                bouyomichanCommentList.Add(comment)
                Monitor.Exit(syncBouyomichanCommentList)
            Catch ex As Exception
                If lockTaken Then
                    Monitor.Exit(syncBouyomichanCommentList)
                End If
            End Try
        End If

        ' The renderer is chosen by isFarreComment first, then by COMMENT_FUCHIDORI between
        ' fuchiMoji and kageMoji.
        If comment.isFarreComment Then
            farreMoji(drawingContext, x, y, comment)
        Else
            If COMMENT_FUCHIDORI Then
                fuchiMoji(drawingContext, x, y, comment)
            Else
                kageMoji(drawingContext, x, y, comment)
            End If
        End If

    End Sub

    ''' <summary>
    ''' With OPACITY_UP, a one-row comment loses one opacity point per character, with a floor of
    ''' 20. For example, OPACITY 80 and 10 characters give 70, while 70 characters give 20.
    ''' </summary>
    Private Function getCommentOpacity(comment As clsComment) As Integer
        Dim commentOpacity As Integer = clsCommon.OPACITY
        If OPACITY_UP = True Then
            If comment.rows = 1 Then
                commentOpacity -= comment.comment.Length
            End If
        End If
        If commentOpacity < 20 Then
            commentOpacity = 20
        End If
        Return commentOpacity
    End Function

    ''' <summary>
    ''' Lowers opacity by half a point per comment on screen, with a floor of 20. For example,
    ''' OPACITY 80 with 40 comments gives 60, and OnRender then uses 0.6.
    ''' </summary>
    Private Function getScreenOpacity() As Integer
        Dim screenOpacity As Integer = clsCommon.OPACITY

        screenOpacity = screenOpacity - screenCommentCnt / 2

        If screenOpacity < 20 Then
            screenOpacity = 20
        End If
        Return screenOpacity
    End Function


End Class
