' Lists every comment by the author of a selected comment in a dark grid whose columns are chosen
' and sized from settings. The window copies the shared commentList when loaded, then fills the
' grid after first render, tagging each row with its position in that copy so clicks can recover
' the source clsComment. Double-click seeks playback to the comment, right-click opens a menu for
' NG lists, NG settings and details, and Ctrl+F opens search.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Collections
Public Class VposSorter
    Implements IComparer
    ''' <summary>
    ''' Sorts by vpos ascending; equal vpos falls back to no compared as integers, so "9" precedes
    ''' "12", and a missing, empty or non-numeric no leaves the pair equal.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
            Implements System.Collections.IComparer.Compare
        Dim sx As clsComment = CType(x, clsComment)
        Dim sy As clsComment = CType(y, clsComment)
        If sx.vpos > sy.vpos Then
            Return 1
        ElseIf sx.vpos < sy.vpos Then
            Return -1
        Else
            Try
                If sx.no IsNot Nothing AndAlso sx.no.Length > 0 AndAlso _
                    sy.no IsNot Nothing AndAlso sy.no.Length > 0 Then
                    Dim xno As Integer = CInt(sx.no)
                    Dim yno As Integer = CInt(sy.no)
                    If xno > yno Then
                        Return 1
                    ElseIf xno < yno Then
                        Return -1
                    End If
                End If
            Catch ex As Exception

            End Try
            Return 0
        End If
    End Function
End Class
Public Class frmUserCommentList
    ''' <summary>
    ''' Must hold a comment before the window renders, since loadCommentList filters on its userId;
    ''' the click handlers then overwrite it with the clicked row's comment.
    ''' </summary>
    Public selectComment As clsComment = Nothing
    Dim popupMenu As New System.Windows.Controls.ContextMenu
    Dim ngUserMenu As New System.Windows.Controls.MenuItem
    Dim ngCommentMenu As New System.Windows.Controls.MenuItem
    ''' <summary>
    ''' Row index values point into this list, so it must keep its order while the window is open.
    ''' </summary>
    Private localCommentList As New List(Of clsComment)

    ''' <summary>
    ''' ContentRendered follows Loaded, so localCommentList is already filled when rows are built.
    ''' </summary>
    Private Sub frmUserCommentList_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        loadCommentList()
    End Sub
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Background = New SolidColorBrush(Color.FromArgb(255, 32, 32, 32))
        lvCommentList.Background = New SolidColorBrush(Color.FromArgb(255, 0, 0, 0))
        lvCommentList.Foreground = New SolidColorBrush(Color.FromArgb(255, 200, 200, 200))
        For Each comment In commentList
            Me.localCommentList.Add(comment)
        Next
        Dim columns As New List(Of GridViewColumn)
        Dim gv As GridView = CType(lvCommentList.View, GridView)
        For Each col In gv.Columns
            columns.Add(col)
        Next
        gv.Columns.Clear()
        ' Rebuilds the grid in the order named by COMMENT_LIST_COLUMNS, matching header text;
        ' columns not named there are dropped.
        For Each strColumnName In COMMENT_LIST_COLUMNS.Split(",")
            For Each col In columns
                If strColumnName = col.Header Then
                    gv.Columns.Add(col)
                End If
            Next
        Next
        Dim idx As Integer = 0
        For Each col In gv.Columns
            ' The n-th entry of COMMENT_LIST_WIDTHS sizes the n-th displayed column, so that
            ' setting needs at least as many entries as displayed columns.
            col.Width = clsCommon.COMMENT_LIST_WIDTHS.Split(",")(idx)
            idx += 1
        Next
        ngUserMenu.Header = "NGユーザーに追加する"
        AddHandler ngUserMenu.Click, AddressOf ngUserAdd
        popupMenu.Items.Add(ngUserMenu)

        ngCommentMenu.Header = "NGコメントに追加する"
        AddHandler ngCommentMenu.Click, AddressOf ngCommentAdd
        popupMenu.Items.Add(ngCommentMenu)

        Dim ngConfigMenu As New System.Windows.Controls.MenuItem
        ngConfigMenu.Header = "NG設定"
        AddHandler ngConfigMenu.Click, AddressOf openNgConfig
        popupMenu.Items.Add(ngConfigMenu)

        Dim detailMenu As New System.Windows.Controls.MenuItem
        detailMenu.Header = "このコメントの詳細"
        AddHandler detailMenu.Click, AddressOf openCommentDetail
        popupMenu.Items.Add(detailMenu)
    End Sub
    ''' <summary>
    ''' Prefills the modal NG dialog with the selected comment's user and text when one is selected.
    ''' </summary>
    Private Sub openNgConfig()
        Dim frm As New frmNgConfig
        If Me.selectComment IsNot Nothing Then
            frm.argNgUser = Me.selectComment.userId
            frm.argNgComment = Me.selectComment.comment
        End If
        frm.ShowDialog()
    End Sub
    Private Sub ngUserAdd()
        If Me.selectComment IsNot Nothing Then
            ngUserList.Add(Me.selectComment.userId)
            ngCommentRefresh()
        End If
    End Sub
    Private Sub ngCommentAdd()
        If Me.selectComment IsNot Nothing Then
            ngCommentList.Add(Me.selectComment.comment)
            ngCommentRefresh()
        End If
    End Sub
    Private Sub openCommentDetail()
        If Me.selectComment IsNot Nothing Then
            Dim frm As New frmCommentDetail
            frm.selectComment = Me.selectComment
            frm.Show()
        End If
    End Sub

    Private Sub loadCommentList()
        Try
            Me.Title = "ユーザーコメントリスト 読み込み中・・・"
            lvCommentList.Items.Clear()
            Dim cnt As Integer = 0
            For Each comment In localCommentList
                If comment.userId = Me.selectComment.userId Then
                    Dim item As New clsCommentListItem
                    ' Stores the position in localCommentList, not the row number: if the first
                    ' match is the third comment, row 0 holds index 2.
                    item.index = cnt
                    Try
                        item.vpos = getFormatTime(comment.vpos)
                    Catch ex As Exception
                        item.vpos = ""
                    End Try
                    ' NG comments keep their row and time but show blank text.
                    If comment.isNg = True Then
                        item.comment = ""
                    Else
                        item.comment = comment.comment
                    End If
                    item.postDate = convertUnixTime(comment.postDate).ToString("yyyy/MM/dd HH:mm:ss")
                    item.no = comment.no
                    item.userId = comment.userId
                    lvCommentList.Items.Add(item)
                End If
                cnt += 1
            Next
            Me.Title = "ユーザーコメントリスト コメ数:" & lvCommentList.Items.Count
        Catch ex As Exception
            ' Any failure, including selectComment being Nothing, stops the fill and shows the
            ' exception message.
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub Window_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Dim grid As Grid = CType(Me.Content, Grid)
        lvCommentList.Width = grid.RenderSize.Width
        lvCommentList.Height = grid.RenderSize.Height
    End Sub

    Private Sub ListView_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        selectComment = Nothing
        If lvCommentList.SelectedItems.Count > 0 Then
            ' Reads the row at SelectedIndex and follows its index back to the full clsComment.
            Dim item As clsCommentListItem = CType(lvCommentList.Items(lvCommentList.SelectedIndex), clsCommentListItem)
            selectComment = localCommentList(item.index)
        End If
        If selectComment IsNot Nothing Then
            ' Seeks playback to this comment: baseTimeCnt takes its vpos and sw is restarted, then
            ' stopped again when bPlay is False so playback stays paused there.
            baseTimeCnt = selectComment.vpos
            keywordComment = selectComment
            sw.Restart()
            If bPlay = False Then
                sw.Stop()
            End If
        End If
    End Sub
    Private Sub ListView_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
        selectComment = Nothing
        If lvCommentList.SelectedItems.Count > 0 Then
            Dim item As clsCommentListItem = CType(lvCommentList.Items(lvCommentList.SelectedIndex), clsCommentListItem)
            selectComment = localCommentList(item.index)
        End If
        If selectComment IsNot Nothing Then
            ' The menu built once in Window_Loaded is reused; its handlers act on the
            ' selectComment set above.
            lvCommentList.ContextMenu = popupMenu
            popupMenu.IsOpen = True
        End If
    End Sub
    Private Sub Window_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Modifiers must equal Control exactly, so Ctrl+Shift+F does not open search.
        If Keyboard.Modifiers = ModifierKeys.Control AndAlso e.Key = Key.F Then
            searchComment()
        End If
    End Sub

    Private Sub searchComment()
        Dim frm As New frmCommentSearch
        frm.Show()
    End Sub
End Class
