' Code-behind for the main player window. It builds the window's canvas, clears held-key flags on
' key release, and toggles playback with Space. On closing it copies window geometry and the
' shared settings into conf and saves it under a cross-process mutex. It can also snap the window
' onto the main window of a named process, and the mouse wheel shifts the playback position.
' Playback state such as baseTimeCnt, the stopwatch sw and the key flags is shared with the rest
' of the class.
Imports System.Xml
Imports System.IO
Imports System.IO.Pipes
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Interop
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.Serialization.Json
Imports System.Text.RegularExpressions
Imports System.Windows.Ink
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Threading
Imports System.Windows.Media.TextFormatting
Imports System.Xml.Serialization
Imports commenomi.clsCommon

Partial Public Class frmMain
    Inherits Window

    ''' <summary>
    ''' Set by the first InitializeComponent call so that later calls return at once instead of
    ''' replacing Canvas1 and the window content.
    ''' </summary>
    Private _contentLoaded As Boolean

    Public Delegate Sub renderDelegate()

    ''' <summary>
    ''' Sequential layout makes the fields marshal in their declared order, so the order must not
    ''' change.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure DWM_BLURBEHIND
        Public dwFlags As Integer
        Public fEnable As Boolean
        Public hRgnBlur As IntPtr
        Public fTransitionOnMaximized As Boolean
    End Structure
    ''' <summary>
    ''' Filled by GetWindowRect in MoveCommentPlayer with the target window's edges in left, top,
    ''' right, bottom order, which the sequential layout keeps.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure NATIVE_RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Window1 = Me
        Canvas1 = New Canvas()
        Me.Content = Canvas1
    End Sub

    ''' <summary>
    ''' Each arrow or Ctrl release clears only its own held-down flag; every other key leaves all
    ''' flags unchanged.
    ''' </summary>
    Private Sub Window1_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp

        If e.Key = Key.Left Then
            bPrevDown = False
        End If
        If e.Key = Key.Right Then
            bNextDown = False
        End If
        If e.Key = Key.Up Then
            bUpDown = False
        End If
        If e.Key = Key.Down Then
            bDownDown = False
        End If

        ' Both Ctrl keys share one flag, so releasing either one clears it even while the other is
        ' still held.
        If e.Key = Key.LeftCtrl Or e.Key = Key.RightCtrl Then
            bCtrlDown = False
        End If

    End Sub

    Private Sub Window1_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Bounds are captured only in the Normal state, so a maximized or minimized window keeps
        ' the last normal bounds in conf.
        If Me.WindowState = Windows.WindowState.Normal Then
            conf.windowLeft = Me.Left
            conf.windowTop = Me.Top
            conf.windowWidth = Me.ActualWidth
            conf.windowHeight = Me.ActualHeight
            ' The saved size is clamped, so a width of 150 is stored as 200 and a height of 80 as
            ' 100.
            If conf.windowWidth < 200 Then
                conf.windowWidth = 200
            End If
            If conf.windowHeight < 100 Then
                conf.windowHeight = 100
            End If
        End If
        ' Visibility is recorded before the list window is closed, because closing it would make
        ' IsVisible false.
        If Not fCommentList Is Nothing AndAlso fCommentList.IsVisible Then
            COMMENT_LIST_DISPLAY = True
            fCommentList.windowClose()
        Else
            COMMENT_LIST_DISPLAY = False
        End If
        ' The comment list geometry comes from the COMMENT_LIST_* values, not from reading the
        ' list window here.
        conf.commentListLeft = COMMENT_LIST_LEFT
        conf.commentListTop = COMMENT_LIST_TOP
        conf.commentListWidth = COMMENT_LIST_WIDTH
        conf.commentListHeight = COMMENT_LIST_HEIGHT
        conf.commentListWidths = COMMENT_LIST_WIDTHS
        conf.commentListColumns = COMMENT_LIST_COLUMNS

        conf.mySpeed = MY_SPEED
        conf.bigSmallFactor = BIG_SMALL_FACTOR
        conf.msgShowTime = MSG_SHOW_TIME
        conf.commentRows = COMMENT_ROWS
        conf.opacity = clsCommon.OPACITY
        conf.opacity_up = OPACITY_UP
        conf.opacity_screen = OPACITY_SCREEN
        conf.rtb_new = RTB_NEW
        conf.use_aero_glass = USE_AERO_GLASS
        conf.no_transparent = NO_TRANSPARENT
        conf.auto_scroll = AUTO_SCROLL
        conf.comment_player_top_most = COMMENT_PLAYER_TOP_MOST
        conf.comment_list_display = COMMENT_LIST_DISPLAY
        conf.fps = FPS
        conf.fpsDisplay = FPS_DISPLAY

        conf.comment_graph_always_display = COMMENT_GRAPH_ALWAYS_DISPLAY

        conf.vsync = VSYNC
        conf.use_dwm_flush = USE_DWM_FLUSH
        conf.fontName = FONT_NAME
        conf.aaFontName = AA_FONT_NAME
        conf.fontBold = FONT_BOLD
        conf.fontItalic = FONT_ITALIC
        conf.fontSizeRate = FONT_SIZE_RATE
        conf.defaultColorRandom = DEFAULT_COLOR_RANDOM
        conf.commentFuchidori = COMMENT_FUCHIDORI
        conf.commentFuchi = COMMENT_FUCHI
        conf.commentFuchiBokashi = COMMENT_FUCHI_BOKASHI
        conf.outlineColor = outlineColor
        conf.defaultColor = defaultColor
        conf.backgroundColor = backgroundColor
        conf.targetProcessName = TARGET_PROCESS_NAME
        conf.targetTopMargin = TARGET_TOP_MARGIN
        conf.targetBottomMargin = TARGET_BOTTOM_MARGIN
        conf.targetLeftMargin = TARGET_LEFT_MARGIN
        conf.targetRightMargin = TARGET_RIGHT_MARGIN
        conf.bouyomichan_folder = BOUYOMICHAN_FOLDER
        conf.bouyomichan_wait_time = BOUYOMICHAN_WAIT_TIME
        conf.ngUserList = ngUserList
        conf.ngCommentList = ngCommentList
        conf.ngLength = ngLength

        conf.controlPanelDisplayAlways = CONTROL_PANEL_DISPLAY

        ' The named mutex serializes config saves between running instances. The wait gives up
        ' after 10 seconds and the save then proceeds, with no mutex to release.
        Dim mtx As Mutex = New Mutex(False, "commenomi ixtara")
        Dim bOwned As Boolean = mtx.WaitOne(10000)
        Try
            conf.save()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' ReleaseMutex may only be called after a successful wait, because releasing a mutex the
        ' thread does not own throws.
        If bOwned Then mtx.ReleaseMutex()

    End Sub
    ''' <summary>
    ''' While maximized, the custom caption labels are hidden; any other state shows all three
    ''' again.
    ''' </summary>
    Private Sub Window1_StateChanged(sender As Object, e As EventArgs) Handles Me.StateChanged
        If Me.WindowState = System.Windows.WindowState.Maximized Then
            lblMinBtn.Visibility = Windows.Visibility.Collapsed
            lblMaxBtn.Visibility = Windows.Visibility.Collapsed
            lblCloseBtn.Visibility = Windows.Visibility.Collapsed
        Else
            lblCloseBtn.Visibility = Windows.Visibility.Visible
            lblMinBtn.Visibility = Windows.Visibility.Visible
            lblMaxBtn.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub Window1_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown

        'スペースキーで再生・停止
        If e.Key = Key.Space Then
            playComment()
        End If

    End Sub

    ''' <summary>
    ''' Finds the first process with a main window whose name matches TARGET_PROCESS_NAME, ignoring
    ''' case, and moves this window over it inset by the margins. For example, with left 100, right
    ''' 900, left margin 10 and right margin 20, the window goes to x 110 with width 770.
    ''' </summary>
    Public Sub MoveCommentPlayer()
        'ウィンドウのサイズと場所を変える時の過程を画面にうつしてしまうので。
        If TARGET_PROCESS_NAME Is Nothing OrElse TARGET_PROCESS_NAME.Length = 0 Then
            Return
        End If
        ' Only a Normal window is moved, so a maximized or minimized player is left alone.
        If Me.WindowState <> Windows.WindowState.Normal Then
            Return
        End If
        For Each p As Process In Process.GetProcesses()
            If p.MainWindowHandle.Equals(IntPtr.Zero) = False Then
                If p.ProcessName.ToLower = TARGET_PROCESS_NAME.ToLower Then
                    ' A minimized or maximized target is skipped, and the search goes on to later
                    ' matching processes.
                    If IsIconic(p.MainWindowHandle) = False And IsZoomed(p.MainWindowHandle) = False Then
                        Dim prevActualWidth As Double = ActualWidth
                        Dim prevActualHeight As Double = ActualHeight
                        Dim targetRect As New NATIVE_RECT()
                        GetWindowRect(p.MainWindowHandle, targetRect)

                        MoveWindow(New WindowInteropHelper(Me).Handle, targetRect.left + TARGET_LEFT_MARGIN, targetRect.top + TARGET_TOP_MARGIN, targetRect.right - targetRect.left - TARGET_LEFT_MARGIN - TARGET_RIGHT_MARGIN, targetRect.bottom - targetRect.top - TARGET_BOTTOM_MARGIN - TARGET_TOP_MARGIN, True)

                        ' The layout is reset and recomputed only when the size changed; a pure
                        ' move skips that work.
                        If ActualWidth = prevActualWidth And ActualHeight = prevActualHeight Then
                            'exit
                        Else
                            controlPositionReset()
                            recompute()
                        End If
                        ' Only the first suitable window is followed.
                        Exit For
                    End If
                End If
            End If
        Next

    End Sub


    Private Sub frmMain_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles Me.MouseWheel

        ' Wheel up moves back 100 time units and wheel down moves forward 100.
        If e.Delta > 0 Then
            baseTimeCnt -= 100
        Else
            baseTimeCnt += 100
        End If

        '現在の位置を計算してみる。
        Dim tmpTime As Double = baseTimeCnt + sw.ElapsedMilliseconds * MY_SPEED / TIMER_INTERVAL

        ' On overshoot the base is set exactly to the bound, and the stopwatch restarts when
        ' playing or resets when paused, so elapsed time is not added on top. For example, if
        ' barMinValue were 0 and base 50 with no elapsed time, wheel up gives -50, which becomes
        ' 0.
        If tmpTime < barMinValue Then
            baseTimeCnt = barMinValue
            If bPlay = True Then
                sw.Restart()
            Else
                sw.Reset()
            End If
        End If
        If tmpTime > barMaxValue Then
            baseTimeCnt = barMaxValue
            If bPlay = True Then
                sw.Restart()
            Else
                sw.Reset()
            End If
        End If

        iOSdisplay = fpsTimer.ElapsedMilliseconds

    End Sub

End Class
