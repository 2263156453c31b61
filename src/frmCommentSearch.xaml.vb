' Runs a window that searches a copy of the shared comment list by keyword and lets the user act
' on a chosen result. On load it copies clsCommon.commentList, reorders and sizes the grid columns
' from shared settings, and builds a right-click menu. A search, started by the button or by
' Enter, refills the list view with matching rows. Each row keeps its position in the copy, so a
' double-click or right-click can map the row back to its clsComment in selectComment. The menu
' handlers then read selectComment to open other windows or to add to the shared NG lists.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Class frmCommentSearch
    ''' <summary>
    ''' Set again on every double-click and right-click, and stays Nothing when no row is selected.
    ''' Every menu handler checks it before acting.
    ''' </summary>
    Private selectComment As clsComment = Nothing
    Private popupMenu As New ContextMenu
    Private userCommentListMenu As New MenuItem
    Private ngUserMenu As New MenuItem
    Private ngCommentMenu As New MenuItem
    ''' <summary>
    ''' Filled once in Window_Loaded, so later changes to clsCommon.commentList do not show up in
    ''' searches.
    ''' </summary>
    Private localCommentList As New List(Of clsComment)

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub loadCommentList()
        Try
            lvCommentList.Items.Clear()
            Dim index As Integer = 0
            For Each comment As clsComment In localCommentList
                ' Both sides are upper-cased and converted to full-width, so the match ignores
                ' case and character width; "abc" finds "ＡＢＣ". An empty keyword has IndexOf 0, so
                ' it lists every comment.
                If StrConv(comment.rawComment.ToUpper(), VbStrConv.Wide).IndexOf(StrConv(txtKeyword.Text.ToUpper(), VbStrConv.Wide)) > -1 Then
                    Dim item As New clsCommentListItem
                    ' The position in localCommentList, not in the filtered view, which the mouse
                    ' handlers use to find the source comment.
                    item.index = index
                    Try
                        ' A vpos that getFormatTime cannot format leaves the time column blank
                        ' instead of aborting the whole reload.
                        item.vpos = clsCommon.getFormatTime(comment.vpos)
                    Catch ex As Exception
                        item.vpos = ""
                    End Try
                    item.comment = comment.comment
                    item.postDate = clsCommon.convertUnixTime(comment.postDate).ToString("yyyy/MM/dd HH:mm:ss")
                    item.no = comment.no
                    item.userId = comment.userId
                    lvCommentList.Items.Add(item)
                End If
                ' Counts every comment, matched or not, so index stays equal to the comment's
                ' position in localCommentList.
                index = index + 1
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click
        loadCommentList()
    End Sub

    Private Sub ListView_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        selectComment = Nothing
        If lvCommentList.SelectedItems.Count > 0 Then
            ' The view shows only matching rows, so the row's stored index is needed to reach the
            ' right entry in localCommentList.
            Dim item As clsCommentListItem = lvCommentList.Items(lvCommentList.SelectedIndex)
            selectComment = localCommentList(item.index)
        End If
        If selectComment IsNot Nothing Then
            ' Sets the shared base time to the comment's vpos and resets the shared stopwatch to
            ' zero, leaving it running only when bPlay is True.
            clsCommon.baseTimeCnt = selectComment.vpos
            clsCommon.keywordComment = selectComment
            clsCommon.sw.Restart()
            If clsCommon.bPlay = False Then
                clsCommon.sw.Stop()
            End If
        End If
    End Sub

    Private Sub ListView_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
        selectComment = Nothing
        If lvCommentList.SelectedItems.Count > 0 Then
            Dim item As clsCommentListItem = lvCommentList.Items(lvCommentList.SelectedIndex)
            selectComment = localCommentList(item.index)
        End If
        If selectComment IsNot Nothing Then
            ' The menu is attached only after a comment is chosen, so a right-click with no
            ' selection opens nothing.
            lvCommentList.ContextMenu = popupMenu
            popupMenu.IsOpen = True
        End If
    End Sub

    Private Sub openNgConfig()
        Dim ngConfig As New frmNgConfig
        If selectComment IsNot Nothing Then
            ngConfig.argNgUser = selectComment.userId
            ngConfig.argNgComment = selectComment.comment
        End If
        ngConfig.ShowDialog()
    End Sub

    Private Sub openUserCommentList()
        If selectComment IsNot Nothing Then
            Dim userCommentList As New frmUserCommentList
            userCommentList.selectComment = selectComment
            userCommentList.Show()
        End If
    End Sub

    Private Sub ngUserAdd()
        If selectComment IsNot Nothing Then
            clsCommon.ngUserList.Add(selectComment.userId)
            ' The refresh runs straight after each add, so the new NG entry takes effect without
            ' reopening any window.
            clsCommon.ngCommentRefresh()
        End If
    End Sub

    Private Sub ngCommentAdd()
        If selectComment IsNot Nothing Then
            clsCommon.ngCommentList.Add(selectComment.comment)
            clsCommon.ngCommentRefresh()
        End If
    End Sub

    Private Sub openCommentDetail()
        If selectComment IsNot Nothing Then
            Dim commentDetail As New frmCommentDetail
            commentDetail.selectComment = selectComment
            commentDetail.Show()
        End If
    End Sub

    Private Sub txtKeyword_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles txtKeyword.PreviewKeyDown
        If e.Key = Key.Enter Then
            loadCommentList()
        End If
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Background = New SolidColorBrush(Color.FromArgb(&HFF, &H20, &H20, &H20))
        lvCommentList.Background = New SolidColorBrush(Color.FromArgb(&HFF, &H0, &H0, &H0))
        lvCommentList.Foreground = New SolidColorBrush(Color.FromArgb(&HFF, &HC8, &HC8, &HC8))

        For Each comment As clsComment In clsCommon.commentList
            localCommentList.Add(comment)
        Next

        Dim columns As New List(Of GridViewColumn)
        Dim listGridView As GridView = lvCommentList.View
        For Each column As GridViewColumn In listGridView.Columns
            columns.Add(column)
        Next
        ' Rebuilds the columns in the order of COMMENT_LIST_COLUMNS. A column whose header is not
        ' named there is dropped.
        listGridView.Columns.Clear()
        For Each cnm As String In clsCommon.COMMENT_LIST_COLUMNS.Split(",")
            For Each column As GridViewColumn In columns
                If cnm = column.Header Then
                    listGridView.Columns.Add(column)
                End If
            Next
        Next
        Dim cnt As Integer = 0
        For Each column As GridViewColumn In listGridView.Columns
            ' The nth width goes to the nth column in the new order. For example, order "b,a" with
            ' widths "80,200" gives b a width of 80 and a a width of 200.
            column.Width = CDbl(clsCommon.COMMENT_LIST_WIDTHS.Split(",")(cnt))
            cnt = cnt + 1
        Next

        userCommentListMenu.Header = "このユーザーのコメントをリストアップする"
        AddHandler userCommentListMenu.Click, AddressOf openUserCommentList
        popupMenu.Items.Add(userCommentListMenu)

        ngUserMenu.Header = "NGユーザーに追加する"
        AddHandler ngUserMenu.Click, AddressOf ngUserAdd
        popupMenu.Items.Add(ngUserMenu)

        ngCommentMenu.Header = "NGコメントに追加する"
        AddHandler ngCommentMenu.Click, AddressOf ngCommentAdd
        popupMenu.Items.Add(ngCommentMenu)

        Dim openNgConfigMenuItem As MenuItem = New MenuItem
        openNgConfigMenuItem.Header = "NG設定"
        AddHandler openNgConfigMenuItem.Click, AddressOf openNgConfig
        popupMenu.Items.Add(openNgConfigMenuItem)

        Dim commentDetailMenu As New MenuItem
        commentDetailMenu.Header = "このコメントの詳細"
        AddHandler commentDetailMenu.Click, AddressOf openCommentDetail
        popupMenu.Items.Add(commentDetailMenu)

        txtKeyword.Focus()
    End Sub

    Private Sub Window_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Sizes the list from the Canvas content. It is 2 narrower than the canvas, and shorter by
        ' the keyword box's height plus 7.
        lvCommentList.Width = CType(Me.Content, Canvas).RenderSize.Width - 2
        lvCommentList.Height = CType(Me.Content, Canvas).RenderSize.Height - txtKeyword.Height - 7
    End Sub
End Class
