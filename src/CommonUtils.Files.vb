' Wraps common file-system, drive, date and dialog tasks behind Boolean functions that return True
' on success and pass results back through ByRef parameters. Most file and drive helpers put their
' System.IO work inside a Try and, when an exception is caught, copy Err().Number and
' Err().Description into the optional nRetErr and qRetErr outputs instead of letting the exception
' escape. b_FilDiv splits a full path into folder, name and extension. b_Dir2, b_Dir3 and
' BackupFile call it, then pass the folder through q_AddYen before building new paths. MoveFile
' calls b_FilDel to clear the destination before it moves. The three dialog functions build a
' dialog, read the user's choice only when it returns OK, and dispose the dialog before they
' return.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text


Partial Module CommonUtils

    ''' <summary>
    ''' Tests whether the application folder ends in the Visual Studio output folder names. The
    ''' lengths 10 and 12 passed to q_StrRit are exactly the lengths of "\bin\Debug" and
    ''' "\bin\Release", so each check compares the tail of the path with one of those suffixes.
    ''' </summary>
    Public Function b_Dev() As Boolean
        'Function    :開発環境(bin\Debug または bin\Release)から実行されているかどうか
        'Return      :True  = 開発環境, False = それ以外
        b_Dev = False
        Dim qPth As String = ""
        qPth = q_AppPth(False)
        If q_StrRit(qPth, 10, 0) = "\bin\Debug" Then
            b_Dev = True
        ElseIf q_StrRit(qPth, 12, 0) = "\bin\Release" Then
            b_Dev = True
        End If
    End Function

    ''' <summary>
    ''' The returned paths come back through qRetPthFil, and the Boolean reports only whether the
    ''' user pressed OK. On Cancel, qRetPthFil is left as the caller passed it. In multi-select
    ''' mode, new names are appended to whatever qRetPthFil already holds, so callers should pass an
    ''' empty string.
    ''' </summary>
    Public Function ShowOpenFileDialog(ByVal nKnd As Integer, _
                                       ByVal qPth As String, _
                                       ByVal qFil As String, _
                                       ByRef qRetPthFil As String, _
                                       Optional ByVal bMulti As Boolean = False, _
                                       Optional ByVal qFltOrg As String = "" _
                                      ) As Boolean
        'Function    :開く用のファイルダイアログ表示
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        'Update      :
        '               nKnd  =  種別(1～9=共通, 11～=予約)
        '               qPth  =  初期表示されるパス
        '               qFil  =  初期表示されるファイル名
        'Return
        '             qRetPthFil =  返り値のフル・パス名
        '                              複数選択の場合，タブで連結する．
        Const K_b_TRUE As Boolean = True
        Dim b_Ret As Boolean = False
        Dim qTit As String = ""
        Dim qFlt As String = ""

        qTit = "ファイルを選択してください。"
        ' Each filter is a series of "description|pattern" pairs, with several patterns separated
        ' by semicolons. FilterIndex 1 later selects the first pair. For example, nKnd 51 shows
        ' xlsx/xlsm/xls first and "all files" second. Any code not listed, such as 1 or 99, falls
        ' to the text/csv/tsv filter in Case Else.
        Select Case nKnd
            ' Kind 0 passes the caller's filter through unchanged, so qFltOrg must already use the
            ' same pipe-separated pair format.
            Case 0
                qFlt = qFltOrg
            Case 12
                qFlt = "ファイル(*.log)|*.log|すべてのファイル(*.*)|*.*"                          'ログ
            Case 21
                qFlt = "画像ファイル(*.png,*.bmp,*.jpg,*.tif,*.gif)|*.png;*.bmp;*.jpg;*.tif;*.gif|すべてのファイル(*.*)|*.*"     '画像
            Case 31
                qFlt = "PDFファイル(*.pdf)|*.pdf|すべてのファイル(*.*)|*.*"                     'PDF
            Case 41
                qFlt = "ＸＭＬファイル(*.xml)|*.xml|すべてのファイル(*.*)|*.*"                  'ＸＭＬ
            Case 51
                qFlt = "エクセルファイル(*.xlsx,*.xlsm,*.xls)|*.xlsx;*.xlsm;*.xls|すべてのファイル(*.*)|*.*"                   'エクセル
            Case 52
                qFlt = "アクセスファイル(*.mdb,*.accdb)|*.mdb;*.accdb|すべてのファイル(*.*)|*.*"                               'アクセス
            Case 61
                qFlt = "実行ファイル(*.exe,*.bat)|*.exe;*.bat|すべてのファイル(*.*)|*.*"                                       '実行ファイル
            Case Else
                qFlt = "ファイル(*.txt,*.csv,*.tsv)|*.txt;*.csv;*.tsv|すべてのファイル(*.*)|*.*" '汎用テキスト
        End Select

        ' A new dialog is created on each call and is disposed only after FileName or FileNames
        ' has been read.
        Dim ofdOP As New OpenFileDialog()
        With ofdOP
            ' 初期表示のディレクトリ
            .InitialDirectory = qPth
            ' デフォルトの選択ファイル名
            .FileName = qFil
            ' ファイルのフィルター設定
            .Filter = qFlt
            ' デフォルトで表示するファイルのフィルター
            .FilterIndex = 1
            ' 複数選択をするかどうか
            .Multiselect = bMulti
            ' ダイアログのタイトル
            .Title = qTit
            ' 前回のカレントディレクトリを復元する
            .RestoreDirectory = True
            ' ファイル存在チェックを行うかどうか
            .CheckPathExists = True
            ' 存在しないファイルが指定された時に警告を表示するかどうか
            .CheckFileExists = True
            ' ShowDialog blocks until the user closes the dialog, and only the OK result writes
            ' any output or sets the True return.
            If .ShowDialog() = DialogResult.OK Then
                If bMulti = K_b_TRUE Then
                    ' The ByVal parameter qFil is reused as the loop variable. Its initial value
                    ' has already been copied into .FileName, so overwriting it here has no effect
                    ' on the dialog.
                    For Each qFil In .FileNames
                        ' Builds a tab-separated list. For a selection of a.txt and b.txt in C:\x
                        ' with an empty starting value, the result is "C:\x\a.txt", then a tab,
                        ' then "C:\x\b.txt".
                        If qRetPthFil = "" Then
                            qRetPthFil = qFil
                        Else
                            qRetPthFil = qRetPthFil & vbTab & qFil
                        End If
                    Next
                Else
                    qRetPthFil = .FileName
                End If
                b_Ret = True
            End If
        End With

        ofdOP.Dispose()

        Return b_Ret
    End Function

    ''' <summary>
    ''' Works like the open dialog but has fewer filter codes. Codes 52 and 61 are not handled here,
    ''' so they get the text filter, and code 51 uses the single pattern "*.xls*". The dialog only
    ''' returns a path; it does not create or write the file.
    ''' </summary>
    Public Function ShowSaveFileDialog(ByVal nKnd As Integer, _
                                       ByVal qPth As String, _
                                       ByVal qFil As String, _
                                       ByRef qRetPthFil As String, _
                                       Optional ByVal qFltOrg As String = "" _
                                      ) As Boolean
        'Function    :保存用のファイルダイアログを開く
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        'Update      :
        '             Input     nKnd  =  種別(1～9=共通, 11～=予約)
        '             Input     qPth  =  初期表示されるパス
        '             Input     qFil  =  初期表示されるファイル名
        '             Output    qRetPthFil =  返り値のフル・パス名
        Dim b_Ret As Boolean = False
        Dim qTit As String = ""
        Dim qFlt As String = ""

        qTit = "保存ファイルを指定してください。"
        Select Case nKnd
            Case 0
                qFlt = qFltOrg
            Case 12
                qFlt = "ファイル(*.log)|*.log|すべてのファイル(*.*)|*.*"  'ログ
            Case 21
                qFlt = "画像ファイル(*.png,*.bmp,*.jpg,*.tif,*.gif)|*.png;*.bmp;*.jpg;*.tif;*.gif|すべてのファイル(*.*)|*.*"  '画像
            Case 31
                qFlt = "PDFファイル(*.pdf)|*.pdf|すべてのファイル(*.*)|*.*" 'PDF
            Case 41
                qFlt = "XMLファイル(*.xml)|*.xml|すべてのファイル(*.*)|*.*" 'XML
            Case 51
                qFlt = "エクセルファイル(*.xls*)|*.xls*|すべてのファイル(*.*)|*.*"  'エクセル
            Case Else
                qFlt = "ファイル(*.txt,*.csv,*.tsv)|*.txt;*.csv;*.tsv|すべてのファイル(*.*)|*.*" '汎用テキスト
        End Select

        Dim sfdOP As New SaveFileDialog()
        With sfdOP
            ' 初期表示のディレクトリ
            .InitialDirectory = qPth
            ' デフォルトの選択ファイル名
            .FileName = qFil
            ' ファイルのフィルター設定
            .Filter = qFlt
            ' デフォルトで表示するファイルのフィルター
            .FilterIndex = 1
            ' ダイアログのタイトル
            .Title = qTit
            .RestoreDirectory = True
            ' OverwritePrompt asks the user to confirm before an existing file is returned, and
            ' CheckPathExists rejects folders that do not exist. Because of these checks, a True
            ' result means the user accepted the path under both rules.
            .OverwritePrompt = True
            .CheckPathExists = True
            If .ShowDialog() = DialogResult.OK Then
                qRetPthFil = .FileName
                b_Ret = True
            End If
        End With

        sfdOP.Dispose()

        Return b_Ret
    End Function

    ''' <summary>
    ''' Only the chosen font's name and size are returned. Style flags such as bold or italic that
    ''' the user picks are not passed back.
    ''' </summary>
    Public Function ShowFontDialog(ByVal qFntNme As String, _
                                   ByVal sFntSiz As Single, _
                                   ByRef qRetFntNme As String, _
                                   ByRef sRetFntSiz As Single _
                                  ) As Boolean
        'Function    :フォント設定のダイアログを開く
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        'Update      :
        '               qFntNme  =  初期値フォント名
        '               sFntSiz  =  初期値フォントサイズ
        'Return
        '               qRetFntNme  =  返値フォント名
        '               sRetFntSiz  =  返値フォントサイズ
        Dim b_Ret As Boolean = False
        Dim FntOrg As Font

        ' The defaults are applied before the Font is built because the Font constructor rejects a
        ' size of zero or less. A name of only spaces trims to "" and is also replaced.
        If qFntNme.TrimEnd = "" Then
            qFntNme = DefaultFontName
        End If
        If sFntSiz <= 0 Then
            sFntSiz = DefaultFontSize
        End If

        Dim FD As New FontDialog
        With FD
            ' FntOrg is owned by this method and disposed at the end. The caller gets plain name
            ' and size values, not a Font object, so nothing needs disposing on the caller's side.
            FntOrg = New Font(qFntNme, sFntSiz)
            .Font = FntOrg         '初期表示フォントを設定
            ' Limits the sizes the user can choose to between 3 and 99 points, so sRetFntSiz stays
            ' in that range whenever the result is True.
            .MaxSize = 99         '選択できる最大のポイント数
            .MinSize = 3
            .FontMustExist = True  '存在しないフォントが選択されたとき警告
            .ShowEffects = False    '取り消し線・下線などの設定は表示しない
            If .ShowDialog() = DialogResult.OK Then
                With .Font
                    qRetFntNme = .Name
                    sRetFntSiz = .Size
                End With
                b_Ret = True
            End If
        End With
        FD.Dispose()
        FntOrg.Dispose()

        Return b_Ret

    End Function

    ''' <summary>
    ''' Two outputs must be read together. True with bRetExi False means the check ran and found no
    ''' file. False means the check threw, in which case bRetExi stays False and the error outputs
    ''' are filled.
    ''' </summary>
    Public Function b_Dir1(ByVal qPthFil As String, ByRef bRetExi As Boolean, Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Boolean
        'Function    :ファイルの存在チェック 
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        'Update      :
        '             Input     qPthFil  =  パス＋会社ID
        '             Output    bRetExi  =  存在(True/False)
        Dim b_Ret As Boolean = True
        bRetExi = False
        Try
            If My.Computer.FileSystem.FileExists(qPthFil) = True Then
                bRetExi = True
            End If
        Catch ex As Exception
            ' Inside a Catch, the Err object describes the caught exception. Its number and text
            ' go to the optional ByRef outputs, so a caller that omits them still gets False but
            ' loses the details. The same pattern repeats in the helpers below.
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            b_Ret = False
        End Try
        Return b_Ret
    End Function

    ''' <summary>
    ''' qPthFil holds a folder plus a file pattern. b_FilDiv splits a value such as "C:\data\*.csv"
    ''' into "C:\data" and "*.csv", and GetFiles then counts the matches. If the split fails, the
    ''' count stays 0 and the error outputs come from b_FilDiv.
    ''' </summary>
    Public Function b_Dir2(ByVal qPthFil As String, ByRef nRetExiS As Integer, Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Boolean
        'Function    :ファイルの存在数チェック
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        'Update      :
        '             Input     qPthFil  =  パス＋会社ID
        '             Output    nRetExiS  =  存在数
        Dim b_Ret As Boolean = True
        Dim qPth As String = ""
        Dim qFil As String = ""

        nRetExiS = 0
        Try
            If b_FilDiv(qPthFil, qPth, qFil, "", "", nRetErr, qRetErr) = False Then
                Exit Try
            End If
            qPth = q_AddYen(qPth)
            ' GetFiles searches only the top folder, not subfolders, and returns only files. The
            ' "*" and "?" wildcards in qFil are matched by the library, not by this code.
            For Each qFilOne As String In System.IO.Directory.GetFiles(qPth, qFil)
                nRetExiS = nRetExiS + 1
            Next
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            b_Ret = False
        End Try
        Return b_Ret
    End Function

    ''' <summary>
    ''' File names are stored from index 1 upward, and index 0 is never filled. After a successful
    ''' run, the array is trimmed so its upper bound is nRetExiS + 1. For example, three matches
    ''' fill indices 1 to 3 and leave 0 and 4 as Nothing.
    ''' </summary>
    Public Function b_Dir3(ByVal qPthFil As String, ByRef nRetExiS As Integer, ByRef qRetFilA() As String, Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Boolean
        'Function    :ファイルの存在チェック 
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        'Update      :
        '             Input     qPthFil  =  パス＋会社ID
        '             Output    nRetExiS =  存在数
        '             Output    qRetFilA =  ファイル名
        Dim b_Ret As Boolean = True
        Dim nSiz As Integer = 0
        Dim qPth As String = ""
        Dim qFil As String = ""

        nSiz = 1000
        ' The array is sized before the Try block, so the caller always receives an array. If an
        ' exception occurs, the final trim is skipped and the array keeps its working size of at
        ' least 1000.
        ReDim qRetFilA(nSiz)
        nRetExiS = 0
        Try
            If b_FilDiv(qPthFil, qPth, qFil, "", "", nRetErr, qRetErr) = False Then
                Exit Try
            End If
            qPth = q_AddYen(qPth)
            For Each qFilOne As String In System.IO.Directory.GetFiles(qPth, qFil)
                nRetExiS = nRetExiS + 1
                ' Grows by 1000 when the count reaches the upper bound, so the 1000th file raises
                ' the bound to 2000 before it is stored.
                If nRetExiS >= nSiz Then
                    nSiz = nSiz + 1000
                    ReDim Preserve qRetFilA(nSiz)
                End If
                qRetFilA(nRetExiS) = qFilOne

            Next
            ' Shrinks the array to the count found while keeping one spare slot after the last
            ' name. This matches the layout b_FilTxtIA uses for lines.
            ReDim Preserve qRetFilA(nRetExiS + 1)
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            b_Ret = False
        End Try
        Return b_Ret
    End Function

    ''' <summary>
    ''' Only the first character of qDrv is used, so "C", "C:" and "C:\Data" all describe drive C.
    ''' An empty qDrv gives an empty drive name, which DriveInfo rejects with an exception; that
    ''' exception is caught and reported through the error outputs.
    ''' </summary>
    Public Function GetDriveInfo(ByVal qDrv As String, _
                                 ByRef bRetOk As Boolean, _
                                 ByRef qRetTyp As String, _
                                 ByRef qRetNme As String, _
                                 ByRef qRetVol As String, _
                                 ByRef mRetSpc As Long, _
                                 ByRef mRetAll As Long, _
                                 Optional ByRef nRetErr As Integer = 0, _
                                 Optional ByRef qRetErr As String = "" _
                                ) As Boolean
        'Function    :ドライブの状態を取得
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        'Update      :2020/06/09
        Dim b_Ret As Boolean = True
        Try
            '==========================================================================
            '     qDrv  =  "C"    ⇒          qDrv  =  "C:\"
            '==========================================================================
            Dim A_drv As New System.IO.DriveInfo(Microsoft.VisualBasic.Left(qDrv, 1))
            ' When the drive is not ready (for example, an empty optical drive), qRetVol, mRetSpc
            ' and mRetAll are not assigned and keep the caller's values. Reading them from a drive
            ' that is not ready would throw.
            bRetOk = A_drv.IsReady                    ' ドライブの使用の準備ができているかどうか
            qRetTyp = ""
            ' Maps each DriveType to a three-letter code that callers compare as text. qRetTyp is
            ' cleared first, so any unmatched value returns "".
            Select Case A_drv.DriveType
                Case System.IO.DriveType.Fixed  '(「ハード ディスク」など固定されたメディア)
                    qRetTyp = "HDD"
                Case System.IO.DriveType.CDRom '(CD-ROM ドライブ)
                    '*               ※「DVD」と「CD-ROM」は区別できないため、"DVD"を返す
                    qRetTyp = "DVD"
                Case IO.DriveType.Ram '(RAM ディスク を表します。)
                    qRetTyp = "RAM"
                Case IO.DriveType.Removable '(「フロッピー ディスク」やUSB メモリーなど、着脱可能なメディア)
                    qRetTyp = "REM"
                Case IO.DriveType.Network '(ネットワーク ドライブ)
                    qRetTyp = "NET"
                Case IO.DriveType.NoRootDirectory '(ルート・ディレクトリがないドライブを表します。)
                    qRetTyp = "NON"
                Case IO.DriveType.Unknown '(既知ではない型のドライブを表します。)
                    qRetTyp = "UNK"
                Case Else
            End Select
            qRetNme = A_drv.Name
            If bRetOk Then
                qRetVol = A_drv.VolumeLabel               '  ドライブのボリューム ラベル

                '==========================================================================
                '     バイト単位で表しているので，必要なら
                '         (Long)m /1000 /1000  ⇒  MB
                '                    ※Longとしているのは32768Mb以上はオーバーフローとなるため
                '
                '     mRetSpc  =  A_drv.AvailableFreeSpace   空き容量
                '     mRetAll  =  A_drv.TotalSize            総容量
                mRetSpc = A_drv.AvailableFreeSpace
                ' Both sizes are in bytes and can exceed the Integer limit of 2,147,483,647; a 500
                ' GB drive reports about 500,000,000,000. AvailableFreeSpace is the space open to
                ' the current user, which can be less than the drive's total free space when
                ' quotas apply.
                mRetAll = A_drv.TotalSize
            End If
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            b_Ret = False
        End Try
        Return b_Ret
    End Function

    Public Function GetDayOfWeek(ByVal qDte As String, _
                                 ByVal nKnd As Integer, _
                                 ByRef nRetYear As Integer, _
                                 ByRef nRetMonth As Integer, _
                                 ByRef nRetDay As Integer, _
                                 ByRef qRetYou As String _
                                 ) As Boolean
        'Function    :曜日を求める
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        'Update      :
        '             Input     qDte  =  日付
        '                       nKnd  = 1:月 2:月曜 その他:月曜日
        '                               
        '             Output    nRetYear  =  年
        '                       nRetMonth =  月
        '                       nRetDay   =  日
        '                       qRetYou   =  曜日
        Dim b_Ret As Boolean = False
        Dim qWrk As String = ""

        ' When IsDate rejects the text, the function returns False and none of the outputs are
        ' touched.
        If IsDate(qDte) Then
            ' The year, month and day are cut from fixed character positions of the text rather
            ' than taken from the IsDate result. They only line up with a zero-padded year-first
            ' layout such as yyyy/MM/dd.
            nRetYear = ParseInt(q_StrLft(qDte, 4, 0))
            nRetMonth = ParseInt(q_StrMid(qDte, 6, 2, 0))
            nRetDay = ParseInt(q_StrRit(qDte, 2, 0))
            Dim dte As New DateTime(nRetYear, nRetMonth, nRetDay)
            ' The "dddd" format gives the full weekday name in the current culture. With a
            ' Japanese culture, a Monday gives 月曜日, so nKnd 1 returns 月, nKnd 2 returns 月曜, and
            ' any other value returns the full name. With an English culture, the same logic gives
            ' "M", "Mo" or "Monday".
            qWrk = dte.ToString("dddd")
            Select Case nKnd
                Case 1
                    qRetYou = q_StrLft(qWrk, 1, 0)
                Case 2
                    qRetYou = q_StrLft(qWrk, 2, 0)
                Case Else
                    qRetYou = qWrk
            End Select
            b_Ret = True
        End If
        Return b_Ret
    End Function

    ''' <summary>
    ''' The backup sits in the same folder with the extension replaced. For example, "C:\d\ID.txt"
    ''' becomes "C:\d\ID.bak". The original file is renamed, not copied, so it no longer exists
    ''' under its old name after a successful call.
    ''' </summary>
    Public Function BackupFile(ByVal qPthFil As String, Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Boolean
        'Function    :ファイルのバックアップ(拡張子を.bakに変更)
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        'Update      :
        Dim qPth As String = ""
        Dim qFil As String = ""
        Dim qNme As String = ""
        Dim qExt As String = ""
        Dim b_Ret As Boolean = True
        Dim qFilIn As String = ""
        Dim qFilOt As String = ""

        Try
            If b_FilDiv(qPthFil, qPth, qFil, qNme, qExt, nRetErr, qRetErr) = False Then
                Exit Try
            End If
            qPth = q_AddYen(qPth)
            ' qExt already starts with the dot, so joining the folder, name and extension rebuilds
            ' the original path.
            qFilIn = qPth & qNme & qExt
            qFilOt = qPth & qNme & ".bak"
            ' Any older .bak is removed first because File.Move throws when the destination
            ' exists. This delete runs even when the source file is missing, so in that case the
            ' old backup is lost and nothing replaces it.
            If System.IO.File.Exists(qFilOt) Then
                System.IO.File.Delete(qFilOt)
            End If
            If System.IO.File.Exists(qFilIn) Then
                ' 入力ファイルの名前を変える(ＩＤ.txt  ⇒  ＩＤ.bak)
                System.IO.File.Move(qFilIn, qFilOt)
            End If
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            b_Ret = False
        End Try
        Return b_Ret
    End Function

    ''' <summary>
    ''' A missing source is not treated as an error: nothing is copied and True is returned. With
    ''' bOverWrite False, File.Copy throws when qPthFil2 already exists, which gives False with the
    ''' error outputs filled.
    ''' </summary>
    Public Function CopyFile(ByVal bOverWrite As Boolean, ByVal qPthFil1 As String, ByVal qPthFil2 As String, Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Boolean
        'Function    :ファイルのコピー
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        'Update      :
        Const K_b_TRUE As Boolean = True
        Dim b_Ret As Boolean = True

        Try
            If System.IO.File.Exists(qPthFil1) Then
                Select Case bOverWrite
                    Case K_b_TRUE
                        '                        コピー元                       コピー先           上書
                        System.IO.File.Copy(qPthFil1, qPthFil2, True)
                    Case Else
                        '                        コピー元                       コピー先
                        System.IO.File.Copy(qPthFil1, qPthFil2)
                End Select
            End If
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            b_Ret = False
        End Try
        Return b_Ret
    End Function

    ''' <summary>
    ''' Each file in qPth1 that matches qFil1 is copied into qPth2 under the same name. The first
    ''' failure stops the loop, and files already copied stay in place. q_AddYen prepares qPth2 so a
    ''' bare file name can be appended directly; qPth1 goes straight to GetFiles.
    ''' </summary>
    Public Function CopyFilesByWildcard(ByVal bOverWrite As Boolean, ByVal qPth1 As String, ByVal qFil1 As String, ByVal qPth2 As String, Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Boolean
        'Function    :ファイルのコピー(ワイルド・カード)
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        'Update      :
        Const K_b_TRUE As Boolean = True
        Dim b_Ret As Boolean = True
        Dim qFil As String = ""

        qPth2 = q_AddYen(qPth2)
        Try
            For Each qFilOne As String In System.IO.Directory.GetFiles(qPth1, qFil1)
                qFil = System.IO.Path.GetFileName(qFilOne)
                Select Case bOverWrite
                    Case K_b_TRUE
                        '                        コピー元                       コピー先           上書
                        System.IO.File.Copy(qFilOne, qPth2 & qFil, True)
                    Case Else
                        '                        コピー元                       コピー先
                        System.IO.File.Copy(qFilOne, qPth2 & qFil)
                End Select
            Next
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            b_Ret = False
        End Try
        Return b_Ret
    End Function

    ''' <summary>
    ''' A file that does not exist counts as success, so callers can use this to clear a path
    ''' without checking it first. MoveFile relies on this.
    ''' </summary>
    Public Function b_FilDel(ByVal qPthFil As String, Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Boolean
        'Function    :ファイル削除
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        'Update      :
        Dim b_Ret As Boolean = True

        Try
            If System.IO.File.Exists(qPthFil) Then
                System.IO.File.Delete(qPthFil)
            End If
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            b_Ret = False
        End Try
        Return b_Ret
    End Function

    ''' <summary>
    ''' Deletes every match in the top folder only, and stops at the first file that cannot be
    ''' deleted, leaving earlier deletions done. On Windows, a pattern with a three-letter extension
    ''' such as *.txt can also match longer extensions that start with those letters.
    ''' </summary>
    Public Function b_FilDelWil(ByVal qPth As String, ByVal qFil As String, Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Boolean
        'Function    :ファイル削除(ワイルド・カード)
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        'Update      :
        Dim b_Ret As Boolean = True

        Try
            For Each qFilOne As String In System.IO.Directory.GetFiles(qPth, qFil)
                System.IO.File.Delete(qFilOne)
            Next
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            b_Ret = False
        End Try
        Return b_Ret
    End Function


    ''' <summary>
    ''' Reads the whole file as Shift_JIS text in one call. The Using block closes the reader even
    ''' when ReadToEnd throws. If an exception occurs, qRetClp keeps the caller's value and False is
    ''' returned.
    ''' </summary>
    Public Function ReadTextFile(ByVal qPthFil As String, _
                                 ByRef qRetClp As String, _
                                 Optional ByRef nRetErr As Integer = 0, _
                                 Optional ByRef qRetErr As String = "" _
                                ) As Boolean
        'Function    :ファイル読込(shift_jis)
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        'Update      :
        Dim b_Ret As Boolean = False

        Try
            Using sr As New System.IO.StreamReader(qPthFil, System.Text.Encoding.GetEncoding("shift_jis"))
                qRetClp = sr.ReadToEnd()
            End Using
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            Return b_Ret
        End Try
        b_Ret = True

        Return b_Ret
    End Function

    ''' <summary>
    ''' The False argument to StreamWriter replaces any existing content instead of appending, and
    ''' creates the file when it is missing. The text is written in Shift_JIS, the same encoding
    ''' ReadTextFile expects.
    ''' </summary>
    Public Function WriteTextFile(ByVal qPthFil As String, _
                                  ByVal qClp As String, _
                                  Optional ByRef nRetErr As Integer = 0, _
                                  Optional ByRef qRetErr As String = "" _
                                 ) As Boolean
        'Function    :ファイル格納(shift_jis, 既存ファイルは上書)
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        'Update      :
        Dim b_Ret As Boolean = False

        Try
            Using sw As New System.IO.StreamWriter(qPthFil, False, System.Text.Encoding.GetEncoding("shift_jis"))
                sw.Write(qClp)
            End Using
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            Return b_Ret
        End Try
        b_Ret = True

        Return b_Ret
    End Function

    ''' <summary>
    ''' Splits the text only and does not touch the disk. For example, "C:\data\ID.txt" gives
    ''' "C:\data", "ID.txt", "ID" and ".txt". Paths the Path methods reject raise an exception,
    ''' which is caught here and reported through the error outputs.
    ''' </summary>
    Public Function b_FilDiv(ByVal qPthFil As String, _
                             ByRef qRetPth As String, _
                             ByRef qRetFil As String, _
                             ByRef qRetNme As String, _
                             ByRef qRetExt As String, _
                             Optional ByRef nRetErr As Integer = 0, _
                             Optional ByRef qRetErr As String = "" _
                            ) As Boolean
        Dim b_Ret As Boolean = True
        Try
            qRetPth = System.IO.Path.GetDirectoryName(qPthFil)                 ' パス ※\は付かない
            qRetFil = System.IO.Path.GetFileName(qPthFil)                      ' ファイル名と拡張子               ※\は付かない
            qRetNme = System.IO.Path.GetFileNameWithoutExtension(qPthFil)     ' ファイル名(＊)                   ※\は付かない
            qRetExt = System.IO.Path.GetExtension(qPthFil)                     ' 拡張子                         ※.から始まる
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            b_Ret = False
        End Try
        Return b_Ret

    End Function

    ''' <summary>
    ''' Deleting the destination first makes the move act as an overwrite, because File.Move throws
    ''' when the target exists. A missing source does nothing and returns True. b_Ret becomes True
    ''' only after every step succeeds, so a failed delete or move returns False.
    ''' </summary>
    Public Function MoveFile(ByVal qPthFil1 As String, ByVal qPthFil2 As String, Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Boolean
        'Function    :ファイルの移動
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        '             qPthFil1 : 移動元のファイル
        '             qPthFil2 : 移動先のファイル
        'Update      :*****&******
        Dim b_Ret As Boolean = False

        Try
            If System.IO.File.Exists(qPthFil1) Then
                ' If the destination cannot be cleared, Exit Try skips the move and the True
                ' assignment. The caller gets False with b_FilDel's error details.
                If b_FilDel(qPthFil2, nRetErr, qRetErr) = False Then
                    Exit Try
                End If
                System.IO.File.Move(qPthFil1, qPthFil2)
            End If
            b_Ret = True
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            Exit Try
        End Try
        Return b_Ret
    End Function

    ''' <summary>
    ''' Moves each match in qPth1 into qPth2 under the same name. File.Move throws if a file with
    ''' that name already exists in qPth2, which stops the loop with the earlier moves already done.
    ''' </summary>
    Public Function MoveFilesByWildcard(ByVal qPth1 As String, ByVal qFil1 As String, ByVal qPth2 As String, Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Boolean
        'Function    :ファイルの移動
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        '             qPth1 : 移動元のパス
        '             qPth2 : 移動先のパス
        'Update      :*****&******
        Dim b_Ret As Boolean = True
        Dim qFil As String = ""

        qPth2 = q_AddYen(qPth2)
        Try
            For Each qFilOne As String In System.IO.Directory.GetFiles(qPth1, qFil1)
                qFil = System.IO.Path.GetFileName(qFilOne)
                System.IO.File.Move(qFilOne, qPth2 & qFil)
            Next
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            b_Ret = False
        End Try
        Return b_Ret
    End Function

    ''' <summary>
    ''' A blank or whitespace-only path returns False. Otherwise, the first character that appears
    ''' in GetInvalidPathChars causes an immediate False. The wildcards * and ? are not in that
    ''' list, so patterns pass this check.
    ''' </summary>
    Public Function IsValidPath(ByVal qPthFil As String) As Boolean
        'Function    :ファイル名チェック
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        '                   パスに使用できない文字列が含まれているかどうかを確認
        '           Input   qPthFil  =  パス
        'Update      :
        Dim b_Ret As Boolean = False
        Dim c As Char

        If qPthFil.Trim <> "" Then
            For Each c In System.IO.Path.GetInvalidPathChars()
                If InStr(qPthFil, c) > 0 Then
                    Return b_Ret
                End If
            Next
            b_Ret = True
        End If

        Return b_Ret
    End Function

    ''' <summary>
    ''' GetInvalidFileNameChars includes the folder separators, so a full path such as "C:\a.txt"
    ''' fails here even though it is a valid path. An empty name passes because IndexOfAny returns
    ''' -1.
    ''' </summary>
    Public Function HasValidFileNameChars(ByVal qFilNme As String) As Boolean
        'Function    :使用できない文字列が含まれているかどうかを確認
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        '             qFilNme  =  ファイル名
        'Update      :
        Dim b_Ret As Boolean = False

        '検査
        If 0 <= qFilNme.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) Then
            'ファイル名に使用できない文字列が含まれていた時
            b_Ret = False
        Else
            b_Ret = True
        End If

        Return b_Ret
    End Function

    ''' <summary>
    ''' Accepts only ASCII digits (48 to 57), upper-case letters (65 to 90), lower-case letters (97
    ''' to 122), '-' (45), '.' (46) and '_' (95). For example, "ab-1.txt" passes, while "a b" stops
    ''' at the space (32).
    ''' </summary>
    Public Function IsSafeFileName(ByVal qFilNme As String) As Boolean
        'Function    :英数字のチェック
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        '             qFilNme  =  ファイル名
        'Update      :
        Dim b_Ret As Boolean = False
        Dim nIdx As Integer = 0
        Dim nLen As Integer = qFilNme.Length
        Dim A As Integer = 0

        For nIdx = 1 To nLen
            A = Asc(q_StrMid(qFilNme, nIdx, 1, 0))
            If (A >= 48 And A <= 57) = False And _
               (A >= 65 And A <= 90) = False And _
               (A >= 97 And A <= 122) = False And _
                A <> 45 And _
                A <> 46 And _
                A <> 95 Then
                '-._
                Exit For
            End If
        Next
        ' The loop leaves nIdx at nLen + 1 only when it finishes without Exit For, so this test
        ' tells whether every character passed. An empty name skips the loop with nIdx = 1 > 0, so
        ' it returns True.
        If nIdx > nLen Then
            b_Ret = True
        End If

        Return b_Ret
    End Function

    ''' <summary>
    ''' Codes 1, 2 and 4 copy, move and delete; any other code does nothing and returns True. Copy
    ''' and move always overwrite the destination.
    ''' </summary>
    Public Function ApplyFileOperation(ByVal nKnd As Integer, ByVal qPthFil1 As String, ByVal qPthFil2 As String, Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Boolean
        'Function    :ファイル処理
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        '             nKnd    =  1:コピー 2:移動 4:削除
        'Update      :*****&******
        Const K_b_TRUE As Boolean = True
        Dim b_Ret As Boolean = True

        Try
            Select Case nKnd
                Case 1
                    '                            コピー元                       コピー先           上書
                    System.IO.File.Copy(qPthFil1, qPthFil2, K_b_TRUE)
                ' The move is done as copy-then-delete, which also works across volumes. If the
                ' delete fails, both files remain and False is returned.
                Case 2
                    ' Copying a file onto itself and then deleting the source would remove the
                    ' only copy, so identical path strings are skipped. The comparison is on the
                    ' text only.
                    If qPthFil1 <> qPthFil2 Then
                        '                            移動元                         移動先             上書
                        System.IO.File.Copy(qPthFil1, qPthFil2, K_b_TRUE)
                        System.IO.File.Delete(qPthFil1)
                    End If
                Case 4
                    ' File.Delete does not raise an error for a file that does not exist, so
                    ' deleting an absent file still returns True.
                    System.IO.File.Delete(qPthFil1)
                Case Else
            End Select

        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            b_Ret = False
        End Try
        Return b_Ret
    End Function

    ''' <summary>
    ''' Uses legacy VB file numbers. FreeFile picks a number that is not in use, and LineInput reads
    ''' one line at a time without its line break. Every line is rejoined with CrLf, so "a", CrLf,
    ''' "b" comes back as two rows with a trailing CrLf added.
    ''' </summary>
    Public Function b_FilTxtI(ByVal qPthFil As String, _
                              ByRef nRetRowS As Integer, _
                              ByRef qRetTxt As String, _
                              Optional ByRef nRetErr As Integer = 0, _
                              Optional ByRef qRetErr As String = "" _
                             ) As Boolean
        'Function    :テキスト読込 （入力ボックス用）
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        'Update      :
        Dim b_Ret As Boolean = True
        Dim nRow As Integer = 0
        Dim qWrk As String = ""
        Dim nFil As Integer = FreeFile()

        Try
            FileOpen(nFil, qPthFil, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)
            Do While EOF(nFil) = False
                nRow = nRow + 1
                qWrk = qWrk & LineInput(nFil) & CrLf
            Loop
            FileClose(nFil)
            ' Both outputs are assigned only after the whole file has been read, so a failed read
            ' leaves the caller's values unchanged.
            nRetRowS = nRow
            qRetTxt = qWrk
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            ' Closes the file number on the error path as well, so the number is released even
            ' when a read fails partway.
            FileClose(nFil)
            b_Ret = False
        End Try

        Return b_Ret
    End Function

    ''' <summary>
    ''' Lines are stored from index 1, and the array grows in steps of 10000. The first bound is
    ''' 10001, and it becomes 20001 when the 10000th line is reached. At the end, the array is
    ''' trimmed to nRetLinS + 1, the same layout b_Dir3 produces.
    ''' </summary>
    Public Function b_FilTxtIA(ByVal qPthFil As String, _
                               ByRef nRetLinS As Integer, _
                               ByRef qRetLinA() As String, _
                               Optional ByRef nRetErr As Integer = 0, _
                               Optional ByRef qRetErr As String = "" _
                              ) As Boolean
        'Function    :テキスト読込 （入力配列用）
        'Return      :True  = 処理OK, False = 処理NG
        'Create      :*****&******
        'Update      :
        Dim b_Ret As Boolean = True
        Dim nSiz As Integer = 0
        Dim nFil As Integer = FreeFile()

        nRetLinS = 0
        nSiz = 10000
        ' The array is sized before the Try block, so on failure the caller still gets an array.
        ' nRetLinS holds the number of lines counted up to the point of the exception.
        ReDim qRetLinA(nSiz + 1)
        Try
            '  ファイル・オープン
            '--                        オープン・モード  アクセス    利用制限               レコード長(既定)
            FileOpen(nFil, qPthFil, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)
            '  ファイル・データ読込
            Do While EOF(nFil) = False
                nRetLinS = nRetLinS + 1
                If nRetLinS >= nSiz Then
                    nSiz = nSiz + 10000
                    ReDim Preserve qRetLinA(nSiz + 1)
                End If
                qRetLinA(nRetLinS) = LineInput(nFil)
            Loop
            ReDim Preserve qRetLinA(nRetLinS + 1)
            ' ファイルのクローズ
            FileClose(nFil)
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            FileClose(nFil)
            b_Ret = False
        End Try

        Return b_Ret
    End Function

End Module
