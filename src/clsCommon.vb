' Holds the application's shared state as Shared fields, which other code reads and writes
' directly: display, font, opacity, margin and comment-list layout settings, NG filter lists,
' playback counters, the loaded comment XML and the queue of comments waiting for BouyomiChan.
' isNgComment tests one comment against the NG user IDs, NG words or patterns and the NG line
' length, and ngCommentRefresh applies it to every entry of commentList. The remaining helpers
' convert Unix seconds to and from DateTime, turn hundredth-second counts into hh:mm:ss text, and
' clear both BouyomiChan's queue and the local pending list.
Imports System.Xml
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows.Media.Imaging
Imports System.Windows.Media

Public Class clsCommon

    ''' <summary>
    ''' アプリケーション名
    ''' </summary>
    ''' <remarks></remarks>
    Public Const APP_NAME As String = "commenomi"

    ''' <summary>
    ''' コンフィグフォルダー
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared CONFIG_FOLDER As String = ""

    Public Shared command_line_args As New List(Of String)

    Public Shared BASE_FONT_SIZE As Integer = 0

    Public Shared FPS As Integer = 30

    '最大何行表示するか
    Public Shared COMMENT_ROWS As Integer = 12

    Public Shared MSG_SHOW_TIME As Integer = 8000

    ''' <summary>
    ''' Every comment here has its isNg flag rewritten by ngCommentRefresh, so that must be called
    ''' again after any NG list or ngLength changes.
    ''' </summary>
    Public Shared commentList As New Collections.Generic.List(Of clsComment)

    'バーの値
    Public Shared barValue As Double = 0

    '再生時間作業
    Public Shared baseTimeCnt As Double = 0
    Public Shared timerCnt As Double = 0
    Public Shared sw As New Stopwatch()
    Public Shared MY_SPEED As Double = 1
    Public Shared BIG_SMALL_FACTOR As Double = 1.5
    Public Shared bPlay As Boolean = False

    Public Shared keywordComment As clsComment = Nothing

    Public Shared VSYNC As Boolean = True
    Public Shared USE_DWM_FLUSH As Boolean = False

    Public Shared FPS_DISPLAY As Boolean = False
    Public Shared COMMENT_GRAPH_ALWAYS_DISPLAY As Boolean = False

    Public Shared FONT_NAME As String = "MS UI Gothic"
    Public Shared AA_FONT_NAME As String = "MS UI Gothic"
    Public Shared FONT_BOLD As Boolean = False
    Public Shared FONT_ITALIC As Boolean = False

    'フォントサイズレート
    Public Shared FONT_SIZE_RATE As Integer = 70

    'ウィンドウ透過率
    Public Shared OPACITY As Integer = 100
    'マウスオーバー時ウィンドウ透過率
    Public Shared OPACITY_UP As Boolean = False

    'スクリーン透過モード
    Public Shared OPACITY_SCREEN As Boolean = False

    '新しいレンダリング処理適用
    Public Shared RTB_NEW As Boolean = False

    Public Shared USE_AERO_GLASS As Boolean = True

    'Windows10透過
    Public Shared NO_TRANSPARENT As Boolean = False

    '自動スクロール
    Public Shared AUTO_SCROLL As Boolean = False

    'スライダーバーを実際のコメントの時間に合わせる
    Public Shared timeShiftCnt As Double = 0

    'NGユーザーリスト
    Public Shared ngUserList As New HashSet(Of String)
    'NGコメントリスト
    Public Shared ngCommentList As New HashSet(Of String)
    'NG文字数
    Public Shared ngLength As String
    Public Shared ngListEnable As Boolean = False

    'コメント未入力時にデフォルトカラーでランダムに描画
    Public Shared DEFAULT_COLOR_RANDOM As Boolean = False

    '対象プロセス名
    Public Shared TARGET_PROCESS_NAME As String = ""

    '上マージン
    Public Shared TARGET_TOP_MARGIN As Integer = 0
    '下マージン
    Public Shared TARGET_BOTTOM_MARGIN As Integer = 0

    '左マージン
    Public Shared TARGET_LEFT_MARGIN As Integer = 0
    '右マージン
    Public Shared TARGET_RIGHT_MARGIN As Integer = 0

    Public Shared COMMENT_PLAYER_TOP_MOST As Boolean = False
    Public Shared COMMENT_LIST_DISPLAY As Boolean = False
    Public Shared COMMENT_LIST_LEFT As Integer = 0
    Public Shared COMMENT_LIST_TOP As Integer = 0
    Public Shared COMMENT_LIST_WIDTH As Integer = 300
    Public Shared COMMENT_LIST_HEIGHT As Integer = 500
    ''' <summary>
    ''' Comma-separated pixel widths, matched by position to the five names in COMMENT_LIST_COLUMNS
    ''' below.
    ''' </summary>
    Public Shared COMMENT_LIST_WIDTHS As String = "70,250,150,100,240"
    Public Shared COMMENT_LIST_COLUMNS As String = "再生時,コメント,書込日時,コメ番,ユーザーID"

    Public Shared COMMENT_FUCHI As Double = 5 ' 0にするとフチはなし
    Public Shared COMMENT_FUCHI_BOKASHI As Boolean = False
    Public Shared COMMENT_FUCHIDORI As Boolean = False


    Public Shared CONTROL_PANEL_DISPLAY As Boolean = True

    Public Shared outlineColor As Color = Colors.Black
    Public Shared defaultColor As Color = Colors.White
    Public Shared backgroundColor As Color = Colors.Black

    Public Shared ensureComment As clsComment = Nothing

    Public Shared bCommentListReload As Boolean = False

    ''' <summary>
    ''' The running executable's file name without its extension, taken from the executing
    ''' assembly's location.
    ''' </summary>
    Public Shared appFileName As String = Path.GetFileNameWithoutExtension(Assembly.GetExecutingAssembly().Location)

    ''' <summary>
    ''' ロードしたコメントXML
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared commentDoc As New XmlDocument

    ''' <summary>
    ''' コメント一覧に時間を表示するかどうか
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared bPostDateDisplay As Boolean = False

    Public Shared BOUYOMICHAN_CONNECT As Boolean = False
    Public Shared BOUYOMICHAN_FOLDER As String = ""

    Public Shared BOUYOMICHAN_WAIT_TIME As Double = 0

    Public Shared bouyomichanCommentList As New List(Of clsComment)
    ''' <summary>
    ''' Declared without a type, so this is an Object; it is the lock that bouyomichanClear holds
    ''' while emptying bouyomichanCommentList.
    ''' </summary>
    Public Shared syncBouyomichanCommentList = New Object

    Public Shared speedBtnTextBmp As RenderTargetBitmap = Nothing

    ''' <summary>
    ''' 最小投稿日時
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared minPostDate As Long

    ''' <summary>
    ''' Checks run in order and stop at the first match: user ID, then each NG comment entry, then
    ''' line length. Comment text is matched against rawComment, but the length check uses comment.
    ''' </summary>
    Shared Function isNgComment(ByRef comment As clsComment) As Boolean
        '条件に一致している場合にTrueを返す

        If ngListEnable Then
            Return False
        End If

        'NGユーザーID にマッチ
        If ngUserList.Contains(comment.userId) Then
            Return True
        End If

        '-------------------------------------------
        'NGコメントにマッチ
        '-------------------------------------------
        For Each v In ngCommentList
            ' Entries that start with /regex hold a pattern after that prefix, matched with
            ' ECMAScript options. Other entries match as substrings ignoring case, by upper-casing
            ' both sides.
            If v.StartsWith("/regex") Then
                '正規表現
                If Regex.IsMatch(comment.rawComment, v.Substring("/regex".Length), RegexOptions.ECMAScript) Then
                    Return True
                End If
            Else
                If comment.rawComment.ToUpper.Contains(v.ToUpper) Then
                    Return True
                End If
            End If
        Next

        'NG文字数
        If Not ngLength Is Nothing Then
            ' ngLength must parse as an integer for CInt. The text is split on LF, and a single
            ' line longer than the limit is enough, e.g. with a limit of 10 a 12-character line
            ' matches even if every other line is short.
            If ngLength.Length > 0 Then
                Dim s As String() = Split(comment.comment, vbLf)
                For Each ss In s
                    If ss.Length > CInt(ngLength) Then
                        Return True
                    End If
                Next
            End If
        End If

        Return False
    End Function
    Shared Sub ngCommentRefresh()
        '-------------------------------------------
        'NGコメントフラグを更新
        '-------------------------------------------
        For Each comment In commentList
            If isNgComment(comment) Then
                comment.isNg = True
            Else
                comment.isNg = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds the seconds to the Unix epoch and then a fixed nine hours, so the result does not
    ''' depend on the machine's time zone. For example, 0 gives 09:00 on the epoch day.
    ''' </summary>
    Public Shared Function convertUnixTime(ByVal tm As Double) As DateTime
        Dim baseTime As New DateTime(1970, 1, 1, 0, 0, 0, 0)
        Return baseTime.AddSeconds(tm).AddHours(9)
    End Function

    Public Shared Function getUnixTime(ByVal targetTime As DateTime) As Long
        ' ToUniversalTime treats a DateTime whose Kind is Unspecified as local time before the
        ' epoch is subtracted.
        Return CLng((targetTime.ToUniversalTime() - New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds)
    End Function

    ''' <summary>
    ''' tc is in hundredths of a second. For example, 366150 gives totalSec 3661, so hh 1, mm 1, ss
    ''' 1 and "01:01:01". A negative count keeps its sign: -6000 gives "-00:01:00". Right(...,2)
    ''' keeps only two digits, so 100 hours shows as "00".
    ''' </summary>
    Public Shared Function getFormatTime(ByVal tc As Integer) As Object
        Try
            Dim sign As String = ""
            If tc < 0 Then
                sign = "-"
                tc = tc * -1
            End If
            ' tc * 10 is Integer arithmetic. Counts large enough to overflow throw, and the Catch
            ' below then returns an empty string.
            Dim totalSec As Integer = CInt(Math.Floor(tc * 10 / 1000))
            Dim hh As Integer = CInt(Math.Floor(totalSec / 3600))
            Dim mm As Integer = CInt(Math.Floor((totalSec - hh * 3600) / 60))
            Dim ss As Integer = totalSec Mod 60
            Return sign & Right("00" & CStr(hh), 2) & ":" & Right("00" & CStr(mm), 2) & ":" & Right("00" & CStr(ss), 2)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' True as soon as any process named BouyomiChan is found; the loop stops at the first one.
    ''' </summary>
    Public Shared Function isBouyomiChanProcessExists() As Boolean
        Dim bExists As Boolean = False
        For Each p As Process In Process.GetProcessesByName("BouyomiChan")
            bExists = True
            Exit For
        Next
        Return bExists
    End Function

    ''' <summary>
    ''' RemoteTalk.exe is launched with /Clear, with no window and no shell, only when a folder is
    ''' set and BouyomiChan is running. Any launch failure is ignored.
    ''' </summary>
    Public Shared Sub bouyomichanClear()
        If BOUYOMICHAN_FOLDER.Length > 0 Then
            Try
                If isBouyomiChanProcessExists() Then
                    Process.Start(New ProcessStartInfo() With {
                        .FileName = BOUYOMICHAN_FOLDER & "\RemoteTalk\RemoteTalk.exe",
                        .Arguments = "/Clear",
                        .CreateNoWindow = True,
                        .UseShellExecute = False
                    })
                End If
            Catch ex As Exception
            End Try
        End If
        ' The local pending list is emptied under its lock every time, even when no folder is set
        ' or the launch failed.
        Try
            SyncLock syncBouyomichanCommentList
                bouyomichanCommentList.Clear()
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

End Class
