' A settings dialog for the NG user and NG comment lists. Window_Loaded copies the caller-set
' fields and the shared values in clsCommon into the controls. The add, delete and selection
' handlers edit only the two list controls. btnOK_Click validates the input, writes the lists,
' length and enable flag back to clsCommon, then calls ngCommentRefresh. Cancel closes without
' touching clsCommon, so edits are kept only if OK succeeds.
Imports System.Windows
Imports System.Windows.Controls

Public Class frmNgConfig
    ''' <summary>
    ''' The caller sets these before showing the window; Window_Loaded uses them to prefill the two
    ''' text boxes.
    ''' </summary>
    Public argNgUser As String, argNgComment As String

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtNgUser.Text = argNgUser
        txtNgComment.Text = argNgComment
        For Each st In clsCommon.ngUserList
            lvNgUser.Items.Add(st)
        Next
        For Each st In clsCommon.ngCommentList
            lvNgComment.Items.Add(st)
        Next
        txtNgLength.Text = clsCommon.ngLength
        cbNgListEnable.IsChecked = clsCommon.ngListEnable
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        'NG文字数は数値（Int32）で入力する。
        If txtNgLength.Text.Length > 0 Then
            Try
                ' VB's implicit String-to-Integer conversion throws on text such as "abc" or a
                ' value outside Int32, which aborts the save before any shared state changes;
                ' empty text skips this check.
                Dim num As Integer = txtNgLength.Text
            Catch exp As Exception
                MsgBox("NG文字数は数値で入力してください。", MsgBoxStyle.Critical, "エラー")
                Return
            End Try
        End If

        '正規表現NGワードの場合は文法チェックを行う。
        For Each st As String In lvNgComment.Items
            ' For an entry with this prefix, the text after it is parsed as an ECMAScript pattern.
            ' Matching against a dummy string only triggers parsing, so "/regex(ab" fails here,
            ' shows its error and saves nothing.
            If st.StartsWith("/regex") Then
                Try
                    Dim x = System.Text.RegularExpressions.Regex.IsMatch("test", st.Substring("/regex".Length), System.Text.RegularExpressions.RegexOptions.ECMAScript)
                Catch exp As Exception
                    MsgBox("正規表現が正しくありません。" & st, MsgBoxStyle.Critical, "エラー")
                    Return
                End Try
            End If
        Next

        'NGユーザー一覧を登録する。
        clsCommon.ngUserList.Clear()
        ' The shared lists are rebuilt only after every check above has passed, so a failed check
        ' leaves clsCommon unchanged.
        For Each st As String In lvNgUser.Items
            clsCommon.ngUserList.Add(st)
        Next

        'NGコメント一覧を登録する。
        clsCommon.ngCommentList.Clear()
        For Each st As String In lvNgComment.Items
            clsCommon.ngCommentList.Add(st)
        Next
        clsCommon.ngLength = txtNgLength.Text
        clsCommon.ngListEnable = cbNgListEnable.IsChecked
        ' This runs after every shared field has been assigned, so the refresh sees the new
        ' settings.
        clsCommon.ngCommentRefresh()

        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnAddNgUser_Click(sender As Object, e As RoutedEventArgs) Handles btnAddNgUser.Click
        ' Empty text and exact duplicates are ignored. String.Equals is ordinal and
        ' case-sensitive, so "Abc" and "abc" can both be added.
        If txtNgUser.Text.Length = 0 Then Return
        For Each st As String In lvNgUser.Items
            If st.Equals(txtNgUser.Text) Then Return
        Next
        lvNgUser.Items.Add(txtNgUser.Text)
    End Sub

    Private Sub btnNgUserDelete_Click(sender As Object, e As RoutedEventArgs) Handles btnNgUserDelete.Click
        ' Each index is compared with SelectedIndex, so at most the one selected item is removed.
        ' With no selection, SelectedIndex is -1 and nothing matches.
        For i As Integer = 1 To lvNgUser.Items.Count
            If lvNgUser.SelectedIndex = i - 1 Then
                lvNgUser.Items.Remove(lvNgUser.Items(i - 1))
            End If
        Next
    End Sub

    Private Sub btnAddNgComment_Click(sender As Object, e As RoutedEventArgs) Handles btnAddNgComment.Click
        ' Same rules as for NG users: no empty entries and no exact duplicates.
        If txtNgComment.Text.Length = 0 Then Return
        For Each st As String In lvNgComment.Items
            If st.Equals(txtNgComment.Text) Then Return
        Next
        lvNgComment.Items.Add(txtNgComment.Text)
    End Sub

    Private Sub btnNgCommentDelete_Click(sender As Object, e As RoutedEventArgs) Handles btnNgCommentDelete.Click
        For i As Integer = 1 To lvNgComment.Items.Count
            If lvNgComment.SelectedIndex = i - 1 Then
                lvNgComment.Items.Remove(lvNgComment.Items(i - 1))
            End If
        Next
    End Sub

    Private Sub lvNgUser_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvNgUser.SelectionChanged
        For i As Integer = 1 To lvNgUser.Items.Count
            If lvNgUser.SelectedIndex = i - 1 Then
                ' Copying the selected entry into the text box lets it be edited and re-added as a
                ' new entry.
                txtNgUser.Text = lvNgUser.Items(i - 1)
            End If
        Next
    End Sub

    Private Sub lvNgComment_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvNgComment.SelectionChanged
        For i As Integer = 1 To lvNgComment.Items.Count
            If lvNgComment.SelectedIndex = i - 1 Then
                txtNgComment.Text = lvNgComment.Items(i - 1)
            End If
        Next
    End Sub

    Private Sub lvNgUser_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles lvNgUser.KeyDown
        ' The Delete key removes the selected entry, the same as the delete button.
        If e.Key = Input.Key.Delete Then
            For i As Integer = 1 To lvNgUser.Items.Count
                If lvNgUser.SelectedIndex = i - 1 Then
                    lvNgUser.Items.Remove(lvNgUser.Items(i - 1))
                End If
            Next
        End If
    End Sub

    Private Sub lvNgComment_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles lvNgComment.KeyDown
        If e.Key = Input.Key.Delete Then
            For i As Integer = 1 To lvNgComment.Items.Count
                If lvNgComment.SelectedIndex = i - 1 Then
                    lvNgComment.Items.Remove(lvNgComment.Items(i - 1))
                End If
            Next
        End If
    End Sub
End Class
