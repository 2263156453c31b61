Imports System.Xml
Imports System.Windows.Media.Imaging
Imports System.Windows.Media

''' <summary>
''' Holds one loaded comment's data and display flags as public fields with no behaviour of its own.
''' commentListSort rewrites comment and sets the flags in place on the same objects every rebuild,
''' and isNgComment reads userId, rawComment and comment to decide isNg.
''' </summary>
Public Class clsComment

    Public no As String
    ''' <summary>
    ''' Counted in 10 ms units, as commentListSort multiplies it by 10 to get milliseconds.
    ''' </summary>
    Public vpos As Integer
    Public mail As String
    ''' <summary>
    ''' UNIX seconds as text, read with CDbl.
    ''' </summary>
    Public postDate As String
    Public dateUsec As String
    Public thread As String
    Public anonymity As String
    Public premium As String
    ''' <summary>
    ''' Display text, rewritten by command handling. The NG list tests rawComment, while the length
    ''' limit tests each line of this.
    ''' </summary>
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
    ''' <summary>
    ''' When non-empty, it is prefixed to comment once, and the comment is pinned.
    ''' </summary>
    Public name As String

    Public isFarreComment As Boolean = False

    Public vote As clsVote = Nothing

    ''' <summary>
    ''' Set for every comment of a user who posted any pinned, name or clear comment, including
    ''' earlier ones.
    ''' </summary>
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
