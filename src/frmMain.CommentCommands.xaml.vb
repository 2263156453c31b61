' Turns the shared comment list into the list shown on screen. It sorts the comments and works out
' a start-time offset from the first comment with a non-negative vpos. It then rewrites each
' command comment into plain text with display flags, drops control commands, and marks users who
' posted persistent comments. It reads and writes shared state: clsCommon.commentList,
' clsCommon.minPostDate, permUserId, prevVote and bForceRecompute. Each comment runs through the
' command checks in a fixed order, so a rewrite by one block decides whether later blocks still
' match.
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Windows.Threading
Imports commenomi.NicoJson


Partial Public Class frmMain
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns the kept comments in sorted order; comments skipped with Continue For are left out.
    ''' The array holds the same comment objects as clsCommon.commentList, so every rewrite here
    ''' changes them in place. On a later rebuild, a prefix that was already stripped (for example
    ''' "/perm ") no longer matches its block.
    ''' </summary>
    Private Function commentListSort() As List(Of clsComment)
        Dim sorter As New VposSorter
        ' ToArray lets the sort run without reordering clsCommon.commentList itself.
        Dim sortedCommentList As clsComment() = clsCommon.commentList.ToArray
        Array.Sort(sortedCommentList, sorter)
        Dim ret As New List(Of clsComment)
        Dim sameUserCommentList As New List(Of clsComment)
        Dim vposStarted As Boolean = False
        ' Reset on every rebuild so the offset comes only from this pass; it stays 0 if no comment
        ' has a non-negative vpos.
        clsCommon.minPostDate = 0

        For Each c As clsComment In sortedCommentList

            ' UNIX秒でpostDateがおかしい場合の対策
            ' 初回のvposとpostDateから最小postDateを求める
            ' その値を引くことでvpos=0から開始するコメントを表示
            If Not vposStarted Then
                ' vposStarted is set before the conversion, so if convertUnixTime throws,
                ' minPostDate stays 0 and no later comment is tried.
                Try
                    If c.vpos >= 0 Then
                        vposStarted = True
                        Dim tmpDate As DateTime = clsCommon.convertUnixTime(CDbl(c.postDate))
                        ' Milliseconds since midnight minus vpos counted in tens of milliseconds.
                        ' Example: posted at 12:00:05 with vpos 500 gives 43205*1000 - 5000 =
                        ' 43,200,000.
                        clsCommon.minPostDate = (tmpDate.Hour * 3600 + tmpDate.Minute * 60 + tmpDate.Second) * 1000 - c.vpos * 10
                    End If
                Catch ex As Exception
                End Try
            End If

            ' Comments with an empty userId skip every command check below and are added
            ' unchanged.
            If c.userId.Length > 0 Then
                ' 追加コマンドが入った場合の処理
                ' コマンドを削除したコメントに変換
                ' ・コマンドコメントは表示しない
                ' ・ユーザー名コメントは表示する
                ' ・「/perm 」については削除してコメント中に追記
                ' ・「/下」のコメントは削除してコメント中に追記
                If c.comment.StartsWith("/perm ") Or c.premium = "6" Or c.premium = "7" Then
                    ' すでに表示されている同じユーザーIDのコメントを非表示
                    If c.comment.StartsWith("/perm ") Then
                        ' A "/perm " comment gets no permCommentDeleteVpos of its own, so it stays
                        ' open until a later persistent, clear or named comment closes it.
                        c.comment = c.comment.Substring("/perm ".Length)
                    Else
                        ' Comments with premium 6 or 7 close themselves a fixed span after their
                        ' vpos, using the same span as named comments.
                        c.permCommentDeleteVpos = c.vpos + clsCommon.MSG_SHOW_TIME / TIMER_INTERVAL
                    End If
                    c.comment = c.comment.Replace("<br>", vbCrLf)
                    c.comment = Regex.Replace(c.comment, "<.*?>", "")
                    c.isPerm = True
                    ' Recording the user here lets the final loop mark all of this user's kept
                    ' comments, including earlier ones.
                    permUserId.Add(c.userId)
                    ' sameUserCommentList gets entries whatever their userId, so this closes every
                    ' earlier still-open comment at this comment's vpos. Only comments with
                    ' permCommentDeleteVpos still 0 are changed, so closing times already set stay
                    ' as they are.
                    For Each sameUserComment In sameUserCommentList
                        If sameUserComment.permCommentDeleteVpos = 0 Then
                            sameUserComment.permCommentDeleteVpos = c.vpos
                        End If
                    Next
                    sameUserCommentList.Add(c)
                End If
                ' Clear commands close the open comments in the same way but are never shown
                ' themselves.
                If c.comment.StartsWith("/clear") Or c.comment.StartsWith("/cls") Then
                    permUserId.Add(c.userId)
                    For Each sameUserComment In sameUserCommentList
                        If sameUserComment.permCommentDeleteVpos = 0 Then
                            sameUserComment.permCommentDeleteVpos = c.vpos
                        End If
                    Next
                    ' Skipping here keeps the clear command out of the returned list.
                    Continue For
                End If
                ' A named comment is treated as persistent: it closes earlier open comments and
                ' gets its own closing vpos.
                If Not c.name Is Nothing AndAlso c.name.Length > 0 Then
                    ' The list keeps the same objects on every rebuild, so the name is added once.
                    If Not c.comment.StartsWith(c.name + ": ") Then
                        c.comment = c.name + ": " + c.comment
                    End If
                    c.isPerm = True
                    permUserId.Add(c.userId)
                    For Each sameUserComment In sameUserCommentList
                        If sameUserComment.permCommentDeleteVpos = 0 Then
                            sameUserComment.permCommentDeleteVpos = c.vpos
                        End If
                    Next
                    c.permCommentDeleteVpos = c.vpos + clsCommon.MSG_SHOW_TIME / TIMER_INTERVAL
                    sameUserCommentList.Add(c)
                End If
                ' The fields below are split on single spaces. TextFieldParser honours double
                ' quotes by default, so a quoted value that contains spaces stays one field and
                ' its quotes are removed.
                If c.premium = "3" AndAlso c.comment.StartsWith("/gift ") Then
                    Try
                        Dim tmpStream As IO.Stream = New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(c.comment))
                        Dim tmpSplit As FileIO.TextFieldParser = New FileIO.TextFieldParser(tmpStream, System.Text.Encoding.UTF8)
                        tmpSplit.TextFieldType = FileIO.FieldType.Delimited
                        tmpSplit.SetDelimiters(" ")
                        tmpSplit.TrimWhiteSpace = False
                        Dim fields As String() = tmpSplit.ReadFields()
                        tmpSplit.Close()
                        tmpStream.Close()

                        ' Example: "/gift a b c d e f" becomes "c: f (+d)".
                        c.comment = fields(3) + ": " + fields(6) + " (+" + fields(4) + ")"
                        c.isShita = True
                    Catch ex As Exception
                    Finally
                        ' Set in Finally so the comment is marked even when parsing fails, for
                        ' example with fewer than seven fields. In that case the text stays
                        ' unchanged and isShita stays unset.
                        c.isBSP = True
                    End Try
                End If
                If c.premium = "3" AndAlso c.comment.StartsWith("/emotion ") Then
                    Try
                        ' Only the prefix is removed; the rest of the text is kept as it is.
                        c.comment = c.comment.Substring("/emotion ".Length)
                        c.isShita = True
                    Catch ex As Exception
                    Finally
                        c.isBSP = True
                    End Try
                End If
                If c.premium = "3" AndAlso c.comment.StartsWith("/quote ") Then
                    Try
                        Dim tmpStream As IO.Stream = New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(c.comment))
                        Dim tmpSplit As FileIO.TextFieldParser = New FileIO.TextFieldParser(tmpStream, System.Text.Encoding.UTF8)
                        tmpSplit.TextFieldType = FileIO.FieldType.Delimited
                        tmpSplit.SetDelimiters(" ")
                        tmpSplit.TrimWhiteSpace = False
                        Dim fields As String() = tmpSplit.ReadFields()
                        tmpSplit.Close()
                        tmpStream.Close()

                        ' The second field is the shown text, so "/quote "some text" x" shows some
                        ' text without the quotes.
                        c.comment = fields(1)
                        c.isSmall = True
                        c.isNiconamaInfo = True
                        c.isShita = True
                    Catch ex As Exception
                    Finally
                        c.isBSP = True
                    End Try
                End If
                If c.premium = "3" AndAlso c.comment.StartsWith("/spi ") Then
                    Try
                        Dim tmpStream As IO.Stream = New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(c.comment))
                        Dim tmpSplit As FileIO.TextFieldParser = New FileIO.TextFieldParser(tmpStream, System.Text.Encoding.UTF8)
                        tmpSplit.TextFieldType = FileIO.FieldType.Delimited
                        tmpSplit.SetDelimiters(" ")
                        tmpSplit.TrimWhiteSpace = False
                        Dim fields As String() = tmpSplit.ReadFields()
                        tmpSplit.Close()
                        tmpStream.Close()

                        ' Handled like "/quote": the second field, small, info-styled and shown at
                        ' the bottom.
                        c.comment = fields(1)
                        c.isSmall = True
                        c.isNiconamaInfo = True
                        c.isShita = True
                    Catch ex As Exception
                    Finally
                        c.isBSP = True
                    End Try
                End If
                If c.premium = "3" AndAlso c.comment.StartsWith("/cruise ") Then
                    Try
                        Dim tmpStream As IO.Stream = New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(c.comment))
                        Dim tmpSplit As FileIO.TextFieldParser = New FileIO.TextFieldParser(tmpStream, System.Text.Encoding.UTF8)
                        tmpSplit.TextFieldType = FileIO.FieldType.Delimited
                        tmpSplit.SetDelimiters(" ")
                        tmpSplit.TrimWhiteSpace = False
                        Dim fields As String() = tmpSplit.ReadFields()
                        tmpSplit.Close()
                        tmpStream.Close()

                        ' Same as "/quote" except that the text keeps the normal size.
                        c.comment = fields(1)
                        c.isNiconamaInfo = True
                        c.isShita = True
                    Catch ex As Exception
                    Finally
                        c.isBSP = True
                    End Try
                End If
                If c.premium = "3" AndAlso c.comment.StartsWith("/info ") Then
                    Try
                        Dim tmpStream As IO.Stream = New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(c.comment))
                        Dim tmpSplit As FileIO.TextFieldParser = New FileIO.TextFieldParser(tmpStream, System.Text.Encoding.UTF8)
                        tmpSplit.TextFieldType = FileIO.FieldType.Delimited
                        tmpSplit.SetDelimiters(" ")
                        tmpSplit.TrimWhiteSpace = False
                        Dim fields As String() = tmpSplit.ReadFields()
                        tmpSplit.Close()
                        tmpStream.Close()

                        ' The third field is kept and its tags removed. Because the text no longer
                        ' starts with "/info", the "/info 2" block further down does not fire for
                        ' comments that succeed here.
                        c.comment = fields(2)
                        c.comment = Regex.Replace(c.comment, "<.*?>", "")
                        c.isSmall = True
                        c.isNiconamaInfo = True
                        c.isShita = True
                    Catch ex As Exception
                    Finally
                        c.isBSP = True
                    End Try
                End If
                ' 生放送用コメント対応
                If c.premium = "2" AndAlso c.comment.StartsWith("/uadpoint ") Then
                    ' Only the size changes; the text keeps its command prefix.
                    c.isSmall = True
                End If
                ' The text after the prefix is parsed as JSON into nicoAdComment. If parsing
                ' fails, the comment is kept unchanged with no flags, since this block has no
                ' Finally.
                If c.premium = "3" AndAlso c.comment.StartsWith("/nicoad ") Then
                    Try
                        Dim stream As New IO.MemoryStream()
                        Dim wr As New IO.StreamWriter(stream)
                        wr.Write(c.comment.Substring("/nicoad ".Length))
                        wr.Flush()
                        stream.Position = 0
                        ' The StreamWriter writes UTF-8 by default, which the serializer reads.
                        Dim ds As New Json.DataContractJsonSerializer(GetType(nicoAdComment))
                        Dim cmn As nicoAdComment = CType(ds.ReadObject(stream), nicoAdComment)
                        wr.Close()
                        stream.Close()
                        c.comment = cmn.message
                        c.isSmall = True
                        c.isNiconamaInfo = True
                        c.isShita = True
                        c.isBSP = True
                    Catch ex As Exception

                    End Try
                End If
                ' 「/press show」の場合はcmdsへ
                If c.comment.StartsWith("/press show") Then
                    ' Handled for any premium value. Unlike the premium-3 blocks, a parse failure
                    ' here drops the comment from the result.
                    Try
                        Dim tmpStream As IO.Stream = New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(c.comment))
                        Dim tmpSplit As FileIO.TextFieldParser = New FileIO.TextFieldParser(tmpStream, System.Text.Encoding.UTF8)
                        tmpSplit.TextFieldType = FileIO.FieldType.Delimited
                        tmpSplit.SetDelimiters(" ")
                        tmpSplit.TrimWhiteSpace = False
                        Dim fields As String() = tmpSplit.ReadFields()
                        tmpSplit.Close()
                        tmpStream.Close()

                        c.cmds.Clear()
                        c.cmds.Add(fields(2))
                        c.isShita = True

                        ' Four fields: "/press show red hi" gives cmds [red] and text hi. With a
                        ' name: "/press show red hi Bob" or "/press show red hi @ Bob" both give
                        ' "Bob: hi". A missing name after "@" throws, and the comment is dropped.
                        If UBound(fields) = 3 Then
                            c.comment = fields(3)
                        Else
                            If fields(4) = "@" Then
                                c.comment = fields(5) + ": " + fields(3)
                            Else
                                c.comment = fields(4) + ": " + fields(3)
                            End If
                        End If
                        c.isBSP = True
                    Catch ex As Exception
                        ' cmds and isShita may already be changed when this skip happens.
                        Continue For
                    End Try
                End If
                ' イベント用縦貼紙
                ' 内容の取得
                If c.comment.StartsWith("/koukoku show2") Then
                    Try
                        c.cmds.Clear()
                        c.isShita = True
                        c.comment = Regex.Replace(c.comment, "<.*?>", "")
                        ' Tags are removed before the prefix is cut. The space after the prefix
                        ' stays, so "/koukoku show2 <b>x</b>" becomes " x".
                        c.comment = c.comment.Substring("/koukoku show2".Length)
                        c.isBSP = True
                    Catch ex As Exception
                        Continue For
                    End Try
                End If
                ' For premium-3 comments this fires only when the "/info " block above failed,
                ' because success there removes the prefix.
                If c.comment.StartsWith("/info 2") Then
                    Try
                        c.cmds.Clear()
                        c.isShita = True
                        c.comment = Regex.Replace(c.comment, "<.*?>", "")
                        c.comment = c.comment.Substring("/info 2".Length)
                        c.isBSP = True
                    Catch ex As Exception
                        Continue For
                    End Try
                End If

                ' cmds gets the third field followed by the second field minus its first
                ' character.
                If c.comment.StartsWith("/farrecomment") Then
                    Try
                        Dim tmpStream As IO.Stream = New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(c.comment))
                        Dim tmpSplit As FileIO.TextFieldParser = New FileIO.TextFieldParser(tmpStream, System.Text.Encoding.UTF8)
                        tmpSplit.TextFieldType = FileIO.FieldType.Delimited
                        tmpSplit.SetDelimiters(" ")
                        tmpSplit.TrimWhiteSpace = False
                        Dim fields As String() = tmpSplit.ReadFields()
                        tmpSplit.Close()
                        tmpStream.Close()
                        c.cmds.Clear()
                        c.cmds.Add(fields(2))
                        c.cmds.Add(fields(1).Substring("f".Length))
                        ' The skip counts each field plus its trailing space. Then the first and
                        ' last characters of the rest are removed. Example: /farrecomment f123 abc
                        ' "hi" skips 13+4+3+3 = 23 characters, leaves "hi", then trims it to hi.
                        ' The field lengths come after quote removal, so this count holds only
                        ' when the first three fields are unquoted.
                        c.comment = c.comment.Substring(fields(0).Length + fields(1).Length + fields(2).Length + 3)
                        c.comment = c.comment.Substring(1)
                        c.comment = c.comment.Substring(0, c.comment.Length - 1)
                        c.isFarreComment = True
                    Catch ex As Exception
                        Continue For
                    End Try
                End If

                ' "/telop show0" is left for its own block below.
                If c.comment.StartsWith("/telop") AndAlso Not c.comment.StartsWith("/telop show0") Then
                    Try
                        c.cmds.Clear()
                        c.isShita = True
                        c.comment = Regex.Replace(c.comment, "<.*?>", "")
                        ' Everything after "/telop" stays, including any subcommand word. For
                        ' example, "/telop show x" becomes " show x".
                        c.comment = c.comment.Substring("/telop".Length)
                        c.isBSP = True
                    Catch ex As Exception
                        Continue For
                    End Try
                End If
                If c.comment.StartsWith("/vote start") Then
                    Try
                        Dim tmpStream As IO.Stream = New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(c.comment))
                        Dim tmpSplit As FileIO.TextFieldParser = New FileIO.TextFieldParser(tmpStream, System.Text.Encoding.UTF8)
                        tmpSplit.TextFieldType = FileIO.FieldType.Delimited
                        tmpSplit.SetDelimiters(" ")
                        tmpSplit.TrimWhiteSpace = False
                        Dim fields As String() = tmpSplit.ReadFields()
                        tmpSplit.Close()
                        tmpStream.Close()

                        Dim vote As New clsVote
                        Dim num As Integer = 0
                        ' Only non-empty fields are counted, so extra spaces do not shift
                        ' positions. Example: "/vote start Q A B" gives question Q and choices A
                        ' and B.
                        For Each fieldStr In fields
                            If fieldStr.Length > 0 Then
                                Select Case num
                                    Case 0
                                    Case 1
                                    Case 2
                                        vote.question = fieldStr
                                    Case Else
                                        vote.selection.Add(fieldStr)
                                End Select
                                num += 1
                            End If
                        Next
                        c.vote = vote
                        ' prevVote is kept for the "/vote showresult" comment that follows,
                        ' including across rebuilds.
                        prevVote = vote
                        c.comment = c.vote.question + vbCrLf
                        Dim selectionNum As Integer = 0
                        For Each selection In c.vote.selection
                            selectionNum += 1
                            Dim tmpSelection As String = selectionNum & ". " & selection
                            ' Builds the question line followed by numbered choices, one per line.
                            c.comment += tmpSelection + vbCrLf
                        Next
                    Catch ex As Exception
                        Continue For
                    End Try
                End If
                If c.comment.StartsWith("/vote showresult") Then
                    Try
                        Dim tmpStream As IO.Stream = New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(c.comment))
                        Dim tmpSplit As FileIO.TextFieldParser = New FileIO.TextFieldParser(tmpStream, System.Text.Encoding.UTF8)
                        tmpSplit.TextFieldType = FileIO.FieldType.Delimited
                        tmpSplit.SetDelimiters(" ")
                        tmpSplit.TrimWhiteSpace = False
                        Dim fields As String() = tmpSplit.ReadFields()
                        tmpSplit.Close()
                        tmpStream.Close()
                        Dim vote As New clsVote
                        ' The result reuses the question and choices of the most recent "/vote
                        ' start" seen. With none, only the counts are filled in.
                        If Not prevVote Is Nothing Then
                            vote.question = prevVote.question
                            For Each selection In prevVote.selection
                                If selection.Length > 0 Then
                                    vote.selection.Add(selection)
                                End If
                            Next
                        End If
                        Dim voteNum As Integer = 0
                        For Each fieldStr In fields
                            ' IsNumeric skips the "/vote" and "showresult" tokens, so every
                            ' numeric field counts as a vote count.
                            If fieldStr.Length > 0 AndAlso IsNumeric(fieldStr) Then
                                vote.answer.Add(fieldStr)
                                voteNum += CInt(fieldStr)
                            End If
                        Next
                        For Each fieldStr In fields
                            If fieldStr.Length > 0 AndAlso IsNumeric(fieldStr) Then
                                ' Each share is its count over the total. Example: counts 30 and
                                ' 10 give 0.75 and 0.25.
                                vote.answerPercent.Add(CInt(fieldStr) / voteNum)
                            End If
                        Next
                        vote.bResult = True
                        c.vote = vote

                        c.comment = c.vote.question + vbCrLf
                        Dim selectionNum As Integer = 0
                        For Each selection In c.vote.selection
                            selectionNum += 1
                            Dim tmpSelection As String = selectionNum & ". " & selection
                            Dim tmpAnswer As String
                            ' Example: 0.75 is shown as "75.0%". If there are fewer counts than
                            ' choices, the index throws and the comment is dropped.
                            tmpAnswer = (CDbl(c.vote.answerPercent(selectionNum - 1)) * 100).ToString("##0.0") & "%"
                            c.comment += tmpSelection + " (" + tmpAnswer + ")" + vbCrLf
                        Next
                    Catch ex As Exception
                        Continue For
                    End Try
                End If
                If c.comment.StartsWith("/vote stop") Then
                    ' Vote stop commands are never shown.
                    Continue For
                End If

                If c.comment.StartsWith("/telop show0") Then
                    Try
                        Dim tmpStream As IO.Stream = New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(c.comment))
                        Dim tmpSplit As FileIO.TextFieldParser = New FileIO.TextFieldParser(tmpStream, System.Text.Encoding.UTF8)
                        tmpSplit.TextFieldType = FileIO.FieldType.Delimited
                        tmpSplit.SetDelimiters(" ")
                        tmpSplit.TrimWhiteSpace = False
                        Dim fields As String() = tmpSplit.ReadFields()
                        tmpSplit.Close()
                        tmpStream.Close()

                        ' Only the text changes, and no display flags are set. On failure the full
                        ' command text is kept.
                        c.comment = fields(2)
                    Catch ex As Exception

                    End Try
                End If
            End If
            ' Every comment that reaches this point is kept, including ones whose command block
            ' failed in a way it ignores.
            ret.Add(c)
        Next
        ' This runs after the whole first pass, so a user's comments posted before their first
        ' persistent comment are also marked. permUserId is not cleared in this method, so ids
        ' added by earlier rebuilds still count.
        For Each c In ret
            If c.userId.Length > 0 AndAlso permUserId.Contains(c.userId) Then
                c.isPermUser = True
                c.comment = c.comment.Replace("<br>", vbCrLf)
                c.comment = Regex.Replace(c.comment, "<.*?>", "")
            End If
        Next

        ' テロップの設定などで強制再計算
        bForceRecompute = True

        ' bForceRecompute is raised just before returning, so whatever reads that flag sees it set
        ' along with the new list.
        Return ret
    End Function
End Class
