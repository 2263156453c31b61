' Turns each comment's text into a cached, frozen bitmap and lays out every comment's size and
' screen position, alongside the play, pause and stop state of the player. Each frame a front
' method (kageMoji, fuchiMoji or farreMoji) queues its matching worker on the thread pool the
' first time a comment has no image. It draws the image only once the worker has stored it in
' comment.img and cleared comment.bDrawing. recompute must run before drawing: it clears every
' img, sets rows, font size, width, height, bSizeAdjust and y, and sets the seek bar range, so
' later frames rebuild bitmaps at the new size. The play methods share clsCommon.bPlay, barValue,
' baseTimeCnt and the stopwatch sw.
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Imaging
Imports commenomi.frmMain

Partial Public Class frmMain
    Inherits Window


    '
    ' 影文字描画
    '
    '
    ' comment.imgに影文字を描画する
    '
    Private Sub kageMoji(drawingContext As DrawingContext, x As Double, y As Double, ByRef comment As clsComment)
        ' The first frame with no image only queues the worker and draws nothing. bDrawing is set
        ' before queuing, so later frames do not queue a second job for the same comment while one
        ' is running.
        If comment.img is nothing then
            if not comment.bDrawing then
                comment.bDrawing = true 
                ThreadPool.QueueUserWorkItem(waitCallbackKage, comment)
            End If
        End If
        ' The image is drawn only when it exists and no worker is writing it. The target rect uses
        ' comment.width and height, so a comment that getCommentSize scaled down has its bitmap
        ' stretched into the smaller box.
        If Not comment.img Is Nothing Then
            If Not comment.bDrawing Then
                drawingContext.DrawImage(comment.img, New Rect(x, y, comment.width, comment.height))
            End If
        End If
    End Sub
    '
    ' comment.imgに影文字を描画する, ThreadPool用
    '
    Private Sub kageMojiDrawThread(state As Object)
        ' Runs on a pool thread. Any exception is caught, and the Finally still clears bDrawing,
        ' so the front method will queue the comment again on a later frame while img stays
        ' Nothing.
        Dim comment As clsComment = state
        Try
            ' getCommentColor runs before anything reads comment.colorRGB.
            getCommentColor(comment)

            Dim fontStyle As FontStyle
            If clsCommon.FONT_ITALIC = True Then
                fontStyle = FontStyles.Italic
            Else
                fontStyle = FontStyles.Normal
            End If

            Dim fontWeight As FontWeight
            If clsCommon.FONT_BOLD = True Then
                fontWeight = FontWeights.Bold
            Else
                fontWeight = FontWeights.Normal
            End If

            Dim fontName As String = clsCommon.FONT_NAME
            ' Multi-line comments (rows is set by recompute from the line-feed count) switch to
            ' the AA font in upright, regular weight, overriding the italic and bold settings.
            If comment.rows > 1 Then
                fontName = clsCommon.AA_FONT_NAME
                fontStyle = FontStyles.Normal
                fontWeight = FontWeights.Normal
            End If

            Dim textColor As System.Windows.Media.Color
            ' When both the text and the outline colour are pure black, the shadow uses light grey
            ' (192) instead, so the shadow stays visible against the black text.
            If comment.colorRGB.R = 0 And comment.colorRGB.G = 0 And comment.colorRGB.B = 0 And clsCommon.outlineColor.R = 0 And clsCommon.outlineColor.G = 0 And clsCommon.outlineColor.B = 0 Then
                textColor = Color.FromArgb(255, 192, 192, 192)
            Else
                textColor = clsCommon.outlineColor
            End If

            Dim textOutline As New FormattedText(comment.comment, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(New FontFamily(fontName), fontStyle, fontWeight, FontStretches.Normal), comment.fontSize, New SolidColorBrush(textColor))

            Dim textNormal As New FormattedText(comment.comment, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(New FontFamily(fontName), fontStyle, fontWeight, FontStretches.Normal), comment.fontSize, New SolidColorBrush(comment.colorRGB))
            Dim drawingVisualKage As New DrawingVisual()
            Dim drawingContextKage As DrawingContext = drawingVisualKage.RenderOpen()

            Dim drawingVisual As New DrawingVisual()
            Dim drawingContext As DrawingContext = drawingVisual.RenderOpen()

            ' The shadow offset scales with client height: 2 DIPs at 1080 high, 1 DIP at 540. The
            ' bitmap is enlarged by the same amount so the offset shadow is not clipped.
            Dim pad As Double = (2 * formClientHeight / 1080)       ' パディング(影)
            Dim commentOpacity As Integer = getCommentOpacity(comment)
            ' Opacity is a percentage: 70 becomes 0.7. It is pushed on both contexts and must be
            ' popped on each before Close; at 100 or more nothing is pushed.
            If commentOpacity < 100 Then
                drawingContextKage.PushOpacity(commentOpacity / 100)
                drawingContext.PushOpacity(commentOpacity / 100)
            End If

            ' BSP comments get a box behind the text: translucent black (alpha 64) for niconama
            ' info, otherwise translucent white (alpha 192), both with a 1-pixel dark grey border.
            ' It is drawn into the shadow visual, which carries the blur effect.
            If comment.isBSP = True Then
                If comment.isNiconamaInfo = True Then
                    drawingContextKage.DrawRectangle(New SolidColorBrush(System.Windows.Media.Color.FromArgb(64, 0, 0, 0)), Nothing, New Rect(0, 0, textNormal.WidthIncludingTrailingWhitespace + pad, textNormal.Height + pad))
                    drawingContextKage.DrawRectangle(Nothing, New Pen(New SolidColorBrush(Colors.DarkGray), 1), New Rect(0, 0, textNormal.WidthIncludingTrailingWhitespace + pad, textNormal.Height + pad))
                Else
                    drawingContextKage.DrawRectangle(New SolidColorBrush(System.Windows.Media.Color.FromArgb(192, 255, 255, 255)), Nothing, New Rect(0, 0, textNormal.WidthIncludingTrailingWhitespace + pad, textNormal.Height + pad))
                    drawingContextKage.DrawRectangle(Nothing, New Pen(New SolidColorBrush(Colors.DarkGray), 1), New Rect(0, 0, textNormal.WidthIncludingTrailingWhitespace + pad, textNormal.Height + pad))
                End If
            End If

            ' The blur radius scales with window height the same way as the padding. For example,
            ' COMMENT_FUCHI 4 gives radius 4 at 1080 high and 2 at 540.
            Dim blurEffect As New BlurEffect()
            blurEffect.Radius = clsCommon.COMMENT_FUCHI * formClientHeight / 1080

            drawingVisualKage.Effect = blurEffect

            ' The shadow text sits at (pad, pad) and the sharp text at (0, 0), which gives a
            ' diagonal drop shadow.
            drawingContextKage.DrawText(textOutline, New Point(pad, pad))
            If commentOpacity < 100 Then
                drawingContextKage.Pop()
            End If
            drawingContextKage.Close()
            drawingContextKage = Nothing

            drawingContext.DrawText(textNormal, New Point(0, 0))
            If commentOpacity < 100 Then
                drawingContext.Pop()
            End If
            drawingContext.Close()
            drawingContext = Nothing

            ' The pixel size is the DIP size times windowDpi, and the bitmap DPI is 96 times
            ' windowDpi, so its Width in DIPs matches the layout size. For example, 200 wide plus
            ' pad 2 at windowDpi 1.5 gives 303 pixels at 144 dpi, which is about 202 DIPs.
            Dim bitmap As New RenderTargetBitmap(CInt((textNormal.WidthIncludingTrailingWhitespace + pad) * windowDpi), CInt((textNormal.Height + pad) * windowDpi), 96 * windowDpi, 96 * windowDpi, PixelFormats.Pbgra32)
            ' The shadow visual is rendered first so the sharp text lands on top of it.
            bitmap.Render(drawingVisualKage)
            bitmap.Render(drawingVisual)
            ' Freezing lets the bitmap made on this pool thread be drawn from the UI thread.
            bitmap.Freeze()

            comment.img = bitmap
            ' A size set by getCommentSize's scaling is kept. Otherwise width and height take the
            ' bitmap's DIP size, which includes the padding.
            if comment.bSizeAdjust = false then
                comment.width = comment.img.Width
                comment.height = comment.img.Height
            end if
        Catch ex As Exception
        Finally
            ' bDrawing is cleared only after img and size are set, because the front method draws
            ' when img exists and bDrawing is False.
            comment.bDrawing = False
        End Try
    End Sub

    '
    ' 縁取り文字描画
    '
    '
    ' comment.imgに縁取り文字を描画する
    '
    Private Sub fuchiMoji(drawingContext As DrawingContext, x As Double, y As Double, ByRef comment As clsComment)
        ' Same queue-then-draw protocol as kageMoji, using the outline worker callback.
        If comment.img Is Nothing Then
            If Not comment.bDrawing Then
                comment.bDrawing = True
                ThreadPool.QueueUserWorkItem(waitCallbackFuchi, comment)
            End If
        End If
        If Not comment.img Is Nothing Then
            If Not comment.bDrawing Then
                drawingContext.DrawImage(comment.img, New Rect(x, y, comment.width, comment.height))
            End If
        End If
    End Sub
    '
    ' comment.imgに縁取り文字を描画する, ThreadPool用
    '
    Private Sub fuchiMojiDrawThread(state As Object)
        ' Runs on a pool thread. Exceptions are swallowed, and the Finally clears bDrawing so a
        ' later frame can retry.
        Dim comment As clsComment = state
        Try
            getCommentColor(comment)

            Dim fontStyle As FontStyle
            If clsCommon.FONT_ITALIC = True Then
                fontStyle = FontStyles.Italic
            Else
                fontStyle = FontStyles.Normal
            End If

            Dim fontWeight As FontWeight
            If clsCommon.FONT_BOLD = True Then
                fontWeight = FontWeights.Bold
            Else
                fontWeight = FontWeights.Normal
            End If

            Dim fontName As String = clsCommon.FONT_NAME
            If comment.rows > 1 Then
                fontName = clsCommon.AA_FONT_NAME
                fontStyle = FontStyles.Normal
                fontWeight = FontWeights.Normal
            End If

            Dim textNormal As New FormattedText(comment.comment, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(New FontFamily(fontName), fontStyle, fontWeight, FontStretches.Normal), comment.fontSize, New SolidColorBrush(comment.colorRGB))
            Dim drawingVisual As New DrawingVisual()
            Dim drawingContextStr As DrawingContext = drawingVisual.RenderOpen()

            Dim drawingVisualEffect As New DrawingVisual()
            Dim drawingContextEffect As DrawingContext = drawingVisualEffect.RenderOpen()

            ' The outline pen is pad wide and centred on the glyph edges, so it reaches pad/2
            ' outside them. That is why text is placed at (pad/2, pad/2) and the bitmap grows by
            ' pad. For example, COMMENT_FUCHI 4 at 1080 high gives pad 4 and an offset of 2.
            Dim pad As Double = clsCommon.COMMENT_FUCHI * formClientHeight / 1080       ' パディング(縁取り)
            Dim commentOpacity As Integer = getCommentOpacity(comment)
            If commentOpacity < 100 Then
                drawingContextStr.PushOpacity(commentOpacity / 100)
            End If

            If comment.isBSP = True Then
                If comment.isNiconamaInfo = True Then
                    drawingContextStr.DrawRectangle(New SolidColorBrush(System.Windows.Media.Color.FromArgb(64, 0, 0, 0)), Nothing, New Rect(0, 0, textNormal.WidthIncludingTrailingWhitespace + pad, textNormal.Height + pad))
                    drawingContextStr.DrawRectangle(Nothing, New Pen(New SolidColorBrush(Colors.DarkGray), 1), New Rect(0, 0, textNormal.WidthIncludingTrailingWhitespace + pad, textNormal.Height + pad))
                Else
                    drawingContextStr.DrawRectangle(New SolidColorBrush(System.Windows.Media.Color.FromArgb(192, 255, 255, 255)), Nothing, New Rect(0, 0, textNormal.WidthIncludingTrailingWhitespace + pad, textNormal.Height + pad))
                    drawingContextStr.DrawRectangle(Nothing, New Pen(New SolidColorBrush(Colors.DarkGray), 1), New Rect(0, 0, textNormal.WidthIncludingTrailingWhitespace + pad, textNormal.Height + pad))
                End If
            End If

            Dim textColor As System.Windows.Media.Color
            ' With black text and a black outline setting, the outline becomes mid grey (128) so
            ' the glyphs stay readable.
            If comment.colorRGB.R = 0 And comment.colorRGB.G = 0 And comment.colorRGB.B = 0 And clsCommon.outlineColor.R = 0 And clsCommon.outlineColor.G = 0 And clsCommon.outlineColor.B = 0 Then
                textColor = System.Windows.Media.Color.FromArgb(&HFF, &H80, &H80, &H80)
            Else
                textColor = clsCommon.outlineColor
            End If

            ' effect
            If clsCommon.COMMENT_FUCHI_BOKASHI = True Then

                ' In the optional soft-edge mode, the opacity push is separate for the effect
                ' visual because it has its own drawing context.
                If commentOpacity < 100 Then
                    drawingContextEffect.PushOpacity(commentOpacity / 100)
                End If

                Dim oText As New FormattedText(comment.comment, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(New FontFamily(fontName), fontStyle, fontWeight, FontStretches.Normal), comment.fontSize, New SolidColorBrush(textColor))

                Dim blurEffect As New BlurEffect()
                ' The blur reaches past the outline by 5 DIPs at 1080 high. For example, pad 4
                ' gives radius 9 at 1080 and 4.5 at 540.
                blurEffect.Radius = pad + (5.0 * formClientHeight / 1080)

                drawingVisualEffect.Effect = blurEffect

                ' The blurred copy uses the outline colour at the same offset as the sharp text,
                ' so the glow is centred under the outline.
                drawingContextEffect.DrawText(oText, New Point(pad / 2, pad / 2))

                If commentOpacity < 100 Then
                    drawingContextEffect.Pop()
                End If
                drawingContextEffect.Close()
                drawingContextEffect = Nothing
            End If

            ' fuchi
            Dim myGeometry As Geometry = textNormal.BuildGeometry(New Point(pad / 2, pad / 2))

            ' The geometry is stroked before the text fill so the inner half of the pen is covered
            ' by the glyphs and only the outer half shows.
            drawingContextStr.DrawGeometry(Nothing, New Pen(New SolidColorBrush(textColor), pad), myGeometry)

            ' text
            drawingContextStr.DrawText(textNormal, New Point(pad / 2, pad / 2))

            If commentOpacity < 100 Then
                drawingContextStr.Pop()
            End If
            drawingContextStr.Close()
            drawingContextStr = Nothing

            ' Same DPI sizing as the shadow bitmap: DIP size plus pad, times windowDpi.
            Dim bitmap As New RenderTargetBitmap(CInt((textNormal.WidthIncludingTrailingWhitespace + pad) * windowDpi), CInt((textNormal.Height + pad) * windowDpi), 96 * windowDpi, 96 * windowDpi, PixelFormats.Pbgra32)

            ' The effect visual is rendered before the outlined text so the glow sits underneath
            ' it.
            bitmap.Render(drawingVisualEffect)
            bitmap.Render(drawingVisual)
            bitmap.Freeze()

            comment.img = bitmap
            if comment.bSizeAdjust = False then
                comment.width = comment.img.Width
                comment.height = comment.img.Height
            end if
        Catch ex As Exception
        Finally
            comment.bDrawing = False
        End Try

    End Sub

    '
    ' 遠文字描画
    '
    '
    ' comment.imgに遠文字を描画する
    '
    Private Sub farreMoji(drawingContext As DrawingContext, x As Double, y As Double, ByRef comment As clsComment)
        ' Same queue-then-draw protocol, using the distant-text worker callback.
        If comment.img Is Nothing Then
            If Not comment.bDrawing Then
                comment.bDrawing = True
                ThreadPool.QueueUserWorkItem(waitCallbackFarre, comment)
            End If
        End If
        If Not comment.img Is Nothing Then
            If Not comment.bDrawing Then
                drawingContext.DrawImage(comment.img, New Rect(x, y, comment.width, comment.height))
            End If
        End If
    End Sub
    '
    ' comment.imgに遠文字を描画する, ThreadPool用
    '
    Private Sub farreMojiDrawThread(state As Object)
        ' Runs on a pool thread with the same swallow-and-clear-bDrawing handling as the other
        ' workers.
        Dim comment As clsComment = state
        Try
            getCommentColor(comment)

            Dim fontStyle As FontStyle
            If clsCommon.FONT_ITALIC = True Then
                fontStyle = FontStyles.Italic
            Else
                fontStyle = FontStyles.Normal
            End If

            Dim fontWeight As FontWeight
            If clsCommon.FONT_BOLD = True Then
                fontWeight = FontWeights.Bold
            Else
                fontWeight = FontWeights.Normal
            End If

            Dim fontName As String = clsCommon.FONT_NAME
            If comment.rows > 1 Then
                fontName = clsCommon.AA_FONT_NAME
                fontStyle = FontStyles.Normal
                fontWeight = FontWeights.Normal
            End If
            ' The fill is always white here, and the comment's colour is used only for the outline
            ' drawn below.
            Dim textNormal As New FormattedText(comment.comment, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(New FontFamily(fontName), fontStyle, fontWeight, FontStretches.Normal), comment.fontSize, New SolidColorBrush(Colors.White))
            Dim drawingVisual As New DrawingVisual()
            Dim drawingContextStr As DrawingContext = drawingVisual.RenderOpen()

            Dim commentOpacity As Integer = getCommentOpacity(comment)
            If commentOpacity < 100 Then
                drawingContextStr.PushOpacity(commentOpacity / 100)
            End If

            ' The padding is a fixed 6 DIPs and does not scale with window height, unlike the
            ' other two styles. So the outline is always 3 DIPs outside the glyphs, and the bitmap
            ' is 6 DIPs larger.
            Dim pad As Double = 6
            Dim textColor As System.Windows.Media.Color = comment.colorRGB
            ' The outline geometry is built at the same (pad/2, pad/2) offset where the text is
            ' drawn, so stroke and fill line up.
            Dim myGeometry As Geometry = textNormal.BuildGeometry(New Point(pad / 2, pad / 2))
            If comment.isBSP = True Then
                If comment.isNiconamaInfo = True Then
                    drawingContextStr.DrawRectangle(New SolidColorBrush(System.Windows.Media.Color.FromArgb(64, 0, 0, 0)), Nothing, New Rect(0, 0, textNormal.WidthIncludingTrailingWhitespace + pad, textNormal.Height + pad))
                    drawingContextStr.DrawRectangle(Nothing, New Pen(New SolidColorBrush(Colors.DarkGray), 1), New Rect(0, 0, textNormal.WidthIncludingTrailingWhitespace + pad, textNormal.Height + pad))
                Else
                    drawingContextStr.DrawRectangle(New SolidColorBrush(System.Windows.Media.Color.FromArgb(192, 255, 255, 255)), Nothing, New Rect(0, 0, textNormal.WidthIncludingTrailingWhitespace + pad, textNormal.Height + pad))
                    drawingContextStr.DrawRectangle(Nothing, New Pen(New SolidColorBrush(Colors.DarkGray), 1), New Rect(0, 0, textNormal.WidthIncludingTrailingWhitespace + pad, textNormal.Height + pad))
                End If
            End If
            ' The stroke in the comment's colour goes under the white fill, leaving a coloured rim
            ' about 3 DIPs wide.
            drawingContextStr.DrawGeometry(Nothing, New Pen(New SolidColorBrush(textColor), pad), myGeometry)
            drawingContextStr.DrawText(textNormal, New Point(pad / 2, pad / 2))
            If commentOpacity < 100 Then
                drawingContextStr.Pop()
            End If
            drawingContextStr.Close()
            drawingContextStr = Nothing

            Dim bitmap As New RenderTargetBitmap(CInt((textNormal.WidthIncludingTrailingWhitespace + pad) * windowDpi), CInt((textNormal.Height + pad) * windowDpi), 96 * windowDpi, 96 * windowDpi, PixelFormats.Pbgra32)
            bitmap.Render(drawingVisual)
            bitmap.Freeze()

            comment.img = bitmap
            if comment.bSizeAdjust = False then
                comment.width = comment.img.Width
                comment.height = comment.img.Height
            end if
        Catch ex As Exception
        Finally
            comment.bDrawing = False
        End Try
    End Sub

    '
    ' コメントデータ関連
    '
    '
    ' コメントのサイズを取得する
    '
    Private Sub getCommentSize(ByRef comment As clsComment)
        ' The font size comes from the base size and the big/small flags, then the text is
        ' measured with FormattedText. The size may then be scaled down to fit the window, and
        ' bSizeAdjust records whether that happened. Exceptions are swallowed, leaving whatever
        ' values were already assigned.
        Try
            Dim calcFontSize As Integer

            ' Big multiplies the base size and small divides it. For example, base 40 and factor
            ' 1.5 give 60 for big and CInt(26.67) = 27 for small.
            If comment.isBig = True Then
                calcFontSize = CInt(clsCommon.BASE_FONT_SIZE * clsCommon.BIG_SMALL_FACTOR)
            ElseIf comment.isSmall = True Then
                calcFontSize = CInt(clsCommon.BASE_FONT_SIZE / clsCommon.BIG_SMALL_FACTOR)
            Else
                calcFontSize = clsCommon.BASE_FONT_SIZE
            End If
            ' The size is clamped to at least 1, since a tiny base size divided for small comments
            ' could round to 0.
            If calcFontSize < 1 Then
                calcFontSize = 1
            End If

            Dim fontStyle As FontStyle
            If clsCommon.FONT_ITALIC = True Then
                fontStyle = FontStyles.Italic
            Else
                fontStyle = FontStyles.Normal
            End If

            Dim fontWeight As FontWeight
            If clsCommon.FONT_BOLD = True Then
                fontWeight = FontWeights.Bold
            Else
                fontWeight = FontWeights.Normal
            End If

            Dim fontName As String = clsCommon.FONT_NAME
            If comment.rows > 1 Then
                fontName = clsCommon.AA_FONT_NAME
                fontStyle = FontStyles.Normal
                fontWeight = FontWeights.Normal
            End If

            ' Measurement uses the same font rules as the draw workers, so the measured box
            ' matches the later bitmap apart from the padding.
            Dim textNormal As New FormattedText(comment.comment, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(New FontFamily(fontName), fontStyle, fontWeight, FontStretches.Normal), calcFontSize, Brushes.White)
            comment.width = textNormal.WidthIncludingTrailingWhitespace
            comment.height = textNormal.Height
            comment.fontSize = calcFontSize
            ' fontSize stays the unscaled size. When bSizeAdjust is set, the bitmap is rendered at
            ' full size and stretched into the smaller width and height.
            comment.bSizeAdjust = false
            ' Only fixed top, bottom and perm comments are narrowed to the window width; scrolling
            ' comments may be wider than the window.
            If comment.isUe Or comment.isShita Or comment.isPerm Then ' ue,shita,perm command

                Dim contentsWidth As Double = Me.ActualWidth

                ' The height is scaled by the same ratio so the aspect is kept. For example, 1200
                ' by 60 in an 800-wide window becomes 800 by 40.
                If contentsWidth<comment.width Then
                    comment.height = comment.height * (contentsWidth / comment.width)
                    comment.width = contentsWidth
                    comment.bSizeAdjust = true
                End If
            End If
            ' Any comment taller than the area between the margins is shrunk to fit it. For
            ' example, 300 by 900 with 600 available becomes 200 by 600.
            If Me.ActualHeight - TOP_MARGIN-BOTTOM_MARGIN < comment.height Then
                comment.width = comment.width * ((Me.ActualHeight - TOP_MARGIN-BOTTOM_MARGIN) / comment.height)
                comment.height = Me.ActualHeight - TOP_MARGIN-BOTTOM_MARGIN
                comment.bSizeAdjust = true
            End If
        Catch ex As Exception
        End Try
    End Sub
    '
    ' プレイスタート
    '
    Private Sub playStart()
        ' The frame clock and interval are reset, and the bar goes back to its start with time
        ' counting from there.
        fpsTimer.Restart()

        iOSdisplay = 0
        setTimerInterval()

        clsCommon.barValue = barMinValue

        clsCommon.baseTimeCnt = clsCommon.barValue
        clsCommon.sw.Restart()
        ' The position marker is centred on the bar's left edge.
        Canvas.SetLeft(lblBarPos, Canvas.GetLeft(lblBarBack) - lblBarPos.Width / 2)

        ' Playback starts only if paused; playComment toggles, so calling it while playing would
        ' pause instead.
        If Not clsCommon.bPlay Then
            playComment() ' プレイボタン押下
        End If
    End Sub
    '
    ' プレイボタン押下
    '
    Private Sub playComment()
        ' The play/pause toggle. On resume, baseTimeCnt takes the current bar value and the
        ' stopwatch restarts, so elapsed time is counted from where the bar stands.
        If clsCommon.bPlay Then
            clsCommon.bPlay = False
            clsCommon.sw.Stop()
        Else
            clsCommon.bPlay = True
            ' Pausing only stops sw and leaves baseTimeCnt alone; resuming re-bases on barValue,
            ' which picks up any seek made while paused.
            clsCommon.baseTimeCnt = clsCommon.barValue
            clsCommon.sw.Restart()
        End If

        ' The button shows the action it will perform next: pause while playing, play while
        ' stopped.
        If clsCommon.bPlay Then
            Dim img As New Image()
            img.Source = New BitmapImage(New Uri("images/pause.ico", UriKind.Relative))
            lblPlay.Content = img
        Else
            Dim img As New Image()
            img.Source = New BitmapImage(New Uri("images/play.ico", UriKind.Relative))
            lblPlay.Content = img
        End If
    End Sub
    '
    ' プレイストップ
    '
    Private Sub playStop()
        ' A full stop that pauses and rewinds the bar to its minimum.
        clsCommon.bPlay = False
        clsCommon.barValue = barMinValue

        clsCommon.baseTimeCnt = clsCommon.barValue
        ' Restart followed by Stop leaves the stopwatch at zero and not running.
        clsCommon.sw.Restart()
        clsCommon.sw.Stop()

        ' bPlay was just set False, so this always selects the play icon.
        If clsCommon.bPlay Then
            Dim img As New Image()
            img.Source = New BitmapImage(New Uri("images/pause.ico", UriKind.Relative))
            lblPlay.Content = img
        Else
            Dim img As New Image()
            img.Source = New BitmapImage(New Uri("images/play.ico", UriKind.Relative))
            lblPlay.Content = img
        End If
    End Sub
    '
    ' タイマー間隔設定
    '
    Public Sub setTimerInterval()
        ' The frame period in milliseconds; FPS 60 gives about 16.67, or 17 if wait is an integer.
        wait = 1000 / clsCommon.FPS
        ' The next frame is due counting from the current fpsTimer time, so a change of FPS does
        ' not trigger a burst of catch-up frames.
        nextframe = fpsTimer.ElapsedMilliseconds
    End Sub

    '
    ' コメントデータをループ処理し潜在表示位置とサイズを求める
    '
    Public Sub recompute()
        ' Lays out every comment in list order. Fixed top comments stack downward and fixed bottom
        ' comments stack upward while they keep arriving within the wait window. Scrolling
        ' comments take the first row slot they will not overlap, or else a random height.
        Dim scrnHeight As Double = Me.ActualHeight - TOP_MARGIN-BOTTOM_MARGIN  ' ウィンドウ高さ
        ' Example: a 600 DIP area with 12 rows gives 50 DIP slots.
        Dim slotHeight As Double = scrnHeight / clsCommon.COMMENT_ROWS          ' スロット高さ

        ' The three arrays are indexed by slot and hold the last comment placed there: its vpos,
        ' its width and its movement per frame. A vpos of -1 marks a free slot.
        Dim used(clsCommon.COMMENT_ROWS - 1) As Integer                         ' スロット、最後に表示されたコメントの表示開始時間
        Dim usedWidth(clsCommon.COMMENT_ROWS - 1) As Double                    ' スロット、最後に表示されたコメントの幅
        Dim usedInc(clsCommon.COMMENT_ROWS - 1) As Double                      ' スロット、最後に表示されたコメントのフレームあたり移動幅

        Dim r As Integer
        Dim ueHeight As Double
        Dim lastUeHeight As Double      ' 最後のueコメントの縦幅
        Dim shitaHeight As Double
        Dim lastUeVpos As Integer       ' 終了時間がlast_ue_vposより大きければその時間を格納
        Dim lastShitaVpos As Integer    ' 終了時間がlast_shita_vposより大きければその時間を格納
        Dim minVpos As Integer = 0     ' movies,mp4等のファイルの最小時間
        Dim maxVpos As Integer = 0     ' movies,mp4等のファイルの最大時間

        For r = 0 To UBound(used)
            used(r) = -1
        Next
        r = 0
        ueHeight = 0
        shitaHeight = 0
        lastUeVpos = -1
        lastShitaVpos = -1

        ' The base font is slot height times the rate percentage. For example, slot 50 and rate 80
        ' give BASE_FONT_SIZE 40.
        clsCommon.BASE_FONT_SIZE = CInt(getBaseFontSize() * (clsCommon.FONT_SIZE_RATE / 100))

        For Each comment In clsCommon.commentList
            ' Clearing img makes the draw methods re-render every bitmap at the new size.
            comment.img = Nothing                                           '  img削除
            ' rows counts line-feed-separated lines, so text without a line feed counts as 1.
            comment.rows = comment.comment.Split(vbLf).Length               ' 行数
            getCommentSize(comment)

            If minVpos > comment.vpos Then
                minVpos = comment.vpos
            End If
            If maxVpos < comment.vpos Then
                maxVpos = comment.vpos
            End If

            ' inc is the distance per frame needed to travel the window width plus the comment's
            ' own width within MSG_SHOW_TIME. For example, width 200, window 800, MSG_SHOW_TIME
            ' 4000 and TIMER_INTERVAL 10 give 1000 / 400 = 2.5 per frame.
            comment.inc = (comment.width + Me.ActualWidth) / (clsCommon.MSG_SHOW_TIME / TIMER_INTERVAL) ' フレームあたり移動幅

            Dim lastWait As Double
            If comment.isBSP Then
                lastWait = 5000 ' BSPコメントの表示中表示スロットを新規割当不能
            Else
                lastWait = 3000 ' コメントの表示中表示スロットを新規割当不能
            End If
            ' shitaコメント、ueコメントとその他コメントの分岐
            If comment.isUe Then
                ' vpos differences are compared against the wait divided by TIMER_INTERVAL. For
                ' example, 3000 / 10 gives a window of 300 vpos units, or 500 for BSP.
                If lastUeVpos > -1 And (comment.vpos - lastUeVpos) < lastWait / TIMER_INTERVAL Then ' 最後のコメントがlast_wait/timerInterval秒以内に表示
                    ' The offset grows by the previous ue comment's height while comments keep
                    ' arriving within the wait, so each one starts below the last.
                    ueHeight += lastUeHeight ' 縦幅追加
                Else
                    ueHeight = 0 'リセット
                End If
                ' If the stack would push this comment past the bottom, the offset starts again at
                ' the top.
                If ueHeight > scrnHeight - comment.height Then ' 縦幅がウィンドウからはみ出す時
                    ueHeight = 0 ' とりあえず0にしとく
                End If
                ' Large multi-line comments are pinned to the top margin and ignore the stack
                ' offset: big with 3 or more rows, small with 7 or more, or any comment over 5
                ' rows.
                If comment.isBig = True And comment.rows >= 3 Then
                    comment.y = TOP_MARGIN
                Else
                    If comment.isSmall = True And comment.rows >= 7 Then
                        comment.y = TOP_MARGIN
                    Else
                        If comment.rows > 5 Then
                            comment.y = TOP_MARGIN
                        Else
                            comment.y = ueHeight + TOP_MARGIN
                        End If
                    End If
                End If
                lastUeVpos = comment.vpos ' 最後に発生したコメントの時間を保存
                lastUeHeight = comment.height
            ElseIf comment.isShita Then ' shitaコメントの位置調整
                If lastShitaVpos > -1 And (comment.vpos - lastShitaVpos) < lastWait / TIMER_INTERVAL Then ' 最後のコメントがlast_wait/timerInterval秒以内に表示
                    ' Unlike the top stack, the running total here includes the current comment.
                    ' For example, two 40-high comments in quick succession land at scrnHeight-40
                    ' and scrnHeight-80.
                    shitaHeight += comment.height ' 縦幅追加
                Else
                    shitaHeight = comment.height ' 縦幅変わり
                End If
                If shitaHeight > scrnHeight Then ' 縦幅がウィンドウからはみ出す時
                    shitaHeight = comment.height ' とりあえずheightにしとく
                End If
                If comment.isBig = True And comment.rows >= 3 Then
                    comment.y = scrnHeight - comment.height + TOP_MARGIN
                Else
                    If comment.isSmall = True And comment.rows >= 7 Then
                        comment.y = scrnHeight - comment.height + TOP_MARGIN
                    Else
                        If comment.rows > 5 Then
                            comment.y = scrnHeight - comment.height + TOP_MARGIN
                        Else
                            ' The bottom of the stack is measured up from the area's bottom edge,
                            ' so later comments sit higher.
                            comment.y = scrnHeight - shitaHeight + TOP_MARGIN
                        End If
                    End If
                End If
                lastShitaVpos = comment.vpos ' 最後に発生したコメントの時間を保存
            Else ' ue, shita以外 // 重ならないスロットに割り当てる

                ' Large multi-line scrolling comments that fit the area skip slot allocation. They
                ' get a random y and claim no slot.
                If comment.height < scrnHeight Then
                    If (comment.isBig = True And comment.rows >= 3) OrElse (comment.isSmall = True And comment.rows >= 7) OrElse comment.rows > 5 Then
                        Dim adjHeight As Double = scrnHeight - comment.height
                        If adjHeight < 0 Then
                            adjHeight = 0
                        End If
                        ' The upper bound of Random.Next is exclusive, so y runs from 0 to
                        ' adjHeight-1 above the top margin.
                        comment.y = rnd.Next(0, CInt(adjHeight)) + TOP_MARGIN
                        Continue For
                    End If
                End If

                ' Slots are scanned from the top. A slot can be taken once its last comment has
                ' scrolled fully off, and once the new comment's own entry time has also passed.
                ' With a free slot (-1), Or still evaluates the Double divisions by zero, which
                ' give NaN without an exception.
                r = 0
                Do
                    ' 最後に表示されたコメントから消失までの時間後(used(r) + usedWidth(r) / usedInc(r))に表示する場合、
                    ' または表示から画面出現までの時間後に表示する場合（used(r) + comment.width / comment.inc）
                    If used(r) = -1 Or (used(r) + usedWidth(r) / usedInc(r) < comment.vpos And used(r) + comment.width / comment.inc < comment.vpos) Then
                        ' The comment is centred vertically in slot r. For example, slot 50,
                        ' height 40 and r 2 give 100 + 5 below the top margin.
                        comment.y = r * slotHeight + TOP_MARGIN + (slotHeight - comment.height) / 2
                        ' ここに来た時点で画面に出現後であるため、
                        ' next_y + height がscreen_height を超える場合は重なっているのでとりあえず中央にしとく
                        If comment.y + comment.height > scrnHeight + TOP_MARGIN Then
                            comment.y = (scrnHeight - comment.height) / 2 + TOP_MARGIN
                            Continue For
                        End If
                        ' The slot is recorded only when the comment fits, so a centred overflow
                        ' leaves the slot free for the next comment.
                        used(r) = comment.vpos
                        usedWidth(r) = comment.width
                        usedInc(r) = comment.inc
                        Continue For
                    End If
                    ' A multi-line comment steps the scan by its line count rather than by one
                    ' slot.
                    r += comment.rows
                Loop While UBound(used) >= r

                ' 重なっているとき
                Dim overlapHeight As Double = scrnHeight - comment.height
                If overlapHeight < 0 Then
                    overlapHeight = 0
                End If
                ' No slot was free, so the comment takes a random height that keeps it inside the
                ' area.
                comment.y = rnd.Next(0, CInt(overlapHeight)) + TOP_MARGIN
            End If
        Next

        ' minVpos starts at 0, so the bar minimum is 0 unless some comment has a negative vpos.
        barMinValue = minVpos

        ' The bar maximum is extended past the last comment by MSG_SHOW_TIME / 10 so the final
        ' comment can finish. With no positive vpos, the previous maximum is kept.
        If maxVpos > 0 Then
            barMaxValue = maxVpos + clsCommon.MSG_SHOW_TIME / 10
        End If

        ' Flags the renderer to rebuild its output after the layout change.
        bForceBmpRedraw = True

    End Sub
    '
    ' フォントサイズを取得する
    '
    Private Function getBaseFontSize() As Integer
        ' The default font size fills one row slot. For example, 600 / 12 gives 50, rounded by
        ' CInt.
        Dim scrnHeight As Double = Me.ActualHeight - TOP_MARGIN-BOTTOM_MARGIN
        Return CInt(scrnHeight / clsCommon.COMMENT_ROWS)
    End Function

    '
    ' コメントが入っているファイルを開く
    '
    Private Sub commentFileOpen()

        ' Opens at the user's desktop with no name preset.
        Dim dialog As New Microsoft.Win32.OpenFileDialog()

        dialog.FileName = ""
        dialog.DefaultExt = "*.*"
        dialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)

        Dim result As Boolean? = dialog.ShowDialog()

        ' ShowDialog returns a nullable Boolean; only a True result passes the chosen path to
        ' loadCommentFile.
        If result Then
            loadCommentFile(dialog.FileName)
        End If

    End Sub

End Class
