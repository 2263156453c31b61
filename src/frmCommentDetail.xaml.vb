''' <summary>
''' Fills the window's text boxes from the clsComment in selectComment when it loads, so the caller
''' must set selectComment before showing it. OK and Cancel both only close the window. clsVote
''' holds a poll's question and result lists.
''' </summary>
Public Class frmCommentDetail
    Public selectComment As clsComment
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' postDate is a Unix time; in the custom format "/" is the culture's date separator and HH
        ' gives a 24-hour clock.
        txtDateTime.Text = clsCommon.convertUnixTime(selectComment.postDate).ToString("yyyy/MM/dd HH:mm:ss")
        txtNo.Text = selectComment.no
        txtUserId.Text = selectComment.userId
        txtPremium.Text = selectComment.premium
        txtLocale.Text = selectComment.locale
        txtAnonymity.Text = selectComment.anonymity
        txtScore.Text = selectComment.score
        txtMail.Text = selectComment.mail
        ' Shows rawComment, not a processed form of the text.
        txtComment.Text = selectComment.rawComment
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Cancel does exactly what OK does; neither sets DialogResult.
        Me.Close()
    End Sub
End Class

Public Class clsVote

    ''' <summary>
    ''' Starts False; the lists below start empty rather than Nothing, so callers can Add to them
    ''' directly.
    ''' </summary>
    Public bResult As Boolean = False
    Public question As String
    Public selection As New List(Of String)
    Public answer As New List(Of String)
    Public answerPercent As New List(Of String)
End Class
