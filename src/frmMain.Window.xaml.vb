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

    'コメントと映像の時間が一致するかの確認用

    '最小化ボタン
    '最大化ボタン
    '閉じるボタン

    'コントロールパネルの表示を始めた時間

    'コメント一覧

    Private _contentLoaded As Boolean

    Public Delegate Sub renderDelegate()

    ''' <summary>
    ''' The field order must match the native structure layout. The Boolean fields marshal as 4-byte
    ''' BOOL values.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure DWM_BLURBEHIND
        Public dwFlags As Integer
        Public fEnable As Boolean
        Public hRgnBlur As IntPtr
        Public fTransitionOnMaximized As Boolean
    End Structure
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
    ''' Clears the held-key flags set when these keys are pressed.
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

        If e.Key = Key.LeftCtrl Or e.Key = Key.RightCtrl Then
            bCtrlDown = False
        End If

    End Sub

    Private Sub Window1_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Bounds are saved only in the Normal state, so maximized or minimized bounds never
        ' overwrite the restored size. The size is raised to at least 200 x 100.
        If Me.WindowState = Windows.WindowState.Normal Then
            conf.windowLeft = Me.Left
            conf.windowTop = Me.Top
            conf.windowWidth = Me.ActualWidth
            conf.windowHeight = Me.ActualHeight
            If conf.windowWidth < 200 Then
                conf.windowWidth = 200
            End If
            If conf.windowHeight < 100 Then
                conf.windowHeight = 100
            End If
        End If
        ' Remembers whether the comment list was open, so it can reopen next time, and closes it
        ' along with this window.
        If Not fCommentList Is Nothing AndAlso fCommentList.IsVisible Then
            COMMENT_LIST_DISPLAY = True
            fCommentList.windowClose()
        Else
            COMMENT_LIST_DISPLAY = False
        End If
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
            ' A failed save is only reported and does not cancel closing.
            MsgBox(ex.Message)
        End Try
        If bOwned Then mtx.ReleaseMutex()


        Dim source As HwndSource = PresentationSource.FromVisual(Me)

    End Sub
    Private Sub Window1_StateChanged(sender As Object, e As EventArgs) Handles Me.StateChanged
        ' The custom caption buttons are hidden while maximized and shown again in any other
        ' state.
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

    Public Sub MoveCommentPlayer()
        'ウィンドウのサイズと場所を変える時の過程を画面にうつしてしまうので。
        If TARGET_PROCESS_NAME Is Nothing OrElse TARGET_PROCESS_NAME.Length = 0 Then
            Return
        End If
        If Me.WindowState <> Windows.WindowState.Normal Then
            Return
        End If
        For Each p As Process In Process.GetProcesses()
            If p.MainWindowHandle.Equals(IntPtr.Zero) = False Then
                ' Process names are compared ignoring case. Only processes with a main window are
                ' considered, and only the first match is used.
                If p.ProcessName.ToLower = TARGET_PROCESS_NAME.ToLower Then
                    ' A minimized or maximized target is not followed.
                    If IsIconic(p.MainWindowHandle) = False And IsZoomed(p.MainWindowHandle) = False Then
                        Dim bPreActualWidth As Double = ActualWidth
                        Dim bPreActualHeight As Double = ActualHeight
                        Dim bRect As New NATIVE_RECT()
                        GetWindowRect(p.MainWindowHandle, bRect)

                        ' Screen coordinates are inset by the margins. A target spanning left 100
                        ' to right 900 with margins of 10 and 20 gives x = 110 and width = 770.
                        MoveWindow(New WindowInteropHelper(DirectCast(Me, Window)).Handle, bRect.left + TARGET_LEFT_MARGIN, bRect.top + TARGET_TOP_MARGIN, bRect.right - bRect.left - TARGET_LEFT_MARGIN - TARGET_RIGHT_MARGIN, bRect.bottom - bRect.top - TARGET_BOTTOM_MARGIN - TARGET_TOP_MARGIN, True)

                        ' Controls are only re-laid out when the size actually changed, so a pure
                        ' move skips that work.
                        If ActualWidth = bPreActualWidth And ActualHeight = bPreActualHeight Then
                            'exit
                        Else
                            controlPositionReset()
                            recompute()
                        End If
                        Exit For
                    End If
                End If
            End If
        Next

    End Sub


    Private Sub frmMain_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles Me.MouseWheel

        ' Wheel up steps back by 100 and wheel down steps forward by 100.
        If e.Delta > 0 Then
            baseTimeCnt -= 100
        Else
            baseTimeCnt += 100
        End If

        '現在の位置を計算してみる。
        Dim tmpTime As Double = baseTimeCnt + sw.ElapsedMilliseconds * MY_SPEED / TIMER_INTERVAL

        ' When the position is clamped to a bar limit, the stopwatch is zeroed so elapsed time no
        ' longer adds to the base. Restart keeps playback running, and Reset leaves it stopped.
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

        ' Marks the control panel display start as now, so scrolling shows the panel again.
        iOSdisplay = fpsTimer.ElapsedMilliseconds

    End Sub

End Class

Public Class clsComment

    Public no As String
    Public vpos As Integer
    Public mail As String
    Public postDate As String
    Public dateUsec As String
    Public thread As String
    Public anonymity As String
    Public premium As String
    Public comment As String
    Public img As RenderTargetBitmap = Nothing
    Public x As Double
    Public y As Double
    Public bDrawing As Boolean = False
    Public width As Double
    Public height As Double
    Public bComplete As Boolean = False

    '流れるスピード
    Public inc As Double = 0

    Public isDefaultColor As Boolean = False

    'コメントの色
    Public colorRGB As Color

    'コメントコマンド
    Public cmds As New Collections.Generic.HashSet(Of String)

    'big指定
    Public isBig As Boolean = False
    'small指定
    Public isSmall As Boolean = False
    '上指定
    Public isUe As Boolean = False
    '下指定
    Public isShita As Boolean = False
    '行数
    Public rows As Integer = 1
    'ユーザーコメント
    Public isPerm As Boolean = False

    'BSP
    Public isBSP As Boolean = False

    'フォントサイズ  0, 1, 2
    Public fontSize As Integer = 1

    'NG
    Public isNg As Boolean = False

    'ユーザーコメント削除対象vpos
    Public permCommentDeleteVpos As Integer = 0

    '置き換え用の変数
    Public userId As String
    Public name As String

    Public isFarreComment As Boolean = False

    Public vote As clsVote = Nothing

    Public isPermUser As Boolean = False

    Public score As String

    'ロケール
    Public locale As String = Nothing

    'コメントraw
    Public rawComment As String

    Public bSizeAdjust As Boolean = False

    Public attributes As XmlAttributeCollection

    Public isNiconamaInfo As Boolean = False

End Class

Public Class clsCommon

    ''' <summary>
    ''' アプリケーション名
    ''' </summary>
    ''' <remarks></remarks>
    Public Const APP_NAME As String = "commenomi"

    ''' <summary>
    ''' コンフィグフォルダー
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared CONFIG_FOLDER As String = ""

    Public Shared command_line_args As New List(Of String)

    Public Shared BASE_FONT_SIZE As Integer = 0

    Public Shared FPS As Integer = 30

    '最大何行表示するか
    Public Shared COMMENT_ROWS As Integer = 12

    Public Shared MSG_SHOW_TIME As Integer = 8000

    Public Shared commentList As New Collections.Generic.List(Of clsComment)

    'バーの値
    Public Shared barValue As Double = 0

    '再生時間作業
    Public Shared baseTimeCnt As Double = 0
    Public Shared timerCnt As Double = 0
    ''' <summary>
    ''' Shared playback clock. Position is always read as baseTimeCnt plus its elapsed time.
    ''' </summary>
    Public Shared sw As New Stopwatch()
    Public Shared MY_SPEED As Double = 1
    Public Shared BIG_SMALL_FACTOR As Double = 1.5
    Public Shared bPlay As Boolean = False

    Public Shared keywordComment As clsComment = Nothing

    Public Shared VSYNC As Boolean = True
    Public Shared USE_DWM_FLUSH As Boolean = False

    Public Shared FPS_DISPLAY As Boolean = False
    Public Shared COMMENT_GRAPH_ALWAYS_DISPLAY As Boolean = False

    Public Shared FONT_NAME As String = "MS UI Gothic"
    Public Shared AA_FONT_NAME As String = "MS UI Gothic"
    Public Shared FONT_BOLD As Boolean = False
    Public Shared FONT_ITALIC As Boolean = False

    'フォントサイズレート
    Public Shared FONT_SIZE_RATE As Integer = 70

    'ウィンドウ透過率
    Public Shared OPACITY As Integer = 100
    'マウスオーバー時ウィンドウ透過率
    Public Shared OPACITY_UP As Boolean = False

    'スクリーン透過モード
    Public Shared OPACITY_SCREEN As Boolean = False

    '新しいレンダリング処理適用
    Public Shared RTB_NEW As Boolean = False

    Public Shared USE_AERO_GLASS As Boolean = True

    'Windows10透過
    Public Shared NO_TRANSPARENT As Boolean = False

    '自動スクロール
    Public Shared AUTO_SCROLL As Boolean = False

    'スライダーバーを実際のコメントの時間に合わせる
    Public Shared timeShiftCnt As Double = 0

    'NGユーザーリスト
    Public Shared ngUserList As New HashSet(Of String)
    'NGコメントリスト
    Public Shared ngCommentList As New HashSet(Of String)
    'NG文字数
    Public Shared ngLength As String
    Public Shared ngListEnable As Boolean = False

    'コメント未入力時にデフォルトカラーでランダムに描画
    Public Shared DEFAULT_COLOR_RANDOM As Boolean = False

    '対象プロセス名
    Public Shared TARGET_PROCESS_NAME As String = ""

    '上マージン
    Public Shared TARGET_TOP_MARGIN As Integer = 0
    '下マージン
    Public Shared TARGET_BOTTOM_MARGIN As Integer = 0

    '左マージン
    Public Shared TARGET_LEFT_MARGIN As Integer = 0
    '右マージン
    Public Shared TARGET_RIGHT_MARGIN As Integer = 0

    Public Shared COMMENT_PLAYER_TOP_MOST As Boolean = False
    Public Shared COMMENT_LIST_DISPLAY As Boolean = False
    Public Shared COMMENT_LIST_LEFT As Integer = 0
    Public Shared COMMENT_LIST_TOP As Integer = 0
    Public Shared COMMENT_LIST_WIDTH As Integer = 300
    Public Shared COMMENT_LIST_HEIGHT As Integer = 500
    ''' <summary>
    ''' Each of these two settings holds five comma-separated entries.
    ''' </summary>
    Public Shared COMMENT_LIST_WIDTHS As String = "70,250,150,100,240"
    Public Shared COMMENT_LIST_COLUMNS As String = "再生時,コメント,書込日時,コメ番,ユーザーID"

    Public Shared COMMENT_FUCHI As Double = 5 ' 0にするとフチはなし
    Public Shared COMMENT_FUCHI_BOKASHI As Boolean = False
    Public Shared COMMENT_FUCHIDORI As Boolean = False


    Public Shared CONTROL_PANEL_DISPLAY As Boolean = True

    Public Shared outlineColor As Color = Colors.Black
    Public Shared defaultColor As Color = Colors.White
    Public Shared backgroundColor As Color = Colors.Black

    Public Shared ensureComment As clsComment = Nothing

    Public Shared bCommentListReload As Boolean = False

    Public Shared appFileName As String = Path.GetFileNameWithoutExtension(Assembly.GetExecutingAssembly().Location)

    ''' <summary>
    ''' ロードしたコメントXML
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared commentDoc As New XmlDocument

    ''' <summary>
    ''' コメント一覧に時間を表示するかどうか
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared bPostDateDisplay As Boolean = False

    Public Shared BOUYOMICHAN_CONNECT As Boolean = False
    Public Shared BOUYOMICHAN_FOLDER As String = ""

    Public Shared BOUYOMICHAN_WAIT_TIME As Double = 0

    Public Shared bouyomichanCommentList As New List(Of clsComment)
    ''' <summary>
    ''' Lock object for every access to bouyomichanCommentList.
    ''' </summary>
    Public Shared syncBouyomichanCommentList = New Object

    Public Shared speedBtnTextBmp As RenderTargetBitmap = Nothing

    ''' <summary>
    ''' 最小投稿日時
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared minPostDate As Long

    Shared Function isNgComment(ByRef comment As clsComment) As Boolean
        '条件に一致している場合にTrueを返す

        If ngListEnable Then
            Return False
        End If

        'NGユーザーID にマッチ
        If ngUserList.Contains(comment.userId) Then
            Return True
        End If

        '-------------------------------------------
        'NGコメントにマッチ
        '-------------------------------------------
        For Each v In ngCommentList
            ' An entry starting with "/regex" is an ECMAScript pattern made of the text after that
            ' prefix, matched against the raw comment. A pattern that does not parse throws from
            ' Regex.IsMatch.
            If v.StartsWith("/regex") Then
                '正規表現
                If Regex.IsMatch(comment.rawComment, v.Substring("/regex".Length), RegexOptions.ECMAScript) Then
                    Return True
                End If
            Else
                ' Plain entries match as substrings in any letter case. An empty entry matches
                ' every comment.
                If comment.rawComment.ToUpper.Contains(v.ToUpper) Then
                    Return True
                End If
            End If
        Next

        'NG文字数
        If Not ngLength Is Nothing Then
            If ngLength.Length > 0 Then
                ' The length limit applies to each line of the displayed comment, not the whole
                ' text. With ngLength "20", a comment whose longest line has 21 characters is NG.
                ' Non-numeric text in ngLength makes CInt throw.
                Dim s As String() = Split(comment.comment, vbLf)
                For Each ss In s
                    If ss.Length > CInt(ngLength) Then
                        Return True
                    End If
                Next
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' Recomputes isNg for every loaded comment. Call it after any NG list or the length limit
    ''' changes, because the flags are not updated on their own.
    ''' </summary>
    Shared Sub ngCommentRefresh()
        '-------------------------------------------
        'NGコメントフラグを更新
        '-------------------------------------------
        For Each comment In commentList
            If isNgComment(comment) Then
                comment.isNg = True
            Else
                comment.isNg = False
            End If
        Next
    End Sub

    Public Shared Function convertUnixTime(ByVal tm As Double) As DateTime
        Dim baseTime As New DateTime(1970, 1, 1, 0, 0, 0, 0)
        ' Adds a fixed 9-hour offset with no daylight saving, so tm = 0 gives 09:00 on the epoch
        ' day.
        Return baseTime.AddSeconds(tm).AddHours(9)
    End Function

    Public Shared Function getUnixTime(ByVal targetTime As DateTime) As Long
        ' ToUniversalTime treats an Unspecified kind as local time. CLng rounds half-seconds to
        ' the nearest even value.
        Return CLng((targetTime.ToUniversalTime() - New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds)
    End Function

    Public Shared Function getFormatTime(ByVal tc As Integer) As Object
        Try
            Dim sign As String = ""
            If tc < 0 Then
                sign = "-"
                ' Negative values are formatted by magnitude with a leading "-". Integer.MinValue
                ' overflows here, and the Catch returns "".
                tc = tc * -1
            End If
            ' tc is in hundredths of a second, so tc * 10 / 1000 gives whole seconds. For example,
            ' tc = 366100 gives 3661 s, formatted as "01:01:01".
            Dim totalSec As Integer = CInt(Math.Floor(tc * 10 / 1000))
            Dim hh As Integer = CInt(Math.Floor(totalSec / 3600))
            Dim mm As Integer = CInt(Math.Floor((totalSec - hh * 3600) / 60))
            Dim ss As Integer = totalSec Mod 60
            ' Right(..., 2) keeps only the last two digits of each field.
            Return sign & Right("00" & CStr(hh), 2) & ":" & Right("00" & CStr(mm), 2) & ":" & Right("00" & CStr(ss), 2)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function isBouyomiChanProcessExists() As Boolean
        Dim bExists As Boolean = False
        For Each p As Process In Process.GetProcessesByName("BouyomiChan")
            bExists = True
            Exit For
        Next
        Return bExists
    End Function

    ''' <summary>
    ''' The speech reader's own queue is cleared only when a folder is set and the reader process is
    ''' running. Launch failures are ignored.
    ''' </summary>
    Public Shared Sub bouyomichanClear()
        If BOUYOMICHAN_FOLDER.Length > 0 Then
            Try
                If isBouyomiChanProcessExists() Then
                    Process.Start(New ProcessStartInfo() With {
                        .FileName = BOUYOMICHAN_FOLDER & "\RemoteTalk\RemoteTalk.exe",
                        .Arguments = "/Clear",
                        .CreateNoWindow = True,
                        .UseShellExecute = False
                    })
                End If
            Catch ex As Exception
            End Try
        End If
        ' The local pending list is cleared under its lock even when no folder is configured.
        Try
            SyncLock syncBouyomichanCommentList
                bouyomichanCommentList.Clear()
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

End Class
