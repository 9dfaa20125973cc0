Partial Module CommonUtils

    '─────────────────────────────────────
    '　バージョン情報を表示する（共通）
    '─────────────────────────────────────
    Public Sub ShowVersionInfo(ByVal qAppNme As String, ByVal qAppVer As String)

        ' Shows the version dialog only when Shift, Ctrl and Alt are all held at the moment of the
        ' call, and otherwise returns without a message. The text and title go through the
        ' module-level q0Msg and q0Ttl. The date comes from the file named by q_AppPthFil.
        Dim bSht As Boolean
        Dim bCtl As Boolean
        Dim bAlt As Boolean
        Dim sInVer As Decimal
        Dim qInsDat As String
        Dim qOsVer As String

        bSht = False
        bCtl = False
        bAlt = False
        sInVer = 0
        qInsDat = ""
        qOsVer = ""

        ' GetWindowsVersion fills sInVer through its ByRef argument and returns the OS text. It
        ' runs before the Try, so an exception raised here reaches the caller instead of being
        ' swallowed.
        qOsVer = GetWindowsVersion(sInVer)

        ' Any failure inside, such as reading the file date, is caught and ignored, so the user
        ' simply sees no dialog.
        Try
            'シフトキー、コントロールキー、Altキーが押されているかどうか
            ReadModifierKeys(bSht, bCtl, bAlt)

            'ｼﾌﾄｷｰ、ｺﾝﾄﾛｰﾙｷｰ、Altｷｰが押されている場合
            If bSht = True And bCtl = True And bAlt = True Then

                'ファイルの更新日付を取得します
                qInsDat = FileDateTime(q_AppPthFil).ToString()

                'コメントを代入します
                q0Msg = "Ver： " & qAppVer & vbCrLf & _
                        "Date： " & qInsDat & vbCrLf & _
                        "OsVer： " & qOsVer & vbCrLf & _
                        "InVer： " & sInVer.ToString()
                ' The application name is framed by square markers to build the dialog title, and
                ' the same module-level title field is reused by other dialogs in this module.
                q0Ttl = "■ " & qAppNme & " ■"
                MessageBox.Show(q0Msg, q0Ttl, _
                MessageBoxButtons.OK, MessageBoxIcon.Information)

            End If

        Catch ex As Exception
        End Try

    End Sub

    '─────────────────────────────────────
    '　ヘルプコピー＆削除
    '─────────────────────────────────────
    Public Sub MoveHelpFiles(ByVal qHedHlp As String, ByVal qFolHlp As String)

        ' Copies every file in the application folder whose name starts with qHedHlp into qFolHlp,
        ' then deletes the originals. For example, qHedHlp "Help" gives the pattern "Help*.*". The
        ' result of creating the folder is stored in DummyFlag and not checked.
        Dim nErr As Integer
        Dim qErr As String
        Dim qWild As String
        Dim qAppPth As String

        nErr = 0
        qErr = ""
        qWild = qHedHlp & "*.*"

        'アプリの実行パスを取得します
        qAppPth = q_AppPth(False)

        'ヘルプフォルダを作成します
        DummyFlag = CreateFolder(qFolHlp, nErr, qErr)

        'ヘルプファイルを移動します
        If CopyFilesByWildcard(True, qAppPth, qWild, qFolHlp, nErr, qErr) = True Then
            ' Deleting runs only after the copy returns True, so the source files stay in place
            ' when copying reports failure. The result of the delete is discarded.
            DummyFlag = b_FilDelWil(qAppPth, qWild, nErr, qErr)
        End If

    End Sub

    '─────────────────────────────────────
    '　ライセンスデータ５を複合する
    '─────────────────────────────────────
    Public Sub a_Lic5Dec(ByVal qEnc As String, _
                         ByRef nRetUsrS As Integer, _
                         ByRef qRetAppId As String, _
                         ByRef qRetEdi As String, _
                         Optional ByRef qRetExtId As String = "", _
                         Optional ByRef qRetExtInf As String = "")

        ' Decodes a fixed-layout string. The character at position 11 is a digit giving the shift,
        ' and every other character is moved back down by that amount. The decoded text holds its
        ' fields at fixed 1-based positions 21, 31, 41, 51, 61 and 71. On any exception, all
        ' outputs are cleared to empty or zero.
        Dim nSou As Integer
        Dim nExtInf As Integer
        Dim nDta As Integer
        Dim sVal As String
        Dim qDec As String

        nSou = 0
        nExtInf = 0
        nDta = 0
        sVal = ""
        qDec = ""

        Try

            '最初に１桁変換をする
            nSou = ParseInt(Mid(qEnc, 11, 1))

            'データの長さだけ処理を繰り返す
            For nDta = 1 To Len(qEnc)

                '暗号を１文字づつ取り出す
                sVal = Mid(qEnc, nDta, 1)

                ' Len counts characters, so a short input yields a shorter decoded string, and Mid
                ' then returns an empty string for positions past its end rather than throwing.
                If nDta = 11 Then
                    '１桁変換したものはそのまま
                    qDec += Chr(Asc(sVal))
                Else
                    '変換した数値分をマイナスして元に戻す
                    qDec += Chr(Asc(sVal) - nSou)
                End If

            Next nDta

            '保存されているデータ順に取り出す
            qRetAppId = Mid(qDec, 21, 4)
            ' The edition is three characters at position 31, and the user count below is three
            ' characters at position 41 converted through ParseInt.
            qRetEdi = Mid(qDec, 31, 3)
            nRetUsrS = ParseInt(Mid(qDec, 41, 3))
            qRetExtId = Mid(qDec, 51, 3)

            ' When the extension id equals z0FilMdbSet, both extension outputs are blanked.
            ' Otherwise the two characters at 61 give the length of the extension info stored from
            ' position 71.
            Select Case qRetExtId

                Case z0FilMdbSet
                    qRetExtId = ""
                    qRetExtInf = ""

                Case Else
                    nExtInf = ParseInt(Mid(qDec, 61, 2))
                    Select Case nExtInf

                        ' Only lengths 1 to 20 are taken. For any other value, qRetExtInf keeps
                        ' whatever the caller passed in.
                        Case 1 To 20
                            qRetExtInf = Mid(qDec, 71, nExtInf)
                    End Select
            End Select

        Catch ex As Exception
            ' Every output is reset here, so fields assigned before the failure are not left
            ' half-filled for the caller.
            qRetAppId = ""
            qRetEdi = ""
            nRetUsrS = 0
            qRetExtId = ""
            qRetExtInf = ""
        End Try

    End Sub

    '─────────────────────────────────────
    '　消費税額など計算処理をする
    '─────────────────────────────────────
    Public Sub CalculateTax( _
    ByVal nTaxKnd As Integer, _
    ByVal nDigits As Integer, _
    ByVal jTaxRte As Decimal, _
    ByVal jMny As Decimal, _
    ByRef jRetInc As Decimal, _
    ByRef jRetNon As Decimal, _
    ByRef jRetTax As Decimal)

        ' Works on a copy, so the caller's kind is untouched when a zero or negative rate forces
        ' kind 7.
        Dim nTaxKnd2 As Integer
        nTaxKnd2 = nTaxKnd

        '消費税率がゼロ以下ならば非課税とする
        If jTaxRte <= 0 Then nTaxKnd2 = 7

        ' Kinds 1 to 3 treat jMny as tax-inclusive and kinds 4 to 6 as tax-exclusive, and each
        ' group passes the rounding mode 1 to 3 to j_Num45. Any other kind assigns nothing, so the
        ' three ByRef outputs keep their incoming values.
        Select Case nTaxKnd2

            ' Example with rate 0.1 and jMny 1100, where rounding leaves whole numbers unchanged:
            ' the inclusive amount stays 1100, the net is 1100 / 1.1 = 1000, and the tax is the
            ' difference, 100. Deriving the tax by subtraction keeps net plus tax exactly equal to
            ' the inclusive amount.
            Case 1, 2, 3

                '税込額を取得する
                jRetInc = j_Num45(nTaxKnd2, jMny, nDigits)

                '税抜額を取得する
                jRetNon = jRetInc / (1 + jTaxRte)
                jRetNon = j_Num45(nTaxKnd2, jRetNon, nDigits)

                '消費税額を取得する
                jRetTax = jRetInc - jRetNon

            ' Example with rate 0.1 and jMny 1000: the net is 1000, the tax is 1000 × 0.1 = 100
            ' after rounding, and the inclusive amount is 1100. Subtracting 3 maps kinds 4 to 6
            ' onto the same rounding modes 1 to 3.
            Case 4, 5, 6

                '税抜額を取得する
                jRetNon = j_Num45(nTaxKnd2 - 3, jMny, nDigits)

                '消費税額を取得する
                jRetTax = jRetNon * jTaxRte
                jRetTax = j_Num45(nTaxKnd2 - 3, jRetTax, nDigits)

                '税込額を取得する
                jRetInc = jRetNon + jRetTax

            ' Reached for kind 7 or for any rate at or below zero. The amount is passed through as
            ' both gross and net, with zero tax.
            Case 7

                '税込額入力と変わらない
                jRetInc = jMny
                jRetNon = jMny
                jRetTax = 0
        End Select

    End Sub

    '─────────────────────────────────────
    '　パソコンをスリープ状態にする
    '─────────────────────────────────────
    Public Sub a_OsSuspend(ByVal nKnd As Integer)

        ' Value 2 hibernates, and every other value, including 0 or negatives, suspends. The
        ' second argument forces the transition, and the third leaves wake events enabled.
        Select Case nKnd

            Case 2
                Application.SetSuspendState(PowerState.Hibernate, True, False)

            Case Else
                Application.SetSuspendState(PowerState.Suspend, True, False)

        End Select

    End Sub

    '─────────────────────────────────────
    '　印刷プレビューを表示する（共通）
    '─────────────────────────────────────
    Public Sub ShowPrintPreview(ByRef oPrnDoc As System.Drawing.Printing.PrintDocument)

        ' The dialog is shown modally and maximized, and it is disposed once the user closes it.
        ' The PrintDocument itself is not disposed here.
        Dim oPrvDlg As PrintPreviewDialog
        oPrvDlg = New PrintPreviewDialog()
        oPrvDlg.Document = oPrnDoc
        oPrvDlg.WindowState = System.Windows.Forms.FormWindowState.Maximized
        oPrvDlg.ShowDialog()
        oPrvDlg.Dispose()

    End Sub

    '─────────────────────────────────────
    '　シフトキーとコントロールキーとAltキーの状態を取得する（共通）
    '─────────────────────────────────────
    Public Sub ReadModifierKeys(ByRef bRetSht As Boolean, _
                           ByRef bRetCtl As Boolean, _
                           ByRef bRetAlt As Boolean)

        ' ModifierKeys reports all held modifiers as combined flags, so each key is masked out
        ' separately. All three outputs are overwritten on every call.
        If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
            bRetSht = True
        Else
            bRetSht = False
        End If

        If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            bRetCtl = True
        Else
            bRetCtl = False
        End If

        If (Control.ModifierKeys And Keys.Alt) = Keys.Alt Then
            bRetAlt = True
        Else
            bRetAlt = False
        End If

    End Sub

    '─────────────────────────────────────
    '　スクリーンのＤＰＩを取得する
    '─────────────────────────────────────
    Public Sub a_ScreenDpi( _
    ByVal oFrm As System.Windows.Forms.Form, _
    ByRef sRetDpiX As Single, _
    ByRef sRetDpiY As Single)

        ' DPI comes from a Graphics object created on the form's window. That object is disposed
        ' right after both axes are read.
        Dim oGrap As System.Drawing.Graphics
        oGrap = oFrm.CreateGraphics()

        sRetDpiX = oGrap.DpiX
        sRetDpiY = oGrap.DpiY

        oGrap.Dispose()
        oGrap = Nothing

    End Sub

    '─────────────────────────────────────
    '　スクリーンサイズを取得する
    '─────────────────────────────────────
    Public Sub a_ScreenSiz(ByVal nKnd As Integer, ByRef nRetWid As Integer, ByRef nRetHei As Integer)

        Dim rScrSiz As Rectangle

        ' Value 1 returns the primary screen's working area, which excludes the taskbar, and any
        ' other value returns its full bounds. Only the primary monitor is measured.
        Select Case nKnd

            Case 1      'タスクトレイを除いた作業エリアのサイズを取得する

                rScrSiz = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea

            Case Else   'タスクトレイを含めたスクリーン全体のサイズを取得する

                rScrSiz = System.Windows.Forms.Screen.PrimaryScreen.Bounds()
        End Select

        nRetWid = rScrSiz.Width
        nRetHei = rScrSiz.Height

    End Sub

    '─────────────────────────────────────
    'タスクバーボタン(ボタンバー)を強制的に表示させる
    '─────────────────────────────────────
    Public Sub a_ShwTskBar(ByVal oFrm As System.Windows.Forms.Form)

        ' Hiding the form, switching ShowInTaskbar off and back on, and then showing it again
        ' makes the form register its taskbar button anew.
        With oFrm
            .Hide()
            .ShowInTaskbar = False
            .ShowInTaskbar = True
            .Refresh()
            .Show()
        End With

    End Sub

    '─────────────────────────────────────
    '　スリープする（共通）指定した秒数だけ停止する
    '─────────────────────────────────────
    Public Sub a_Sleep(ByVal sSec As Single)

        'スリープする
        System.Threading.Thread.Sleep(ParseInt((sSec * 1000).ToString()))

    End Sub

    '─────────────────────────────────────
    '　配列の要素を並び替える（共通）
    '─────────────────────────────────────
    Public Sub SortStrings(ByVal nKnd As Integer, ByRef qRetSrtA() As String)

        ' Sorts the array in place. Value 2 uses LogicalStringComparer, and every other value uses
        ' the default comparison of Array.Sort.
        Select Case nKnd

            Case 2      '英数字で並び替える
                System.Array.Sort(qRetSrtA, New LogicalStringComparer())

            Case Else   '文字順で並び替える
                System.Array.Sort(qRetSrtA)

        End Select

    End Sub

    '─────────────────────────────────────
    '　処理実行時間を計算する（共通）
    '─────────────────────────────────────
    Public Sub a_SttEnd(ByVal nKnd As Integer, Optional ByVal qAdd As String = "")

        ' Call this with 1 first to stamp the shared StartTime, then with any other value to show
        ' the time elapsed since that stamp in milliseconds and seconds. Optional text is appended
        ' after a blank line.
        Dim qSpc As String
        qSpc = ""

        If qAdd <> "" Then qSpc = vbCrLf & vbCrLf & qAdd

        Select Case nKnd

            Case 1  '現在の時間を記録する
                StartTime = Date.Now

            Case Else
                ' Without a prior call with 1, the measurement runs from whatever value StartTime
                ' already holds.
                Dim tSpn As TimeSpan = Date.Now.Subtract(StartTime)
                MsgBox(CStr(tSpn.TotalMilliseconds) & "ミリ秒" & vbCrLf & _
                CStr(tSpn.TotalSeconds) & "秒" & qSpc)

        End Select

    End Sub

    '─────────────────────────────────────
    '　変数の値を並び替える（共通）
    '─────────────────────────────────────
    Public Sub a_SwapDml(ByVal bOdrAZ As Boolean, ByRef jRetDat1 As Decimal, ByRef jRetDat2 As Decimal)

        'スワップ用
        Dim jCha As Decimal
        ' With bOdrAZ True the pair ends up ascending, with the smaller value in jRetDat1, and
        ' otherwise descending. Equal values are left alone. For example, (True, 5, 2) yields 2
        ' and 5.
        jCha = 0

        Select Case bOdrAZ

            Case True

                If jRetDat1 > jRetDat2 Then
                    jCha = jRetDat1
                    jRetDat1 = jRetDat2
                    jRetDat2 = jCha
                End If

            Case Else

                If jRetDat1 < jRetDat2 Then
                    jCha = jRetDat1
                    jRetDat1 = jRetDat2
                    jRetDat2 = jCha
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Uses the same ordering rule as a_SwapDml, for integers. True leaves the smaller value first,
    ''' False leaves the larger first, and ties are untouched.
    ''' </summary>
    Public Sub a_SwapInt(ByVal bOdrAZ As Boolean, ByRef nRetDat1 As Integer, ByRef nRetDat2 As Integer)

        'スワップ用
        Dim nCha As Integer
        nCha = 0

        Select Case bOdrAZ

            Case True

                If nRetDat1 > nRetDat2 Then
                    nCha = nRetDat1
                    nRetDat1 = nRetDat2
                    nRetDat2 = nCha
                End If

            Case Else

                If nRetDat1 < nRetDat2 Then
                    nCha = nRetDat1
                    nRetDat1 = nRetDat2
                    nRetDat2 = nCha
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Orders by length first and compares text only when the lengths match, so ascending puts "9"
    ''' before "10" even though plain text order would not. Both strings must be non-Nothing,
    ''' because Length is read directly.
    ''' </summary>
    Public Sub a_SwapStr(ByVal bOdrAZ As Boolean, ByRef qRetDat1 As String, ByRef qRetDat2 As String)

        'スワップ用
        Dim qCha As String
        qCha = ""

        Select Case bOdrAZ

            Case True

                If qRetDat1.Length > qRetDat2.Length Then
                    qCha = qRetDat1
                    qRetDat1 = qRetDat2
                    qRetDat2 = qCha

                ElseIf qRetDat1.Length = qRetDat2.Length Then
                    ' The > and < string operators follow the project's Option Compare setting, so
                    ' case handling depends on that setting.
                    If qRetDat1 > qRetDat2 Then
                        qCha = qRetDat1
                        qRetDat1 = qRetDat2
                        qRetDat2 = qCha
                    End If
                End If

            Case Else

                If qRetDat1.Length < qRetDat2.Length Then
                    qCha = qRetDat1
                    qRetDat1 = qRetDat2
                    qRetDat2 = qCha

                ElseIf qRetDat1.Length = qRetDat2.Length Then
                    If qRetDat1 < qRetDat2 Then
                        qCha = qRetDat1
                        qRetDat1 = qRetDat2
                        qRetDat2 = qCha
                    End If
                End If
        End Select

    End Sub

    '─────────────────────────────────────
    '　システム音を鳴らす（共通）
    '─────────────────────────────────────
    Public Sub a_SysSound(ByVal nKnd As Integer)

        ' Values 1 to 4 select Asterisk, Question, Exclamation and Hand. Any other value,
        ' including 0, plays Beep.
        Select Case nKnd

            Case 1      'asterisk音
                System.Media.SystemSounds.Asterisk.Play()

            Case 2      'question音
                System.Media.SystemSounds.Question.Play()

            Case 3      'exclamation音
                System.Media.SystemSounds.Exclamation.Play()

            Case 4      'hand音
                System.Media.SystemSounds.Hand.Play()

            Case Else   'beep音
                System.Media.SystemSounds.Beep.Play()
        End Select

    End Sub

    '─────────────────────────────────────
    '　タブコントロールのタブ内余白幅を変更する（共通）
    '─────────────────────────────────────
    Public Sub a_TabPadding(ByRef oTab As TabControl, ByVal nPadding As Integer)

        ' The loop counts from 1, so the page index is shifted down by one. The same padding is
        ' set on all four sides of every page, and a control with no pages is left unchanged.
        Dim nTabCnt As Integer

        With oTab
            'タブ数取得後、ループで全タブに処理する
            For nTabCnt = 1 To .TabCount
                .TabPages(nTabCnt - 1).Padding = New Padding(nPadding)
            Next nTabCnt
        End With

    End Sub

    '─────────────────────────────────────
    '　ツールチップを表示する（共通）
    '─────────────────────────────────────
    Public Sub ShowToolTip( _
    ByVal oCon As Control, _
    ByVal qDsp As String, _
    Optional ByVal nStt As Integer = 500, _
    Optional ByVal nDsp As Integer = 5000)

        ' A new ToolTip is created on each call. The delays are in milliseconds, so the defaults
        ' wait half a second and keep the tip up for five seconds. With ShowAlways False, the tip
        ' appears only while the form is active.
        Dim oTt As New ToolTip()
        'ツールチップを表示する前に待機する時間
        oTt.InitialDelay = nStt
        '別のコントロールにツールチップを表示する時に要する時間
        oTt.ReshowDelay = 100
        'ツールチップを表示している時間
        oTt.AutoPopDelay = nDsp
        '非アクティブ時でもツールチップを表示するかどうか
        oTt.ShowAlways = False
        'コントロールにツールチップを関連付ける
        oTt.SetToolTip(oCon, qDsp)

    End Sub

    '─────────────────────────────────────
    'タスクバーを隠して起動する（タスクバー本体）スクリーン単位
    '─────────────────────────────────────
    Public Sub a_TskBarHid1( _
    ByVal bBar As Boolean, _
    ByVal bStt As Boolean, _
    ByVal bRbr As Boolean, _
    ByVal bTry As Boolean, _
    ByVal bEnglish As Boolean)

        ' Each flag acts on its own part: True hides and False shows the tray window, the start
        ' button, the rebar and the notification area, in that order.
        Dim nSprBar As Integer
        Dim nBtn As Integer
        Dim nRbr As Integer
        Dim nTry As Integer
        Dim qSttTsk As String

        nSprBar = 0
        nBtn = 0
        nRbr = 0
        nTry = 0
        qSttTsk = ""

        '"スタート"の取得
        If bEnglish = True Then
            'プログラムアドオン後に手動で英語に変更した場合
            qSttTsk = "Start"
        Else
            ' The caption matters only on Vista and later, where the start button is located as a
            ' top-level Button window by its text. On XP it is taken as the first Button child of
            ' the tray window.
            qSttTsk = "スタート"
        End If

        'タスクバーのハンドルを取得する
        nSprBar = FindWindow("Shell_TrayWnd", vbNullString)

        'タスクバーの表示、非表示
        Select Case bBar
            Case True
                ' True passes the Win32 hide-window flag and False the show-window flag.
                SetWindowPos(nSprBar, -1, 0, 0, 0, 0, &H80)
            Case Else
                SetWindowPos(nSprBar, -1, 0, 0, 0, 0, &H40)
        End Select

        'スタートボタンの表示、非表示
        Select Case bStt

            Case True

                'Ｗｉｎ今のOS(WinVista,Win7,Win8,new)は分岐なし、Winxpは分岐
                Select Case GetWindowsVersion()

                    ' If GetWindowsVersion returns a value outside both lists, nBtn stays 0.
                    Case "xp"
                        nBtn = FindWindowEx(nSprBar, 0, "Button", vbNullString)

                    Case "vista", "7", "8", "8.1", "new"

                        nBtn = FindWindow("Button", qSttTsk)
                End Select

                '非表示
                ShowWindow(nBtn, 0)

            Case Else

                'Ｗｉｎ今のOS(WinVista,Win7,Win8,new)は分岐なし、Winxpは分岐
                Select Case GetWindowsVersion()

                    Case "xp"
                        nBtn = FindWindowEx(nSprBar, 0, "Button", vbNullString)

                    Case "vista", "7", "8", "8.1", "new"

                        nBtn = FindWindow("Button", qSttTsk)
                End Select

                '表示
                ShowWindow(nBtn, 1)
        End Select

        '"ReBarWindow32"のハンドルを取得する
        nRbr = FindWindowEx(nSprBar, 0, "ReBarWindow32", vbNullString)

        '"ReBarWindow32"の表示、非表示
        Select Case bRbr
            ' ShowWindow with 0 hides and with 1 shows. The rebar and the notification area are
            ' looked up as direct children of the tray window on each call.
            Case True
                ShowWindow(nRbr, 0)
            Case Else
                ShowWindow(nRbr, 1)
        End Select

        '"トレイ部(TrayNotifyWnd)"のハンドルを取得する
        nTry = FindWindowEx(nSprBar, 0, "TrayNotifyWnd", vbNullString)

        '"トレイ部(TrayNotifyWnd)"の表示、非表示
        Select Case bTry

            Case True
                ShowWindow(nTry, 0)

            Case Else
                ShowWindow(nTry, 1)
        End Select

    End Sub

    '─────────────────────────────────────
    'タスクバーを隠して起動する（タスクバー本体）スクリーン単位
    '─────────────────────────────────────
    Public Sub a_TskBarHid2( _
    ByVal bBar As Boolean, _
    ByVal bStt As Boolean, _
    ByVal bRbr As Boolean, _
    ByVal bTry As Boolean, _
    Optional ByVal qStt As String = "スタート")

        ' Differs from a_TskBarHid1 only in taking the start button caption directly, with the
        ' Japanese text as the default, instead of choosing it from a language flag.
        Dim nSprBar As Integer
        Dim nBtn As Integer
        Dim nRbr As Integer
        Dim nTry As Integer

        nSprBar = 0
        nBtn = 0
        nRbr = 0
        nTry = 0

        'タスクバーのハンドルを取得する
        nSprBar = FindWindow("Shell_TrayWnd", vbNullString)

        'タスクバーの表示、非表示
        Select Case bBar
            Case True
                SetWindowPos(nSprBar, -1, 0, 0, 0, 0, &H80)
            Case Else
                SetWindowPos(nSprBar, -1, 0, 0, 0, 0, &H40)
        End Select

        'スタートボタンの表示、非表示
        Select Case bStt

            Case True

                'Ｗｉｎ今のOS(WinVista,Win7,Win8,new)は分岐なし、Winxpは分岐
                Select Case GetWindowsVersion()

                    Case "xp"
                        nBtn = FindWindowEx(nSprBar, 0, "Button", vbNullString)

                    Case "vista", "7", "8", "8.1", "new"

                        ' On Vista and later this searches top-level windows for a Button whose
                        ' caption equals qStt. When none matches, FindWindow gives 0.
                        nBtn = FindWindow("Button", qStt)
                End Select

                '非表示
                ShowWindow(nBtn, 0)

            Case Else

                'Ｗｉｎ今のOS(WinVista,Win7,Win8,new)は分岐なし、Winxpは分岐
                Select Case GetWindowsVersion()

                    Case "xp"
                        nBtn = FindWindowEx(nSprBar, 0, "Button", vbNullString)

                    Case "vista", "7", "8", "8.1", "new"

                        nBtn = FindWindow("Button", qStt)
                End Select

                '表示
                ShowWindow(nBtn, 1)
        End Select

        '"ReBarWindow32"のハンドルを取得する
        nRbr = FindWindowEx(nSprBar, 0, "ReBarWindow32", vbNullString)

        '"ReBarWindow32"の表示、非表示
        Select Case bRbr
            Case True
                ShowWindow(nRbr, 0)
            Case Else
                ShowWindow(nRbr, 1)
        End Select

        '"トレイ部(TrayNotifyWnd)"のハンドルを取得する
        nTry = FindWindowEx(nSprBar, 0, "TrayNotifyWnd", vbNullString)

        '"トレイ部(TrayNotifyWnd)"の表示、非表示
        Select Case bTry

            Case True
                ShowWindow(nTry, 0)

            Case Else
                ShowWindow(nTry, 1)
        End Select

    End Sub

    '─────────────────────────────────────
    'タスクバー(ボタンバー含む)を半透明にする
    '─────────────────────────────────────
    Public Sub a_TskBarSolid()

        '半透明にする
        PostMessage(FindWindow("Shell_TrayWnd", _
                               vbNullString), 273, 424, 0)

    End Sub

    '─────────────────────────────────────
    'スタートボタンを使用できるように操作する①
    '─────────────────────────────────────
    Public Sub SetStartButtonEnabledEn(ByVal bEna As Boolean, ByVal bEnglish As Boolean)

        ' Finds the start button the same way as a_TskBarHid1, then switches it with EnableWindow,
        ' which blocks or allows input but does not change visibility.
        Dim nBtn As Integer
        Dim qSttTsk As String
        Dim qOs As String
        Dim sIns As Decimal
        nBtn = 0
        qSttTsk = ""
        sIns = 0

        '"スタート"の取得
        If bEnglish = True Then
            'プログラムアドオン後に手動で英語に変更した場合
            qSttTsk = "Start"
        Else
            qSttTsk = "スタート"
        End If

        'Ｗｉｎ今のOS(WinVista,Win7,Win8,new)は分岐なし、Winxpは分岐
        qOs = GetWindowsVersion(sIns)
        ' The OS text decides how the button is found. For an unlisted value, nBtn stays 0.
        Select Case qOs

            Case "xp"
                nBtn = FindWindowEx(FindWindow("Shell_TrayWnd", vbNullString), 0, "Button", vbNullString)

            Case "vista", "7", "8", "8.1", "new"

                nBtn = FindWindow("Button", qSttTsk)
        End Select

        'スタートボタンの使用を切り替える
        Select Case bEna

            Case False

                'スタートボタンを無効にする
                EnableWindow(nBtn, False)

            Case True

                'スタートボタンを有効にする
                EnableWindow(nBtn, True)
        End Select

    End Sub

    '─────────────────────────────────────
    'スタートボタンを使用できるように操作する②
    '─────────────────────────────────────
    Public Sub SetStartButtonEnabledStr(ByVal bEna As Boolean, Optional ByVal qStt As String = "スタート")

        ' Works like SetStartButtonEnabledEn, but takes the caption as a parameter, with the
        ' Japanese text as the default.
        Dim nBtn As Integer
        Dim qOs As String
        Dim sIns As Decimal
        nBtn = 0
        sIns = 0

        'Ｗｉｎ今のOS(WinVista,Win7,Win8,new)は分岐なし、Winxpは分岐
        qOs = GetWindowsVersion(sIns)

        Select Case qOs

            Case "xp"
                nBtn = FindWindowEx(FindWindow("Shell_TrayWnd", vbNullString), 0, "Button", vbNullString)

            Case "vista", "7", "8", "8.1", "new"

                nBtn = FindWindow("Button", qStt)
        End Select

        'スタートボタンの使用を切り替える
        Select Case bEna

            Case False

                'スタートボタンを無効にする
                EnableWindow(nBtn, False)

            Case True

                'スタートボタンを有効にする
                EnableWindow(nBtn, True)
        End Select

    End Sub

    '─────────────────────────────────────
    'スタートボタンの名称変更（タスクバーの名称は変わらず）
    '─────────────────────────────────────
    Public Sub a_TskSttTxt(ByVal qTxt As String)

        ' Renames the start button only on XP. For the Vista-and-later values, control jumps to
        ' LeaveProc without changing anything. Unlisted values fall through to the send with nBtn
        ' still 0.
        Dim nBtn As Integer
        Dim qRen As String
        Dim qOs As String
        Dim sIns As Decimal
        nBtn = 0
        qRen = ""
        sIns = 0

        'Ｗｉｎ今のOS(WinVista,Win7,Win8,new)は分岐なし、Winxpは分岐
        qOs = GetWindowsVersion(sIns)
        Select Case qOs

            Case "xp"
                nBtn = FindWindowEx(FindWindow("Shell_TrayWnd", vbNullString), 0, "Button", vbNullString)

            Case "vista", "7", "8", "8.1", "new"

                'スタートボタンの表示がVistaとwin7で異なるため、名称変更はしない
                GoTo LeaveProc
        End Select

        'スタートボタンの名称変更（5文字に限定する）
        qRen = Left(qTxt, 5)

        ' The text is cut to five characters by Left, so "Windows" becomes "Windo", and a shorter
        ' text is sent as is.
        SendMessageSTRING(nBtn, 12, 256, qRen)

LeaveProc:
    End Sub

    '─────────────────────────────────────
    '　テキストボックス用補助メソッド（共通）
    'F2キーでカーソルを末尾に移動する
    '─────────────────────────────────────
    Public Sub a_TxtF02(ByRef oTxt As TextBox, ByVal e As System.Windows.Forms.KeyEventArgs)

        ' F2 alternates: with a selection it places the caret at the end, and with none it selects
        ' everything, so pressing it twice selects and then deselects. Other keys are ignored, and
        ' the caller must forward its key events here.
        Select Case e.KeyCode

            Case Keys.F2 'F2キー時

                With oTxt

                    Select Case .SelectionLength

                        Case Is > 0

                            'カーソルを末尾に移動する
                            .SelectionStart = .TextLength

                        Case Else

                            '文字列を全て選択する
                            .SelectAll()
                    End Select

                End With

        End Select

    End Sub

    '─────────────────────────────────────
    '　テキストボックスに入力されている文字列を全て選択する
    '─────────────────────────────────────
    Public Sub a_TxtRev(ByRef oTxt As TextBox)

        'まず文字列を全て選択する
        oTxt.SelectAll()

    End Sub

    '─────────────────────────────────────
    '　アプリケーションのアイコン画像をIcon型として
    '　返す（共通）
    '─────────────────────────────────────
    Public Function b_AppIco(ByVal qPthFil As String, _
                             ByVal bLarge As Boolean, _
                             ByRef oRetIco As Drawing.Icon) As Boolean

        ' Returns True whenever no exception occurs, even if SHGetFileInfo found no icon. In that
        ' case oRetIco keeps its incoming value, so callers should check the icon as well.
        b_AppIco = False

        Dim nSiz As Integer
        Dim nIcon As Integer
        Dim nLarge As Integer
        Dim nSmall As Integer
        Dim uSHFI As SHFILEINFO
        nSiz = 0
        ' The flag combines the icon request with 0 for a large icon or 1 for a small one, chosen
        ' just below.
        nIcon = &H100   'SHGFI_ICON
        nLarge = 0      'SHGFI_LARGEICON
        nSmall = 1      'SHGFI_SMALLICON

        '大きいアイコンを取得するか、小さいアイコンを取得するか選択
        If bLarge = True Then
            nSiz = nLarge
        Else
            nSiz = nSmall
        End If

        Try

            '構造体の初期化
            uSHFI = Nothing

            ' The structure size tells the shell how much of uSHFI to fill. A non-zero return
            ' means hIcon holds a handle that is then wrapped as an Icon.
            If Not SHGetFileInfo(qPthFil, 0, uSHFI, _
            Runtime.InteropServices.Marshal.SizeOf(uSHFI), _
            nIcon Or nSiz).Equals(IntPtr.Zero) Then
                'Iconの取得に成功した時、Iconオブジェクトに変換する
                oRetIco = System.Drawing.Icon.FromHandle(uSHFI.hIcon)
            End If

        Catch ex As Exception
            ' On an exception, the function leaves with its initial False.
            GoTo LeaveProc
        End Try

        b_AppIco = True

LeaveProc:
    End Function

    '─────────────────────────────────────
    'アプリケーションが多重起動しないかチェックする（共通）
    ' 　Mutexオブジェクトで排他制御する
    '─────────────────────────────────────
    Public Function b_AppOne( _
    ByVal qFlw As String, _
    ByVal qAppId As String, _
    ByVal qAppNme As String, _
    Optional ByVal bMsg As Boolean = True) As Boolean

        ' Nothing converts to False for a Boolean. The Static mutex is created on the first call
        ' only, named by that call's qAppId, and later calls reuse it, ignoring their own qAppId.
        b_AppOne = Nothing

        Try
            'プロセス間にまたがるロックを表すオブジェクトを作成する（初回のみ）
            '誰も握っていない初期状態にする
            Static _instanceMutex As System.Threading.Mutex = New System.Threading.Mutex(False, qAppId)

            ' Pass "stt" at startup to claim the mutex, and any other value at shutdown to release
            ' it. The result is set to True before ReleaseMutex, so an exception from the release
            ' still returns True.
            Select Case qFlw

                Case Is = "stt"

                    '(起動時)プロセス間にまたがるロックを取得するため
                    'Mutexの所有権を要求する
                    If _instanceMutex.WaitOne(0, False) = False Then
                        'すでに起動している
                        b_AppOne = False

                        If bMsg = True Then

                            q0Msg = qAppNme & " はすでに起動しています。"
                            q0Ttl = "■ " & qAppNme & " 多重起動 ■"
                            MessageBox.Show(q0Msg, q0Ttl, _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Else
                        '(起動時)OK
                        b_AppOne = True
                    End If

                Case Else

                    '(終了時)Mutexを開放し初期状態に戻す
                    b_AppOne = True

                    '(終了時)プロセス間のロック解除
                    _instanceMutex.ReleaseMutex()

            End Select

        Catch ex As System.Threading.AbandonedMutexException
            '前のプロセスが解放せずに終了した（所有権は取得済み）
            b_AppOne = True
        Catch ex As Exception
        End Try

    End Function

    '─────────────────────────────────────
    '　「チェックボックスに入れる値」を変換する（共通）
    '─────────────────────────────────────
    Public Function TryParseBool(ByVal qBol As String) As Boolean

        ' Any input not in the list, including an empty string, gives False. The values are
        ' compared as strings under the project's compare setting.
        TryParseBool = False

        Try
            Select Case qBol

                Case z0FlgTrue, "true", "1", "-1", "Checked", "checked"
                    TryParseBool = True
            End Select

        Catch ex As Exception
        End Try

    End Function

    '─────────────────────────────────────
    '　指定した分類項目テーブルを読み込む（共通）
    '─────────────────────────────────────
    Public Function TryLoadClaData( _
    ByVal qPthFil As String, _
    ByRef bRetExi As Boolean, _
    Optional ByRef nRetErr As Integer = 0, _
    Optional ByRef qRetErr As String = "") As Boolean

        ' A missing file counts as success, with bRetExi False and ClassTexts left unchanged. A
        ' failed existence check or read returns False, with nRetErr and qRetErr passed through to
        ' those helpers.
        TryLoadClaData = False

        Dim nDta As Integer
        Dim nDtaU As Integer
        Dim qDta As String
        nDta = 0
        nDtaU = 0
        qDta = ""

        'ファイルを１行ごとにすべて読み込み分類数レコードに格納する
        Dim qDic(0) As String

        '対象ファイルの存在を確認する
        If b_Dir1(qPthFil, bRetExi, nRetErr, qRetErr) = False Then
            GoTo LeaveProc
        ElseIf bRetExi = False Then
            TryLoadClaData = True
            GoTo LeaveProc
        End If

        'ファイルが存在する場合ファイルの全ての行を対象に処理を行う
        If ReadTextFile(qPthFil, qDta, nRetErr, qRetErr) = False Then
            GoTo LeaveProc
        End If

        'ファイル読み込んで配列に入れる
        a_ClpAryRow(qDta, nDtaU, qDic)

        '最大レコード数をオーバーする分は切り捨て
        If nDtaU > MaxClassCount Then nDtaU = MaxClassCount

        '配列へ書き込む
        For nDta = 1 To nDtaU

            ' Entries are copied into ClassTexts from index 1, and slots above nDtaU keep their
            ' previous contents. If nDtaU comes back as 150 and MaxClassCount is 100, only slots 1
            ' to 100 are filled.
            ClassTexts(nDta) = qDic(nDta)

        Next nDta

        TryLoadClaData = True

LeaveProc:
    End Function

    '─────────────────────────────────────
    '　分類項目テーブルファイルを保存する（共通）
    '─────────────────────────────────────
    Public Function SaveClaData( _
    ByVal qPthFil As String, _
    Optional ByRef nRetErr As Integer = 0, _
    Optional ByRef qRetErr As String = "") As Boolean

        ' Writes every slot from 1 to MaxClassCount, each followed by CrLf, so empty slots become
        ' empty lines and the file always has that many lines. The text is built in memory and
        ' written in one call.
        SaveClaData = False

        Dim nDta As Integer
        Dim qDta As String
        nDta = 0
        qDta = ""

        For nDta = 1 To MaxClassCount

            qDta += ClassTexts(nDta) & CrLf

        Next nDta

        'ファイルに書き込む
        If WriteTextFile(qPthFil, qDta, nRetErr, qRetErr) = False Then
            GoTo LeaveProc
        End If

        SaveClaData = True

LeaveProc:
    End Function

    '─────────────────────────────────────
    '　クリスタルレポート用ファイルを読み込む（共通）／失敗時に失敗を返す
    '─────────────────────────────────────
    Public Function TryReadQuotedLine( _
    ByVal qFilCst As String, _
    ByRef qRetCst As String, _
    Optional ByRef nRetErr As Integer = 0, _
    Optional ByRef qRetErr As String = "") As Boolean

        ' Starts as True, so a missing file is success with an empty qRetCst. Only a failed
        ' existence check or an exception returns False.
        TryReadQuotedLine = True

        Dim bExist As Boolean
        Dim nRow As Integer
        Dim nFil As Integer
        Dim qPthFil As String
        bExist = False
        nRow = 0
        qPthFil = ""
        ' The file number is reserved before the Try, so the Catch can close it.
        nFil = FreeFile()
        qRetCst = ""

        Try
            'クリスタル用ファイルは実行ファイルと同じフォルダに配置されている
            qPthFil = q_AppPth(True) & qFilCst

            'ファイルの存在の有無
            If b_Dir1(qPthFil, bExist, nRetErr, qRetErr) = False Then
                TryReadQuotedLine = False : GoTo LeaveProc
            End If

            'ファイルがあった場合読み込み
            If bExist = True Then

                ' Every line is read to the end, even after the third, but only the third is kept.
                ' A file with fewer than three lines leaves qRetCst empty.
                FileOpen(nFil, qPthFil, OpenMode.Input)
                While Not EOF(nFil) '終端に達するまで繰り返す
                    'ＣＳＶファイルの行数をカウント
                    nRow += 1

                    If nRow = 3 Then
                        '３行目が台帳名称（先頭と末尾に「"」があるため削る）
                        qRetCst = LineInput(nFil)
                        ' Drops the first and last characters, so a quoted name loses its
                        ' surrounding quotes. A line shorter than two characters gives Mid a
                        ' negative length, which throws and is handled by the Catch.
                        qRetCst = Mid(qRetCst, 2, Len(qRetCst) - 2)
                    Else
                        ' The other lines are read only to advance the file position, and their
                        ' text is discarded in DummyText.
                        DummyText = LineInput(nFil)
                    End If

                End While
                FileClose(nFil)

            End If

        Catch ex As Exception
            ' Err mirrors the caught exception, so its number and description are returned to the
            ' caller.
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            FileClose(nFil)
            TryReadQuotedLine = False
        End Try

LeaveProc:

    End Function

End Module
