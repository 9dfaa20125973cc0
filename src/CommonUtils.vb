' Shared module state and general helpers for the program's forms. It holds global string-holder
' fields, constants, fixed-size record and text arrays, Win32 and shell declarations, and small
' routines that launch programs, split pasted text, edit text boxes, clear folder attributes, read
' file times, position forms and paint gradients. All of it is module-level, so the arrays, flags
' and the single Process object kept by a_AppOtr are shared by every caller. a_ClpAryRow splits on
' CrLf and a_ClpAryCol on Tab, and both return 1-based arrays, so rows and then cells can be taken
' apart in turn. The form-placement helpers size against the area reported by a_ScreenSiz, and the
' gradient helpers all pass through a_GradDsp, which disposes the Graphics it is given.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Partial Public Module CommonUtils
#Region "AppStr"
    ''' <summary>
    ''' Each of these holders is one module-level field, so every caller reads and writes the same
    ''' instance.
    ''' </summary>
    Public o0App As AppStr
#End Region
#Region "Upx2Str"
    Public ProgramStringsInstance As Upx2Str
#End Region
#Region "InpStr"
    Public InputStringsInstance As InpStr
#End Region
#Region "MsbStr"
    Public MessageStringsInstance As MsbStr
#End Region
#Region "PwdStr"
    Public PasswordStringsInstance As PwdStr
#End Region

    '===================================================================================================
    '-- 定数 ---------------------------------------------------------------------------------------------
    '-- 文字列 -------------------------------------------------------------------------------------------
    Public Const NullText As String = "NULL"                    'NULL日付
    Public Const ExecutableName As String = "upx2.exe"          '自exe名
    Public Const ClpExtension As String = ".clp"                'clpファイル拡張子
    Public Const ExcExtension As String = ".exc"                'エクセルファイル拡張子
    Public Const GrpExtension As String = ".grp"                'グループファイル拡張子
    Public Const HelpExtension As String = ".chm"               'ヘルプファイル拡張子
    Public Const LclExtension As String = ".lcl"                'ローカルファイル拡張子
    Public Const MdbExtension As String = ".mdb"                'アクセスファイル拡張子
    Public Const MdeExtension As String = ".mde"                'アクセスファイル拡張子
    Public Const MdxExtension As String = ".mdx"                'アクセスファイル拡張子
    Public Const MesExtension As String = ".mes"                'キー拡張子
    Public Const PatternExtension As String = ".ptn"            'ptnファイル拡張子
    Public Const z0ExtZip As String = ".zip"                    'zipファイル拡張子
    Public Const z0FilHedZip As String = "zip"
    Public Const z0FilLenZip As Integer = 9
    Public Const z0FilMdbSet As String = "000"
    Public Const z0FilMidTpl As String = "tpl"
    Public Const RecommendBackupFile As String = "RcmBak.dat"   '機密自動バックアップファイル
    Public Const DataFileName As String = "upx2.dat"            '自データ名
    Public Const z0FlgFalse As String = "False"                 'フラグfalse
    Public Const z0FlgTrue As String = "True"                   'フラグtrue
    Public Const DefaultFontName As String = "ＭＳ Ｐゴシック"   'フォント名
    Public Const DefaultFontSize As Single = 10.0F
    ''' <summary>
    ''' Default folder for a_DelTmp when no path is passed.
    ''' </summary>
    Public Const TempFolderPath As String = "C:\ProgramWaTmp\"  'フォルダー
    Public Const AltTempFolderPath As String = "C:\ProgramWxTmp\" 'フォルダー
    Public Const ArchiveFolderName As String = "TmpUpx\"        'フォルダー
    ''' <summary>
    ''' Used as ScaleForm's dMag, 0.95 of a 1920-pixel-wide area gives a width of 1824.
    ''' </summary>
    Public Const FormMagnification As Double = 0.95
    Public Const DefaultId As String = "1000000000000000"       '未来文字
    Public Const DecimalPlaces0 As String = "小数桁0"
    Public Const DecimalPlaces1 As String = "小数桁1"
    Public Const DecimalPlaces2 As String = "小数桁2"
    Public Const DecimalPlaces3 As String = "小数桁3"
    Public Const DecimalPlaces4 As String = "小数桁4"
    ''' <summary>
    ''' Row separator used by a_ClpAryRow.
    ''' </summary>
    Public Const CrLf As String = ControlChars.CrLf             '改行
    ''' <summary>
    ''' Cell separator used by a_ClpAryCol.
    ''' </summary>
    Public Const z0NulTab As String = ControlChars.Tab          'タブ
    Public Const z0NulTab2 As String = ControlChars.Tab & ControlChars.Tab 'タブtab
    Public Const z0NulTab3 As String = ControlChars.Tab & ControlChars.Tab & ControlChars.Tab 'タブtabtab
    Public Const PasswordKeyword As String = "pwd"              'パスワードヘッダー
    Public Const z0PgeErr As String = "ページが見つかりません！"
    '-- パスワード --------------------------------------------------------------------------------------
    Public Const z0PwdKey As String = "YOUR_PASSWORD_KEY"       'キー記録パスワード
    Public Const z0PwdKey2 As String = "YOUR_PASSWORD_KEY2"     '代用
    ''' <summary>
    ''' ShowHiddenGroup compares the InputBox entry with this text and shows its group box only on
    ''' an exact match.
    ''' </summary>
    Public Const SystemPassword As String = "YOUR_SYSTEM_PASSWORD"
    '-- 数値 ---------------------------------------------------------------------------------------------
    Public Const SampleFormHeight As Integer = 1000             '基準フォーム最小高さ
    Public Const SampleFormWidth As Integer = 1800              '基準フォーム最小幅
    Public Const z0Gap As Integer = 1                           '隙間
    Public Const z0Len60 As Integer = 60                        '長さ
    Public Const z0Len100 As Integer = 100                      '長さ
    Public Const z0Len120 As Integer = 120                      '長さ
    Public Const z0Len160 As Integer = 160                      '長さ
    Public Const z0Len240 As Integer = 240                      '長さ
    Public Const z0Len480 As Integer = 480                      '長さ
    Public Const Margin As Integer = 3
    Public Const z0MinCol As Integer = 30                       'クリックからドラック時の最小値
    Public Const z0MinRow As Integer = 15                       'クリックからドラック時の最小値
    Public Const MaxClassCount As Integer = 99                  '最大クラス
    ''' <summary>
    ''' Used as the upper bound of GroupRecords, so that array has 1000 elements, indices 0 to 999.
    ''' </summary>
    Public Const MaxGroupCount As Integer = 999                 '最大グループ
    Public Const MaxPatternSize As Integer = 999                '最大登録パターン数
    Public Const MaxUserSize As Integer = 999                   '最大登録ユーザー数


    '===================================================================================================
    '-- グループ -----------------------------------------------------------------------------------------
    '行Ａ
    Public GroupRecords(MaxGroupCount) As GrpStr

    Public Const z0GrpColClaC As Integer = 1
    Public Const z0GrpColClaN As Integer = 2
    Public Const z0GrpColGrpN As Integer = 3
    Public Const z0GrpColFilS As Integer = 4
    Public Const z0GrpColExt As Integer = 5
    Public ClipboardGroupClass As String = ""               '貼付クラスコード
    Public ClipboardGroupName As String = ""                '貼付グループ名
    '-----------------------------------------------------------------------------------------------------
    '１Ｄ－配列
    Public DummyFlags() As Boolean
    Public DummyNumbers() As Integer
    Public LinkNumbers() As Integer
    ''' <summary>
    ''' MaxClassCount is the upper bound, so this array has 100 slots, indices 0 to 99.
    ''' </summary>
    Public ClassTexts(MaxClassCount) As String
    Public DummyTexts() As String
    Public LinkTexts() As String
    Public SavedPayTexts() As String '店コード店名の配列
    Public q0XsvPaySubA() As String '店コード店名の配列
    '-----------------------------------------------------------------------------------------------------
    'API
    Public Declare Sub GetSystemTime Lib "kernel32.dll" (ByRef lpSytemTime As SYSTEMTIME)
    Public Declare Function CancelWaitableTimer Lib "kernel32" (ByVal hTimer As Integer) As Boolean
    ''' <summary>
    ''' Declared without a character-set modifier, so strings are marshalled as ANSI, matching the
    ''' A-suffixed entry point; the same holds for the other Alias ...A declarations here.
    ''' </summary>
    Public Declare Function CreateWaitableTimer Lib "kernel32" Alias "CreateWaitableTimerA" (ByVal lpSemaphoreAttributes As Integer, ByVal bManualReset As Boolean, ByVal lpName As String) As Integer
    Public Declare Function EnableWindow Lib "user32.dll" (ByVal hWnd As Integer, ByVal bEnable As Boolean) As Integer
    Public Declare Function ExitWindowsEx Lib "user32.dll" (ByVal uFlags As Integer, ByVal dwReserved As Integer) As Integer
    Public Declare Function FindWindow Lib "user32.dll" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Public Declare Function FindWindowEx Lib "user32.dll" Alias "FindWindowExA" (ByVal hwndParent As Integer, ByVal hwndChildAfter As Integer, ByVal lpszClass As String, ByVal lpszWindow As String) As Integer
    Public Declare Function GetCurrentThreadId Lib "kernel32.dll" () As Integer
    Public Declare Function IsWindowVisible Lib "user32.dll" (ByVal hwnd As Integer) As Integer
    Public Declare Function LocalFileTimeToFileTime Lib "kernel32.dll" (ByRef lpLocalFileTime As FILETIME, ByRef lpFileTime As FILETIME) As Integer
    Public Declare Function PostMessage Lib "user32.dll" Alias "PostMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Public Declare Function ReleaseCapture Lib "user32" () As Long
    Public Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal MSG As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    ''' <summary>
    ''' Same SendMessageA entry point as SendMessage, but lParam is marshalled as a string pointer,
    ''' for messages whose lParam carries text.
    ''' </summary>
    Public Declare Function SendMessageSTRING Lib "user32.dll" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer
    ''' <summary>
    ''' lpDueTime is ByRef, so the FILETIME is passed by address; under the Win32 contract a
    ''' positive value is an absolute UTC time and a negative one a relative interval in
    ''' 100-nanosecond units.
    ''' </summary>
    Public Declare Function SetWaitableTimer Lib "kernel32" (ByVal hTimer As Integer, ByRef lpDueTime As FILETIME, ByVal lPeriod As Integer, ByVal pfnCompletionRoutine As Integer, ByVal lpArgToCompletionRoutine As Integer, ByVal fResume As Boolean) As Integer
    Public Declare Function SetWindowPos Lib "user32.dll" (ByVal hWnd As Integer, ByVal hWndInertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer) As Integer
    Public Declare Function ShowWindow Lib "user32.dll" (ByVal hWnd As Integer, ByVal nCmdShow As Integer) As Integer
    Public Declare Function SystemTimeToFileTime Lib "kernel32.dll" (ByRef lpSystemTime As SYSTEMTIME, ByRef lpFileTime As FILETIME) As Integer
    Public Declare Function WNetAddConnection Lib "mpr.dll" Alias "WNetAddConnectionA" (ByVal lpRemoteName As String, ByVal lpPassword As String, ByVal lpLocalName As String) As Integer
    Public Declare Function WNetCancelConnection Lib "mpr.dll" Alias "WNetCancelConnectionA" (ByVal lpName As String, ByVal fForce As Boolean) As Integer
    Private Declare Function SHGetFileInfo Lib "shell32.dll" (ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr
    ''' <summary>
    ''' The caller must give the StringBuilder enough capacity for the path the shell writes into
    ''' it; under the Win32 contract a result above 32 means success and lower values are error
    ''' codes.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="FindExecutable")>
    Public Function FindExecutable(ByVal lpFile As String, ByVal lpDirectory As String, ByVal lpResult As StringBuilder) As Integer
    End Function
    '-----------------------------------------------------------------------------------------------------
    '１Ｄ－
    Public DummyFlag As Boolean = False
    Public b0EnableSsl As Object = False
    Public EventEnabled As Boolean = True
    Public LinkFlag As Boolean = False
    Public b0Passive As Boolean = True
    Public DummyNumber As Integer = 0
    Public LinkNumber As Integer = 0
    Public n0XsvPayS As Integer = 0
    Public DummyText As String = ""
    Public LinkText As String = ""
    Public q0Msg As String = ""                                                 'メッセージ格納変数
    Public q0Ttl As String = ""                                                 'タイトル格納変数

    ''' <summary>
    ''' Brings this process's window to the foreground through AppActivate with the process id, then
    ''' releases the Process handle.
    ''' </summary>
    Public Sub a_AppMyFoc()
        'フォーカス
        Dim oPrc As Diagnostics.Process = Diagnostics.Process.GetCurrentProcess()
        AppActivate(oPrc.Id)
        oPrc.Close()
        oPrc.Dispose()
    End Sub

    'アプリケーション起動終了
    Public Sub a_AppOtr(ByVal nKnd As Integer, ByVal qApp As String)
        ' Static, so one Process object persists across calls: nKnd 1 starts qApp on it, 2 kills
        ' what it started, and any other value closes it and puts a fresh object in its place for
        ' the next start.
        Static ShellProcess As New Diagnostics.Process
        ' Failures, such as Kill with no running process or a qApp that cannot be started, fall
        ' into the empty Catch and are dropped.
        Try
            Select Case nKnd
                Case 1
                    'アプリケーション起動
                    ShellProcess.StartInfo.FileName = qApp
                    ShellProcess.Start()
                Case 2
                    'CMD 等
                    'プロセス中断
                    ShellProcess.Kill()
                ' After Close and Dispose, a new object serves later calls.
                Case Else
                    'プロセスクローズ
                    ShellProcess.Close()
                    ShellProcess.Dispose()
                    ShellProcess = New Diagnostics.Process
            End Select
        Catch ex As Exception
        End Try
    End Sub
    'クリップボード → 配列（その１：列）
    Public Sub a_ClpAryCol(ByVal qClp As String, ByRef nRetDatS As Integer, ByRef qRetDatA() As String)
        Dim qCln() As String = Nothing
        Dim n0Loop As Integer = 0               'ループ
        Try
            ' Split keeps empty cells: "a", Tab, Tab, "b" gives three items with an empty middle
            ' one, and an empty qClp still gives one empty item.
            qCln = Split(qClp, z0NulTab)
            nRetDatS = qCln.Length()
            ' Results are 1-based: for "a" Tab "b" Tab "c", nRetDatS is 3, the array bound is 4,
            ' the items sit at 1 to 3, and slots 0 and 4 stay Nothing.
            ReDim qRetDatA(qCln.Length() + 1)
            For Each qCln1 As String In qCln
                n0Loop += 1
                qRetDatA(n0Loop) = qCln1
            Next
        Catch oEx As Exception
            ' -1 marks failure; a successful split always reports at least 1.
            nRetDatS = -1
        End Try
    End Sub
    'クリップボード → 配列（その２：行）
    Public Sub a_ClpAryRow(ByVal qClp As String, ByRef nRetDatS As Integer, ByRef qRetDatA() As String)
        Dim q0Rowz() As String = Nothing
        Dim n0Loop As Integer = 0               'ループ
        Try
            ' Only the CrLf pair splits rows, so a lone CR or LF stays inside a row, and a
            ' trailing CrLf adds an empty last row: "x" CrLf "y" CrLf gives nRetDatS 3.
            q0Rowz = Split(qClp, CrLf)
            nRetDatS = q0Rowz.Length()
            ' Same 1-based layout as a_ClpAryCol: rows at 1 to nRetDatS, with slots 0 and nRetDatS
            ' + 1 left Nothing.
            ReDim qRetDatA(q0Rowz.Length() + 1)
            For Each qRow1 As String In q0Rowz
                n0Loop += 1
                qRetDatA(n0Loop) = qRow1
            Next
        Catch oEx As Exception
            nRetDatS = -1
        End Try
    End Sub
    'コントロール開く
    Public Sub a_ControlePanel(ByVal qKnd As String)
        ' The code is matched in lower case, so "CTL" and "ctl" both open the Control Panel, and
        ' an unknown code does nothing; each case hands a .cpl file, or control.exe with an
        ' argument, to Process.Start.
        Select Case qKnd.ToLower()
            Case "ara" '地域と言語のオプション
                System.Diagnostics.Process.Start("intl.cpl")
            Case "ctl" 'コントロール パネル
                System.Diagnostics.Process.Start("control.exe")
            Case "dte" '日付と時刻
                System.Diagnostics.Process.Start("timedate.cpl")
            Case "fnt" 'フォント
                System.Diagnostics.Process.Start("control.exe", "fonts")
            Case "gme" 'ゲーム コント ローラー
                System.Diagnostics.Process.Start("joy.cpl")
            Case "hrd" 'ハードウェア
                System.Diagnostics.Process.Start("hdwwiz.cpl")
            Case "int" 'インターネット オプション
                System.Diagnostics.Process.Start("inetcpl.cpl")
            Case "kbd" 'キーボード
                System.Diagnostics.Process.Start("control.exe", "main.cpl @1")
            Case "mon" 'ディスプレイ
                System.Diagnostics.Process.Start("desk.cpl")
            Case "mou" 'マウス
                System.Diagnostics.Process.Start("main.cpl")
            Case "net" 'ネットワーク接続
                System.Diagnostics.Process.Start("ncpa.cpl")
            Case "prg" 'プログラムの追加と削除
                System.Diagnostics.Process.Start("appwiz.cpl")
            Case "prt" 'プリンタ
                System.Diagnostics.Process.Start("control.exe", "printers")
            Case "pwr" '電源オプション
                System.Diagnostics.Process.Start("powercfg.cpl")
            Case "sou" 'サウンドとオーディオデバイス
                System.Diagnostics.Process.Start("mmsys.cpl")
            Case "sys" 'システム
                System.Diagnostics.Process.Start("sysdm.cpl")
            Case "tel" '電話とモデム
                System.Diagnostics.Process.Start("telephon.cpl")
        End Select
    End Sub
    'デバッグ
    Public Sub a_Debug(ByVal qOut As String)
    End Sub
    ''' <summary>
    ''' qFolDel defaults to TempFolderPath and is passed to b_FolDel unchanged.
    ''' </summary>
    Public Sub a_DelTmp(Optional ByVal qFolDel As String = TempFolderPath)
        Try
            ' The folder is deleted only when it exists, and any error is swallowed.
            If My.Computer.FileSystem.DirectoryExists(qFolDel) Then
                DummyFlag = b_FolDel(qFolDel, 0, "")
            End If
        Catch oEx As Exception
        End Try
    End Sub
    Public Sub a_DivRGB(ByVal oClr As System.Drawing.Color, ByRef nRetRed As Integer, ByRef nRetGreen As Integer, ByRef nRetBlue As Integer)
        Dim nClr As Integer = 0
        ' ToOle packs red into the low byte, green into the next and blue into the third, so
        ' Color.FromArgb(10, 20, 30) becomes 1971210, and 1971210 Mod 256 gives red 10.
        nClr = ColorTranslator.ToOle(oClr)

        nRetRed = nClr Mod 256
        ' \ binds tighter than Mod, so this is (nClr \ 256) Mod 256: 1971210 \ 256 = 7700, and
        ' 7700 Mod 256 = 20.
        nRetGreen = nClr \ 256 Mod 256
        ' 1971210 \ 65536 = 30, and 30 Mod 256 gives blue 30.
        nRetBlue = nClr \ 256 \ 256 Mod 256
    End Sub
    Public Sub a_DoEvents()
        System.Windows.Forms.Application.DoEvents()
    End Sub
    'ブラウザー表示されるまで待つ
    Public Sub a_DoEventsBrw(ByVal oBrw As WebBrowser)
        ' There is no timeout: the loop pumps messages until the document reports Complete, so
        ' other event handlers can run before this call returns.
        Do Until oBrw.ReadyState = WebBrowserReadyState.Complete
            System.Windows.Forms.Application.DoEvents()
        Loop
    End Sub
    'テキストボックス選択文字列選択 
    Public Sub a_EdtTxtAll(ByRef oTxt As System.Windows.Forms.TextBox)
        'すべて選択
        oTxt.SelectAll()
    End Sub
    'テキストボックス選択文字列コピー
    Public Sub a_EdtTxtCopy(ByRef oTxt As System.Windows.Forms.TextBox)
        ' Copy runs only with a non-empty selection, so the clipboard is left untouched when
        ' nothing is selected.
        If oTxt.SelectedText <> "" Then
            oTxt.Copy()
        End If
    End Sub
    'テキストボックス選択文字列切取り
    Public Sub a_EdtTxtCut(ByRef oTxt As System.Windows.Forms.TextBox)
        ' Cut is likewise skipped without a selection, which leaves both the text and the
        ' clipboard unchanged.
        If oTxt.SelectedText <> "" Then
            oTxt.Cut()
        End If
    End Sub
    'テキストボックス貼付け
    Public Sub a_EdtTxtPaste(ByRef oTxt As System.Windows.Forms.TextBox)
        ' Paste is tried only when the clipboard holds text, so other data types never reach the
        ' text box.
        If My.Computer.Clipboard.GetDataObject.GetDataPresent(DataFormats.Text) Then
            oTxt.Paste()
        End If
    End Sub
    'ステータス切替処理
    Public Sub a_EdtStatus(ByRef oTxt As System.Windows.Forms.TextBox, ByRef oMnuUndo As System.Windows.Forms.ToolStripMenuItem, ByRef oMnuCut As System.Windows.Forms.ToolStripMenuItem, ByRef oMnuCopy As System.Windows.Forms.ToolStripMenuItem, ByRef oMnuPaste As System.Windows.Forms.ToolStripMenuItem)
        ' Each menu item mirrors the text box at this moment: Undo follows CanUndo, Cut and Copy
        ' need at least one selected character, and Paste needs text on the clipboard. The states
        ' are a snapshot and go stale when the selection or the clipboard changes.
        oMnuUndo.Enabled = oTxt.CanUndo
        If oTxt.SelectionLength > 0 Then
            oMnuCut.Enabled = True
            oMnuCopy.Enabled = True
        Else
            oMnuCut.Enabled = False
            oMnuCopy.Enabled = False
        End If
        oMnuPaste.Enabled = (My.Computer.Clipboard.GetDataObject.GetDataPresent(DataFormats.Text))
    End Sub
    'テキストボックス元に戻す
    Public Sub a_EdtTxtUndo(ByRef oTxt As System.Windows.Forms.TextBox)
        oTxt.Undo()
    End Sub
    'ディレクトリーの読み取り専用の解除
    Public Sub ClearReadOnlyAttributes(ByVal oDI As DirectoryInfo)
        ' Each recursive call has its own Try, so a failure inside one subfolder is dropped there
        ' and its siblings are still processed, while a failure at this level skips the rest of
        ' this level.
        Try
            If (oDI.Attributes And FileAttributes.ReadOnly) = _
                FileAttributes.ReadOnly Then
                '読み取り専用属性があれば、外す 
                oDI.Attributes = FileAttributes.Normal
            End If

            Dim aryFi As FileInfo
            Dim aryFis As FileInfo() = oDI.GetFiles()
            ' Assigning Normal replaces every attribute, so Hidden, System and Archive are cleared
            ' along with ReadOnly, here and for the folder itself.
            For Each aryFi In aryFis
                If (aryFi.Attributes And FileAttributes.ReadOnly) = _
                    FileAttributes.ReadOnly Then
                    'ファイルの読み取り専用属性を消す 
                    aryFi.Attributes = FileAttributes.Normal
                End If
            Next aryFi

            'サブディレクトリーを再帰で呼び出し 
            Dim aryDi As DirectoryInfo
            For Each aryDi In oDI.GetDirectories()
                ClearReadOnlyAttributes(aryDi)
            Next aryDi
        Catch oEx As Exception
        End Try
    End Sub
    'ファイル日時の取得
    Public Sub GetFileDateTime(ByVal nKnd As Integer, ByVal qPthFil As String _
            , ByRef qRetDte As String, ByRef qRetTme As String)
        Dim b0Dah As Boolean = False
        ' The routine goes on only when b_Dir1 returns True and sets b0Dah to True; otherwise
        ' qRetDte and qRetTme keep whatever the caller passed in.
        If Not b_Dir1(qPthFil, b0Dah, 0, "") Then
            Exit Sub
        End If
        If b0Dah = True Then
            Dim oDte As DateTime = Nothing
            ' nKnd 2 reads the creation time, 3 the last access time, and any other value the last
            ' write time.
            Select Case nKnd
                Case 2 'ファイル作成年月日
                    oDte = System.IO.File.GetCreationTime(qPthFil)
                Case 3
                    oDte = System.IO.File.GetLastAccessTime(qPthFil)
                Case Else
                    'ファイル更新年月日
                    oDte = System.IO.File.GetLastWriteTime(qPthFil)
            End Select
            ' A Date is assigned to a String here, so it is converted in the current culture's
            ' date format, with no time part.
            qRetDte = oDte.Date                                 '年月日
            ' TimeSpan.ToString gives text such as 14:05:09.1234567, whose first 8 characters are
            ' the hh:mm:ss part.
            qRetTme = q_StrLft(oDte.TimeOfDay.ToString(), 8, 0) '時間
        End If
    End Sub
    'フォルダー削除＆作成
    Public Sub a_FolDelMak(ByVal qFol As String)
        ' Deleting first means the folder is recreated empty, with a short a_Sleep between the two
        ' steps.
        DummyFlag = b_FolDel(qFol, 0, "")
        a_Sleep(0.1)
        DummyFlag = CreateFolder(qFol, 0, "")
    End Sub
    'フォームセンタリング 
    Public Sub CenterForm(ByVal oFrm As System.Windows.Forms.Form, _
                                        Optional ByVal bFront As Boolean = False)
        ' Centres the form within the size from a_ScreenSiz: a 1920 by 1040 area and an 800 by 600
        ' form give Left 560 and Top 220, and a form larger than the area is pinned to 0 rather
        ' than going negative.
        Dim nWid As Integer = 0
        Dim nHei As Integer = 0

        '画面表示可能領域を取得し、幅と高さを求める
        a_ScreenSiz(1, nWid, nHei)

        '自フォームの位置に合わせる
        Dim oTgt As Form = oFrm

        '左右センタリング
        oTgt.Left = (nWid - oTgt.Width) \ 2
        '上下センタリング
        oTgt.Top = (nHei - oTgt.Height) \ 2
        '位置が左上隅より-の場合は 0 に
        If oTgt.Left < 0 Then oTgt.Left = 0
        '位置が左上隅より-の場合は 0 に
        If oTgt.Top < 0 Then oTgt.Top = 0
        ' TopMost is only set here, never cleared, so a form stays on top after any call with
        ' bFront True.
        If bFront = True Then
            oTgt.TopMost = True
        End If
        oTgt.Refresh()
        oTgt = Nothing
    End Sub
    'フォーム倍率
    Public Sub ScaleForm(ByVal oFrm As System.Windows.Forms.Form, _
    ByVal dMag As Double, _
    Optional ByRef nDirection As Integer = 0)
        Dim nWid As Integer = 0
        Dim nHei As Integer = 0

        '画面表示可能領域を取得し、幅と高さを求める
        a_ScreenSiz(1, nWid, nHei)

        '自フォームの位置に合わせる
        Dim oTgt As Form = oFrm

        '幅指定の時・高さ自動
        Select Case nDirection
            ' nDirection 0 scales both sides, 1 only the width, 2 only the height, and any other
            ' value leaves the form as it is; the parameter is ByRef but is never written.
            Case 0, 1
                'データパネルタイトル枠の幅を変更し、左右センタリング
                oTgt.Width = ParseInt((nWid * dMag).ToString())
                oTgt.Left = (nWid - oTgt.Width) \ 2
        End Select
        '幅自動・高さ指定の時
        Select Case nDirection
            Case 0, 2
                'データパネルタイトル枠の高さを変更し、上下センタリング
                oTgt.Height = ParseInt((nHei * dMag).ToString())
                oTgt.Top = (nHei - oTgt.Height) \ 2
        End Select
        oTgt = Nothing
    End Sub
    'フォーム非表示(初期処理)
    Public Sub MoveFormOffscreen(ByVal oFrm As System.Windows.Forms.Form, ByVal bHid As Boolean)
        Dim nWid As Integer = 0
        Dim nHei As Integer = 0

        ' Placing the form at minus the full width and height moves its top-left corner one whole
        ' area up and left, so a form no larger than that area is out of view; bHid also hides it.
        a_ScreenSiz(1, nWid, nHei)
        '自フォームの位置に合わせる
        Dim oTgt As Form = oFrm
        '-1倍
        oTgt.Left = nWid * -1
        '-1倍
        oTgt.Top = nHei * -1
        If bHid Then
            oTgt.Hide()
        End If
        oTgt = Nothing
    End Sub
    '非表示グループを表示
    Public Sub ShowHiddenGroup(ByVal oGrp As GroupBox)
        Dim oSft As Boolean = Nothing
        Dim oCtl As Boolean = Nothing
        Dim oAlt As Boolean = Nothing

        Try
            ' ReadModifierKeys must report Shift, Ctrl and Alt all held before the prompt appears.
            ReadModifierKeys(oSft, oCtl, oAlt)
            If oSft Then
                If oCtl = True Then
                    If oAlt = True Then
                        Dim oY As String = InputBox("input!", "system")
                        ' Only an exact match with SystemPassword makes the group box visible; any
                        ' exception along the way is dropped and the box keeps its current state.
                        If oY = SystemPassword Then
                            oGrp.Visible = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    'パディング
    Public Sub a_FrmPadding(ByRef oFrm As Form, ByVal nPadding As Integer)
        ' Applies the same padding to all four sides.
        oFrm.Padding = New Padding(nPadding)
    End Sub
    'グラデーション表示
    Public Sub a_GradDsp(ByRef oGra As Graphics, ByVal oClr1 As System.Drawing.Color, ByVal oClr2 As System.Drawing.Color, ByVal nMod As Integer)
        Dim oDir As Drawing2D.LinearGradientMode = Nothing
        Dim oBrs As Drawing2D.LinearGradientBrush = Nothing
        Select Case nMod
            Case 2
                '上→下
                oDir = Drawing2D.LinearGradientMode.Vertical
            Case 3
                '右上→左下
                oDir = Drawing2D.LinearGradientMode.BackwardDiagonal
            Case 4
                '左上→右下
                oDir = Drawing2D.LinearGradientMode.ForwardDiagonal
            Case Else
                '左→右
                oDir = Drawing2D.LinearGradientMode.Horizontal
        End Select
        ' The brush and the fill both use VisibleClipBounds, so the gradient spans exactly the
        ' area that can currently be drawn on.
        oBrs = New Drawing2D.LinearGradientBrush(oGra.VisibleClipBounds, oClr1, oClr2, oDir)
        oGra.FillRectangle(oBrs, oGra.VisibleClipBounds)
        oBrs.Dispose()
        ' The Graphics passed in is disposed here, so the caller cannot draw with it after this
        ' call.
        oGra.Dispose()
    End Sub
    'フォームグラデーション表示
    Public Sub a_GradFrm(ByRef oFrm As System.Windows.Forms.Form, ByVal oClr1 As System.Drawing.Color, ByVal oClr2 As System.Drawing.Color, ByVal nMod As Integer)
        ' CreateGraphics draws onto the window outside the Paint cycle, so the gradient is lost
        ' when the form next repaints and must be drawn again then.
        Dim oGra As Graphics = oFrm.CreateGraphics()
        a_GradDsp(oGra, oClr1, oClr2, nMod)
        oGra.Dispose()
    End Sub
    'パネルグラデーション表示
    Public Sub a_GradPnl(ByRef oPnl As System.Windows.Forms.Panel, ByVal oClr1 As System.Drawing.Color, ByVal oClr2 As System.Drawing.Color, ByVal nMod As Integer)
        ' Works like a_GradFrm, but on the panel's surface.
        Dim oGra As Graphics = oPnl.CreateGraphics()
        a_GradDsp(oGra, oClr1, oClr2, nMod)
        oGra.Dispose()
    End Sub

End Module
