' Loads a comment XML file into the shared clsCommon.commentList and saves that list back out as a
' "packet" of "chat" elements. Loading reads the file as UTF-8 and strips control characters. It
' then parses the text into clsCommon.commentDoc and finds the first "chat" element by depth-first
' search. Each "chat" sibling becomes a clsComment, with display flags taken from its
' space-separated "mail" attribute. After a successful load, the list is sorted, NG and speech
' state are refreshed, timing counters are reset and playback starts.
Imports System.Drawing
Imports System.Text
Imports System.Windows
Imports System.IO
Imports System.Windows.Threading
Imports System.Threading
Imports System.Threading.Thread
Imports System.Xml
Imports System.Windows.Media.Animation
Imports Microsoft.Win32
Imports Microsoft.VisualBasic
Imports System.Windows.Media.Imaging
Imports System.Windows.Shell
Imports System.Xml.Serialization


Partial Public Class frmMain
    Inherits Window

#Region "コメントファイルを保存する"
    ''' <summary>
    ''' コメントファイルを保存する
    ''' </summary>
    Private Sub commentFileSave()
        ' Saving is offered only after a file has been loaded, because the suggested name comes
        ' from drawCommentFileName.
        If drawCommentFileName <> "" Then
            Dim sfd As New SaveFileDialog
            sfd.FileName = Path.GetFileNameWithoutExtension(drawCommentFileName) & ".xml"
            sfd.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
            sfd.Filter =
                "HTMLファイル(*.xml;*.xml)|*.xml;*.xml|すべてのファイル(*.*)|*.*"
            ' FilterIndex is 1-based, so 2 preselects the "all files" entry.
            sfd.FilterIndex = 2
            sfd.Title = "保存先のファイルを選択してください"
            sfd.RestoreDirectory = True
            sfd.OverwritePrompt = True
            sfd.CheckPathExists = True

            If sfd.ShowDialog() = True Then
                Try
                    Dim xmlDoc As XmlDocument = New XmlDocument()
                    xmlDoc.AppendChild((xmlDoc.CreateXmlDeclaration("1.0", "UTF-8", Nothing)))
                    Dim root As XmlElement = xmlDoc.CreateElement("packet")
                    xmlDoc.AppendChild(root)

                    For Each commentItem As clsComment In clsCommon.commentList
                        Dim eChat As XmlElement = xmlDoc.CreateElement("chat")
                        ' Only the attributes the element had when it was loaded are written out,
                        ' in their original order. "vpos" takes the comment's current value
                        ' instead of the loaded text, so if the source had no "vpos" none is
                        ' written.
                        For Each attributeItem As XmlAttribute In commentItem.attributes
                            If attributeItem.Name = "vpos" Then
                                eChat.SetAttribute("vpos", CStr(commentItem.vpos))
                            Else
                                eChat.SetAttribute(attributeItem.Name, attributeItem.Value)
                            End If
                        Next
                        ' CreateTextNode escapes markup characters in rawComment when the document
                        ' is saved.
                        Dim eText As XmlText = xmlDoc.CreateTextNode(commentItem.rawComment)
                        eChat.AppendChild(eText)
                        root.AppendChild(eChat)
                    Next
                    xmlDoc.Save(sfd.FileName)
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
                End Try
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Depth-first, pre-order search that sets cNode to the first node named "chat". The caller
    ''' must pass cNode as Nothing, and it stays Nothing when no such node exists.
    ''' </summary>
    Private Sub searchChatNode(pNode As XmlNode, ByRef cNode As XmlNode)
        For Each childNode As XmlNode In pNode.ChildNodes
            If childNode.Name = "chat" Then
                cNode = childNode
                Return
            End If
            If childNode.HasChildNodes Then
                Call searchChatNode(childNode, cNode)
                ' Stops scanning the remaining siblings as soon as a deeper call has found a
                ' match.
                If cNode IsNot Nothing Then Return
            End If
        Next
    End Sub

#Region "ファイルを読み込む"
    ''' <summary>
    ''' The file name is recorded and the list is cleared before reading, so a failed read or parse
    ''' leaves an empty list.
    ''' </summary>
    Private Sub loadCommentFile(fileName As String)
        Try
            drawCommentFileName = fileName
            drawCommentFileNameImage = Nothing

            clsCommon.commentList.Clear()

            Dim sComment As String = Nothing
            Dim rdr As New StreamReader(fileName, System.Text.Encoding.GetEncoding("utf-8"))
            sComment = rdr.ReadToEnd()
            rdr.Close()

            ' XMLの読込を試みる
            If loadCommentXml(sComment) = True Then
                Me.Title = System.IO.Path.GetFileName(drawCommentFileName) & " - commenomi"
                ' コメントマーキス表示開始
                playStart()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
#End Region

#Region "loadComment XMLとして読み込み"
    ''' <summary>
    ''' <para>XMLコメントファイルを読み込む</para>
    ''' </summary>
    ''' <param name="xmlText">XMLの文字列(ファイル)</param>
    Private Function loadCommentXml(xmlText As String) As Boolean
        Try
            Dim sText As String = xmlText
            Dim sbText As New System.Text.StringBuilder
            ' Removes characters whose Asc value is 0–31 (tab included) or 127 and keeps CR and
            ' LF. For example, "a" & Chr(7) & "b" becomes "ab" before LoadXml sees it.
            For i As Integer = 0 To sText.Length - 1
                Dim c As String = sText.Substring(i, 1)
                If c = vbCr Or c = vbLf Then
                    sbText.Append(c)
                Else
                    Dim n As Integer = Asc(c)
                    If 0 <= n AndAlso n <= 31 Then
                    ElseIf n = 127 Then
                    Else
                        sbText.Append(c)
                    End If
                End If
            Next
            ' If nothing survives filtering, the unfiltered text is passed to LoadXml unchanged.
            If sbText.Length > 0 Then
                sText = sbText.ToString
            End If

            clsCommon.commentDoc.LoadXml(sText)

            Dim chatNode As XmlNode = Nothing
            Call searchChatNode(clsCommon.commentDoc.DocumentElement, chatNode)
            ' Only "chat" elements under the same parent as the first match are read. If there is
            ' no "chat" element, chatNode is Nothing, this line throws, and the Catch reports the
            ' error and returns False.
            Dim chatParent As XmlNode = chatNode.ParentNode
            For Each el As XmlElement In chatParent.ChildNodes.OfType(Of XmlElement)()
                If el.Name = "chat" Then
                    Dim sc As New clsComment
                    ' Keeps the element's attribute collection so that commentFileSave can write
                    ' the same attributes back.
                    sc.attributes = el.Attributes

                    sc.no = el.GetAttribute("no")

                    If el.GetAttribute("vpos").Length <> 0 Then
                        Try
                            ' A non-numeric "vpos" becomes 0, while CInt rounds decimal strings,
                            ' for example "2.5" to 2.
                            sc.vpos = CInt(el.GetAttribute("vpos"))
                        Catch ex As Exception
                            sc.vpos = 0
                        End Try

                        ' Comments with a vpos above 8640000, or with an empty "vpos", are skipped
                        ' entirely.
                        If sc.vpos <= 8640000 Then  ' 8640000 までを有効とする

                            ' 文字列コメント
                            If el.FirstChild Is Nothing Then
                                sc.comment = el.Value
                            Else
                                sc.comment = el.FirstChild.Value
                            End If

                            ' Empty or whitespace-only comments are skipped.
                            If sc.comment IsNot Nothing AndAlso sc.comment.Trim() <> "" Then
                                sc.rawComment = sc.comment

                                ' デフォルトの装飾
                                sc.mail = el.GetAttribute("mail")

                                ' "user_id" is preferred and "id" is used only when "user_id" is
                                ' absent.
                                If el.Attributes("user_id") Is Nothing Then
                                    ' user_id が無い場合
                                    sc.userId = el.GetAttribute("id")
                                Else
                                    sc.userId = el.GetAttribute("user_id")
                                End If

                                If sc.userId Is Nothing Then
                                    sc.userId = ""
                                End If

                                sc.postDate = el.GetAttribute("date")
                                sc.dateUsec = el.GetAttribute("date_usec")
                                sc.thread = el.GetAttribute("thread")
                                sc.name = el.GetAttribute("name")
                                sc.premium = el.GetAttribute("premium")
                                sc.locale = el.GetAttribute("locale")

                                ' 匿名ユーザーフラグ (詳細条件不明)
                                sc.anonymity = el.GetAttribute("anonymity")

                                sc.score = el.GetAttribute("score")

                                sc.mail = el.GetAttribute("mail")

                                ' Each space-separated token is stored in cmds, and a flag is set
                                ' when a token starts with a keyword. For example, "shita bigger
                                ' red" sets isShita and isBig. Doubled spaces add empty tokens to
                                ' cmds.
                                For Each mCommand As String In sc.mail.Split(" "c)
                                    sc.cmds.Add(mCommand)
                                    If mCommand.IndexOf("big") = 0 Then
                                        sc.isBig = True
                                    End If
                                    If mCommand.IndexOf("small") = 0 Then
                                        sc.isSmall = True
                                    End If
                                    If mCommand.IndexOf("ue") = 0 Then
                                        sc.isUe = True
                                    End If
                                    If mCommand.IndexOf("shita") = 0 Then
                                        sc.isShita = True
                                    End If
                                Next

                                clsCommon.commentList.Add(sc)
                            End If


                        End If

                    End If
                End If
            Next

            ' Sorting replaces the list object, and NG filtering is then reapplied to the sorted
            ' list.
            clsCommon.commentList = commentListSort()
            clsCommon.ngCommentRefresh()
            clsCommon.bouyomichanClear()
            recompute()

            ' Frame and timer counters are zeroed so that playback of the new list starts from
            ' time 0.
            fpsCnt = 0
            frameCnt = 0
            lastTickCount = 0

            clsCommon.timerCnt = 0
            clsCommon.baseTimeCnt = 0
            clsCommon.timeShiftCnt = 0
            ' Marks the list as changed for code that checks bCommentListReload.
            clsCommon.bCommentListReload = True
            Return True

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function
#End Region


End Class
