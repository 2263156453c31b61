' Holds the application's settings as public fields with built-in defaults, and keeps them in an
' XML file where each setting is its own child element under the root. Most settings store their
' value in a value attribute. load fills the fields from that file, and any absent element leaves
' the field at its default. load also fixes the file path that save later writes to, so load has
' to run before save. save rebuilds the whole document from the current field values, copies the
' existing file to a backup named after the weekday, and then overwrites the file.
Imports System.Windows.Media

Public Class clsConfig
    ''' <summary>
    ''' Empty until load runs. load sets it before checking whether the file exists, so save still
    ''' has a target after load returned False because no file was there yet.
    ''' </summary>
    Private configFilePath As String = ""
    ''' <summary>
    ''' These geometry fields round-trip through load and save as integers. The main window starts
    ''' at 0 for all four values, while the comment list starts at 300 by 500.
    ''' </summary>
    Public windowLeft As Integer = 0
    Public windowTop As Integer = 0
    Public windowWidth As Integer = 0
    Public windowHeight As Integer = 0
    Public commentListLeft As Integer = 0
    Public commentListTop As Integer = 0
    Public commentListWidth As Integer = 300
    Public commentListHeight As Integer = 500
    Public mySpeed As Double = 1.0
    Public bigSmallFactor As Double = 1.5
    Public msgShowTime As Double = 8000
    Public commentRows As Integer = 12
    Public fps As Integer = 60
    ''' <summary>
    ''' Both NG sets are filled by adding to their current contents. A duplicate entry in the file
    ''' collapses to one, and a second load merges with what is already held instead of replacing
    ''' it.
    ''' </summary>
    Public ngUserList As New HashSet(Of String)()
    Public ngCommentList As New HashSet(Of String)()
    ''' <summary>
    ''' Has no initializer, so it stays Nothing unless the file has an ng_length element. It is kept
    ''' as text, not as a number.
    ''' </summary>
    Public ngLength As String
    Public commentShadow As Boolean = True
    Public commentBackPanel As Boolean = False
    Public commentFuchidori As Boolean = False
    Public fontName As String = "MS UI Gothic"
    Public aaFontName As String = "MS UI Gothic"
    Public fontSize As Integer = 20
    Public fontBold As Boolean = False
    Public fontSizeRate As Integer = 70
    Public fontItalic As Boolean = False
    Public commentSizeAuto As Boolean = True
    Public fpsDisplay As Boolean = False
    Public comment_graph_always_display As Boolean = False
    Public controlPanelDisplayAlways As Boolean = False
    Public targetProcessName As String = ""
    Public targetTopMargin As Integer = 0
    Public targetBottomMargin As Integer = 0
    Public targetLeftMargin As Integer = 0
    Public targetRightMargin As Integer = 0
    Public commentFuchi As Double = 5.0
    Public commentFuchiBokashi As Boolean = False
    ''' <summary>
    ''' Each colour is stored as separate r, g and b elements. Alpha is not persisted and is forced
    ''' to 255 on load.
    ''' </summary>
    Public outlineColor As Color = Colors.Black
    Public defaultColor As Color = Colors.White
    Public backgroundColor As Color = Colors.Black
    Public vsync As Boolean = True
    Public use_dwm_flush As Boolean = False
    Public defaultColorRandom As Boolean = False
    Public opacity As Integer = 100
    Public opacity_up As Boolean = False
    Public opacity_screen As Boolean = False
    Public rtb_new As Boolean = False
    Public use_aero_glass As Boolean = True
    Public no_transparent As Boolean = False
    Public auto_scroll As Boolean = False
    ''' <summary>
    ''' In the defaults both strings are comma-separated lists of five entries, with each width
    ''' matching the column header in the same position. load restores these defaults when a stored
    ''' value is empty.
    ''' </summary>
    Public commentListWidths As String = "70,250,150,100,240"
    Public commentListColumns As String = "再生時,コメント,書込日時,コメ番,ユーザーID"
    ''' <summary>
    ''' Declared without a type, so these two fields are Object. They start as the Boolean False,
    ''' but after load they hold the attribute's text, such as "True", and save writes that text
    ''' back unchanged.
    ''' </summary>
    Public comment_player_top_most = False
    Public comment_list_display = False
    Public bouyomichan_folder As String = ""
    Public bouyomichan_wait_time As Double = 0

    ''' <summary>
    ''' Returns True after reading the file, or False without touching any field when the file does
    ''' not exist. Each setting is found by element name under the root, so element order in the
    ''' file does not matter, and only elements that are present overwrite a field. Values come from
    ''' the value attribute and are converted implicitly to the field's type. An element that lacks
    ''' the attribute gives an empty string, which cannot convert to a number or Boolean and throws.
    ''' </summary>
    Function load()
        ' CONFIG_FOLDER and appFileName come from outside this class. The path is stored before
        ' the existence test so that save can use it either way.
        configFilePath = CONFIG_FOLDER & "\" & appFileName & ".config"
        If (IO.File.Exists(configFilePath) = False) Then
            Return False
        End If
        Dim dom As New System.Xml.XmlDocument
        ' XmlDocument.Load throws for a file that is not well-formed XML. Nothing here catches it,
        ' so the exception reaches the caller before any field has changed.
        dom.Load(configFilePath)

        Dim root As Xml.XmlNode = dom.DocumentElement
        ' This pattern repeats for each scalar setting: test for the element, then read its value
        ' attribute. The assignment converts the text to the field's type, so window_left must
        ' hold integer text such as "120".
        If (root.SelectSingleNode("window_left") IsNot Nothing) Then
            Me.windowLeft = CType(root.SelectSingleNode("window_left"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("window_top") IsNot Nothing) Then
            Me.windowTop = CType(root.SelectSingleNode("window_top"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("window_width") IsNot Nothing) Then
            Me.windowWidth = CType(root.SelectSingleNode("window_width"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("window_height") IsNot Nothing) Then
            Me.windowHeight = CType(root.SelectSingleNode("window_height"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("comment_list_left") IsNot Nothing) Then
            Me.commentListLeft = CType(root.SelectSingleNode("comment_list_left"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("comment_list_top") IsNot Nothing) Then
            Me.commentListTop = CType(root.SelectSingleNode("comment_list_top"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("comment_list_width") IsNot Nothing) Then
            Me.commentListWidth = CType(root.SelectSingleNode("comment_list_width"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("comment_list_height") IsNot Nothing) Then
            Me.commentListHeight = CType(root.SelectSingleNode("comment_list_height"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("my_speed") IsNot Nothing) Then
            ' mySpeed, bigSmallFactor and msgShowTime are Doubles. save writes them as text and
            ' this line reads them back by implicit conversion, and both steps follow the current
            ' culture's number format.
            Me.mySpeed = CType(root.SelectSingleNode("my_speed"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("big_small_factor") IsNot Nothing) Then
            Me.bigSmallFactor = CType(root.SelectSingleNode("big_small_factor"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("msg_show_time") IsNot Nothing) Then
            Me.msgShowTime = CType(root.SelectSingleNode("msg_show_time"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("comment_rows") IsNot Nothing) Then
            Me.commentRows = CType(root.SelectSingleNode("comment_rows"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("fps") IsNot Nothing) Then
            Me.fps = CType(root.SelectSingleNode("fps"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("ng_user_list") IsNot Nothing) Then
            ' Each child of ng_user_list is cast to XmlElement, so a comment node or other
            ' non-element child there throws. The id comes from the user_id attribute, which is
            ' what save writes.
            For Each ele As Xml.XmlElement In root.SelectSingleNode("ng_user_list").ChildNodes
                Me.ngUserList.Add(ele.GetAttribute("user_id"))
            Next
        End If
        If (root.SelectSingleNode("ng_comment_list") IsNot Nothing) Then
            ' NG comments keep their text as element content instead of an attribute, and
            ' InnerText gives back the unescaped text that save stored.
            For Each ele As Xml.XmlElement In root.SelectSingleNode("ng_comment_list").ChildNodes
                Me.ngCommentList.Add(ele.InnerText)
            Next
        End If
        If (root.SelectSingleNode("ng_length") IsNot Nothing) Then
            Me.ngLength = CType(root.SelectSingleNode("ng_length"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("comment_shadow") IsNot Nothing) Then
            ' Boolean settings read back the "True" or "False" text that save produces. Implicit
            ' conversion to Boolean also accepts numeric text, where 0 becomes False.
            Me.commentShadow = CType(root.SelectSingleNode("comment_shadow"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("comment_fuchidori") IsNot Nothing) Then
            commentFuchidori = CType(root.SelectSingleNode("comment_fuchidori"), Xml.XmlElement).GetAttribute("value")
        End If
        ' Only the _r element is tested, and its presence is taken to mean _g and _b exist too. A
        ' missing one makes SelectSingleNode return Nothing, so GetAttribute throws. Each
        ' component must be in 0 to 255 to fit the Byte parameters of Color.FromArgb; for example,
        ' r=255, g=128, b=0 gives an opaque orange.
        If (root.SelectSingleNode("outline_color_r") IsNot Nothing) Then
            Dim r As Integer = CType(root.SelectSingleNode("outline_color_r"), Xml.XmlElement).GetAttribute("value")
            Dim g As Integer = CType(root.SelectSingleNode("outline_color_g"), Xml.XmlElement).GetAttribute("value")
            Dim b As Integer = CType(root.SelectSingleNode("outline_color_b"), Xml.XmlElement).GetAttribute("value")
            Me.outlineColor = Color.FromArgb(255, r, g, b)
        End If
        If (root.SelectSingleNode("default_color_r") IsNot Nothing) Then
            Dim r As Integer = CType(root.SelectSingleNode("default_color_r"), Xml.XmlElement).GetAttribute("value")
            Dim g As Integer = CType(root.SelectSingleNode("default_color_g"), Xml.XmlElement).GetAttribute("value")
            Dim b As Integer = CType(root.SelectSingleNode("default_color_b"), Xml.XmlElement).GetAttribute("value")
            Me.defaultColor = Color.FromArgb(255, r, g, b)
        End If
        If (root.SelectSingleNode("background_color_r") IsNot Nothing) Then
            Dim r As Integer = CType(root.SelectSingleNode("background_color_r"), Xml.XmlElement).GetAttribute("value")
            Dim g As Integer = CType(root.SelectSingleNode("background_color_g"), Xml.XmlElement).GetAttribute("value")
            Dim b As Integer = CType(root.SelectSingleNode("background_color_b"), Xml.XmlElement).GetAttribute("value")
            Me.backgroundColor = Color.FromArgb(255, r, g, b)
        End If
        If (root.SelectSingleNode("comment_back_panel") IsNot Nothing) Then
            Me.commentBackPanel = CType(root.SelectSingleNode("comment_back_panel"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("font_name") IsNot Nothing) Then
            Me.fontName = CType(root.SelectSingleNode("font_name"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("aa_font_name") IsNot Nothing) Then
            Me.aaFontName = CType(root.SelectSingleNode("aa_font_name"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("font_size") IsNot Nothing) Then
            Me.fontSize = CType(root.SelectSingleNode("font_size"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("font_bold") IsNot Nothing) Then
            Me.fontBold = CType(root.SelectSingleNode("font_bold"), Xml.XmlElement).GetAttribute("value")
        End If
        ' Unlike the settings around it, font_size_rate has no presence test. A missing element
        ' makes the cast yield Nothing and GetAttribute throws, and the catch then restores 70,
        ' the field's initial value. The same catch also handles a value that fails to convert.
        Try
            Me.fontSizeRate = CType(root.SelectSingleNode("font_size_rate"), Xml.XmlElement).GetAttribute("value")
        Catch ex As Exception
            Me.fontSizeRate = 70
        End Try
        ' Same fallback as above: the field resets to False when the element is absent or its
        ' value cannot be read as a Boolean.
        Try
            Me.comment_graph_always_display = CType(root.SelectSingleNode("comment_graph_always_display"), Xml.XmlElement).GetAttribute("value")
        Catch ex As Exception
            Me.comment_graph_always_display = False
        End Try
        If (root.SelectSingleNode("font_italic") IsNot Nothing) Then
            Me.fontItalic = CType(root.SelectSingleNode("font_italic"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("comment_size_auto") IsNot Nothing) Then
            Me.commentSizeAuto = CType(root.SelectSingleNode("comment_size_auto"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("fps_display") IsNot Nothing) Then
            Me.fpsDisplay = CType(root.SelectSingleNode("fps_display"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("control_panel_display_always") IsNot Nothing) Then
            Me.controlPanelDisplayAlways = CType(root.SelectSingleNode("control_panel_display_always"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("target_process_name") IsNot Nothing) Then
            ' Text settings such as the target process name are copied as they are. An element
            ' without the attribute sets the field to an empty string instead of throwing.
            Me.targetProcessName = CType(root.SelectSingleNode("target_process_name"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("target_top_margin") IsNot Nothing) Then
            Me.targetTopMargin = CType(root.SelectSingleNode("target_top_margin"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("target_bottom_margin") IsNot Nothing) Then
            Me.targetBottomMargin = CType(root.SelectSingleNode("target_bottom_margin"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("target_left_margin") IsNot Nothing) Then
            Me.targetLeftMargin = CType(root.SelectSingleNode("target_left_margin"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("target_right_margin") IsNot Nothing) Then
            Me.targetRightMargin = CType(root.SelectSingleNode("target_right_margin"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("comment_fuchi") IsNot Nothing) Then
            Me.commentFuchi = CType(root.SelectSingleNode("comment_fuchi"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("comment_fuchi_bokashi") IsNot Nothing) Then
            Me.commentFuchiBokashi = CType(root.SelectSingleNode("comment_fuchi_bokashi"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("vsync") IsNot Nothing) Then
            Me.vsync = CType(root.SelectSingleNode("vsync"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("use_dwm_flush") IsNot Nothing) Then
            Me.use_dwm_flush = CType(root.SelectSingleNode("use_dwm_flush"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("default_color_random") IsNot Nothing) Then
            Me.defaultColorRandom = CType(root.SelectSingleNode("default_color_random"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("opacity") IsNot Nothing) Then
            ' opacity is an integer here. save writes it without ToString(), and the implicit
            ' conversion gives the same text.
            Me.opacity = CType(root.SelectSingleNode("opacity"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("opacity_up") IsNot Nothing) Then
            Me.opacity_up = CType(root.SelectSingleNode("opacity_up"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("opacity_screen") IsNot Nothing) Then
            Me.opacity_screen = CType(root.SelectSingleNode("opacity_screen"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("rtb_new") IsNot Nothing) Then
            Me.rtb_new = CType(root.SelectSingleNode("rtb_new"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("use_aero_glass") IsNot Nothing) Then
            Me.use_aero_glass = CType(root.SelectSingleNode("use_aero_glass"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("no_transparent") IsNot Nothing) Then
            Me.no_transparent = CType(root.SelectSingleNode("no_transparent"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("auto_scroll") IsNot Nothing) Then
            Me.auto_scroll = CType(root.SelectSingleNode("auto_scroll"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("comment_player_top_most") IsNot Nothing) Then
            ' Because this field is Object, no conversion happens here, and the attribute text is
            ' stored as it is.
            Me.comment_player_top_most = CType(root.SelectSingleNode("comment_player_top_most"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("comment_list_display") IsNot Nothing) Then
            Me.comment_list_display = CType(root.SelectSingleNode("comment_list_display"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("bouyomichan_folder") IsNot Nothing) Then
            Me.bouyomichan_folder = CType(root.SelectSingleNode("bouyomichan_folder"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("bouyomichan_wait_time") IsNot Nothing) Then
            Me.bouyomichan_wait_time = CType(root.SelectSingleNode("bouyomichan_wait_time"), Xml.XmlElement).GetAttribute("value")
        End If
        If (root.SelectSingleNode("comment_list_widths") IsNot Nothing) Then
            ' An empty stored value falls back to the default list, so the column layout never
            ' ends up with no widths. A non-empty value is kept without checks, however many
            ' entries it has.
            Me.commentListWidths = CType(root.SelectSingleNode("comment_list_widths"), Xml.XmlElement).GetAttribute("value")
            If (Me.commentListWidths.Length = 0) Then
                Me.commentListWidths = "70,250,150,100,240"
            End If
        End If
        ' Same empty-value fallback for the column headers. Each of the two lists is checked on
        ' its own, never against the other.
        If (root.SelectSingleNode("comment_list_columns") IsNot Nothing) Then
            Me.commentListColumns = CType(root.SelectSingleNode("comment_list_columns"), Xml.XmlElement).GetAttribute("value")
            If (Me.commentListColumns.Length = 0) Then
                Me.commentListColumns = "再生時,コメント,書込日時,コメ番,ユーザーID"
            End If
        End If
        ' True means the file existed and parsed. It does not mean every setting was found in it.
        Return True
    End Function
    ''' <summary>
    ''' 設定を保存します
    ''' </summary>
    Sub save()
        ' Keeps a backup of the previous file before overwriting it. The suffix is the current
        ' weekday, so there is one backup per weekday, at most seven, and the overwrite flag
        ' replaces the one made a week earlier. If load never ran, the path is empty and this test
        ' is False.
        If (IO.File.Exists(Me.configFilePath) = True) Then
            IO.File.Copy(Me.configFilePath, Me.configFilePath & "_" & Now.DayOfWeek, True)
        End If

        Dim dom As New System.Xml.XmlDocument
        ' A fresh document is built every time, so any element in the old file that this method
        ' does not write is dropped. The UTF-8 declaration also sets the encoding that dom.Save
        ' uses, so the Japanese column headers are kept.
        dom.AppendChild(dom.CreateXmlDeclaration("1.0", "UTF-8", Nothing))

        ' load does not check the root element's name; it reads the children of whatever the
        ' document element is.
        Dim root As System.Xml.XmlElement = dom.CreateElement("config")
        dom.AppendChild(root)

        Dim window_left As Xml.XmlElement = dom.CreateElement("window_left")
        ' SetAttribute takes a string, so integer fields are converted implicitly here. Some later
        ' fields call ToString() explicitly, which gives the same text.
        window_left.SetAttribute("value", Me.windowLeft)
        root.AppendChild(window_left)

        Dim window_top As Xml.XmlElement = dom.CreateElement("window_top")
        window_top.SetAttribute("value", Me.windowTop)
        root.AppendChild(window_top)

        Dim window_width As Xml.XmlElement = dom.CreateElement("window_width")
        window_width.SetAttribute("value", Me.windowWidth)
        root.AppendChild(window_width)

        Dim window_height As Xml.XmlElement = dom.CreateElement("window_height")
        window_height.SetAttribute("value", Me.windowHeight)
        root.AppendChild(window_height)

        Dim comment_list_left As Xml.XmlElement = dom.CreateElement("comment_list_left")
        comment_list_left.SetAttribute("value", Me.commentListLeft)
        root.AppendChild(comment_list_left)

        Dim comment_list_top As Xml.XmlElement = dom.CreateElement("comment_list_top")
        comment_list_top.SetAttribute("value", Me.commentListTop)
        root.AppendChild(comment_list_top)

        Dim comment_list_width As Xml.XmlElement = dom.CreateElement("comment_list_width")
        comment_list_width.SetAttribute("value", Me.commentListWidth)
        root.AppendChild(comment_list_width)

        Dim comment_list_height As Xml.XmlElement = dom.CreateElement("comment_list_height")
        comment_list_height.SetAttribute("value", Me.commentListHeight)
        root.AppendChild(comment_list_height)

        Dim my_speed As Xml.XmlElement = dom.CreateElement("my_speed")
        my_speed.SetAttribute("value", Me.mySpeed.ToString())
        root.AppendChild(my_speed)

        Dim big_small_factor As Xml.XmlElement = dom.CreateElement("big_small_factor")
        big_small_factor.SetAttribute("value", Me.bigSmallFactor.ToString())
        root.AppendChild(big_small_factor)

        Dim msg_show_time As Xml.XmlElement = dom.CreateElement("msg_show_time")
        msg_show_time.SetAttribute("value", Me.msgShowTime.ToString())
        root.AppendChild(msg_show_time)

        Dim comment_rows As Xml.XmlElement = dom.CreateElement("comment_rows")
        comment_rows.SetAttribute("value", Me.commentRows.ToString())
        root.AppendChild(comment_rows)

        Dim fps As Xml.XmlElement = dom.CreateElement("fps")
        fps.SetAttribute("value", Me.fps.ToString())
        root.AppendChild(fps)

        ' The list element is written even when the set is empty. Entries appear in the set's
        ' enumeration order, which need not match the order they were added or loaded.
        Dim ng_user_list As Xml.XmlElement = dom.CreateElement("ng_user_list")
        root.AppendChild(ng_user_list)
        For Each user_id In Me.ngUserList
            Dim ng_user As Xml.XmlElement = dom.CreateElement("ng_user")
            ng_user.SetAttribute("user_id", user_id)
            ng_user_list.AppendChild(ng_user)
        Next

        Dim ng_comment_list As Xml.XmlElement = dom.CreateElement("ng_comment_list")
        root.AppendChild(ng_comment_list)
        For Each commentText In Me.ngCommentList
            Dim ng_comment As Xml.XmlElement = dom.CreateElement("ng_comment")
            ' Stored as element text, not an attribute, so load's InnerText gives back the same
            ' string, including characters such as < or &.
            ng_comment.InnerText = commentText
            ng_comment_list.AppendChild(ng_comment)
        Next

        Dim ng_length As Xml.XmlElement = dom.CreateElement("ng_length")
        ' ngLength is written as plain text, the same form in which load reads it back.
        ng_length.SetAttribute("value", Me.ngLength)
        root.AppendChild(ng_length)

        Dim comment_shadow As Xml.XmlElement = dom.CreateElement("comment_shadow")
        comment_shadow.SetAttribute("value", Me.commentShadow.ToString())
        root.AppendChild(comment_shadow)

        Dim comment_fuchidori As Xml.XmlElement = dom.CreateElement("comment_fuchidori")
        comment_fuchidori.SetAttribute("value", Me.commentFuchidori.ToString())
        root.AppendChild(comment_fuchidori)

        ' Only R, G and B are written and alpha is discarded, which matches load rebuilding every
        ' colour as opaque.
        Dim outline_color_r As Xml.XmlElement = dom.CreateElement("outline_color_r")
        outline_color_r.SetAttribute("value", Me.outlineColor.R.ToString())
        root.AppendChild(outline_color_r)
        Dim outline_color_g As Xml.XmlElement = dom.CreateElement("outline_color_g")
        outline_color_g.SetAttribute("value", Me.outlineColor.G.ToString())
        root.AppendChild(outline_color_g)
        Dim outline_color_b As Xml.XmlElement = dom.CreateElement("outline_color_b")
        outline_color_b.SetAttribute("value", Me.outlineColor.B.ToString())
        root.AppendChild(outline_color_b)

        Dim default_color_r As Xml.XmlElement = dom.CreateElement("default_color_r")
        default_color_r.SetAttribute("value", Me.defaultColor.R.ToString())
        root.AppendChild(default_color_r)
        Dim default_color_g As Xml.XmlElement = dom.CreateElement("default_color_g")
        default_color_g.SetAttribute("value", Me.defaultColor.G.ToString())
        root.AppendChild(default_color_g)
        Dim default_color_b As Xml.XmlElement = dom.CreateElement("default_color_b")
        default_color_b.SetAttribute("value", Me.defaultColor.B.ToString())
        root.AppendChild(default_color_b)

        Dim background_color_r As Xml.XmlElement = dom.CreateElement("background_color_r")
        background_color_r.SetAttribute("value", Me.backgroundColor.R.ToString())
        root.AppendChild(background_color_r)
        Dim background_color_g As Xml.XmlElement = dom.CreateElement("background_color_g")
        background_color_g.SetAttribute("value", Me.backgroundColor.G.ToString())
        root.AppendChild(background_color_g)
        Dim background_color_b As Xml.XmlElement = dom.CreateElement("background_color_b")
        background_color_b.SetAttribute("value", Me.backgroundColor.B.ToString())
        root.AppendChild(background_color_b)

        Dim comment_back_panel As Xml.XmlElement = dom.CreateElement("comment_back_panel")
        comment_back_panel.SetAttribute("value", Me.commentBackPanel.ToString())
        root.AppendChild(comment_back_panel)

        Dim font_name As Xml.XmlElement = dom.CreateElement("font_name")
        font_name.SetAttribute("value", Me.fontName)
        root.AppendChild(font_name)

        Dim aa_font_name As Xml.XmlElement = dom.CreateElement("aa_font_name")
        aa_font_name.SetAttribute("value", Me.aaFontName)
        root.AppendChild(aa_font_name)

        Dim font_size As Xml.XmlElement = dom.CreateElement("font_size")
        font_size.SetAttribute("value", Me.fontSize.ToString())
        root.AppendChild(font_size)

        Dim font_bold As Xml.XmlElement = dom.CreateElement("font_bold")
        font_bold.SetAttribute("value", Me.fontBold.ToString())
        root.AppendChild(font_bold)

        ' font_size_rate and comment_graph_always_display are always written, so a file saved here
        ' no longer relies on the catch fallback in load.
        Dim font_size_rate As Xml.XmlElement = dom.CreateElement("font_size_rate")
        font_size_rate.SetAttribute("value", Me.fontSizeRate.ToString())
        root.AppendChild(font_size_rate)

        Dim font_italic As Xml.XmlElement = dom.CreateElement("font_italic")
        font_italic.SetAttribute("value", Me.fontItalic.ToString())
        root.AppendChild(font_italic)

        Dim comment_size_auto As Xml.XmlElement = dom.CreateElement("comment_size_auto")
        comment_size_auto.SetAttribute("value", Me.commentSizeAuto.ToString())
        root.AppendChild(comment_size_auto)

        Dim fps_display As Xml.XmlElement = dom.CreateElement("fps_display")
        fps_display.SetAttribute("value", Me.fpsDisplay.ToString())
        root.AppendChild(fps_display)

        Dim control_panel_display_always As Xml.XmlElement = dom.CreateElement("control_panel_display_always")
        control_panel_display_always.SetAttribute("value", Me.controlPanelDisplayAlways.ToString())
        root.AppendChild(control_panel_display_always)

        Dim targetProcessName As Xml.XmlElement = dom.CreateElement("target_process_name")
        targetProcessName.SetAttribute("value", Me.targetProcessName)
        root.AppendChild(targetProcessName)

        Dim targetTopMargin As Xml.XmlElement = dom.CreateElement("target_top_margin")
        targetTopMargin.SetAttribute("value", Me.targetTopMargin)
        root.AppendChild(targetTopMargin)

        Dim targetBottomMargin As Xml.XmlElement = dom.CreateElement("target_bottom_margin")
        targetBottomMargin.SetAttribute("value", Me.targetBottomMargin)
        root.AppendChild(targetBottomMargin)

        Dim targetLeftMargin As Xml.XmlElement = dom.CreateElement("target_left_margin")
        targetLeftMargin.SetAttribute("value", Me.targetLeftMargin)
        root.AppendChild(targetLeftMargin)

        Dim targetRightMargin As Xml.XmlElement = dom.CreateElement("target_right_margin")
        targetRightMargin.SetAttribute("value", Me.targetRightMargin)
        root.AppendChild(targetRightMargin)

        Dim commentFuchi As Xml.XmlElement = dom.CreateElement("comment_fuchi")
        ' commentFuchi is a Double. Like the other values passed without ToString(), it is
        ' converted implicitly using the current culture's format.
        commentFuchi.SetAttribute("value", Me.commentFuchi)
        root.AppendChild(commentFuchi)

        Dim commentFuchiBokashi As Xml.XmlElement = dom.CreateElement("comment_fuchi_bokashi")
        commentFuchiBokashi.SetAttribute("value", Me.commentFuchiBokashi)
        root.AppendChild(commentFuchiBokashi)

        Dim vsync As Xml.XmlElement = dom.CreateElement("vsync")
        vsync.SetAttribute("value", Me.vsync.ToString())
        root.AppendChild(vsync)

        Dim use_dwm_flush As Xml.XmlElement = dom.CreateElement("use_dwm_flush")
        use_dwm_flush.SetAttribute("value", Me.use_dwm_flush.ToString())
        root.AppendChild(use_dwm_flush)

        Dim default_color_random As Xml.XmlElement = dom.CreateElement("default_color_random")
        default_color_random.SetAttribute("value", Me.defaultColorRandom.ToString())
        root.AppendChild(default_color_random)

        Dim opacity As Xml.XmlElement = dom.CreateElement("opacity")
        opacity.SetAttribute("value", Me.opacity)
        root.AppendChild(opacity)

        Dim opacity_up As Xml.XmlElement = dom.CreateElement("opacity_up")
        opacity_up.SetAttribute("value", Me.opacity_up)
        root.AppendChild(opacity_up)

        Dim opacity_screen As Xml.XmlElement = dom.CreateElement("opacity_screen")
        opacity_screen.SetAttribute("value", Me.opacity_screen)
        root.AppendChild(opacity_screen)

        Dim rtb_new As Xml.XmlElement = dom.CreateElement("rtb_new")
        rtb_new.SetAttribute("value", Me.rtb_new)
        root.AppendChild(rtb_new)

        Dim comment_graph_always_display As Xml.XmlElement = dom.CreateElement("comment_graph_always_display")
        comment_graph_always_display.SetAttribute("value", Me.comment_graph_always_display)
        root.AppendChild(comment_graph_always_display)

        Dim use_aero_glass As Xml.XmlElement = dom.CreateElement("use_aero_glass")
        use_aero_glass.SetAttribute("value", Me.use_aero_glass)
        root.AppendChild(use_aero_glass)

        Dim no_transparent As Xml.XmlElement = dom.CreateElement("no_transparent")
        no_transparent.SetAttribute("value", Me.no_transparent)
        root.AppendChild(no_transparent)

        Dim auto_scroll As Xml.XmlElement = dom.CreateElement("auto_scroll")
        auto_scroll.SetAttribute("value", Me.auto_scroll)
        root.AppendChild(auto_scroll)

        Dim comment_player_top_most As Xml.XmlElement = dom.CreateElement("comment_player_top_most")
        ' This Object field is converted implicitly to string: "False" for the initial Boolean, or
        ' whatever text load stored.
        comment_player_top_most.SetAttribute("value", Me.comment_player_top_most)
        root.AppendChild(comment_player_top_most)

        Dim comment_list_display As Xml.XmlElement = dom.CreateElement("comment_list_display")
        comment_list_display.SetAttribute("value", Me.comment_list_display)
        root.AppendChild(comment_list_display)

        Dim bouyomichan_folder As Xml.XmlElement = dom.CreateElement("bouyomichan_folder")
        bouyomichan_folder.SetAttribute("value", Me.bouyomichan_folder)
        root.AppendChild(bouyomichan_folder)

        Dim bouyomichan_wait_time As Xml.XmlElement = dom.CreateElement("bouyomichan_wait_time")
        bouyomichan_wait_time.SetAttribute("value", Me.bouyomichan_wait_time)
        root.AppendChild(bouyomichan_wait_time)

        Dim comment_list_widths As Xml.XmlElement = dom.CreateElement("comment_list_widths")
        ' Written as it is, even when empty, and the next load then replaces an empty value with
        ' the defaults.
        comment_list_widths.SetAttribute("value", Me.commentListWidths)
        root.AppendChild(comment_list_widths)

        Dim comment_list_columns As Xml.XmlElement = dom.CreateElement("comment_list_columns")
        comment_list_columns.SetAttribute("value", Me.commentListColumns)
        root.AppendChild(comment_list_columns)

        ' Overwrites the file at the path fixed by load. Without an earlier load call the path is
        ' an empty string, and saving to it throws.
        dom.Save(Me.configFilePath)
    End Sub
End Class
