' Builds the comment player window when it loads, then starts the loops that drive repainting and
' speech output. The Loaded handler flips a window style bit and, if enabled, turns on DWM
' blur-behind. It then fills the right-click menus and the control panel drawn on the canvas, and
' loads either the .dat files or the first file given on the command line. Next it starts fpsTimer
' and picks one repaint driver: a DwmFlush thread, the WPF Rendering event, or a polling thread
' paced by nextframe and wait. Two more endless background threads run alongside it, one making
' throwaway bitmaps and one passing queued comments to an external speech program.
Imports System.Runtime.InteropServices
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Interop

Partial Public Class frmMain
    Inherits System.Windows.Window

    ' 表示モード

    Private Sub removeFrame()
        ' GWL_STYLE selects the window style word. WindowInteropHelper.Handle is zero until the
        ' window has its native HWND, so this method only works from Loaded or later, where it is
        ' called.
        Const GWL_STYLE As Integer = -16
        Const WS_CAPTION_I2 As Long = &H40000

        Const SWP_NOMOVE As Integer = &H2
        Const SWP_NOSIZE As Integer = &H1
        Const SWP_NOZORDER As Integer = &H4
        Const SWP_FRAMECHANGED As Integer = &H20

        ' NOMOVE, NOSIZE and NOZORDER make SetWindowPos keep position, size and z-order. Its only
        ' effect is then FRAMECHANGED, which makes Windows recompute the frame so the new style
        ' shows at once rather than on the next resize.
        Const SWP_FLAGS As Integer = SWP_NOMOVE Or SWP_NOSIZE Or SWP_FRAMECHANGED Or SWP_NOZORDER

        Dim ih As Interop.WindowInteropHelper
        ih = New Interop.WindowInteropHelper(Me)
        Dim hwnd As IntPtr
        hwnd = ih.Handle
        ' Xor flips the masked bit instead of clearing it, so the result depends on the current
        ' style: a second call would put the bit back.
        SetWindowLong(hwnd, GWL_STYLE, GetWindowLong(hwnd, GWL_STYLE) Xor WS_CAPTION_I2)
        ' The zero coordinates and size are ignored because of the NOMOVE and NOSIZE flags.
        SetWindowPos(hwnd, IntPtr.Zero, 0, 0, 0, 0, SWP_FLAGS)
    End Sub

    ''' <summary>
    ''' Reapplies the always-on-top setting on every activation, so a change to
    ''' COMMENT_PLAYER_TOP_MOST made elsewhere takes effect the next time the window is activated.
    ''' </summary>
    Private Sub frmMain_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        If COMMENT_PLAYER_TOP_MOST = True Then
            Me.Topmost = True
        Else
            Me.Topmost = False
        End If
    End Sub

    Private Sub Window1_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Dim source As PresentationSource = PresentationSource.FromVisual(Me)
        ' M11 is the horizontal scale from device-independent units to device pixels, e.g. 1.25 on
        ' a 120 DPI display (120 / 96). PresentationSource is only available once the window is
        ' attached to its HWND, which holds in Loaded.
        Me.windowDpi = source.CompositionTarget.TransformToDevice.M11

        ' Both this call and the glass setup below need the native handle, which exists by the
        ' time Loaded fires.
        removeFrame()

        ' Blur-behind can only show through if both the WPF background and the HwndSource
        ' composition clear colour are transparent; otherwise an opaque backdrop is painted over
        ' the DWM effect.
        If bAeroGlass = True Then
            Try
                Dim hwndS As IntPtr
                hwndS = New System.Windows.Interop.WindowInteropHelper(Me).Handle
                Me.Background = System.Windows.Media.Brushes.Transparent
                Dim hs As HwndSource = HwndSource.FromHwnd(hwndS)
                hs.CompositionTarget.BackgroundColor = System.Windows.Media.Colors.Transparent
                Dim blurBehind As DWM_BLURBEHIND
                blurBehind = New DWM_BLURBEHIND()
                blurBehind.fEnable = True
                ' DWM_BB_BLURREGION makes hRgnBlur honoured. A 0,0,0,0 region is empty, so no
                ' area is actually blurred.
                blurBehind.dwFlags = DWM_BB_ENABLE Or DWM_BB_BLURREGION
                Dim hRgnBlur As IntPtr = CType(CreateEllipticRgn(0, 0, 0, 0), IntPtr)
                blurBehind.hRgnBlur = hRgnBlur

                DwmEnableBlurBehindWindow(hwndS, blurBehind)
                ' The region is a GDI object created in this method, so it is deleted as soon as
                ' DwmEnableBlurBehindWindow returns.
                DeleteObject(hRgnBlur)
            Catch ex As Exception
                ' Any exception in the glass setup is shown to the user and bAeroGlass is cleared,
                ' so later code treats glass as off. The transparent background set earlier stays
                ' in place.
                MsgBox(ex.Message)
                bAeroGlass = False
            End Try
        End If

        ' ---------- ここからコントロールパネル設定 ---------------------
        Me.AllowDrop = True

        ' currentSpeedMenu gets a fixed label here. After it come the two step items, then the
        ' presets from fastest to slowest.
        currentSpeedMenu.Header = "現在の速度"
        speedMenu.Items.Add(currentSpeedMenu)
        speedMenu.Items.Add(New Separator())

        Dim speedUpMenu, speedDownMenu As MenuItem
        speedUpMenu = New MenuItem()
        speedUpMenu.Header = "少し速く(+0.1倍)"
        AddHandler speedUpMenu.Click, AddressOf speedUp
        speedMenu.Items.Add(speedUpMenu)
        speedDownMenu = New MenuItem()
        speedDownMenu.Header = "少し遅く(-0.1倍)"
        AddHandler speedDownMenu.Click, AddressOf speedDown
        speedMenu.Items.Add(speedDownMenu)

        speedMenu.Items.Add(New Separator())

        ' The preset items are fields, unlike the step items, which are locals, so other members
        ' of the class can still reach them after load.
        speed20xMenu.Header = "2.0倍"
        AddHandler speed20xMenu.Click, AddressOf speed20x
        speedMenu.Items.Add(speed20xMenu)
        speed15xMenu.Header = "1.5倍"
        AddHandler speed15xMenu.Click, AddressOf speed15x
        speedMenu.Items.Add(speed15xMenu)
        speed14xMenu.Header = "1.4倍"
        AddHandler speed14xMenu.Click, AddressOf speed14x
        speedMenu.Items.Add(speed14xMenu)
        speed12xMenu.Header = "1.2倍"
        AddHandler speed12xMenu.Click, AddressOf speed12x
        speedMenu.Items.Add(speed12xMenu)
        speed11xMenu.Header = "1.1倍"
        AddHandler speed11xMenu.Click, AddressOf speed11x
        speedMenu.Items.Add(speed11xMenu)
        speed10xMenu.Header = "1.0倍 (標準速度)"
        AddHandler speed10xMenu.Click, AddressOf speed10x
        speedMenu.Items.Add(speed10xMenu)
        speed08xMenu.Header = "0.8倍"
        AddHandler speed08xMenu.Click, AddressOf speed08x
        speedMenu.Items.Add(speed08xMenu)
        speed05xMenu.Header = "0.5倍"
        AddHandler speed05xMenu.Click, AddressOf speed05x
        speedMenu.Items.Add(speed05xMenu)
        speed03xMenu.Header = "0.3倍"
        AddHandler speed03xMenu.Click, AddressOf speed03x
        speedMenu.Items.Add(speed03xMenu)
        speed01xMenu.Header = "0.1倍"
        AddHandler speed01xMenu.Click, AddressOf speed01x
        speedMenu.Items.Add(speed01xMenu)

        Dim configMenu As MenuItem
        configMenu = New MenuItem()
        configMenu.Header = "設定"
        Dim configImage As Image
        configImage = New Image()
        configImage.Source = New BitmapImage(New Uri("Images/setting3.png", UriKind.Relative))
        configMenu.Icon = configImage
        AddHandler configMenu.Click, AddressOf openConfigWindow
        mainMenu.Items.Add(configMenu)

        Dim commentFileOpenMenu As MenuItem
        commentFileOpenMenu = New MenuItem()
        commentFileOpenMenu.Header = "コメントファイルを開く"
        Dim commentFileOpenImage As Image
        commentFileOpenImage = New Image()
        commentFileOpenImage.Source = New BitmapImage(New Uri("Images/comeopen3.png", UriKind.Relative))
        commentFileOpenMenu.Icon = commentFileOpenImage
        AddHandler commentFileOpenMenu.Click, AddressOf commentFileOpen
        mainMenu.Items.Add(commentFileOpenMenu)

        Dim timeShiftMenu As MenuItem
        timeShiftMenu = New MenuItem()
        timeShiftMenu.Header = "表示時間設定"
        AddHandler timeShiftMenu.Click, AddressOf openTimeShift
        mainMenu.Items.Add(timeShiftMenu)

        ' The initial check mark mirrors the saved flag. Because IsCheckable is set, WPF toggles
        ' IsChecked before Click fires, so each handler reads the new state.
        topMostMenu.Header = "このウィンドウを常に最前面に"
        topMostMenu.IsCheckable = True
        AddHandler topMostMenu.Click, AddressOf commentPlayerTopMost
        If COMMENT_PLAYER_TOP_MOST = True Then
            Me.Topmost = True
            topMostMenu.IsChecked = True
        Else
            Me.Topmost = False
            topMostMenu.IsChecked = False
        End If
        mainMenu.Items.Add(topMostMenu)

        controlPanelMenu.Header = "操作パネルを常に表示する"
        controlPanelMenu.IsCheckable = True
        AddHandler controlPanelMenu.Click, AddressOf controlPanelDisplay
        If CONTROL_PANEL_DISPLAY = True Then
            controlPanelMenu.IsChecked = True
        Else
            controlPanelMenu.IsChecked = False
        End If
        mainMenu.Items.Add(controlPanelMenu)

        ' bouyomichanClick copies this item's IsChecked into BOUYOMICHAN_CONNECT, which
        ' bouyomichanLoop polls.
        bouyomichanMenu.Header = "棒読みちゃんと連携する"
        bouyomichanMenu.IsCheckable = True
        AddHandler bouyomichanMenu.Click, AddressOf bouyomichanClick
        If BOUYOMICHAN_CONNECT = True Then
            bouyomichanMenu.IsChecked = True
        Else
            bouyomichanMenu.IsChecked = False
        End If
        mainMenu.Items.Add(bouyomichanMenu)

        mainMenu.Items.Add(New Separator())

        Dim commentListMenu As MenuItem
        commentListMenu = New MenuItem()
        commentListMenu.Header = "コメントリストを表示"
        AddHandler commentListMenu.Click, AddressOf openCommentList
        mainMenu.Items.Add(commentListMenu)

        Dim searchMenu As MenuItem
        searchMenu = New MenuItem()
        searchMenu.Header = "コメント検索"
        Dim searchImage As Image
        searchImage = New Image()
        searchImage.Source = New BitmapImage(New Uri("Images/comeserch.png", UriKind.Relative))
        searchMenu.Icon = searchImage
        AddHandler searchMenu.Click, AddressOf searchComment
        mainMenu.Items.Add(searchMenu)

        Dim commentEditMenu As MenuItem
        commentEditMenu = New MenuItem()
        commentEditMenu.Header = "コメント編集"
        ' This item has no Click handler; it only holds the two submenu items below.
        mainMenu.Items.Add(commentEditMenu)

        Dim vposRecomputeMenu As MenuItem
        vposRecomputeMenu = New MenuItem()
        vposRecomputeMenu.Header = "vpos値を書込日時で再計算"
        AddHandler vposRecomputeMenu.Click, AddressOf vposRecomputeConfirm
        commentEditMenu.Items.Add(vposRecomputeMenu)

        Dim ngCommentDeleteMenu As MenuItem
        ngCommentDeleteMenu = New MenuItem()
        ngCommentDeleteMenu.Header = "NGコメントを削除してコメント描画位置を再計算"
        AddHandler ngCommentDeleteMenu.Click, AddressOf ngCommentDelete
        commentEditMenu.Items.Add(ngCommentDeleteMenu)

        Dim commentFileSaveMenu As MenuItem
        commentFileSaveMenu = New MenuItem()
        commentFileSaveMenu.Header = "コメントをファイルに保存"
        AddHandler commentFileSaveMenu.Click, AddressOf commentFileSave
        mainMenu.Items.Add(commentFileSaveMenu)

        mainMenu.Items.Add(New Separator())

        userCommentListMenu.Header = "このユーザーのコメントをリストアップする"
        AddHandler userCommentListMenu.Click, AddressOf openUserCommentList
        mainMenu.Items.Add(userCommentListMenu)

        ngUserMenu.Header = "NGユーザーに追加する"
        AddHandler ngUserMenu.Click, AddressOf ngUserAdd
        mainMenu.Items.Add(ngUserMenu)

        ngCommentMenu.Header = "NGコメントに追加する"
        AddHandler ngCommentMenu.Click, AddressOf ngCommentAdd
        mainMenu.Items.Add(ngCommentMenu)

        Dim ngConfigMenu As MenuItem
        ngConfigMenu = New MenuItem()
        ngConfigMenu.Header = "NG設定"
        AddHandler ngConfigMenu.Click, AddressOf openNgConfig
        mainMenu.Items.Add(ngConfigMenu)

        commentDetailMenu.Header = "このコメントの詳細"
        AddHandler commentDetailMenu.Click, AddressOf openCommentDetail
        mainMenu.Items.Add(commentDetailMenu)


        ' Panel buttons are Labels holding images, added straight to Canvas1 at 22x22 and half
        ' opacity. No Canvas position is set here; controlPositionReset runs after every panel
        ' control has been added.
        Dim playImg As Image
        playImg = New Image()
        playImg.Source = New BitmapImage(New Uri("images/play.ico", UriKind.Relative))
        lblPlay.Content = playImg
        lblPlay.Padding = New Thickness(0)
        lblPlay.Opacity = 0.5
        lblPlay.Width = 22
        lblPlay.Height = 22
        AddHandler lblPlay.MouseLeftButtonDown, AddressOf lblPlay_MouseLeftButtonDown
        AddHandler lblPlay.MouseLeftButtonUp, AddressOf lblPlay_MouseLeftButtonUp
        Canvas1.Children.Add(lblPlay)

        Dim stopImg As Image
        stopImg = New Image()
        stopImg.Source = New BitmapImage(New Uri("images/stop.ico", UriKind.Relative))
        lblStop.Content = stopImg
        lblStop.Padding = New Thickness(0)
        lblStop.Opacity = 0.5
        lblStop.Width = 22
        lblStop.Height = 22
        AddHandler lblStop.MouseLeftButtonDown, AddressOf lblStop_MouseLeftButtonDown
        AddHandler lblStop.MouseLeftButtonUp, AddressOf lblStop_MouseLeftButtonUp
        Canvas1.Children.Add(lblStop)

        Dim prevImg As Image
        prevImg = New Image()
        prevImg.Source = New BitmapImage(New Uri("images/prev.ico", UriKind.Relative))
        lblPrev.Content = prevImg
        lblPrev.Padding = New Thickness(0)
        lblPrev.Opacity = 0.5
        lblPrev.Width = 22
        lblPrev.Height = 22
        AddHandler lblPrev.MouseLeftButtonDown, AddressOf lblPrev_MouseLeftButtonDown
        AddHandler lblPrev.MouseLeftButtonUp, AddressOf lblPrev_MouseLeftButtonUp
        Canvas1.Children.Add(lblPrev)

        Dim nextImg As Image
        nextImg = New Image()
        nextImg.Source = New BitmapImage(New Uri("images/next.ico", UriKind.Relative))
        lblNext.Content = nextImg
        lblNext.Padding = New Thickness(0)
        lblNext.Opacity = 0.5
        lblNext.Width = 22
        lblNext.Height = 22
        AddHandler lblNext.MouseLeftButtonDown, AddressOf lblNext_MouseLeftButtonDown
        AddHandler lblNext.MouseLeftButtonUp, AddressOf lblNext_MouseLeftButtonUp
        Canvas1.Children.Add(lblNext)

        Dim speedImg As Image
        speedImg = New Image()
        speedImg.Source = New BitmapImage(New Uri("images/1x4.ico", UriKind.Relative))
        lblSpeed.Content = Nothing
        lblSpeed.Padding = New Thickness(0)
        lblSpeed.Opacity = 0.5
        lblSpeed.Width = 22
        lblSpeed.Height = 22
        AddHandler lblSpeed.MouseLeftButtonDown, AddressOf lblSpeed_MouseLeftButtonDown
        AddHandler lblSpeed.MouseLeftButtonUp, AddressOf lblSpeed_MouseLeftButtonUp
        Canvas1.Children.Add(lblSpeed)

        lblTime.Content = "00:00:00"
        lblTime.Width = 80
        lblTime.Height = 22
        lblTime.Padding = New Thickness(2)
        lblTime.FontSize = 12
        lblTime.FontFamily = New FontFamily("メイリオ")
        lblTime.HorizontalContentAlignment = HorizontalAlignment.Right
        lblTime.VerticalContentAlignment = VerticalAlignment.Center
        ' An alpha of 192 out of 255 makes the time text about 75% opaque grey.
        lblTime.Foreground = New SolidColorBrush(Color.FromArgb(192, 127, 127, 127))
        lblTime.FontWeight = FontWeights.Bold
        Canvas1.Children.Add(lblTime)

        ' The transparent 100x10 track receives clicks and hover. The 8x18 thumb below has its own
        ' down, move, up and leave handlers for dragging.
        lblBarBack.Width = 100
        lblBarBack.Height = 10
        lblBarBack.Background = New SolidColorBrush(Colors.Transparent)
        AddHandler lblBarBack.MouseLeftButtonUp, AddressOf lblBarBack_MouseLeftButtonUp
        AddHandler lblBarBack.MouseMove, AddressOf lblBarBack_MouseMove
        AddHandler lblBarBack.MouseLeave, AddressOf lblBarBack_MouseLeave
        Canvas1.Children.Add(lblBarBack)

        lblBarPos.Width = 8
        lblBarPos.Height = 18
        lblBarPos.Background = New SolidColorBrush(Color.FromArgb(192, 195, 195, 195))
        AddHandler lblBarPos.MouseLeftButtonDown, AddressOf lblBarPos_MouseLeftButtonDown
        AddHandler lblBarPos.MouseMove, AddressOf lblBarPos_MouseMove
        AddHandler lblBarPos.MouseLeftButtonUp, AddressOf lblBarPos_MouseLeftButtonUp
        AddHandler lblBarPos.MouseLeave, AddressOf lblBarPos_MouseLeave
        Canvas1.Children.Add(lblBarPos)


        Dim closeImg As Image
        closeImg = New Image()
        closeImg.Source = New BitmapImage(New Uri("images/close.png", UriKind.Relative))
        closeImg.Stretch = System.Windows.Media.Stretch.Fill
        lblCloseBtn.Content = closeImg
        lblCloseBtn.Padding = New Thickness(0)
        lblCloseBtn.Opacity = 0.5
        lblCloseBtn.Width = 25
        ' Caption buttons are 25 wide and take their height from CAPTION_HEIGHT.
        lblCloseBtn.Height = CAPTION_HEIGHT
        AddHandler lblCloseBtn.MouseLeftButtonDown, AddressOf lblCloseBtn_MouseLeftButtonDown
        AddHandler lblCloseBtn.MouseLeftButtonUp, AddressOf lblCloseBtn_MouseLeftButtonUp
        AddHandler lblCloseBtn.MouseEnter, AddressOf lblCloseBtn_MouseEnter
        AddHandler lblCloseBtn.MouseLeave, AddressOf lblCloseBtn_MouseLeave
        Canvas1.Children.Add(lblCloseBtn)

        Dim maxImg As Image
        maxImg = New Image()
        maxImg.Source = New BitmapImage(New Uri("images/max.png", UriKind.Relative))
        maxImg.Stretch = System.Windows.Media.Stretch.Fill
        lblMaxBtn.Content = maxImg
        lblMaxBtn.Padding = New Thickness(0)
        lblMaxBtn.Opacity = 0.5
        lblMaxBtn.Width = 25
        lblMaxBtn.Height = CAPTION_HEIGHT
        AddHandler lblMaxBtn.MouseLeftButtonDown, AddressOf lblMaxBtn_MouseLeftButtonDown
        AddHandler lblMaxBtn.MouseLeftButtonUp, AddressOf lblMaxBtn_MouseLeftButtonUp
        AddHandler lblMaxBtn.MouseEnter, AddressOf lblMaxBtn_MouseEnter
        AddHandler lblMaxBtn.MouseLeave, AddressOf lblMaxBtn_MouseLeave
        Canvas1.Children.Add(lblMaxBtn)

        Dim minImg As Image
        minImg = New Image()
        minImg.Source = New BitmapImage(New Uri("images/min.png", UriKind.Relative))
        minImg.Stretch = System.Windows.Media.Stretch.Fill
        lblMinBtn.Content = minImg
        lblMinBtn.Padding = New Thickness(0)
        lblMinBtn.Opacity = 0.5
        lblMinBtn.Width = 25
        lblMinBtn.Height = CAPTION_HEIGHT
        AddHandler lblMinBtn.MouseLeftButtonDown, AddressOf lblMinBtn_MouseLeftButtonDown
        AddHandler lblMinBtn.MouseLeftButtonUp, AddressOf lblMinBtn_MouseLeftButtonUp
        AddHandler lblMinBtn.MouseEnter, AddressOf lblMinBtn_MouseEnter
        AddHandler lblMinBtn.MouseLeave, AddressOf lblMinBtn_MouseLeave
        Canvas1.Children.Add(lblMinBtn)

        controlPositionReset()
        ' ---------- ここまでコントロールパネル設定 ---------------------

        datFileList.Clear()
        ' The extension is compared in lower case, so "a.DAT" counts. When any .dat argument
        ' exists, every other argument is ignored.
        For Each s As String In command_line_args
            If System.IO.Path.GetExtension(s).ToLower() = ".dat" Then
                datFileList.Add(s)
            End If
        Next

        If datFileList.Count > 0 Then
            loadDatFile()
        Else
            ' With no .dat file, only the first argument is loaded, because Exit For stops after
            ' one pass; with no arguments nothing is loaded.
            For Each s As String In command_line_args
                loadCommentFile(s)
                Exit For
            Next
        End If

        ' fpsTimer must be running before the threads start, because gameLoop and bouyomichanLoop
        ' read its ElapsedMilliseconds.
        fpsTimer.Start()
        setTimerInterval()


        ' 垂直同期
        If VSYNC = True Then
            Dim vsyncDwmSuccess As Boolean = False
            ' The DwmFlush driver needs desktop composition. If composition is off or a DWM call
            ' throws, vsyncDwmSuccess stays False and the polling gameLoop is started below
            ' instead.
            If USE_DWM_FLUSH = True Then
                Try
                    Dim isEffect As Boolean = False
                    DwmIsCompositionEnabled(isEffect)
                    If isEffect = True Then
                        vsyncDwmSuccess = True

                        Dim t As New System.Threading.Thread(AddressOf gameLoopForDwmFlush)
                        ' IsBackground lets the process exit even though these loops never end.
                        t.IsBackground = True
                        t.Start()
                    End If
                Catch es As Exception
                    ' DWM Flush 失敗
                End Try
            Else
                vsyncDwmSuccess = True
                ' Rendering fires on the UI thread once per WPF frame, so repaints follow WPF's
                ' own composition without an extra thread.
                AddHandler CompositionTarget.Rendering, AddressOf render
            End If
            If vsyncDwmSuccess = False Then
                ' 垂直同期失敗(?)パターン
                Dim t As New System.Threading.Thread(AddressOf gameLoop)
                t.IsBackground = True
                t.Start()
            End If
        Else
            ' 垂直同期OFF、ディスプレイのリフレッシュより速くリペイントされる(?)パターン
            Dim t As New System.Threading.Thread(AddressOf gameLoop)
            t.IsBackground = True
            t.Start()
        End If

        ' The bitmap and speech threads start whichever repaint driver was chosen.
        Dim tgc As New System.Threading.Thread(AddressOf gcControl)
        tgc.IsBackground = True
        tgc.Start()

        Dim tSeiyuu As New System.Threading.Thread(AddressOf bouyomichanLoop)
        tSeiyuu.IsBackground = True
        tSeiyuu.Start()

        If COMMENT_LIST_DISPLAY = True Then
            openCommentList()
        End If

        ' Set last, once menus, panel, loaded files and threads all exist.
        bWindowLoaded = True
    End Sub

    Private Sub bouyomichanClick()
        ' By the time Click fires, the checkable item has already toggled, so the flag takes the
        ' new state; bouyomichanClear runs both when turning on and when turning off.
        If bouyomichanMenu.IsChecked = True Then
            BOUYOMICHAN_CONNECT = True
        Else
            BOUYOMICHAN_CONNECT = False
        End If
        bouyomichanClear()
    End Sub

    Private Sub render()
        ' InvalidateVisual only schedules a new render pass and returns without drawing.
        Me.InvalidateVisual()
    End Sub

    ''' <summary>
    ''' nextframe moves forward by wait after each render, not from the current time, so a stall is
    ''' caught up with back-to-back renders. With wait = 16 and nextframe = 64, a poll at 70 renders
    ''' and sets nextframe to 80. A stall until 100 then gives renders at 100 (nextframe 96) and
    ''' again at once (nextframe 112).
    ''' </summary>
    Private Sub gameLoop()
        While (True)
            If fpsTimer.ElapsedMilliseconds >= nextframe Then
                If fpsTimer.ElapsedMilliseconds + wait >= nextframe Then
                    ' Invoke blocks this thread until render has run on the UI thread.
                    Me.Dispatcher.Invoke(New renderDelegate(AddressOf render))
                End If
                nextframe += wait
            End If
            ' The 1 ms sleep keeps the poll from spinning a core; timing is only as fine as the OS
            ' sleep granularity.
            System.Threading.Thread.Sleep(1)
        End While
    End Sub

    Private Sub gameLoopForDwmFlush()
        While (True)
            ' Invoke waits for render on the UI thread. DwmFlush then blocks until the next DWM
            ' composition, so the loop runs once per display refresh.
            Me.Dispatcher.Invoke(New renderDelegate(AddressOf render))
            ' DwmFlush returns an HRESULT where 0 means success. On failure the 16 ms sleep keeps
            ' the loop from spinning without a wait.
            If DwmFlush() <> 0 Then
                ' 失敗した
                System.Threading.Thread.Sleep(16)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Every 16 ms it creates a 100x100 Pbgra32 RenderTargetBitmap and drops it without drawing
    ''' into it. At 4 bytes per pixel that is 40,000 bytes of pixels, about 2.4 MB per second at
    ''' roughly 60 passes.
    ''' </summary>
    Private Sub gcControl()
        While (True)
            Dim dummyBmp As RenderTargetBitmap
            dummyBmp = New RenderTargetBitmap(100, 100, 96, 96, PixelFormats.Pbgra32)
            dummyBmp = Nothing
            System.Threading.Thread.Sleep(16) ' 約60FPS
        End While
    End Sub

    ''' <summary>
    ''' Polls every 200 ms. It works only while BOUYOMICHAN_CONNECT is on and BOUYOMICHAN_FOLDER is
    ''' not empty. If the speech process is missing it starts it; otherwise it sends at most one
    ''' queued comment per wait period.
    ''' </summary>
    Private Sub bouyomichanLoop()
        Dim lastWriteTime As Long
        ' lastWriteTime starts at thread start, so the first comment cannot be sent until a full
        ' wait period after load.
        lastWriteTime = fpsTimer.ElapsedMilliseconds
        While (True)
            If BOUYOMICHAN_CONNECT = True AndAlso BOUYOMICHAN_FOLDER.Length > 0 Then
                Try
                    If isBouyomiChanProcessExists() = True Then
                        Dim isLockComment As Boolean = False
                        Try
                            ' This Monitor.Enter overload sets isLockComment only if the lock was
                            ' taken, so the Catch below releases it only when it is held.
                            System.Threading.Monitor.Enter(syncBouyomichanCommentList, isLockComment)

                            If bouyomichanCommentList.Count > 0 Then
                                ' 待機時間を超えたのか?
                                If fpsTimer.ElapsedMilliseconds > lastWriteTime + (BOUYOMICHAN_WAIT_TIME * 1000) Then
                                    ' OK 棒読みちゃんへコメントを送る
                                    Dim c As clsComment
                                    ' Only the last item in the list is spoken; the Clear below
                                    ' drops all earlier queued comments.
                                    c = bouyomichanCommentList(bouyomichanCommentList.Count - 1)
                                    ' A Nothing comment becomes empty text. Double quotes are
                                    ' removed so they cannot end the quoted /Talk argument early.
                                    ' Trailing backslashes are trimmed because a backslash just
                                    ' before the closing quote would escape it under Windows
                                    ' command-line parsing.
                                    Dim talkText As String = If(c.comment, "").Replace("""", "").TrimEnd("\"c)
                                    Dim pInfo As New ProcessStartInfo
                                    pInfo.FileName = BOUYOMICHAN_FOLDER & "\" & "RemoteTalk\RemoteTalk.exe"
                                    pInfo.Arguments = "/Talk """ & talkText & """"
                                    pInfo.CreateNoWindow = True
                                    pInfo.UseShellExecute = False
                                    ' The process handle is disposed at once; the loop does not
                                    ' wait for RemoteTalk to finish.
                                    Process.Start(pInfo).Dispose()

                                    bouyomichanCommentList.Clear()
                                    lastWriteTime = fpsTimer.ElapsedMilliseconds

                                End If

                            End If
                            System.Threading.Monitor.Exit(syncBouyomichanCommentList)
                        Catch ex As Exception
                            If isLockComment = True Then
                                System.Threading.Monitor.Exit(syncBouyomichanCommentList)
                            End If
                        End Try
                    Else
                        ' 棒読みちゃんプロセスが無いので起動する
                        Dim pInfo As New ProcessStartInfo
                        ' If starting fails, the outer Catch ignores it and the next pass 200 ms
                        ' later tries again.
                        pInfo.FileName = BOUYOMICHAN_FOLDER & "\" & "BouyomiChan.exe"
                        pInfo.CreateNoWindow = True
                        pInfo.UseShellExecute = False
                        Process.Start(pInfo)
                    End If
                Catch ex As Exception
                    ' do nothing
                End Try
            End If
            System.Threading.Thread.Sleep(200)
        End While
    End Sub

End Class
