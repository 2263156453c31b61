' Assigns each on-screen comment a display color from its command words, and gives the main window
' its own mouse handling: border resizing, caption dragging, double-click maximize or close, and
' right-button dragging of the playback bar. The left-press handler chooses one mode and records
' its anchor in shared fields (frameX, frameY, the bFrame flags, bMouseLeftDown, mouseTimer and
' the previous click position). The move handler reads those fields on every move to resize the
' window. Right-drag scrolling reads bMouseRightDown and its anchors, which are set outside these
' handlers. Presses on the playback labels and caption buttons return early and start none of
' these modes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Windows.Controls.Primitives

Partial Public Class frmMain
    Inherits Window

    ''' <summary>
    ''' Every command word is checked in order, so when several color words are present the last one
    ''' recognized wins; for example, cmds "red" then "blue" leaves blue. Named colors and their
    ''' aliases (white2/niconicowhite, red2/truered and so on) map to fixed opaque RGB values, and a
    ''' word starting with "#" is read as hex. The fallback after the loop runs only if no word
    ''' matched.
    ''' </summary>
    Sub getCommentColor(ByRef comment As clsComment)
        ' Reset first and cleared by any recognized color below; if it is still True after the
        ' loop, the default-color branch runs.
        comment.isDefaultColor = True
        For Each cmd In comment.cmds
            Select Case cmd
                Case "cyan"
                    comment.colorRGB = Color.FromArgb(255, 0, 255, 255)
                    comment.isDefaultColor = False
                Case "white"
                    comment.colorRGB = Color.FromArgb(255, 255, 255, 255)
                    comment.isDefaultColor = False
                Case "green"
                    comment.colorRGB = Color.FromArgb(255, 0, 255, 0)
                    comment.isDefaultColor = False
                Case "blue"
                    comment.colorRGB = Color.FromArgb(255, 0, 0, 255)
                    comment.isDefaultColor = False
                Case "pink"
                    comment.colorRGB = Color.FromArgb(255, 255, 128, 128)
                    comment.isDefaultColor = False
                Case "yellow"
                    comment.colorRGB = Color.FromArgb(255, 255, 255, 0)
                    comment.isDefaultColor = False
                Case "red"
                    comment.colorRGB = Color.FromArgb(255, 255, 0, 0)
                    comment.isDefaultColor = False
                Case "orange"
                    comment.colorRGB = Color.FromArgb(255, 255, 192, 0)
                    comment.isDefaultColor = False
                Case "purple"
                    comment.colorRGB = Color.FromArgb(255, 192, 0, 255)
                    comment.isDefaultColor = False
                Case "black"
                    comment.colorRGB = Color.FromArgb(255, 0, 0, 0)
                    comment.isDefaultColor = False

                ' Second color set; each alias pair shares one RGB value.
                Case "white2"
                    comment.colorRGB = Color.FromArgb(255, 204, 204, 153)
                    comment.isDefaultColor = False
                Case "niconicowhite"
                    comment.colorRGB = Color.FromArgb(255, 204, 204, 153)
                    comment.isDefaultColor = False
                Case "red2"
                    comment.colorRGB = Color.FromArgb(255, 204, 0, 51)
                    comment.isDefaultColor = False
                Case "truered"
                    comment.colorRGB = Color.FromArgb(255, 204, 0, 51)
                    comment.isDefaultColor = False
                Case "pink2"
                    comment.colorRGB = Color.FromArgb(255, 255, 51, 204)
                    comment.isDefaultColor = False
                Case "orange2"
                    comment.colorRGB = Color.FromArgb(255, 255, 102, 0)
                    comment.isDefaultColor = False
                Case "passionorange"
                    comment.colorRGB = Color.FromArgb(255, 255, 102, 0)
                    comment.isDefaultColor = False
                Case "yellow2"
                    comment.colorRGB = Color.FromArgb(255, 153, 153, 0)
                    comment.isDefaultColor = False
                Case "madyellow"
                    comment.colorRGB = Color.FromArgb(255, 153, 153, 0)
                    comment.isDefaultColor = False
                Case "green2"
                    comment.colorRGB = Color.FromArgb(255, 0, 204, 102)
                    comment.isDefaultColor = False
                Case "elementalgreen"
                    comment.colorRGB = Color.FromArgb(255, 0, 204, 102)
                    comment.isDefaultColor = False
                Case "cyan2"
                    comment.colorRGB = Color.FromArgb(255, 0, 204, 204)
                    comment.isDefaultColor = False
                Case "blue2"
                    comment.colorRGB = Color.FromArgb(255, 51, 153, 255)
                    comment.isDefaultColor = False
                Case "marineblue"
                    comment.colorRGB = Color.FromArgb(255, 51, 153, 255)
                    comment.isDefaultColor = False
                Case "purple2"
                    comment.colorRGB = Color.FromArgb(255, 102, 51, 204)
                    comment.isDefaultColor = False
                Case "nobleviolet"
                    comment.colorRGB = Color.FromArgb(255, 102, 51, 204)
                    comment.isDefaultColor = False
                Case "black2"
                    comment.colorRGB = Color.FromArgb(255, 102, 102, 102)
                    comment.isDefaultColor = False

                Case Else
                    ' Hex form, e.g. "#FF8000": CInt("&HFF8000") is 16744448, r =
                    ' Floor(16744448/65536) = 255, g = Floor(32768/256) = 128, b = 0, giving
                    ' 255,128,0.
                    If cmd.StartsWith("#") Then
                        ' Text that is not valid hex makes CInt throw, and a value above FFFFFF
                        ' gives r over 255, which cannot convert to the Byte that FromArgb takes.
                        ' Either way the exception is swallowed and this word is ignored, leaving
                        ' any earlier color in place.
                        Try
                            Dim iColor As Integer = CInt("&H" + cmd.Substring(1))
                            ' Dividing by 65536 and then 256 splits the packed value into red,
                            ' green and blue bytes; Floor is needed because / is floating-point
                            ' division in VB.
                            Dim r As Integer = Math.Floor(iColor / (256 * 256))
                            Dim g As Integer = Math.Floor((iColor - r * 256 * 256) / 256)
                            Dim b As Integer = iColor Mod 256

                            comment.colorRGB = Color.FromArgb(255, r, g, b)
                            comment.isDefaultColor = False
                        Catch ex As Exception

                        End Try


                    End If
            End Select
        Next

        If comment.isDefaultColor Then
            If clsCommon.DEFAULT_COLOR_RANDOM Then
                ' Makes up to six tries for a random color whose channel sum exceeds 255, which
                ' rejects very dark colors. rnd.Next(0, 255) returns 0 to 254, so a channel value
                ' of 255 is never drawn.
                For i = 0 To 5
                    Dim r As Integer = rnd.Next(0, 255)
                    Dim g As Integer = rnd.Next(0, 255)
                    Dim b As Integer = rnd.Next(0, 255)
                    Dim d As Integer = r + g + b
                    If d > 255 Then
                        comment.colorRGB = Color.FromArgb(255, r, g, b)
                        ' Return skips the white fallback below once a bright enough color is
                        ' found.
                        Return
                    End If
                Next
                ' All six tries were too dark, for example 50,60,70 summing to 180, so plain white
                ' is used.
                comment.colorRGB = Colors.White
            Else
                ' With random defaults off, every comment without a color word gets the same
                ' configured color.
                comment.colorRGB = clsCommon.defaultColor
            End If
        End If

    End Sub

    ''' <summary>
    ''' Decides what a left press starts: a resize from one of eight 5-pixel border zones, a caption
    ''' drag, a double-click action, or a captured press for later moves. Corner tests come before
    ''' single-edge tests, so a press at 2,2 sets only bFrameLeftTopChange.
    ''' </summary>
    Private Sub Window1_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Resize zones exist only in the Normal state; a maximized window goes straight to the hit
        ' tests below.
        If WindowState = WindowState.Normal Then
            If e.GetPosition(Me).X < 5 AndAlso e.GetPosition(Me).Y < 5 Then
                ' frameX and frameY are the anchor from which the move handler measures resize
                ' deltas; single-edge zones record only the axis they resize.
                frameX = e.GetPosition(Me).X
                frameY = e.GetPosition(Me).Y
                bFrameLeftTopChange = True
            ElseIf e.GetPosition(Me).X > Me.ActualWidth - 5 AndAlso e.GetPosition(Me).Y < 5 Then
                frameX = e.GetPosition(Me).X
                frameY = e.GetPosition(Me).Y
                bFrameRightTopChange = True
            ElseIf e.GetPosition(Me).X < 5 AndAlso e.GetPosition(Me).Y > Me.ActualHeight - 5 Then
                frameX = e.GetPosition(Me).X
                frameY = e.GetPosition(Me).Y
                bFrameLeftBottomChange = True
            ElseIf e.GetPosition(Me).X > Me.ActualWidth - 5 AndAlso e.GetPosition(Me).Y > Me.ActualHeight - 5 Then
                frameX = e.GetPosition(Me).X
                frameY = e.GetPosition(Me).Y
                bFrameRightBottomChange = True
            ElseIf e.GetPosition(Me).X < 5 Then
                frameX = e.GetPosition(Me).X
                bFrameLeftChange = True
            ElseIf e.GetPosition(Me).X > Me.ActualWidth - 5 Then
                frameX = e.GetPosition(Me).X
                bFrameRightChange = True
            ElseIf e.GetPosition(Me).Y < 5 Then
                frameY = e.GetPosition(Me).Y
                bFrameTopChange = True
            ElseIf e.GetPosition(Me).Y > Me.ActualHeight - 5 Then
                frameY = e.GetPosition(Me).Y
                bFrameBottomChange = True
            End If
        End If

        ' A press inside any playback label (bar position, bar background, play, stop, previous,
        ' next, speed) ends here and starts no drag, capture or double-click. bMouseLeftDown is
        ' not set, so any border flag set above does not resize on move. The bounds are exclusive,
        ' so a press exactly on a label edge falls through.
        If e.GetPosition(Me).X > Canvas.GetLeft(lblBarPos) AndAlso
            e.GetPosition(Me).X < Canvas.GetLeft(lblBarPos) + lblBarPos.Width AndAlso
            e.GetPosition(Me).Y > Canvas.GetTop(lblBarPos) AndAlso
            e.GetPosition(Me).Y < Canvas.GetTop(lblBarPos) + lblBarPos.Height Then
            Exit Sub
        End If
        If e.GetPosition(Me).X > Canvas.GetLeft(lblBarBack) AndAlso
            e.GetPosition(Me).X < Canvas.GetLeft(lblBarBack) + lblBarBack.Width AndAlso
            e.GetPosition(Me).Y > Canvas.GetTop(lblBarBack) AndAlso
            e.GetPosition(Me).Y < Canvas.GetTop(lblBarBack) + lblBarBack.Height Then
            Exit Sub
        End If
        If e.GetPosition(Me).X > Canvas.GetLeft(lblPlay) AndAlso
            e.GetPosition(Me).X < Canvas.GetLeft(lblPlay) + lblPlay.Width AndAlso
            e.GetPosition(Me).Y > Canvas.GetTop(lblPlay) AndAlso
            e.GetPosition(Me).Y < Canvas.GetTop(lblPlay) + lblPlay.Height Then
            Exit Sub
        End If
        If e.GetPosition(Me).X > Canvas.GetLeft(lblStop) AndAlso
            e.GetPosition(Me).X < Canvas.GetLeft(lblStop) + lblStop.Width AndAlso
            e.GetPosition(Me).Y > Canvas.GetTop(lblStop) AndAlso
            e.GetPosition(Me).Y < Canvas.GetTop(lblStop) + lblPlay.Height Then
            Exit Sub
        End If
        If e.GetPosition(Me).X > Canvas.GetLeft(lblPrev) AndAlso
            e.GetPosition(Me).X < Canvas.GetLeft(lblPrev) + lblPrev.Width AndAlso
            e.GetPosition(Me).Y > Canvas.GetTop(lblPrev) AndAlso
            e.GetPosition(Me).Y < Canvas.GetTop(lblPrev) + lblPrev.Height Then
            Exit Sub
        End If
        If e.GetPosition(Me).X > Canvas.GetLeft(lblNext) AndAlso
            e.GetPosition(Me).X < Canvas.GetLeft(lblNext) + lblNext.Width AndAlso
            e.GetPosition(Me).Y > Canvas.GetTop(lblNext) AndAlso
            e.GetPosition(Me).Y < Canvas.GetTop(lblNext) + lblNext.Height Then
            Exit Sub
        End If
        If e.GetPosition(Me).X > Canvas.GetLeft(lblSpeed) AndAlso
            e.GetPosition(Me).X < Canvas.GetLeft(lblSpeed) + lblSpeed.Width AndAlso
            e.GetPosition(Me).Y > Canvas.GetTop(lblSpeed) AndAlso
            e.GetPosition(Me).Y < Canvas.GetTop(lblSpeed) + lblSpeed.Height Then
            Exit Sub
        End If

        ' Caption handling applies only while the close button is shown.
        If lblCloseBtn.Visibility = Visibility.Visible Then
            ' The caption buttons' hit boxes start 5 pixels below their tops, and the close box
            ' ends 5 pixels short of its right side. Presses in those strips fall through to the
            ' caption and border handling instead.
            If (e.GetPosition(Me).X > Canvas.GetLeft(lblCloseBtn) AndAlso
                e.GetPosition(Me).X < Canvas.GetLeft(lblCloseBtn) + lblCloseBtn.Width - 5 AndAlso
                e.GetPosition(Me).Y > Canvas.GetTop(lblCloseBtn) + 5 AndAlso
                e.GetPosition(Me).Y < Canvas.GetTop(lblCloseBtn) + lblCloseBtn.Height) OrElse
                (e.GetPosition(Me).X > Canvas.GetLeft(lblMaxBtn) AndAlso
                e.GetPosition(Me).X < Canvas.GetLeft(lblMaxBtn) + lblMaxBtn.Width AndAlso
                e.GetPosition(Me).Y > Canvas.GetTop(lblMaxBtn) + 5 AndAlso
                e.GetPosition(Me).Y < Canvas.GetTop(lblMaxBtn) + lblMaxBtn.Height) OrElse
                (e.GetPosition(Me).X > Canvas.GetLeft(lblMinBtn) AndAlso
                e.GetPosition(Me).X < Canvas.GetLeft(lblMinBtn) + lblMinBtn.Width AndAlso
                e.GetPosition(Me).Y > Canvas.GetTop(lblMinBtn) + 5 AndAlso
                e.GetPosition(Me).Y < Canvas.GetTop(lblMinBtn) + lblMinBtn.Height) Then
                Exit Sub
            End If

            ' Caption band: below the 5-pixel top border, above CAPTION_HEIGHT and left of the
            ' right border.
            If e.GetPosition(Me).Y < CAPTION_HEIGHT And
            e.GetPosition(Me).Y > 5 And
            e.GetPosition(Me).X < Me.ActualWidth - 5 Then
                ' A second press counts as a double click only within GetDoubleClickTime
                ' milliseconds of the stored timestamp and at exactly the same window coordinates.
                ' Any movement between presses makes it a new first click.
                If fpsTimer.ElapsedMilliseconds - mouseTimer < GetDoubleClickTime() Then
                    If e.GetPosition(Me).X = prevMouseLeftDownX And e.GetPosition(Me).Y = prevMouseLeftDownY Then
                        ' A double click in the caption within the close button's width from the
                        ' left edge closes the window; elsewhere in the caption it toggles
                        ' maximize.
                        If e.GetPosition(Me).X < lblCloseBtn.Width Then
                            Me.Close()
                        Else
                            If Me.WindowState = WindowState.Maximized Then
                                Me.WindowState = WindowState.Normal
                            Else
                                Me.WindowState = WindowState.Maximized
                            End If
                        End If
                        Exit Sub
                    End If
                End If
                ' Stores this press as the first half of a possible double click before dragging
                ' begins.
                mouseTimer = fpsTimer.ElapsedMilliseconds
                prevMouseLeftDownX = e.GetPosition(Me).X
                prevMouseLeftDownY = e.GetPosition(Me).Y
                ' DragMove runs until the button is released, and Exit Sub keeps this press from
                ' also capturing the mouse and setting bMouseLeftDown.
                Me.DragMove()
                Exit Sub
            End If

        End If

        ' Outside the caption, a double click at the same point toggles maximize and never closes
        ' the window.
        If fpsTimer.ElapsedMilliseconds - mouseTimer < GetDoubleClickTime() Then
            If e.GetPosition(Me).X = prevMouseLeftDownX And e.GetPosition(Me).Y = prevMouseLeftDownY Then
                If Me.WindowState = WindowState.Maximized Then
                    Me.WindowState = WindowState.Normal
                Else
                    Me.WindowState = WindowState.Maximized
                End If
                Exit Sub
            End If
        End If
        mouseTimer = fpsTimer.ElapsedMilliseconds
        prevMouseLeftDownX = e.GetPosition(Me).X
        prevMouseLeftDownY = e.GetPosition(Me).Y
        ' Capturing the mouse keeps MouseMove events arriving while the pointer leaves the window
        ' during a border resize. bMouseLeftDown enables the resize branch in the move handler,
        ' and iOSx starts again at zero.
        Me.CaptureMouse()
        bMouseLeftDown = True
        iOSx = 0
    End Sub

    ''' <summary>
    ''' Sets the cursor for the border zone under the pointer, then applies any active resize and
    ''' right-button bar scrolling.
    ''' </summary>
    Private Sub Window1_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        ' Arrow is set first, so moving off a border, or moving over a maximized window, restores
        ' the normal cursor.
        Me.Cursor = Cursors.Arrow
        If WindowState = WindowState.Normal Then

            If e.GetPosition(Me).X < 5 AndAlso e.GetPosition(Me).Y < 5 Then
                Me.Cursor = Cursors.SizeNWSE
            ElseIf e.GetPosition(Me).X > Me.ActualWidth - 5 AndAlso e.GetPosition(Me).Y < 5 Then
                Me.Cursor = Cursors.SizeNESW
            ElseIf e.GetPosition(Me).X < 5 AndAlso e.GetPosition(Me).Y > Me.ActualHeight - 5 Then
                Me.Cursor = Cursors.SizeNESW
            ElseIf e.GetPosition(Me).X > Me.ActualWidth - 5 AndAlso e.GetPosition(Me).Y > Me.ActualHeight - 5 Then
                Me.Cursor = Cursors.SizeNWSE
            ElseIf e.GetPosition(Me).X < 5 Then
                Me.Cursor = Cursors.SizeWE
            ElseIf e.GetPosition(Me).X > Me.ActualWidth - 5 Then
                Me.Cursor = Cursors.SizeWE
            ElseIf e.GetPosition(Me).Y < 5 Then
                Me.Cursor = Cursors.SizeNS
            ElseIf e.GetPosition(Me).Y > Me.ActualHeight - 5 Then
                Me.Cursor = Cursors.SizeNS
            End If
        End If
        ' Only the flags chosen at press time act here. Moving the left or top edge shifts the
        ' window origin and shrinks the size by the same delta, so the opposite edge stays put.
        ' Moving the right or bottom edge only changes the size; for example, frameX 300 and
        ' pointer 320 add 20 to Width, and the anchor becomes 320.
        If bMouseLeftDown Then
            Dim diffX As Double = e.GetPosition(Me).X - frameX
            Dim diffY As Double = e.GetPosition(Me).Y - frameY
            If bFrameLeftChange Then
                prevWindowChange = True
                ' WPF rejects some sizes, such as a negative width; the exception is swallowed and
                ' the anchor below is still updated.
                Try
                    Me.Left = Me.Left + (e.GetPosition(Me).X - frameX)
                    Me.Width = Me.Width - (e.GetPosition(Me).X - frameX)
                Catch ex As Exception
                End Try
                ' The origin has moved, so the anchor is rebased by subtracting the delta measured
                ' before the move from the position read now, instead of taking the raw pointer
                ' position.
                frameX = e.GetPosition(Me).X - diffX
            End If
            If bFrameRightChange Then
                prevWindowChange = True
                Try
                    Me.Width = Me.Width + (e.GetPosition(Me).X - frameX)
                Catch ex As Exception
                End Try
                ' The right edge leaves the origin unchanged, so the current pointer position
                ' becomes the new anchor.
                frameX = e.GetPosition(Me).X
            End If
            If bFrameTopChange Then
                prevWindowChange = True
                Try
                    Me.Top = Me.Top + (e.GetPosition(Me).Y - frameY)
                    Me.Height = Me.Height - (e.GetPosition(Me).Y - frameY)
                Catch ex As Exception
                End Try
                frameY = e.GetPosition(Me).Y - diffY
            End If
            If bFrameBottomChange Then
                prevWindowChange = True
                Try
                    Me.Height = Me.Height + (e.GetPosition(Me).Y - frameY)
                Catch ex As Exception
                End Try
                frameY = e.GetPosition(Me).Y
            End If
            ' Corner resizes combine the two single-edge steps, horizontal first, each in its own
            ' Try so a rejected width does not block the height change.
            If bFrameLeftTopChange Then
                prevWindowChange = True
                Try
                    Me.Left = Me.Left + (e.GetPosition(Me).X - frameX)
                    Me.Width = Me.Width - (e.GetPosition(Me).X - frameX)
                Catch ex As Exception
                End Try
                frameX = e.GetPosition(Me).X - diffX
                Try
                    Me.Top = Me.Top + (e.GetPosition(Me).Y - frameY)
                    Me.Height = Me.Height - (e.GetPosition(Me).Y - frameY)
                Catch ex As Exception
                End Try
                frameY = e.GetPosition(Me).Y - diffY
            End If
            If bFrameRightTopChange Then
                prevWindowChange = True
                Try
                    Me.Width = Me.Width + (e.GetPosition(Me).X - frameX)
                Catch ex As Exception
                End Try
                frameX = e.GetPosition(Me).X
                Try
                    Me.Top = Me.Top + (e.GetPosition(Me).Y - frameY)
                    Me.Height = Me.Height - (e.GetPosition(Me).Y - frameY)
                Catch ex As Exception
                End Try
                frameY = e.GetPosition(Me).Y - diffY
            End If
            If bFrameLeftBottomChange Then
                prevWindowChange = True
                Try
                    Me.Left = Me.Left + (e.GetPosition(Me).X - frameX)
                    Me.Width = Me.Width - (e.GetPosition(Me).X - frameX)
                Catch ex As Exception
                End Try
                frameX = e.GetPosition(Me).X - diffX
                Try
                    Me.Height = Me.Height + (e.GetPosition(Me).Y - frameY)
                Catch ex As Exception
                End Try
                frameY = e.GetPosition(Me).Y
            End If
            If bFrameRightBottomChange Then
                prevWindowChange = True
                Try
                    Me.Width = Me.Width + (e.GetPosition(Me).X - frameX)
                Catch ex As Exception
                End Try
                frameX = e.GetPosition(Me).X
                Try
                    Me.Height = Me.Height + (e.GetPosition(Me).Y - frameY)
                Catch ex As Exception
                End Try
                frameY = e.GetPosition(Me).Y
            End If
        End If

        ' Dragging right lowers the bar value: with barValue 100, anchor 200 and pointer 215, val
        ' is 85.
        Dim val As Double = clsCommon.barValue - (e.GetPosition(Me).X - prevMouseRightDownXforiOS)

        ' A move that would take the value outside barMinValue to barMaxValue is skipped entirely
        ' and the anchor does not advance. The next in-range move is then measured from the last
        ' accepted point.
        If bMouseRightDown AndAlso
            val >= barMinValue AndAlso
            val <= barMaxValue Then

            ' Scrolling switches on once the pointer is more than 10 pixels from
            ' prevMouseRightDownX, so small jitter does not move the bar. Nothing here clears it,
            ' so it stays on for later moves.
            If Math.Abs(e.GetPosition(Me).X - prevMouseRightDownX) > 10 Then
                bScrollOn = True
            End If

            If bScrollOn Then
                ' iOSx keeps the latest per-move delta, 15 in the example above.
                iOSx = e.GetPosition(Me).X - prevMouseRightDownXforiOS

                clsCommon.barValue = val
                prevMouseRightDownXforiOS = e.GetPosition(Me).X

                ' barPosChanged is called after barValue and the anchor are updated, so it sees
                ' the new value.
                barPosChanged()
            End If
        End If

    End Sub


End Class
