' Edits the program's shared settings held in clsCommon through this window. Window_Loaded copies
' each setting into a control, keeps the three colours in private fields and records a snapshot of
' selected values in the prev* fields. The colour buttons change only those private fields, so
' nothing reaches clsCommon until OK, and Cancel simply closes. btnOK_Click first converts every
' entry without storing it, then writes all settings back. It then compares the new values with
' the snapshot to show restart notices, rebase the playback stopwatch and ask fMain to recompute
' comment layout, and it always resets fMain's timer before closing.
Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' System configuration window
''' </summary>
Partial Public Class frmSysConfig
    ''' <summary>
    ''' Must be assigned by the opener before OK is pressed, because btnOK_Click calls recompute and
    ''' setTimerInterval on it after the settings are written.
    ''' </summary>
    Public fMain As frmMain
    ''' <summary>
    ''' Working copy of the outline colour, edited by btnOutlineColor_Click and copied to clsCommon
    ''' only in btnOK_Click.
    ''' </summary>
    Private outlineColor As Color
    Private defaultColor As Color
    Private backgroundColor As Color
    ''' <summary>
    ''' Holds the raw clsCommon value, in the same unit that btnOK_Click writes back (text times
    ''' 1000), so the comparison needs no conversion.
    ''' </summary>
    Private prevMsgShowTime As Double
    Private prevMySpeed As Double
    Private prevCommentRows As Integer
    Private prevBigSmallFactor As Double
    Private prevCommentFuchi As Integer
    Private prevFontName As String
    Private prevBold As Boolean
    Private prevItalic As Boolean
    Private prevVsync As Boolean
    Private prevUseDwmFlush As Boolean
    Private prevUseAeroGlass As Boolean
    Private prevNoTransparent As Boolean
    Private prevFontSizeRate As Integer

    ''' <summary>
    ''' Nothing in clsCommon has been written at this point, so colours picked in the dialogs are
    ''' discarded with the window.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'バージョン情報を表示
        Dim fi As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location)
        ' The version shown is the file version of the running assembly, read from its file on
        ' disk.
        lblAppName.Content = "commenomi Ver. " & fi.FileVersion

        'コンボボックスにフォント一覧を追加
        With cbFontList
            ' Every name of each family is added, one per language, so a family can appear several
            ' times and the list includes localized names.
            For Each family As FontFamily In Fonts.SystemFontFamilies
                For Each familyName As KeyValuePair(Of System.Windows.Markup.XmlLanguage, String) In family.FamilyNames
                    .Items.Add(familyName.Value)
                Next
            Next
        End With

        'フォント選択項目
        With cbFontList
            ' The loop does not stop at a match, so a name listed more than once selects its last
            ' entry. If the stored name is absent, nothing is selected and saving stops with the
            ' input error, before any setting is written, until a font is chosen.
            For i As Integer = 1 To .Items.Count
                If .Items(i - 1).ToString = clsCommon.FONT_NAME Then
                    .SelectedIndex = i - 1
                End If
            Next
        End With
        'フォント-ボールド
        cbBold.IsChecked = clsCommon.FONT_BOLD
        'フォント-イタリック
        cbItalic.IsChecked = clsCommon.FONT_ITALIC
        'フォント-大きさ
        txtFontSizeRate.Text = clsCommon.FONT_SIZE_RATE

        'AAフォント選択項目（コンボボックスにフォント一覧を追加）
        With cbAAFontList
            ' The AA list is built the same way as the main font list, so the two lists hold the
            ' same entries.
            For Each family As FontFamily In Fonts.SystemFontFamilies
                For Each familyName As KeyValuePair(Of System.Windows.Markup.XmlLanguage, String) In family.FamilyNames
                    .Items.Add(familyName.Value)
                Next
            Next
        End With

        'フォント選択項目
        With cbAAFontList
            ' Follows the same rule as the main font selection: the last matching entry wins, and
            ' a missing name leaves no selection, which blocks saving.
            For i As Integer = 1 To .Items.Count
                If .Items(i - 1).ToString = clsCommon.AA_FONT_NAME Then
                    .SelectedIndex = i - 1
                End If
            Next
        End With

        'ＭＳＧ出現間隔
        txtMsgShowTime.Text = clsCommon.MSG_SHOW_TIME / 1000
        '再生速度
        txtMySpeed.Text = clsCommon.MY_SPEED

        '標準/大コメマッピング係数
        txtBigSmallFactor.Text = clsCommon.BIG_SMALL_FACTOR
        'コメントレーン数
        txtCommentRows.Text = clsCommon.COMMENT_ROWS
        'コメント透明度
        txtOpacity.Text = clsCommon.OPACITY
        'コメント透明度-上コメ透過
        cbOpacityUp.IsChecked = clsCommon.OPACITY_UP
        'コメント透明度-スクリーン
        cbOpacityScreen.IsChecked = clsCommon.OPACITY_SCREEN

        '透過方式
        rbLayeredWindow.IsChecked = True    '使われなくなった。
        ' The layered option is set before the two stored flags, so when both flags are False it
        ' is the option left checked.
        rbAeroGlass.IsChecked = clsCommon.USE_AERO_GLASS
        rbNoTransparent.IsChecked = clsCommon.NO_TRANSPARENT

        'フレームレート
        txtFPS.Text = clsCommon.FPS
        'フレームレート表示
        cbFPSDisplay.IsChecked = clsCommon.FPS_DISPLAY
        'コメントグラフは必ず表示する
        cbCommentGraphAlwaysDisplay.IsChecked = clsCommon.COMMENT_GRAPH_ALWAYS_DISPLAY
        'フレームレートの算出方法（3つに分類）
        If clsCommon.VSYNC Then
            ' Two stored flags map onto three options. VSYNC False gives fixed FPS whatever
            ' USE_DWM_FLUSH holds, VSYNC True with USE_DWM_FLUSH gives DWM flush, and VSYNC alone
            ' gives the WPF default. btnOK_Click writes the inverse mapping.
            If clsCommon.USE_DWM_FLUSH Then
                rbUseDwmFlush.IsChecked = True
            Else
                rbWPFDefault.IsChecked = True
            End If
        Else
            rbFixedFPS.IsChecked = True
        End If

        '初期表示色をランダムにする
        cbRandomDefaultColor.IsChecked = clsCommon.DEFAULT_COLOR_RANDOM

        '縁取り／影
        If clsCommon.COMMENT_FUCHIDORI Then
            ' Checking either option here fires rbFuchi_Checked or rbShadow_Checked, so the colour
            ' and thickness captions match the stored mode from the start.
            rbFuchi.IsChecked = True
        Else
            rbShadow.IsChecked = True
        End If
        '縁取りの太さ
        txtFuchiWidth.Text = clsCommon.COMMENT_FUCHI
        '縁取りのボカし
        cbCommentFuchiBokashi.IsChecked = clsCommon.COMMENT_FUCHI_BOKASHI

        '縁取りの色保持変数
        outlineColor = clsCommon.outlineColor
        '縁取りの色
        lblOutlineColor.Background = New SolidColorBrush(clsCommon.outlineColor)

        'デフォルトの色保持変数
        defaultColor = clsCommon.defaultColor
        '標準コメントデフォルトの色
        lblDefaultColor.Background = New SolidColorBrush(clsCommon.defaultColor)

        '背景色保持変数
        backgroundColor = clsCommon.backgroundColor
        '背景色
        lblBackgroundColor.Background = New SolidColorBrush(clsCommon.backgroundColor)

        '目的プロセス名
        txtTargetProcessName.Text = clsCommon.TARGET_PROCESS_NAME
        '目的-外余白（上）
        txtTargetTopMargin.Text = clsCommon.TARGET_TOP_MARGIN
        '目的-外余白（下）
        txtTargetBottomMargin.Text = clsCommon.TARGET_BOTTOM_MARGIN
        '目的-外余白（左）
        txtTargetLeftMargin.Text = clsCommon.TARGET_LEFT_MARGIN
        '目的-外余白（右）
        txtTargetRightMargin.Text = clsCommon.TARGET_RIGHT_MARGIN
        '棒読みちゃんフォルダー
        txtBouyomichanFolder.Text = clsCommon.BOUYOMICHAN_FOLDER
        '棒読みちゃん再生戻し時間
        txtBouyomichanWaitTime.Text = clsCommon.BOUYOMICHAN_WAIT_TIME

        '変更を検出するための初期値設定
        prevMsgShowTime = clsCommon.MSG_SHOW_TIME
        ' The snapshot is taken from clsCommon rather than from the controls, so btnOK_Click
        ' compares saved values with saved values. For example, speed is compared after its
        ' two-decimal rounding.
        prevMySpeed = clsCommon.MY_SPEED
        prevCommentRows = clsCommon.COMMENT_ROWS
        prevBigSmallFactor = clsCommon.BIG_SMALL_FACTOR
        prevFontName = clsCommon.FONT_NAME
        prevBold = clsCommon.FONT_BOLD
        prevItalic = clsCommon.FONT_ITALIC
        prevVsync = clsCommon.VSYNC
        prevUseDwmFlush = clsCommon.USE_DWM_FLUSH
        prevUseAeroGlass = clsCommon.USE_AERO_GLASS
        prevNoTransparent = clsCommon.NO_TRANSPARENT
        prevFontSizeRate = clsCommon.FONT_SIZE_RATE

        'txtMySpeed にフォーカスを当てる
        txtMySpeed.Focus()
    End Sub

    ''' <summary>
    ''' 設定保存ボタンが押された時の処理
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        ' Text is converted to Double or Integer by implicit VB conversion. Text such as "abc" or
        ' an empty box throws, and the Catch below reports the shared input error.
        Try
            'validate
            Dim tmpDbl As Double
            Dim tmpInt As Integer
            ' This pass only converts into throwaway variables, so a bad entry aborts before any
            ' clsCommon value changes. Only FPS, opacity and the two font selections get extra
            ' checks.
            tmpDbl = txtMsgShowTime.Text
            tmpDbl = txtMySpeed.Text
            tmpInt = txtCommentRows.Text
            tmpDbl = txtBigSmallFactor.Text
            tmpInt = txtFPS.Text
            ' An FPS of 0 or less is rejected.
            If tmpInt < 1 Then
                MsgBox("入力値が正しくありません。", MsgBoxStyle.Critical, "エラー")
                Return
            End If
            tmpInt = txtOpacity.Text
            ' Opacity must lie in 0 to 100 inclusive, so 101 or -1 is rejected.
            If tmpInt < 0 Or tmpInt > 100 Then
                MsgBox("入力値が正しくありません。", MsgBoxStyle.Critical, "エラー")
                Return
            End If
            tmpInt = txtFontSizeRate.Text
            tmpInt = txtTargetTopMargin.Text
            tmpInt = txtTargetBottomMargin.Text
            tmpInt = txtTargetLeftMargin.Text
            tmpInt = txtTargetRightMargin.Text
            tmpDbl = txtBouyomichanWaitTime.Text
            tmpDbl = txtFuchiWidth.Text
            ' Both font lists need a selection, because their SelectedItem is read with ToString
            ' further down.
            If cbFontList.SelectedItem Is Nothing Or cbAAFontList.SelectedItem Is Nothing Then
                MsgBox("入力値が正しくありません。", MsgBoxStyle.Critical, "エラー")
                Return
            End If

            'ＭＳＧ出現間隔
            clsCommon.MSG_SHOW_TIME = txtMsgShowTime.Text * 1000
            '再生速度
            clsCommon.MY_SPEED = txtMySpeed.Text
            ' Rounds the stored speed to two decimals through a string. For example, 1.234 becomes
            ' "1.23" and is stored as 1.23, and this rounded value is what gets compared with
            ' prevMySpeed.
            clsCommon.MY_SPEED = clsCommon.MY_SPEED.ToString("0.00")
            '標準/大コメマッピング係数
            clsCommon.BIG_SMALL_FACTOR = txtBigSmallFactor.Text
            'コメントレーン数
            clsCommon.COMMENT_ROWS = txtCommentRows.Text
            'コメント透過度
            clsCommon.OPACITY = txtOpacity.Text
            '上コメ透過
            clsCommon.OPACITY_UP = cbOpacityUp.IsChecked
            'スクリーン
            clsCommon.OPACITY_SCREEN = cbOpacityScreen.IsChecked
            '透過方式
            clsCommon.USE_AERO_GLASS = rbAeroGlass.IsChecked
            ' When the layered option is chosen, both flags become False, which Window_Loaded maps
            ' back to the layered option.
            clsCommon.NO_TRANSPARENT = rbNoTransparent.IsChecked
            '-----
            'フレームレート
            clsCommon.FPS = txtFPS.Text
            'フレームレート表示
            clsCommon.FPS_DISPLAY = cbFPSDisplay.IsChecked
            'コメントグラフは必ず表示する
            clsCommon.COMMENT_GRAPH_ALWAYS_DISPLAY = cbCommentGraphAlwaysDisplay.IsChecked
            'フレームレートの算出方法
            If rbWPFDefault.IsChecked OrElse rbUseDwmFlush.IsChecked Then
                ' Either vsync option sets VSYNC, and USE_DWM_FLUSH alone tells the two apart.
                clsCommon.VSYNC = True
                'WPFのVSYNC以外にもうひとつのVSYNCを使用するか（排他）
                If rbUseDwmFlush.IsChecked Then
                    clsCommon.USE_DWM_FLUSH = True
                Else
                    clsCommon.USE_DWM_FLUSH = False
                End If
            Else
                clsCommon.VSYNC = False
                ' Fixed FPS clears USE_DWM_FLUSH as well, so a stale True is not saved with VSYNC
                ' False.
                clsCommon.USE_DWM_FLUSH = False
            End If
            'フォント
            clsCommon.FONT_NAME = cbFontList.SelectedItem.ToString
            'AAフォント
            clsCommon.AA_FONT_NAME = cbAAFontList.SelectedItem.ToString
            clsCommon.FONT_BOLD = cbBold.IsChecked
            clsCommon.FONT_ITALIC = cbItalic.IsChecked
            'フォント-大きさ
            clsCommon.FONT_SIZE_RATE = txtFontSizeRate.Text

            '初期表示色をランダムにする
            clsCommon.DEFAULT_COLOR_RANDOM = cbRandomDefaultColor.IsChecked

            '目的プロセス名
            clsCommon.TARGET_PROCESS_NAME = txtTargetProcessName.Text
            '目的ウインドウの外余白
            clsCommon.TARGET_TOP_MARGIN = txtTargetTopMargin.Text
            clsCommon.TARGET_BOTTOM_MARGIN = txtTargetBottomMargin.Text
            clsCommon.TARGET_LEFT_MARGIN = txtTargetLeftMargin.Text
            clsCommon.TARGET_RIGHT_MARGIN = txtTargetRightMargin.Text
            '棒読みちゃん連携
            clsCommon.BOUYOMICHAN_FOLDER = txtBouyomichanFolder.Text
            clsCommon.BOUYOMICHAN_WAIT_TIME = txtBouyomichanWaitTime.Text
            '縁取り／影
            If rbFuchi.IsChecked Then
                ' If neither option is checked, COMMENT_FUCHIDORI keeps its previous value.
                clsCommon.COMMENT_FUCHIDORI = True
            End If
            If rbShadow.IsChecked Then
                clsCommon.COMMENT_FUCHIDORI = False
            End If
            '縁取りの太さ
            clsCommon.COMMENT_FUCHI = txtFuchiWidth.Text
            '縁取りのボカシ
            clsCommon.COMMENT_FUCHI_BOKASHI = cbCommentFuchiBokashi.IsChecked
            '縁取りの色
            clsCommon.outlineColor = outlineColor
            'デフォルトの色
            clsCommon.defaultColor = defaultColor
            '背景色
            clsCommon.backgroundColor = backgroundColor

            ' The new values are already stored; this only tells the user they take effect after
            ' restarting.
            If prevVsync <> clsCommon.VSYNC OrElse prevUseDwmFlush <> clsCommon.USE_DWM_FLUSH Then
                MsgBox("フレームレートの変更は、アプリケーション再起動後に有効になります。", MsgBoxStyle.Information, "確認")
            End If

            ' The And expression is True only when both flags are unchanged, so the notice appears
            ' if either one differs.
            If (prevUseAeroGlass = clsCommon.USE_AERO_GLASS And prevNoTransparent = clsCommon.NO_TRANSPARENT) = False Then
                MsgBox("「透過方式」の変更は、アプリケーション再起動後に有効になります。", MsgBoxStyle.Information, "確認")
            End If

            'もし再生速度の変更があったら計算し直す
            If prevMySpeed <> clsCommon.MY_SPEED Then
                ' A speed change rebases timing. The current barValue becomes baseTimeCnt and the
                ' stopwatch restarts from zero, so time measured from now on starts at the current
                ' position.
                clsCommon.baseTimeCnt = clsCommon.barValue
                clsCommon.sw.Restart()
                ' When playback is paused, the stopwatch is stopped right after Restart and stays
                ' at zero until playback resumes.
                If clsCommon.bPlay = False Then clsCommon.sw.Stop()
            End If

            'recomputeが必要な変数をチェック
            If (prevMsgShowTime = clsCommon.MSG_SHOW_TIME And
                prevCommentRows = clsCommon.COMMENT_ROWS And
                prevBigSmallFactor = clsCommon.BIG_SMALL_FACTOR And
                prevFontName = clsCommon.FONT_NAME And
                prevBold = clsCommon.FONT_BOLD And
                prevItalic = clsCommon.FONT_ITALIC And
                prevFontSizeRate = clsCommon.FONT_SIZE_RATE) = False Then
                '以下のパラメータが変更された時は、コメント位置を計算し直す必要アリ
                fMain.recompute()
            Else
                '計算を省いて次へ
            End If

            'VSYNCかVSYNCでないかに変わったら、タイマーイベントを再設定
            fMain.setTimerInterval()

            ' The window closes only after recompute (run when any layout-related value differs
            ' from its snapshot) and setTimerInterval. An exception in either goes to the Catch
            ' and leaves the window open, with the settings already written.
            Me.Close()

        Catch ex As Exception
            ' Catches conversion failures from the validation pass and any other exception raised
            ' later in the handler.
            MsgBox("入力値が正しくありません。", MsgBoxStyle.Critical, "エラー")
        End Try

    End Sub

    ''' <summary>
    ''' VSYNCにチェックが入った時の処理
    ''' </summary>
    Private Sub cbVSync_Checked(sender As Object, e As RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' 縁取りの色-変更ボタンがクリックされた時の処理
    ''' </summary>
    Private Sub btnOutlineColor_Click(sender As Object, e As RoutedEventArgs) Handles btnOutlineColor.Click
        ' The picker is a WinForms dialog, so colours are converted between System.Drawing.Color
        ' and the WPF Color type.
        Dim col As System.Drawing.Color
        Dim colorDlg As New System.Windows.Forms.ColorDialog
        ' Alpha is forced to 255 on the way in and on the way out, so any transparency in the
        ' stored colour is dropped.
        colorDlg.Color = System.Drawing.Color.FromArgb(255, outlineColor.R, outlineColor.G, outlineColor.B)
        If colorDlg.ShowDialog() = Forms.DialogResult.OK Then
            col = colorDlg.Color
            ' The field and the preview change only when the dialog returns OK; cancelling the
            ' dialog keeps the previous colour.
            outlineColor = Color.FromArgb(255, col.R, col.G, col.B)
            lblOutlineColor.Background = New SolidColorBrush(outlineColor)
        End If
    End Sub

    ''' <summary>
    ''' デフォルトの色-変更ボタンがクリックされた時の処理
    ''' </summary>
    Private Sub btnDefaultColor_Click(sender As Object, e As RoutedEventArgs) Handles btnDefaultColor.Click
        Dim col As System.Drawing.Color
        Dim colorDlg As New System.Windows.Forms.ColorDialog
        ' Uses the same conversion as the outline colour picker, with alpha forced to 255 in both
        ' directions.
        colorDlg.Color = System.Drawing.Color.FromArgb(255, defaultColor.R, defaultColor.G, defaultColor.B)
        If colorDlg.ShowDialog() = Forms.DialogResult.OK Then
            col = colorDlg.Color
            ' Only the working copy changes here; clsCommon.defaultColor is updated in
            ' btnOK_Click.
            defaultColor = Color.FromArgb(255, col.R, col.G, col.B)
            lblDefaultColor.Background = New SolidColorBrush(defaultColor)
        End If
    End Sub

    ''' <summary>
    ''' 縁取りが選択された時の処理
    ''' </summary>
    Private Sub rbFuchi_Checked(sender As Object, e As RoutedEventArgs) Handles rbFuchi.Checked
        ' The Checked event can also fire when Window_Loaded sets the option, and the IsChecked
        ' test limits the caption change to the checked state.
        If rbFuchi.IsChecked Then
            lblColorCaption.Content = "縁取りの色"
            lblThickness.Content = "縁取りの太さ"
        End If
    End Sub

    ''' <summary>
    ''' 影が選択された時の処理
    ''' </summary>
    Private Sub rbShadow_Checked(sender As Object, e As RoutedEventArgs) Handles rbShadow.Checked
        ' The captions name the same two settings in shadow terms, since COMMENT_FUCHI is saved
        ' from the same box in both modes.
        If rbShadow.IsChecked Then
            lblColorCaption.Content = "影の色"
            lblThickness.Content = "影のぼかし度"
        End If
    End Sub

    ''' <summary>
    ''' 背景色-変更ボタンがクリックされた時の処理
    ''' </summary>
    Private Sub btnBackgroundColor_Click(sender As Object, e As RoutedEventArgs) Handles btnBackgroundColor.Click
        Dim col As System.Drawing.Color
        Dim colorDlg As New System.Windows.Forms.ColorDialog
        ' Uses the same conversion as the other colour pickers, with alpha forced to 255 in both
        ' directions.
        colorDlg.Color = System.Drawing.Color.FromArgb(255, backgroundColor.R, backgroundColor.G, backgroundColor.B)
        If colorDlg.ShowDialog() = Forms.DialogResult.OK Then
            col = colorDlg.Color
            ' Stored only in the working copy until OK writes it to clsCommon.backgroundColor.
            backgroundColor = Color.FromArgb(255, col.R, col.G, col.B)
            lblBackgroundColor.Background = New SolidColorBrush(backgroundColor)
        End If
    End Sub

    ''' <summary>
    ''' 参照ボタンがクリックされた時の処理
    ''' </summary>
    Private Sub btnBrowse_Click(sender As Object, e As RoutedEventArgs) Handles btnBrowse.Click
        Dim fbd As New Forms.FolderBrowserDialog()
        fbd.Description = "BouyomiChan.exeのあるフォルダを指定してください。"
        fbd.RootFolder = System.Environment.SpecialFolder.Desktop
        ' Preselects the folder currently typed in the box, so the dialog opens where the user
        ' left it.
        fbd.SelectedPath = txtBouyomichanFolder.Text
        ' The new-folder button is hidden because the user is meant to pick a folder that already
        ' holds the executable.
        fbd.ShowNewFolderButton = False
        If fbd.ShowDialog() Then
            ' Only the text box is updated here; the folder reaches clsCommon.BOUYOMICHAN_FOLDER
            ' when OK is pressed.
            txtBouyomichanFolder.Text = fbd.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' コメノミアプリのURLをクリックされた時の処理
    ''' </summary>
    Private Sub lblUrl_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles lblUrl.MouseLeftButtonDown
        Process.Start("http://app-site.example/commenomi/")
    End Sub
End Class
