' Shows the shared comment collection as rows in a WPF list view and keeps that list in step with
' playback. On first render the list is filled once. A background loop then calls scrollTick on
' the UI thread every 100 ms, and scrollTick rebuilds the rows whenever the shared
' bCommentListReload flag is set. A window hook reacts to message WM_USER+5 by scrolling to
' clsCommon.ensureComment. Window bounds and the order and widths of the columns are read from
' shared settings on Loaded and written back on Closing. A double-click or right-click stores the
' chosen row in selectComment, which the context-menu handlers then act on.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Interop
Imports System.Threading

''' <summary>
''' frmCommentList.xaml の相互作用ロジック
''' </summary>
Public Partial Class frmCommentList
    Inherits System.Windows.Window
    ''' <summary>
    ''' Delegate types used with Dispatcher.Invoke, so that Close and scrollTick run on the UI
    ''' thread when they are called from other threads.
    ''' </summary>
    Public Delegate Sub scrollTickDelegate()
    Public Delegate Sub windowCloseDelegate()
    ''' <summary>
    ''' The comment picked by the last double-click or right-click, or Nothing. The menu handlers do
    ''' nothing, or open empty, while it is Nothing.
    ''' </summary>
    Dim selectComment As clsComment = Nothing
    ''' <summary>
    ''' The context menu and its items are created here and filled in Window_Loaded. The menu is
    ''' attached to the list only when a right-click has selected a row.
    ''' </summary>
    Dim popupMenu As New System.Windows.Controls.ContextMenu()
    Dim userCommentListMenu As New System.Windows.Controls.MenuItem()
    Dim ngUserMenu As New System.Windows.Controls.MenuItem()
    Dim ngCommentMenu As New System.Windows.Controls.MenuItem()

    '-------------------------------
    '　Public変数
    '-------------------------------
    Public winHandle As System.IntPtr
    '-------------------------------
    '　Private定数
    '-------------------------------
    Const WM_USER As Integer = &H400

    ''' <summary>
    ''' 外部に通知し終了する。
    ''' </summary>
    Public Sub windowClose()
        ' Invoke blocks until Close has run on the UI thread, so a caller on another thread gets
        ' back only after the window is closed.
        Me.Dispatcher.Invoke(New windowCloseDelegate(AddressOf Me.Close))
    End Sub

    ''' <summary>
    ''' 以下、終了処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frmCommentList_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Bounds are saved only in the normal state, so the size of a maximized or minimized
        ' window does not replace the restore size.
        If Me.WindowState = WindowState.Normal Then
            COMMENT_LIST_LEFT = CInt(Me.Left)
            COMMENT_LIST_TOP = CInt(Me.Top)
            COMMENT_LIST_WIDTH = CInt(Me.Width)
            COMMENT_LIST_HEIGHT = CInt(Me.Height)
        End If

        '列幅、列を記憶
        '幅
        Dim strList As String = ""
        ' Widths are joined in on-screen column order, for example "50,300,120".
        Dim gv As System.Windows.Controls.GridView = lvCommentList.View
        For Each gvc As System.Windows.Controls.GridViewColumn In gv.Columns
            If strList.Length > 0 Then
                strList &= ","
            End If
            strList &= CStr(gvc.Width)
        Next
        COMMENT_LIST_WIDTHS = strList

        '列
        strList = ""
        ' Headers are joined in the same order as the widths, so the Nth width belongs to the Nth
        ' header. Window_Loaded depends on this pairing, and a header holding a comma would split
        ' wrongly when read back.
        For Each gvc As System.Windows.Controls.GridViewColumn In gv.Columns
            If strList.Length > 0 Then
                strList &= ","
            End If
            strList &= gvc.Header
        Next
        COMMENT_LIST_COLUMNS = strList
    End Sub

    ''' <summary>
    ''' 同じユーザーのコメントリストを開く
    ''' </summary>
    Private Sub openUserCommentList()
        If selectComment Is Nothing = False Then
            Dim frm As New frmUserCommentList
            frm.selectComment = selectComment
            frm.Show()
        End If
    End Sub

    ''' <summary>
    ''' NGユーザーに登録する
    ''' </summary>
    Private Sub ngUserAdd()
        If selectComment Is Nothing = False Then
            clsCommon.ngUserList.Add(selectComment.userId)
            clsCommon.ngCommentRefresh()
        End If
    End Sub

    ''' <summary>
    ''' NGコメントに登録する
    ''' </summary>
    Private Sub ngCommentAdd()
        If selectComment Is Nothing = False Then
            clsCommon.ngCommentList.Add(selectComment.comment)
            clsCommon.ngCommentRefresh()
        End If
    End Sub

    ''' <summary>
    ''' NG設定を開く。
    ''' </summary>
    Private Sub openNgConfig()
        ' The dialog is modal. It is pre-filled with the selected user and comment only when a row
        ' was chosen before.
        Dim frm As New frmNgConfig
        If selectComment Is Nothing = False Then
            frm.argNgUser = selectComment.userId
            frm.argNgComment = selectComment.comment
        End If
        frm.ShowDialog()
    End Sub

    ''' <summary>
    ''' オートスクロール用のコールバック
    ''' </summary>
    ''' <param name="hwnd"></param>
    ''' <param name="msg"></param>
    ''' <param name="wParam"></param>
    ''' <param name="lParam"></param>
    ''' <param name="handled"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function WndProc(ByVal hwnd As System.IntPtr, ByVal msg As Integer, ByVal wParam As System.IntPtr, ByVal lParam As System.IntPtr, ByRef handled As Boolean) As System.IntPtr
        ' Only message WM_USER+5 is handled. handled is never set and the result is zero, so every
        ' message still goes on to normal processing.
        If msg = WM_USER + 5 Then
            'オートスクロール
            If cbAutoScroll.IsChecked Then
                Try
                    Dim idx As Integer = 0
                    ' Finds the position of ensureComment in commentList by reference identity. It
                    ' then scrolls to the list-view row at that same position, which works because
                    ' loadCommentList adds one row per comment in order. A mismatch, such as a row
                    ' that is missing during a reload, throws and is ignored.
                    For Each cm As clsComment In commentList
                        If clsCommon.ensureComment Is Nothing = False AndAlso cm Is clsCommon.ensureComment Then
                            lvCommentList.ScrollIntoView(lvCommentList.Items(idx))
                            Exit For
                        End If
                        idx += 1
                    Next
                Catch ex As Exception
                End Try
            End If
        End If
        Return Nothing
    End Function

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        'メイン背景
        Me.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 32, 32, 32))
        lvCommentList.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 0, 0, 0))
        lvCommentList.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 200, 200, 200))
        cbAutoScroll.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 200, 200, 200))

        'フックプロシージャを登録
        Me.winHandle = New WindowInteropHelper(Me).Handle
        ' The Win32 handle exists by Loaded, so the hook can be added here. winHandle is kept
        ' public so other code can post the scroll message to this window.
        Dim src As System.Windows.Interop.HwndSource = System.Windows.Interop.HwndSource.FromHwnd(Me.winHandle)
        src.AddHook(AddressOf WndProc)

        ' Setting IsChecked fires Checked or Unchecked, which writes the same value back to
        ' AUTO_SCROLL.
        Me.cbAutoScroll.IsChecked = AUTO_SCROLL

        Me.Left = COMMENT_LIST_LEFT
        Me.Top = COMMENT_LIST_TOP
        Me.Width = COMMENT_LIST_WIDTH
        Me.Height = COMMENT_LIST_HEIGHT
        '設定の反映
        Dim columns As New List(Of System.Windows.Controls.GridViewColumn)
        ' Takes a copy of the columns from the markup, then re-adds them in the saved header
        ' order. Columns whose header is not in the saved string are left out.
        Dim gv As System.Windows.Controls.GridView = lvCommentList.View
        For Each gvc As System.Windows.Controls.GridViewColumn In gv.Columns
            columns.Add(gvc)
        Next
        gv.Columns.Clear()

        For Each colstr As String In COMMENT_LIST_COLUMNS.Split(","c)
            For Each gvc As System.Windows.Controls.GridViewColumn In columns
                If colstr = gvc.Header Then
                    gv.Columns.Add(gvc)
                End If
            Next
        Next
        ' Widths are applied by position to the reordered columns. For example, columns
        ' "No,Comment" with widths "50,300" give No a width of 50 and Comment a width of 300.
        Dim i As Integer = 0
        For Each gvc As System.Windows.Controls.GridViewColumn In gv.Columns
            gvc.Width = CDbl(COMMENT_LIST_WIDTHS.Split(","c)(i))
            i += 1
        Next

        'ポップアップメニュー
        userCommentListMenu.Header = "このユーザーのコメントをリストアップする"
        AddHandler userCommentListMenu.Click, AddressOf openUserCommentList
        popupMenu.Items.Add(userCommentListMenu)

        ngUserMenu.Header = "NGユーザーに追加する"
        AddHandler ngUserMenu.Click, AddressOf ngUserAdd
        popupMenu.Items.Add(ngUserMenu)

        ngCommentMenu.Header = "NGコメントに追加する"
        AddHandler ngCommentMenu.Click, AddressOf ngCommentAdd
        popupMenu.Items.Add(ngCommentMenu)

        Dim menuItem As New System.Windows.Controls.MenuItem
        menuItem.Header = "NG設定"
        AddHandler menuItem.Click, AddressOf openNgConfig
        popupMenu.Items.Add(menuItem)

        Dim commentDetailMenu As New System.Windows.Controls.MenuItem
        commentDetailMenu.Header = "このコメントの詳細"
        AddHandler commentDetailMenu.Click, AddressOf openCommentDetail
        popupMenu.Items.Add(commentDetailMenu)


        '最初の更新はタイマーで行う。
        clsCommon.bCommentListReload = False
    End Sub

    ''' <summary>
    ''' 選択したコメントの情報を開く。
    ''' </summary>
    Private Sub openCommentDetail()
        If selectComment Is Nothing = False Then
            Dim frm As New frmCommentDetail
            frm.selectComment = selectComment
            frm.Show()
        End If
    End Sub

    ''' <summary>
    ''' Every 100 ms, runs scrollTick on the UI thread, until the window's dispatcher shuts down
    ''' after Close. Exceptions are ignored so the loop survives them.
    ''' </summary>
    Private Sub gameLoop()
        Do While Not Me.Dispatcher.HasShutdownStarted
            Thread.Sleep(100)
            Try
                ' An exception from the call, such as one raised while the dispatcher is shutting
                ' down, is swallowed so the loop ends through its own test.
                Me.Dispatcher.Invoke(New scrollTickDelegate(AddressOf Me.scrollTick))
            Catch ex As Exception
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Guards scrollTick against a nested tick re-entering while a reload is still on the call
    ''' stack.
    ''' </summary>
    Private bScrollTick As Boolean = False
    ''' <summary>
    ''' コメントのリストアップ
    ''' </summary>
    Private Sub scrollTick()
        If bScrollTick = False Then
            bScrollTick = True
            ' The flag is cleared before loading, so a request that arrives during the load causes
            ' one more reload on a later tick.
            If bCommentListReload = True Then
                bCommentListReload = False
                loadCommentList()
            End If
            bScrollTick = False
        End If
    End Sub

    ''' <summary>
    ''' コメントのリストアップ
    ''' </summary>
    Private Sub loadCommentList()
        Try
            Me.Title = "コメントリスト 読み込み中・・・"
            ' Rebuilds the rows from scratch. Each row's index is the comment's position in
            ' commentList, and the click handlers use it to find the comment again.
            lvCommentList.Items.Clear()

            Dim i As Integer = 0
            For Each cm As clsComment In commentList
                Dim item As New clsCommentListItem
                item.index = i
                Try
                    item.vpos = clsCommon.getFormatTime(cm.vpos)
                Catch ex As Exception
                    item.vpos = ""
                End Try
                ' NG comments keep their row, with the text blanked, so row positions still match
                ' positions in commentList.
                If cm.isNg = True Then
                    item.comment = ""
                Else
                    item.comment = cm.comment
                End If
                item.postDate = convertUnixTime(cm.postDate).ToString("yyyy/MM/dd HH:mm:ss")
                item.no = cm.no
                item.userId = cm.userId
                lvCommentList.Items.Add(item)
                i += 1
            Next
            Me.Title = "コメントリスト コメ数:" & lvCommentList.Items.Count
        Catch ex As Exception
            ' Any failure stops the load and shows the message. Rows added before the failure stay
            ' in the list, and the title is left at "loading".
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' 時間をフォーマットする。00:00:00
    ''' </summary>
    ''' <param name="tc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getFormatTime(ByVal tc As Integer)
        Try
            Dim stCnt As String = ""
            If tc < 0 Then
                stCnt = "-"
                tc = (tc * -1)
            End If
            Dim sec As Integer
            Dim hour As Integer, min As Integer

            ' tc is taken as hundredths of a second: tc*10/1000 gives whole seconds. For example,
            ' tc = 366150 gives 3661 s, which is hour 1, min 1, restSec 1, so the result is
            ' "01:01:01". A negative tc such as -6000 gives "-00:01:00". Right keeps only the last
            ' two digits, so 100 hours or more would show wrongly.
            sec = CInt(Math.Floor(tc * 10 / 1000))
            hour = CInt(Math.Floor(sec / (60 * 60)))
            min = CInt(Math.Floor((sec - hour * 3600) / 60))
            Dim restSec As Integer = sec Mod 60
            Return stCnt & Right("00" & CStr(hour), 2) & ":" & Right("00" & min, 2) & ":" & Right("00" & CStr(restSec), 2)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' UNIX時間を変換処理
    ''' </summary>
    ''' <param name="tm"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function convertUnixTime(ByVal tm As Double) As Date
        ' tm is seconds since 1970-01-01. A fixed nine hours (UTC+9) is added whatever the
        ' machine's time zone, so tm = 0 gives 1970/01/01 09:00:00.
        Dim bd As New DateTime(1970, 1, 1, 0, 0, 0, 0)
        Return bd.AddSeconds(tm).AddHours(9)
    End Function

    Private Sub Window_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles MyBase.SizeChanged
        Canvas.SetTop(lvCommentList, 0)
        Canvas.SetLeft(lvCommentList, 0)
        ' The list fills the canvas width. Its height leaves room for the checkbox plus 10 px, and
        ' the checkbox sits 5 px below the list. For example, a canvas 600 high with a checkbox 20
        ' high gives a list 570 high and the checkbox at top 575.
        lvCommentList.Width = CType(Me.Content, Canvas).RenderSize.Width
        lvCommentList.Height = CType(Me.Content, Canvas).RenderSize.Height - cbAutoScroll.Height - 10
        Canvas.SetTop(cbAutoScroll, lvCommentList.Height + 5)
        Canvas.SetLeft(cbAutoScroll, 5)
    End Sub

    Private Sub ListView_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            selectComment = Nothing
            'リストがクリックされた時の処理を記述
            If lvCommentList.SelectedItems.Count > 0 Then
                ' The row's stored index, not its position in the view, is used to look up the
                ' comment in clsCommon.commentList.
                Dim item As clsCommentListItem = CType(lvCommentList.Items(lvCommentList.SelectedIndex), clsCommentListItem)
                selectComment = clsCommon.commentList(item.index)
            End If
            If selectComment Is Nothing Then
                Exit Sub
            End If

            'コメントの位置に移動させる。
            baseTimeCnt = selectComment.vpos


            'キーワード監視を同期しておく
            keywordComment = selectComment

            ' Restart zeroes the stopwatch together with the new base time. When playback is not
            ' running, the stopwatch is stopped again, so it stays at zero.
            sw.Restart()
            If bPlay = False Then
                sw.Stop()
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Sub ListView_MouseRightButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            selectComment = Nothing
            'リストがクリックされた時の処理を記述
            If lvCommentList.SelectedItems.Count > 0 Then
                Dim item As clsCommentListItem = CType(lvCommentList.Items(lvCommentList.SelectedIndex), clsCommentListItem)
                selectComment = clsCommon.commentList(item.index)
            End If
            If selectComment Is Nothing Then
                Exit Sub
            End If

            'ポップアップメニューを表示する
            lvCommentList.ContextMenu = popupMenu
            popupMenu.IsOpen = True


        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Sub Window_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown
        'Ctrl + F 検索
        If System.Windows.Input.Keyboard.Modifiers = Input.ModifierKeys.Control Then
            If e.Key = Input.Key.F Then
                searchComment()
            End If
        End If

    End Sub

    ''' <summary>
    ''' コメントを検索する。
    ''' </summary>
    Private Sub searchComment()
        Dim frm As New frmCommentSearch()
        frm.Show()
    End Sub

    Private Sub cbAutoScroll_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cbAutoScroll.Checked
        ' Both Checked and Unchecked copy the box's state, so AUTO_SCROLL always matches the
        ' checkbox.
        AUTO_SCROLL = cbAutoScroll.IsChecked
    End Sub

    Private Sub cbAutoScroll_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cbAutoScroll.Unchecked
        AUTO_SCROLL = cbAutoScroll.IsChecked
    End Sub

    Private Sub frmCommentList_ContentRendered(sender As Object, e As System.EventArgs) Handles Me.ContentRendered
        ' The list is filled before the loop thread starts. Later reloads then happen only through
        ' bCommentListReload.
        loadCommentList()

        'ゲームループ用スレッド生成
        Dim th As Thread = New Thread(New ThreadStart(AddressOf gameLoop))
        ' A background thread, so this loop does not keep the process alive.
        th.IsBackground = True
        th.Start()
    End Sub
End Class
