' Main window of a comment player. The constructor loads saved settings under a cross-process
' named mutex, copies them into shared clsCommon fields, and then picks one of three window modes:
' opaque, Aero glass, or per-pixel transparent. The other methods are menu and control actions.
' Speed changes rebase the shared stopwatch timeline, and the NG actions work on the comment held
' in ngComment. Comment timing can be recomputed from post timestamps, and dialogs open modally,
' as owned windows, or on a separate STA thread. After any method here replaces or reorders
' clsCommon.commentList, it re-sorts the list, calls bouyomichanClear and recompute, and sets
' bCommentListReload, in that order.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Interop
Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Runtime.InteropServices.Marshal

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
Partial Public Class frmMain
    Inherits System.Windows.Window

    Friend WithEvents Window1 As frmMain
    Friend WithEvents Canvas1 As System.Windows.Controls.Canvas

    ''' <summary>
    ''' Timing and layout values kept as instance fields rather than constants, so they can be
    ''' reassigned at run time.
    ''' </summary>
    Private TIMER_INTERVAL As Double = 10
    Private CAPTION_HEIGHT As Integer = 25
    Private TOP_MARGIN As Double = 0
    Private BOTTOM_MARGIN As Double = 30

    ''' <summary>
    ''' Frame pacing and frames-per-second counting state. fpsTimer is Public, so code outside this
    ''' class can read or restart it.
    ''' </summary>
    Public fpsTimer As New Stopwatch
    Private nextframe As Double
    Private wait As Double
    Private frameCnt As Integer = 0
    Private lastTickCount As Long = 0
    Private fpsCnt As Integer = 0

    ''' <summary>
    ''' Mouse and key state: which buttons are held and where a left or right press started.
    ''' </summary>
    Private bMouseLeftDown As Boolean = False
    Private bMouseRightDown As Boolean = False
    Private prevMouseLeftDownX As Double = 0
    Private prevMouseLeftDownY As Double = 0
    Private prevMouseRightDownX As Double = 0
    Private prevMouseRightDownY As Double = 0
    Private iOSx As Double = 0
    Private prevMouseRightDownXforiOS As Double = 0
    Private bBarButtonDown As Boolean = False
    Private barMaxValue As Double = 0
    Private barMinValue As Double = 0
    Private bPrevDown As Boolean = False
    Private bNextDown As Boolean = False
    Private bCtrlDown As Boolean = False
    Private bUpDown As Boolean = False
    Private bDownDown As Boolean = False
    Private bRendering As Boolean = False

    ''' <summary>
    ''' Context menu items. The speed items are named after the fixed rates that the speed01x to
    ''' speed20x methods below apply.
    ''' </summary>
    Private bouyomichanMenu As New MenuItem()
    Private mainMenu As New System.Windows.Controls.ContextMenu()
    Private topMostMenu As New MenuItem()
    Private controlPanelMenu As New MenuItem()
    Private userCommentListMenu As New MenuItem()
    Private ngUserMenu As New MenuItem()
    Private ngCommentMenu As New MenuItem()
    Private commentDetailMenu As New MenuItem()
    Private speedMenu As New System.Windows.Controls.ContextMenu()
    Private currentSpeedMenu As New MenuItem()
    Private speed20xMenu As New MenuItem()
    Private speed15xMenu As New MenuItem()
    Private speed14xMenu As New MenuItem()
    Private speed12xMenu As New MenuItem()
    Private speed11xMenu As New MenuItem()
    Private speed10xMenu As New MenuItem()
    Private speed08xMenu As New MenuItem()
    Private speed05xMenu As New MenuItem()
    Private speed03xMenu As New MenuItem()
    Private speed01xMenu As New MenuItem()

    ''' <summary>
    ''' These eight labels form the control panel, and refreshControlPanel shows or collapses all
    ''' eight as a group. The window buttons below are not part of that group.
    ''' </summary>
    Private lblBarBack As New Label()
    Private lblBarPos As New Label()
    Private lblTime As New Label()
    Private lblPlay As New Label()
    Private lblStop As New Label()
    Private lblPrev As New Label()
    Private lblNext As New Label()
    Private lblSpeed As New Label()

    Private lblMinBtn As New Label
    Private lblMaxBtn As New Label
    Private lblCloseBtn As New Label

    Private rnd As New Random

    Private prevWindowWidth As Double
    Private prevWindowHeight As Double
    Private prevWindowChange As Boolean = False

    ''' <summary>
    ''' ngComment is the comment that the NG, detail and user-list actions work on. Each of those
    ''' methods does nothing, or opens without prefill, while it is Nothing.
    ''' </summary>
    Private bNgCommentSearch As Boolean = False
    Private ngComment As clsComment = Nothing
    Private ngCommentX As Double = 0
    Private ngCommentY As Double = 0
    Private permUserId As New HashSet(Of String)
    Private prevVote As clsVote = Nothing

    Private conf As New clsConfig()

    Private datFileList As New List(Of String)
    ''' <summary>
    ''' Filled with the window's bounds on the UI thread just before the comment list thread starts.
    ''' </summary>
    Private windowRect As NATIVE_RECT = New NATIVE_RECT

    Private mouseTimer As Long = 0
    Private iOSdisplay As Long = 0
    ''' <summary>
    ''' Created and shown on the separate thread run by commentListThread, not on this window's
    ''' thread.
    ''' </summary>
    Private fCommentList As frmCommentList = Nothing
    Private drawCommentFileName As String = Nothing
    Private drawCommentFileNameImage As RenderTargetBitmap = Nothing
    Private bWindowLoaded As Boolean = False
    Private screenCommentCnt As Integer = 0
    Private bAeroGlass As Boolean = False
    Private bNoTransparent As Boolean = False

    Private bHoverTimeDisp As Boolean = False
    Private hoverTimeX As Double = 0
    Private hoverTimeY As Double = 0
    Private hoverTimeContent As String = ""

    Private savePointX As Double = 0
    Private savePointY As Double = 0
    Private savePointCnt As Long = 0

    Private Const DWM_BB_ENABLE As Integer = &H1 '// fEnable はブラーを有効にする（または無効にする）。
    Private Const DWM_BB_BLURREGION As Integer = &H2 '// hRgnBlur は、ぼかし効果を適用するリージョンを定義する。
    Private Const DWM_BB_TRANSITIONONMAXIMIZED As Integer = &H4 '// fTransitionOnMaximized はトランジションの状態を設定する。
    ''' <summary>
    ''' Index GetSystemMetrics takes to return the height of a standard window caption.
    ''' </summary>
    Private Const SM_CYCAPTION As Integer = 4
    Private windowDpi As Double = 1
    ''' <summary>
    ''' Base value for application-defined window messages, the range PostMessage can carry without
    ''' clashing with system messages.
    ''' </summary>
    Private Const WM_USER As Integer = &H400
    Private forceList As New List(Of Integer)
    Private forcePerMinList As New List(Of Integer)

    ''' <summary>
    ''' Public flags that let code outside this class ask for the force figures or their cached
    ''' bitmap to be rebuilt.
    ''' </summary>
    Public bForceRecompute As Boolean = False
    Private forceBmp As RenderTargetBitmap = Nothing
    Public bForceBmpRedraw As Boolean = False
    Private forceMax As Integer = 0
    Private forceCommePerMin As Integer = 0
    Private forceAvg As Integer = 0
    Private commentCountBmp As RenderTargetBitmap = Nothing
    Private prevHoverLabel As Label = Nothing
    Private prevSpeedBtnText As String = ""
    Private formClientHeight As Double
    Private prevEnsureComment As clsComment = Nothing
    Private iOSflg As Boolean = False
    Private iOSflgSave As Boolean = False
    ''' <summary>
    ''' WaitCallback delegates, the form ThreadPool.QueueUserWorkItem takes, built once per window
    ''' so a queue call can pass an existing instance instead of allocating a new one.
    ''' </summary>
    Private waitCallbackKage As New WaitCallback(AddressOf kageMojiDrawThread)
    Private waitCallbackFuchi As New WaitCallback(AddressOf fuchiMojiDrawThread)
    Private waitCallbackFarre As New WaitCallback(AddressOf farreMojiDrawThread)
    ''' <summary>
    ''' One flag per window edge and corner.
    ''' </summary>
    Private bFrameLeftChange As Boolean = False
    Private bFrameRightChange As Boolean = False
    Private bFrameTopChange As Boolean = False
    Private bFrameBottomChange As Boolean = False
    Private bFrameLeftTopChange As Boolean = False
    Private bFrameRightTopChange As Boolean = False
    Private bFrameLeftBottomChange As Boolean = False
    Private bFrameRightBottomChange As Boolean = False
    Private bScrollOn As Boolean = False
    Private frameX As Double = 0
    Private frameY As Double = 0
    Private prevWindowState As WindowState = WindowState.Normal
    Private hoverLabel As Label = Nothing

    ''' <summary>
    ''' With PreserveSig False, a failing HRESULT from this call is raised as a .NET exception
    ''' instead of being returned.
    ''' </summary>
    <DllImport("dwmapi.dll", EntryPoint:="DwmEnableBlurBehindWindow", PreserveSig:=False)>
    Private Shared Sub DwmEnableBlurBehindWindow(ByVal hWnd As System.IntPtr, ByRef pBlurBehind As DWM_BLURBEHIND)
    End Sub

    ''' <summary>
    ''' DeleteObject frees a GDI handle, such as the region handle returned by CreateEllipticRgn,
    ''' which is declared here as Int32.
    ''' </summary>
    Private Declare Function DeleteObject Lib "gdi32" (ByVal hObject As IntPtr) As Boolean

    ''' <summary>
    ''' This returns an HRESULT and reports the composition state through the ByRef argument. The
    ''' constructor wraps the call in Try, so a missing or failing entry point only turns Aero glass
    ''' off.
    ''' </summary>
    Private Declare Function DwmIsCompositionEnabled Lib "dwmapi.dll" (
        ByRef enabled As Boolean) As Integer

    <DllImport("gdi32")>
    Public Shared Function CreateEllipticRgn(ByVal X1 As Int32, ByVal Y1 As Int32, ByVal X2 As Int32, ByVal Y2 As Int32) As Int32
    End Function

    Declare Auto Function GetSystemMetrics Lib "user32.dll" (ByVal smIndex As Integer) As Integer
    Declare Function GetWindowLong Lib "user32.dll" Alias _
            "GetWindowLong" (ByVal hwnd As IntPtr, ByVal index As Integer) As Integer
    Declare Function SetWindowLong Lib "user32.dll" Alias _
            "SetWindowLong" (ByVal hwnd As IntPtr, ByVal index As Integer, ByVal newStyle As Integer) As Integer

    Public Declare Function SetWindowPos Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As UInteger

    ''' <summary>
    ''' DwmFlush blocks the calling thread until the desktop compositor has presented its next
    ''' frame.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("DwmApi.dll", EntryPoint:="DwmFlush")>
    Public Shared Function DwmFlush() As Integer
    End Function

    ''' <summary>
    ''' PostMessage queues the message and returns at once, without waiting for the target window to
    ''' handle it.
    ''' </summary>
    Private Declare Auto Function PostMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    Declare Auto Function GetDoubleClickTime Lib "user32.dll" () As Integer
    ''' <summary>
    ''' GetWindowRect fills the NATIVE_RECT with the window's bounds in screen pixels.
    ''' </summary>
    Private Declare Function GetWindowRect Lib "user32.dll" (ByVal hwnd As IntPtr, ByRef lpRect As NATIVE_RECT) As Integer

    ''' <summary>
    ''' IsIconic reports a minimized window and IsZoomed a maximized one.
    ''' </summary>
    Private Declare Function MoveWindow Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal bRepaint As Boolean) As Boolean
    Private Declare Function IsIconic Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean
    Private Declare Function IsZoomed Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean

    ''' <summary>
    ''' All window settings are applied here, before the window is first shown. WPF only allows
    ''' AllowsTransparency to change before that point, so the window-mode choice cannot move to a
    ''' later event.
    ''' </summary>
    Public Sub New()

        ' この呼び出しは、Windows フォーム Windows デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Process.GetCurrentProcess().PriorityClass = ProcessPriorityClass.High

        ' By default settings live in a folder under the roaming AppData folder. If a .config file
        ' named after the application sits beside the executable, that folder is used instead, and
        ' no AppData folder is created.
        clsCommon.CONFIG_FOLDER = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & "maker.example"
        If System.IO.File.Exists(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\" & clsCommon.appFileName & ".config") Then
            clsCommon.CONFIG_FOLDER = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Else
            System.IO.Directory.CreateDirectory(clsCommon.CONFIG_FOLDER)
        End If

        ' The named mutex serializes config loading with other processes that open the same name.
        ' WaitOne gives up after 10 seconds, and loading then goes ahead without ownership. The
        ' mutex is released only when it was acquired, because releasing an unowned mutex throws.
        Dim m As New System.Threading.Mutex(False, "commenomi akpg")
        Dim bOwned As Boolean = m.WaitOne(10000)
        Dim bRet As Boolean = False
        Try
            ' A load exception is shown to the user and leaves bRet False, so the default size and
            ' position below are used.
            bRet = conf.load()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        If bOwned Then m.ReleaseMutex()

        If bRet = True Then
            ' A saved width of zero or less means no saved placement. In that case the window
            ' keeps its initial size, but every other setting below is still copied.
            If conf.windowWidth > 0 Then
                Me.Left = conf.windowLeft
                Me.Top = conf.windowTop
                Me.Width = conf.windowWidth
                Me.Height = conf.windowHeight
            End If

            ' The rest of the program reads these clsCommon fields rather than conf, so every
            ' loaded value is copied across once here.
            clsCommon.COMMENT_LIST_LEFT = conf.commentListLeft
            clsCommon.COMMENT_LIST_TOP = conf.commentListTop
            clsCommon.COMMENT_LIST_WIDTH = conf.commentListWidth
            clsCommon.COMMENT_LIST_HEIGHT = conf.commentListHeight
            clsCommon.COMMENT_LIST_WIDTHS = conf.commentListWidths
            clsCommon.COMMENT_LIST_COLUMNS = conf.commentListColumns

            clsCommon.MY_SPEED = conf.mySpeed
            clsCommon.BIG_SMALL_FACTOR = conf.bigSmallFactor
            clsCommon.MSG_SHOW_TIME = conf.msgShowTime
            clsCommon.COMMENT_ROWS = conf.commentRows
            clsCommon.OPACITY = conf.opacity
            clsCommon.OPACITY_UP = conf.opacity_up
            clsCommon.OPACITY_SCREEN = conf.opacity_screen
            clsCommon.RTB_NEW = conf.rtb_new
            clsCommon.USE_AERO_GLASS = conf.use_aero_glass
            clsCommon.NO_TRANSPARENT = conf.no_transparent
            clsCommon.AUTO_SCROLL = conf.auto_scroll
            clsCommon.COMMENT_PLAYER_TOP_MOST = conf.comment_player_top_most
            clsCommon.COMMENT_LIST_DISPLAY = conf.comment_list_display
            clsCommon.FPS = conf.fps
            clsCommon.FPS_DISPLAY = conf.fpsDisplay
            clsCommon.COMMENT_GRAPH_ALWAYS_DISPLAY = conf.comment_graph_always_display
            clsCommon.VSYNC = conf.vsync
            clsCommon.USE_DWM_FLUSH = conf.use_dwm_flush
            clsCommon.FONT_NAME = conf.fontName
            clsCommon.AA_FONT_NAME = conf.aaFontName
            clsCommon.FONT_BOLD = conf.fontBold
            clsCommon.FONT_ITALIC = conf.fontItalic
            clsCommon.FONT_SIZE_RATE = conf.fontSizeRate
            clsCommon.DEFAULT_COLOR_RANDOM = conf.defaultColorRandom
            clsCommon.COMMENT_FUCHIDORI = conf.commentFuchidori
            clsCommon.COMMENT_FUCHI = conf.commentFuchi
            clsCommon.COMMENT_FUCHI_BOKASHI = conf.commentFuchiBokashi
            clsCommon.outlineColor = conf.outlineColor
            clsCommon.defaultColor = conf.defaultColor
            clsCommon.backgroundColor = conf.backgroundColor
            clsCommon.TARGET_PROCESS_NAME = conf.targetProcessName
            clsCommon.TARGET_TOP_MARGIN = conf.targetTopMargin
            clsCommon.TARGET_BOTTOM_MARGIN = conf.targetBottomMargin
            clsCommon.TARGET_LEFT_MARGIN = conf.targetLeftMargin
            clsCommon.TARGET_RIGHT_MARGIN = conf.targetRightMargin
            clsCommon.BOUYOMICHAN_FOLDER = conf.bouyomichan_folder
            clsCommon.BOUYOMICHAN_WAIT_TIME = conf.bouyomichan_wait_time
            clsCommon.ngUserList = conf.ngUserList
            clsCommon.ngCommentList = conf.ngCommentList
            clsCommon.ngLength = conf.ngLength
            clsCommon.CONTROL_PANEL_DISPLAY = conf.controlPanelDisplayAlways

        Else

            ' Defaults used when loading failed or returned False: an 800 by 600 window at the
            ' screen origin.
            Me.Width = 800
            Me.Height = 600

            Me.Left = 0
            Me.Top = 0

        End If

        ' No layout pass has run yet in the constructor, so these two values are normally still
        ' zero here.
        prevWindowWidth = Me.ActualWidth
        prevWindowHeight = Me.ActualHeight

        Canvas1.HorizontalAlignment = HorizontalAlignment.Left
        Canvas1.VerticalAlignment = VerticalAlignment.Top

        Me.Title = "commenomi"

        ' NO_TRANSPARENT takes priority over Aero glass. Aero glass is kept only when DWM
        ' composition reports enabled. Otherwise the window falls back to per-pixel transparency.
        If clsCommon.NO_TRANSPARENT = True Then
            bNoTransparent = True
            Me.AllowsTransparency = False
            Me.WindowStyle = WindowStyle.None
            Me.Background = New SolidColorBrush(System.Windows.Media.Colors.Transparent)
        Else
            If clsCommon.USE_AERO_GLASS = True Then
                bAeroGlass = True
            End If
            If bAeroGlass = True Then
                Dim enabled As Boolean
                Try
                    Call DwmIsCompositionEnabled(enabled)
                    If Not enabled Then
                        bAeroGlass = False
                    End If
                Catch ex As Exception
                    bAeroGlass = False
                End Try
            End If
            If bAeroGlass = True Then
                Me.WindowStyle = WindowStyle.None
            Else
                ' WindowStyle must already be None before AllowsTransparency is set to True,
                ' because WPF rejects transparency on a window that has a standard frame.
                Me.WindowStyle = WindowStyle.None
                Me.AllowsTransparency = True
                Me.Background = New SolidColorBrush(System.Windows.Media.Colors.Transparent)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The dialog gets a reference to this window. It is made topmost when the player is topmost,
    ''' so the modal dialog is not hidden behind it.
    ''' </summary>
    Private Sub openConfigWindow()
        Dim FSysConfig As New frmSysConfig
        FSysConfig.fMain = Me
        If clsCommon.COMMENT_PLAYER_TOP_MOST = True Then
            FSysConfig.Topmost = True
        End If
        FSysConfig.ShowDialog()
    End Sub

    Private Sub openTimeShift()
        Dim FTimeShift As New frmTimeShift
        If clsCommon.COMMENT_PLAYER_TOP_MOST = True Then
            FTimeShift.Topmost = True
        End If
        FTimeShift.ShowDialog()
    End Sub

    ''' <summary>
    ''' The No button is the default (vbDefaultButton2), so pressing Enter cancels the
    ''' recalculation.
    ''' </summary>
    Private Sub vposRecomputeConfirm()
        If MsgBox("コメントのvpos値を書込日時を基に再計算します。" & vbCrLf & "ニコ生や実況のコメントのvpos値はずれていることが多いので再計算をお勧めします。" & vbCrLf & "実行してよろしいですか？", vbYesNo Or vbQuestion Or vbDefaultButton2, "確認") = vbNo Then
            Exit Sub
        End If

        vposRecompute()
    End Sub

    ''' <summary>
    ''' vpos is computed in hundredths of a second, counted from the earliest post time in the list.
    ''' An empty list returns at once, and with it the case where baseTime would stay Nothing.
    ''' </summary>
    Private Sub vposRecompute()
        If clsCommon.commentList.Count = 0 Then
            Exit Sub
        End If

        ' The earliest time is found by numeric comparison, but baseTime keeps the original
        ' string. The subtraction below relies on Visual Basic's implicit string-to-number
        ' conversion.
        Dim baseTime As String = Nothing
        For Each c As clsComment In clsCommon.commentList
            If baseTime Is Nothing OrElse CLng(c.postDate) < CLng(baseTime) Then
                baseTime = c.postDate
            End If
        Next

        Dim i As Integer = 0
        For Each c As clsComment In clsCommon.commentList
            ' With microseconds the result is exact. For example, postDate 1000, baseTime 990 and
            ' dateUsec 250000 give (10 + 0.25) * 100 = 1025.
            If c.dateUsec IsNot Nothing AndAlso c.dateUsec.Length > 0 Then
                c.vpos = CLng((c.postDate - baseTime + (c.dateUsec / 1000000)) * 100)
            Else
                ' Without microseconds, a random offset of 0 to 89 spreads comments that share a
                ' post second. Ten seconds after the base therefore lands between 1000 and 1089.
                c.vpos = CInt((c.postDate - baseTime) * 100 + rnd.Next(90))
            End If
            ' The counter includes every comment. After about ten thousand comments, the generator
            ' is replaced with one seeded from the current tick count.
            If i > 10000 Then
                rnd = New Random(Environment.TickCount)
                i = 0
            End If
            i = i + 1
        Next

        ' New vpos values can change the order, so the list is re-sorted before recompute runs and
        ' before the list window is told to reload.
        clsCommon.commentList = commentListSort()
        clsCommon.bouyomichanClear()
        recompute()
        clsCommon.bCommentListReload = True
    End Sub

    ''' <summary>
    ''' The confirmation comes before the empty-list check, so the user is asked even when there are
    ''' no comments.
    ''' </summary>
    Private Sub ngCommentDelete()
        If MsgBox("NGコメントを削除してコメント描画位置を再計算します。" & vbCrLf & "実行してよろしいですか？", vbYesNo Or vbQuestion Or vbDefaultButton2, "確認") = vbNo Then
            Exit Sub
        End If

        If clsCommon.commentList.Count = 0 Then
            Exit Sub
        End If

        ' Comments flagged isNg are left out. The surviving comments keep their relative order,
        ' and the result is then re-sorted anyway.
        Dim cList As New List(Of clsComment)

        For Each c As clsComment In clsCommon.commentList
            If c.isNg = False Then
                cList.Add(c)
            End If
        Next

        Dim nodeNext As Xml.XmlNode = Nothing
        searchChatNode(clsCommon.commentDoc.DocumentElement, nodeNext)

        clsCommon.commentList = cList
        clsCommon.commentList = commentListSort()
        clsCommon.bouyomichanClear()
        recompute()
        clsCommon.bCommentListReload = True
    End Sub

    ''' <summary>
    ''' Both the new speed and the current one are rounded to two decimals through the same format
    ''' string. This removes drift such as 1.2000000000000002 after repeated 0.1 steps, and it makes
    ''' an unchanged speed exit without touching the timeline.
    ''' </summary>
    Private Sub speedChange(ByVal speed As Double)
        speed = CDbl(speed.ToString("0.00"))
        If speed = CDbl(clsCommon.MY_SPEED.ToString("0.00")) Then
            Exit Sub
        End If
        clsCommon.MY_SPEED = speed
        ' The current bar position becomes the new base, and the stopwatch starts again from zero.
        ' Elapsed time is then measured only at the new speed, so playback does not jump.
        clsCommon.baseTimeCnt = clsCommon.barValue
        clsCommon.sw.Restart()
        ' Restart always leaves the stopwatch running, so while paused it is stopped again at
        ' zero.
        If clsCommon.bPlay = False Then
            clsCommon.sw.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Steps are relative to the current speed. For example, 1.2 becomes 1.3, with any float error
    ''' absorbed by the rounding in speedChange.
    ''' </summary>
    Private Sub speedUp()
        speedChange(clsCommon.MY_SPEED + 0.1)
    End Sub

    Private Sub speedDown()
        speedChange(clsCommon.MY_SPEED - 0.1)
    End Sub

    Private Sub speed01x()
        speedChange(0.1)
    End Sub

    Private Sub speed03x()
        speedChange(0.3)
    End Sub

    Private Sub speed05x()
        speedChange(0.5)
    End Sub

    Private Sub speed08x()
        speedChange(0.8)
    End Sub

    Private Sub speed10x()
        speedChange(1)
    End Sub

    Private Sub speed11x()
        speedChange(1.1)
    End Sub

    Private Sub speed12x()
        speedChange(1.2)
    End Sub

    Private Sub speed14x()
        speedChange(1.4)
    End Sub

    Private Sub speed15x()
        speedChange(1.5)
    End Sub

    Private Sub speed20x()
        speedChange(2)
    End Sub

    ''' <summary>
    ''' Does nothing when no comment is targeted. Otherwise it appends the targeted comment's user
    ''' id and calls ngCommentRefresh. ngCommentAdd below does the same with the comment text.
    ''' </summary>
    Private Sub ngUserAdd()
        If Not ngComment Is Nothing Then
            clsCommon.ngUserList.Add(ngComment.userId)
            clsCommon.ngCommentRefresh()
        End If
    End Sub

    Private Sub ngCommentAdd()
        If Not ngComment Is Nothing Then
            clsCommon.ngCommentList.Add(ngComment.comment)
            clsCommon.ngCommentRefresh()
        End If
    End Sub

    ''' <summary>
    ''' The dialog always opens. It is prefilled with the targeted comment's user and text only when
    ''' one exists.
    ''' </summary>
    Private Sub openNgConfig()
        Dim FNgConfig As New frmNgConfig
        If Not ngComment Is Nothing Then
            FNgConfig.argNgUser = ngComment.userId
            FNgConfig.argNgComment = ngComment.comment
        End If
        If clsCommon.COMMENT_PLAYER_TOP_MOST = True Then
            FNgConfig.Topmost = True
        End If
        FNgConfig.ShowDialog()
    End Sub

    Private Sub openCommentList()
        ' Left, Top and ActualWidth are dependency properties that only this window's thread may
        ' read. The bounds are therefore copied into windowRect here, before the list thread
        ' starts.
        windowRect.left = Me.Left
        windowRect.top = Me.Top
        windowRect.right = Me.Left + Me.ActualWidth
        windowRect.bottom = Me.Top + Me.ActualHeight

        ' WPF windows need an STA thread. IsBackground keeps this thread from holding the process
        ' open after the main window closes.
        Dim t As New Thread(AddressOf commentListThread) With {
            .IsBackground = True,
            .Priority = ThreadPriority.Lowest
        }
        t.SetApartmentState(ApartmentState.STA)
        t.Start()

    End Sub

    Private Sub commentListThread()
        ' An existing list window is reused only while it is still visible. Otherwise a new one is
        ' created on this thread, which pumps its messages until it is closed.
        If fCommentList Is Nothing OrElse fCommentList.IsVisible = False Then
            fCommentList = New frmCommentList
            ' Closed is raised on this same thread, so CurrentDispatcher is this thread's
            ' dispatcher. Shutting it down ends Dispatcher.Run below and lets the thread exit.
            AddHandler fCommentList.Closed, Sub(s, e) System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvokeShutdown(System.Windows.Threading.DispatcherPriority.Background)
            fCommentList.Show()
            System.Windows.Threading.Dispatcher.Run()
        End If

    End Sub

    ''' <summary>
    ''' The window is owned by the player, so it stays above it and closes with it. Show is
    ''' modeless, unlike the settings dialogs.
    ''' </summary>
    Private Sub openCommentDetail()
        If ngComment Is Nothing = False Then
            Dim fcd As New frmCommentDetail
            fcd.Owner = Me
            fcd.selectComment = ngComment
            fcd.Show()
        End If
    End Sub

    Private Sub openUserCommentList()
        If ngComment Is Nothing = False Then
            Dim fucl As New frmUserCommentList
            fucl.Owner = Me
            fucl.selectComment = ngComment
            fucl.Show()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the menu's check state onto the window and onto the shared flag. The dialogs opened
    ''' later read that flag to decide whether they must also be topmost.
    ''' </summary>
    Private Sub commentPlayerTopMost()
        If topMostMenu.IsChecked = True Then
            Me.Topmost = True
            clsCommon.COMMENT_PLAYER_TOP_MOST = True
        Else
            Me.Topmost = False
            clsCommon.COMMENT_PLAYER_TOP_MOST = False
        End If

    End Sub

    ''' <summary>
    ''' The setting follows the menu's check state. Passing False means the panel is hidden when the
    ''' setting is now off.
    ''' </summary>
    Private Sub controlPanelDisplay()
        If controlPanelMenu.IsChecked = True Then
            clsCommon.CONTROL_PANEL_DISPLAY = True
        Else
            clsCommon.CONTROL_PANEL_DISPLAY = False
        End If
        refreshControlPanel(False)
    End Sub

    ''' <summary>
    ''' lblPlay's visibility stands for the whole group, so an early exit skips work when the panel
    ''' is already in the wanted state. This holds only while all eight labels are changed together.
    ''' forceDisplay shows the panel even when the setting is off.
    ''' </summary>
    Private Sub refreshControlPanel(ByVal forceDisplay As Boolean)
        If clsCommon.CONTROL_PANEL_DISPLAY OrElse forceDisplay = True Then
            '常時表示の場合
            If lblPlay.Visibility = Windows.Visibility.Visible Then
                Exit Sub
            Else
                lblPlay.Visibility = Windows.Visibility.Visible
                lblStop.Visibility = Windows.Visibility.Visible
                lblPrev.Visibility = Windows.Visibility.Visible
                lblNext.Visibility = Windows.Visibility.Visible
                lblSpeed.Visibility = Windows.Visibility.Visible
                lblBarBack.Visibility = Windows.Visibility.Visible
                lblBarPos.Visibility = Windows.Visibility.Visible
                lblTime.Visibility = Windows.Visibility.Visible
            End If
        Else
            If lblPlay.Visibility = Windows.Visibility.Collapsed Then
                Exit Sub
            Else
                lblPlay.Visibility = Windows.Visibility.Collapsed
                lblStop.Visibility = Windows.Visibility.Collapsed
                lblPrev.Visibility = Windows.Visibility.Collapsed
                lblNext.Visibility = Windows.Visibility.Collapsed
                lblSpeed.Visibility = Windows.Visibility.Collapsed
                lblBarBack.Visibility = Windows.Visibility.Collapsed
                lblBarPos.Visibility = Windows.Visibility.Collapsed
                lblTime.Visibility = Windows.Visibility.Collapsed
            End If
        End If
    End Sub

End Class
