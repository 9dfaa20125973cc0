Option Explicit On
Option Infer Off
Option Strict On
Imports System.Drawing.Printing
Imports System.IO
Imports System.Security.Cryptography

Imports System.Text
Imports System.Threading

Partial Module CommonUtils

    ''' <summary> クリップボード取出し行数 </summary>
    ''' <param name="qClp"> クリップボード（空もあり）</param>
    ''' <returns> クリップボード行数（0～） </returns>
    Public Function n_ClpRowS(qClp As String) As Integer
        ' This counts CRLF separators, not lines. "a" gives 0, "a" & CrLf & "b" gives 1, and an
        ' empty string gives 0.
        Return (Split(qClp, CrLf).Length - 1)
    End Function

    ''' <summary>
    ''' コマンドライン取得
    ''' </summary>
    ''' <param name="qRetCmdA">( Ret) コマンドライン(0)=実行ファイル名、(1)～(n)=ユーザーが設定した文字列</param>
    ''' <returns>(Int)戻り値の件数、エラー=0</returns>
    Public Function n_Cmd2(ByRef qRetCmdA() As String) As Integer
        Dim z0Col As Integer = 0
        Dim z0Ret As Integer = -1 ' (Int)戻り値
        Dim qBufCmdA() As String

        ReDim qRetCmdA(1 + 1000)
        qBufCmdA = System.Environment.GetCommandLineArgs()
        Try
            ' Element 0 is the executable and is skipped, so user arguments land in 1..n and n is
            ' returned, with slot n + 1 left empty. More than 1001 user arguments overflow the
            ' buffer, are caught, and give 0.
            For Each z0Cmd As String In qBufCmdA
                z0Ret += 1
                If z0Ret >= 1 Then qRetCmdA(z0Ret) = z0Cmd
            Next
        Catch ex As Exception
            ' On failure z0Col is still 0 and the array keeps all 1002 slots.
            GoTo JmpEnd
        End Try
        z0Col = z0Ret
        ReDim Preserve qRetCmdA(z0Col + 1)
JmpEnd:
        Return (z0Col)
    End Function

    ''' <summary> 月の日数を返す </summary>
    ''' <param name="nYear"> (Int)西暦(1980～9999) </param>
    ''' <param name="nMonth"> (Int)月(1～12) </param>
    ''' <returns>(Int)月の日数(28～31)</returns>
    Public Function n_DayS(nYear As Integer, nMonth As Integer) As Integer
        ' A month outside 1–12 or a year outside 1–9999 throws. Month 2 of a leap year gives 29.
        Return DateTime.DaysInMonth(nYear, nMonth)
    End Function

    ''' <summary> 完全な日付かチェック </summary>
    ''' <param name="qDte"> 日付文字列 | Now</param>
    ''' <returns> 指定日付 (int)yyyymmdd</returns>
    Public Function ParseDateToInt(qDte As String) As Integer
        Dim z0Day As Integer = 0
        Dim z0Mon As Integer = 0
        Dim z0Yer As Integer = 0
        Dim z0Ret As Integer = 0

        Select Case LCase(qDte)
            Case "now" : qDte = Now.ToString("yyyy/MM/dd")
            Case Else : If Not IsDate(qDte) Then GoTo JmpEnd
        End Select
        Try
            ' These fixed positions accept only zero-padded yyyy/MM/dd. IsDate accepts a one-digit
            ' month, but Mid then reads the digit plus the separator, CInt throws, and the result
            ' is 0.
            z0Yer = CInt(Left(qDte, 4))
            z0Mon = CInt(Mid(qDte, 6, 2))
            z0Day = CInt(Mid(qDte, 9, 2))
            Select Case z0Yer
                Case 1000 To 9999
                Case Else : GoTo JmpEnd
            End Select
            Select Case z0Mon
                Case 1 To 12
                Case Else : GoTo JmpEnd
            End Select
            Select Case z0Day
                Case 1 To 31
                Case Else : GoTo JmpEnd
            End Select
            ' Packing as year*10000 + month*100 + day makes results compare numerically in date
            ' order.
            z0Ret = z0Yer * 10000 + z0Mon * 100 + z0Day
        Catch ex As Exception
            z0Ret = 0
        End Try
JmpEnd:
        Return (z0Ret)
    End Function

    ''' <summary>
    ''' 排他設定 | 排他情報取得 | 排他解除
    ''' </summary>
    ''' <param name="nKnd">1=排他情報取得, 2=排他設定, 3=排他情報初期化, 4=排他情報初期化(全)</param>
    ''' <param name="qPthFil">対象ファイル</param>
    ''' <param name="nGrp">グループ 0～</param>
    ''' <param name="oRetExc">排他情報</param>
    ''' <param name="qRetErr">(Opt) (Ret) エラーメッセージ</param>
    ''' <param name="nRetErr">(Opt) (Ret) エラー番号</param>
    ''' <returns></returns>
    Public Function ProcessExchangeFile(nKnd As Integer, qPthFil As String, nGrp As Integer, ByRef oRetExc As ExcStr,
                          Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Integer
        Dim z0Flg As Boolean = False
        Dim z0Fnd As Boolean = False
        Dim z0Col As Integer = Nothing      ' デバッグ用 [カラム数]
        Dim z0Ret As Integer = Nothing      ' (Ret) 実行結果
        Dim i As Integer = 0          ' ループ・カウンタ
        Dim j As Integer = Nothing    ' ループ・カウンタ
        Dim qTxt As String = ""
        Dim qUsr As String = ""
        Dim qAtrCol() As String = New String(0) {}
        Dim qClpRow() As String = New String(0) {}

        If ReadTextFile(qPthFil, qTxt, nRetErr, qRetErr) Then
            qTxt = q_PwdDec(2, qTxt, z0Flg)
            ' 列情報を分割
            a_ClpAryRow(qTxt, j, qClpRow) ' 行分割
            If qClpRow(j) = "" Then j -= 1 ' 最後の改行の後の空行は数えない
            Select Case nKnd ' 0～
                ' Kind 1 only reads. It returns 1 without touching the file, and oRetExc is filled
                ' only when the row has at least four columns.
                Case 1, 2
                    If nGrp > j Then GoTo JmpEnd
                    a_ClpAryCol(qClpRow(nGrp), z0Col, qAtrCol)
                    If z0Col < 1 Then GoTo JmpEnd
                    qUsr = System.Environment.MachineName
                    If z0Col >= 4 Then
                        With oRetExc
                            .nGrp = nGrp : .nDte = ParseInt(qAtrCol(2)) : .nTme = ParseInt(qAtrCol(3))
                            .qPcNme = qAtrCol(4)
                            If z0Col >= 5 Then .qExt = qAtrCol(5) Else .qExt = ""
                        End With
                        ' ユーザーが異なる場合
                        If qAtrCol(4) <> qUsr Then
                            z0Fnd = True : z0Ret = -1
                            GoTo JmpEnd
                        End If
                    End If
                    Select Case nKnd
                        Case 2
                            With oRetExc
                                .nGrp = nGrp
                                .nDte = ParseDateToInt("now") : .nTme = ParseTimeToInt("now")
                                .qPcNme = qUsr
                                .qExt = ""
                            End With
                            ' Row layout written here: column 1 kept, then date yyyymmdd, time
                            ' HHmmss, machine name and an empty extra field, all tab separated.
                            ' Columns 2 to 5 are what kinds 1 and 2 read back.
                            qClpRow(nGrp) = qAtrCol(1) & vbTab & oRetExc.nDte.ToString & vbTab & oRetExc.nTme.ToString & vbTab & qUsr & vbTab & oRetExc.qExt
                    End Select
                Case 3 ' 排他情報(date～ext)を削除 行数は残る
                    If nGrp > j Then GoTo JmpEnd
                    a_ClpAryCol(qClpRow(nGrp), z0Col, qAtrCol)
                    If z0Col < 1 Then GoTo JmpEnd
                    ' Kind 3 keeps only column 1, whichever machine holds the lock. Rows are never
                    ' removed, so group numbers stay stable.
                    qClpRow(nGrp) = qAtrCol(1)
                Case 4 ' 排他情報(date～ext)を削除 行数は残る
                    For i = 1 To j ' [行]
                        a_ClpAryCol(qClpRow(i), z0Col, qAtrCol)
                        If z0Col < 1 Then
                        Else
                            qClpRow(i) = qAtrCol(1)
                        End If
                    Next
            End Select
            ' ファイル書込み
            Select Case nKnd
                Case 2 To 4
                    Dim sb As New System.Text.StringBuilder()
                    ' 行分離分割
                    For i = 1 To j ' [行]
                        sb.Append(qClpRow(i) & CrLf)
                    Next
                    ' ファイル書込み
                    qTxt = sb.ToString
                    ' 暗号化
                    qTxt = EncryptPassword(2, qTxt, z0Flg)
                    If Not WriteTextFile(qPthFil, qTxt, nRetErr, qRetErr) Then GoTo JmpEnd
            End Select
            z0Fnd = True : z0Ret = 1
        End If
JmpEnd:
        ' Every exit without z0Fnd, including a failed read or write, sets nRetErr = -1 and this
        ' message and replaces any error that ReadTextFile or WriteTextFile returned. Results are
        ' 1 done, -1 held by another machine, 0 otherwise.
        If Not z0Fnd Then
            nRetErr = -1
            qRetErr = "グループ（" & nGrp.ToString & "）や データの範囲外です。"
        End If
        Return (z0Ret)
    End Function

    ''' <summary> ファイル数返す </summary>
    ''' <param name="qFol"> フォルダ名(完全パス, 最後に\不要) </param>
    ''' <returns> (Int)ファイル数0～ | 取得したファイル数</returns>
    Public Function CountFiles(qFol As String) As Integer
        ' Only top-level files are counted. There is no Try, so a missing folder throws.
        Return (Directory.GetFiles(qFol).Length)
    End Function

    ''' <summary> フォルダ内のファイルの配列 </summary>
    ''' <param name="qFolBas"> ルートフォルダ名(完全パス, 最後にイエンマークなし) </param>
    ''' <param name="qRetFilA"> (Ref)ファイルの一覧(フルパス) | 先頭使用無し </param>
    ''' <param name="qRetErr">(Opt)(Ret) エラーメッセージ | Err.Number=0 </param>
    ''' <param name="nRetErr">(Opt)(Ret) エラー番号 | Err.Description="" </param>
    ''' <returns>(Int)取得したファイルの数(0～)、エラー=-1</returns>
    Public Function ListFiles(qFolBas As String, ByRef qRetFilA() As String,
                              Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Integer
        Dim z0Ret As Integer = 0 ' (Ret) (Int)取得したファイルの件数 0～

        Dim i As Integer = 0  ' (Int)ループカウンタ
        Dim nWatFilSiz As Integer

        Try
            Dim qBufFilFll() As String = Directory.GetFiles(qFolBas, "*")
            z0Ret = qBufFilFll.Length
            ' Results sit in 1..z0Ret with slot 0 and slot z0Ret + 1 left empty, so an empty
            ' folder still yields a two-element array.
            ReDim qRetFilA(0 To z0Ret + 1)
            nWatFilSiz = z0Ret
            For i = 1 To nWatFilSiz
                qRetFilA(i) = qBufFilFll(i - 1)
            Next i
        Catch ex As Exception
            z0Ret = -1
            With Err() : nRetErr = .Number : qRetErr = .Description : End With
        End Try
        Return (z0Ret)
    End Function

    ''' <summary> フォルダ内のフォルダの配列,ルートあり 条件の指定あり </summary>
    ''' <param name="qFolBas">ルートフォルダ名(完全パス, 最後にイエンマークなし)</param>
    ''' <param name="bAll">True=サブフォルダ含む, False=サブフォルダ一括(中にサブフォルダをもたない)</param>
    ''' <param name="qRetFolA">(Ref)フォルダの一覧(フルパス) | 先頭使用無し</param>
    ''' <param name="qRetErr">(Opt)(Ret) エラーメッセージ | Err.Number＝ 0 </param>
    ''' <param name="nRetErr">(Opt)(Ret) エラー番号 | Err.Description＝ "" </param>
    ''' <returns>(Int)取得したフォルダの数(0～)、エラー=-1</returns>
    Public Function n_FolSubGen(qFolBas As String, bAll As Boolean, ByRef qRetFolA() As String,
                                Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Integer
        Dim z0Flg As Boolean = True

        Dim i As Integer = 0  ' (Int)ループカウンタ
        Dim nWatFldSiz As Integer

        Dim qBufFldFll() As String = New String(0) {}
        Dim z0Ret As Integer = 0 ' (Ret) (Int)取得したフォルダの件数 0～
        Try
            Select Case bAll
                Case z0Flg
                    ' With AllDirectories one unreadable subfolder throws, and the whole call
                    ' returns -1.
                    qBufFldFll = Directory.GetDirectories(qFolBas, "*", SearchOption.AllDirectories)
                    z0Ret = qBufFldFll.Length
                    ReDim qRetFolA(0 To z0Ret + 1)
                    nWatFldSiz = z0Ret
                    For i = 1 To nWatFldSiz
                        qRetFolA(i) = qBufFldFll(i - 1)
                    Next i
                Case Else
                    qBufFldFll = Directory.GetDirectories(qFolBas, "*", SearchOption.TopDirectoryOnly)
                    z0Ret = qBufFldFll.Length
                    ReDim qRetFolA(0 To z0Ret + 1)
                    nWatFldSiz = z0Ret
                    For i = 1 To nWatFldSiz
                        qRetFolA(i) = qBufFldFll(i - 1)
                    Next i
            End Select
        Catch ex As Exception
            z0Ret = -1
            With Err() : nRetErr = .Number : qRetErr = .Description : End With
        End Try
        Return (z0Ret)
    End Function

    ''' <summary> フォルダ内のフォルダの配列, ルートなし, システムフォルダ以外 </summary>
    ''' <param name="qFolBas"> ルートフォルダ名(完全パス, 最後にイエンマークなし) </param>
    ''' <param name="bAll">True=サブフォルダ含む, False=サブフォルダ一括(中にサブフォルダをもたない)</param>
    ''' <param name="qRetFolA"> (Ref)フォルダの一覧(フルパス) | 先頭使用無し </param>
    ''' <param name="qRetErr">(Opt)(Ret) エラーメッセージ | Err.Number=0 </param>
    ''' <param name="nRetErr">(Opt)(Ret) エラー番号 | Err.Description="" </param>
    ''' <returns>(Int)取得したフォルダの数(0～)、エラー=-1</returns>
    Public Function n_FolSubRoot(qFolBas As String, bAll As Boolean, ByRef qRetFolA() As String,
                                 Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Integer
        Dim z0Flg As Boolean = True
        Dim z0Siz As Integer = 0 ' ルートフォルダー内の一覧サイズ
        Dim z0Ret As Integer = 0 ' (Int)ルートフォルダー内のフォルダの件数
        Dim nPos As Integer = 0 ' (Int)書込み済みのフォルダの件数
        Dim nBufCnt As Integer = 0 ' ( - )シムルーチン戻り値
        Dim z0Col As Integer = 0 ' (Ret)取得したフォルダの件数
        Dim l As Integer = 0 ' ループカウンタ
        Dim k As Integer = 0 ' ループカウンタ
        Dim nWatSiz As Integer

        Dim qBuf() As String ' ルートフォルダー内の一覧バッファ
        Dim qBufSub() As String = New String(0) {} ' ( - )シムルーチン用バッファ
        z0Siz = 1000 : ReDim qBuf(z0Siz + 1)
        Try
            ' ルートフォルダの直下にはあるが、システムフォルダを除く処理
            For Each qBufFol As String In My.Computer.FileSystem.GetDirectories(qFolBas, FileIO.SearchOption.SearchTopLevelOnly)
                ' Passing 4 and Length - 3 compares the path after its first three characters. The
                ' two names below are excluded only when qFolBas is a drive root such as C:\.
                Dim qFolNme As String = q_StrMid(qBufFol, 4, qBufFol.Length - 3, 0)
                ' システムフォルダー または ごみ箱を除く
                If qFolNme <> "System Volume Information" AndAlso qFolNme <> "$RECYCLE.BIN" Then
                    z0Ret += 1
                    ' qBuf grows in steps of 1000. The 1001st folder raises capacity from 1000 to
                    ' 2000, and slot 0 stays unused.
                    If z0Ret > z0Siz Then
                        z0Siz += 1000
                        ReDim Preserve qBuf(z0Siz + 1)
                    End If
                    qBuf(z0Ret) = qBufFol '(フォルダー名)
                End If
            Next
            ' ルートフォルダー以外
            Select Case bAll
                Case z0Flg
                    ' From here z0Siz holds the running total of entries in qRetFolA. It no longer
                    ' holds the qBuf capacity.
                    z0Siz = 0
                    nWatSiz = z0Ret
                    ' With bAll True the result lists only folders beneath each root-level folder,
                    ' in root order. The root-level folders themselves are not included.
                    For l = 1 To nWatSiz ' (qBuf)ルートフォルダー [行]ループ
                        ' n_FolSubGen redimensions qBufSub on each call, and only its first
                        ' nBufCnt entries are copied, so leftovers from an earlier root are never
                        ' read. One failing root folder makes the whole result -1.
                        nBufCnt = n_FolSubGen(qBuf(l), True, qBufSub, nRetErr, qRetErr)
                        If nBufCnt = -1 Then : z0Col = -1 : GoTo JmpEnd : End If
                        z0Siz += nBufCnt ' ( + )	サイズ変更
                        ReDim Preserve qRetFolA(1 + z0Siz)
                        For k = 1 To nBufCnt ' (nBufCnt)サイズは小さい [行]ループ
                            qRetFolA(nPos + k) = qBufSub(k)
                        Next k
                        nPos = z0Siz
                    Next l
                    z0Col = nPos
                Case Else
                    ReDim Preserve qBuf(z0Ret + 1) : qRetFolA = qBuf
                    z0Col = z0Ret
            End Select
        Catch ex As Exception
            z0Col = -1
            With Err() : nRetErr = .Number : qRetErr = .Description : End With
        End Try
JmpEnd:
        Return (z0Col)
    End Function

    ''' <summary> 現在時刻からの差を返す </summary>
    ''' <param name="nHour"> 時刻(0～23) </param>
    ''' <param name="nMinute"> 分(0～59) </param>
    ''' <returns> 差(分)[-]なし, [+]未来, [-]過去 </returns>
    Public Function n_FromNowM(nHour As Integer, nMinute As Integer) As Integer
        Dim z0Delt, z0Fro As Date
        z0Fro = CDate(FormatDate(-1, False, 11) & " " & nHour.ToString & ":" & nMinute.ToString & ":00")
        z0Delt = Now
        ' A positive result means the given time lies ahead of Now, a negative one behind it.
        Return (CInt(DateDiff(DateInterval.Minute, z0Delt, z0Fro)))
    End Function

    ''' <summary>
    ''' 文字列をサーチする
    ''' </summary>
    ''' <param name="qStr">対象の文字列</param>
    ''' <param name="qFnd">検索する文字列</param>
    ''' <param name="bFzy">True=あいまい検索, False=通常の検索（見つかった場合の位置は同じ，見つからない場合は0）</param>
    ''' <param name="nStt">(Opt)検索する位置 １～ 省略時は１</param>
    ''' <returns>qFndが見つかったqStr内での位置、  見つからない場合= 0 </returns>
    Public Function n_Instr(qStr As String, qFnd As String, bFzy As Boolean, Optional ByRef nStt As Integer = 1) As Integer
        Dim z0Flg As Boolean = True  ' フラグ
        Dim z0Ret As Integer = 0 ' 戻り値

        Select Case bFzy
            Case z0Flg
                ' Text comparison ignores case and follows the current culture. nStt below 1
                ' throws.
                z0Ret = InStr(nStt, qStr, qFnd, CompareMethod.Text)
            Case Else
                ' 大文字、小文字区別する
                z0Ret = InStr(nStt, qStr, qFnd, CompareMethod.Binary)
        End Select
        Return (z0Ret)
    End Function

    ''' <summary> バイト数を返す </summary>
    ''' <param name="qTxt"> 文字列 </param>
    ''' <returns> (int)バイト数 0～ </returns>
    Public Function n_LenB(qTxt As String) As Integer
        ' Shift_JIS counts ASCII as one byte and most Japanese characters as two, so "aあ" gives 3.
        Return Encoding.GetEncoding("Shift_JIS").GetByteCount(qTxt)
    End Function

    ''' <summary> プリンタ名を返す </summary>
    ''' <param name="qRetNmeA">(Ref) (Str)プリンタ名の一覧(先頭無し)</param>
    ''' <returns>(Int)プリンタの個数(0～)、エラー=0</returns>
    Public Function ListInstalledPrinters(ByRef qRetNmeA() As String) As Integer
        Dim z0Ret As Integer = 0 ' (Ret)戻り値
        Dim z0Col As Integer = 0 ' (Int)結果の行数

        ' Names go to 1..n with slot 0 unused. More than 5000 printers overflow the buffer, are
        ' caught, and return 0.
        ReDim qRetNmeA(1 + 5000) ' (qRetNme)5000行
        Try
            For Each qPrn As String In PrinterSettings.InstalledPrinters
                z0Col += 1
                qRetNmeA(z0Col) = qPrn
            Next
            ReDim Preserve qRetNmeA(z0Col + 1)
            z0Ret = z0Col
        Catch ex As Exception
        End Try
        Return (z0Ret)
    End Function

    ''' <summary> 関連動作 </summary>
    ''' <param name="qPthFil"> 対象ファイルのフルパス </param>
    ''' <param name="qRetVerbA"> (Ret)関連動作の配列名 </param>
    ''' <returns> (Int)関連動作の数、エラー= 0 </returns>
    Public Function n_RefVerbS(qPthFil As String, ByRef qRetVerbA() As String) As Integer
        Dim z0Siz As Integer = 0 ' 一覧のサイズ
        Dim z0Cnt As Integer = 0 ' 実際の数
        Dim z0Col As Integer = 0 ' (Ret) 関連動作の数 ( 0 )結果が無い場合、または、エラー時
        ' 関連付けられた動作の情報を取得する
        Dim oPsi As New ProcessStartInfo(qPthFil)

        Try
            For Each z0Verb As String In oPsi.Verbs
                If z0Cnt <= z0Siz Then : z0Siz += 1000 : ReDim Preserve qRetVerbA(1 + z0Siz) : End If
                z0Cnt += 1
                qRetVerbA(z0Cnt) = z0Verb
            Next
            z0Col = z0Cnt
            ' With no verbs the array ends with two empty slots and 0 is returned. A file type
            ' with no association gives no verbs.
            ReDim Preserve qRetVerbA(1 + z0Col)
        Catch ex As Exception
            ' エラー
        End Try
        Return (z0Col)
    End Function

    ''' <summary> 乱数(数値厳密) </summary>
    ''' <param name="nNumL">(Int)個数の下限値</param>
    ''' <param name="nNumU">(Int)個数の上限値</param>
    ''' <returns>(Int)サイズ, nNumL≦(Int)戻り値＜nNumU</returns>
    Public Function n_Rnd(nNumL As Integer, nNumU As Integer) As Integer
        Dim z0Ret As Integer = Nothing
        ' 乱数インスタンス生成（初回のみ：呼ぶたびに作ると時刻の種が重なり同じ値が続く）
        Static z0Rnd As New Random()
        ' 乱数を生成する
        z0Ret = z0Rnd.Next(nNumL, nNumU)
        Return (z0Ret)
    End Function

    ' ⭐暗号論的に安全な乱数（数値厳密）
    Public Function n_RndHrd(nNumMax As Integer) As Integer
        Dim z0Ret As Integer = 0 ' 0 ≤ 戻り (Int) < nNumMax
        Dim z0Byte(0 To 3) As Byte
        Dim z0Rng As New RNGCryptoServiceProvider()
        z0Rng.GetBytes(z0Byte)
        ' Mod runs before Abs, so Int32.MinValue never reaches Math.Abs. Mod takes the sign of the
        ' dividend: -7 Mod 5 = -2, which Abs turns into 2. nNumMax 0 throws DivideByZeroException.
        z0Ret = Math.Abs(BitConverter.ToInt32(z0Byte, 0) Mod nNumMax)
        z0Rng.Dispose()
        Return (z0Ret)
    End Function

    ''' <summary> タブコントロールの上下で切替 </summary>
    ''' <param name="oTab"> タブオブジェクト </param>
    ''' <param name="e"> キーイベント </param>
    ''' <returns> (int)選択インデックス 上=0開始, ↓キー以外= 0 </returns>
    Public Function n_TabDwn(oTab As TabControl, e As KeyEventArgs) As Integer
        Dim z0Ret As Integer = 0
        Select Case e.KeyCode
            Case Keys.Down
                ' There is no wrap-around: on the last tab the result equals TabCount, and any
                ' other key returns 0, so the caller must bound the index.
                z0Ret = oTab.SelectedIndex + 1

        End Select
        Return z0Ret
    End Function

    ''' <summary>
    ''' 指定時刻の前後を返す
    ''' </summary>
    ''' <param name="qTme"> 時間( Now|hh:mm:ss ) </param>
    ''' <returns> 時間 (Int)HHmmss, 失敗 = 0</returns>
    Public Function ParseTimeToInt(qTme As String) As Integer
        Dim z0Sec As Integer = 0
        Dim z0Min As Integer = 0
        Dim z0Hor As Integer = 0
        Dim z0Ret As Integer = 0

        Select Case LCase(qTme)
            Case "now" : qTme = Now.ToString("HH:mm:ss")
            ' Only exact 8-character hh:mm:ss text is accepted, so "9:05:30" returns 0.
            Case Else : If Len(qTme) <> 8 Then GoTo JmpEnd
        End Select
        ' There is no Try here, so 8 characters with non-digits in these positions make CInt throw
        ' out of this function. "09:05:30" gives 90530.
        z0Hor = CInt(Left(qTme, 2))
        z0Min = CInt(Mid(qTme, 4, 2))
        z0Sec = CInt(Mid(qTme, 7, 2))
        Select Case z0Hor
            Case 0 To 23
                Select Case z0Min
                    Case 0 To 59
                        Select Case z0Sec
                            Case 0 To 59
                                z0Ret = z0Hor * 10000 + z0Min * 100 + z0Sec
                        End Select
                End Select
        End Select
JmpEnd:
        Return (z0Ret)
    End Function

    ''' <summary> テキストの行数を返す </summary>
    ''' <param name="qTxt"> 対象文字列 </param>
    ''' <returns> (int)行数 0～ </returns>
    Public Function n_TxtRowS(qTxt As String) As Integer
        Dim z0Ret As Integer = 0
        Dim qStr() As String = New String(0) {CrLf}
        Try
            ' Unlike n_ClpRowS this counts pieces: "" and "a" give 1, and "a" & CrLf gives 2.
            ' Nothing throws and is reported as 0.
            z0Ret = qTxt.Split(qStr, StringSplitOptions.None).GetUpperBound(0) + 1
        Catch ex As Exception
        End Try
        Return z0Ret
    End Function

    ''' <summary>1次元配列の上限を返す</summary>
    ''' <param name="qAry">ユーザー定義型, オブジェクト型</param>
    ''' <param name="qRetErr">(Opt)(Ret) エラーメッセージ | Err.Number=0 </param>
    ''' <param name="nRetErr">(Opt)(Ret) エラー番号 | Err.Description="" </param>
    ''' <returns>(Int)UBound, エラー=-1: | 0～|存在しない場合もエラー</returns>
    Public Function n_Ubound1(qAry() As String,
               Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Integer
        Dim z0Ret As Integer = 0 ' (Int)上限
        Try
            ' A Nothing array throws and returns -1. An empty array also gives -1, from UBound
            ' itself.
            z0Ret = UBound(qAry, 1)
        Catch ex As Exception
            With Err() : nRetErr = .Number : qRetErr = .Description : End With
            z0Ret = -1
        End Try
        Return (z0Ret)
    End Function

    ''' <summary>2次元配列の上限を返す</summary>
    ''' <param name="qAry">ユーザー定義型, オブジェクト型</param>
    ''' <param name="nAry">ディメンション 1</param>
    ''' <param name="qRetErr">(Opt)(Ret) エラーメッセージ | Err.Number=0 </param>
    ''' <param name="nRetErr">(Opt)(Ret) エラー番号 | Err.Description="" </param>
    ''' <returns>(Int)UBound, エラー=-1: | 0～|存在しない場合もエラー</returns>
    Public Function n_Ubound2(qAry(,) As String, Optional nAry As Integer = 1,
               Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Integer
        Dim z0Ret As Integer = 0 ' (Int)上限
        Try
            ' nAry is 1-based, and a dimension beyond the array's rank returns -1.
            z0Ret = UBound(qAry, nAry)
        Catch ex As Exception
            With Err() : nRetErr = .Number : qRetErr = .Description : End With
            z0Ret = -1
        End Try
        Return (z0Ret)
    End Function

    ''' <summary>3次元配列の上限を返す</summary>
    ''' <param name="qAry">ユーザー定義型, オブジェクト型</param>
    ''' <param name="nAry">ディメンション 1</param>
    ''' <param name="qRetErr">(Opt)(Ret) エラーメッセージ | Err.Number=0 </param>
    ''' <param name="nRetErr">(Opt)(Ret) エラー番号 | Err.Description="" </param>
    ''' <returns>(Int)UBound, エラー=-1: | 0～|存在しない場合もエラー</returns>
    Public Function n_Ubound3(qAry(,,) As String, Optional nAry As Integer = 1,
               Optional ByRef nRetErr As Integer = 0, Optional ByRef qRetErr As String = "") As Integer
        Dim z0Ret As Integer = 0 ' (Int)上限
        Try
            z0Ret = UBound(qAry, nAry)
        Catch ex As Exception
            With Err() : nRetErr = .Number : qRetErr = .Description : End With
            z0Ret = -1
        End Try
        Return (z0Ret)
    End Function

    ''' <summary> 曜日区分を返す </summary>
    ''' <param name="qRetYou"> (Ref) 該当曜日 (日曜=0,...土曜=6) </param>
    ''' <returns> 曜日 =0, 月曜, 火曜, 水曜, 木曜, 金曜, 土曜=6 </returns>
    Public Function GetDayOfWeekName(ByRef qRetYou As String) As Integer
        Dim z0Ret As Integer = 0
        ' CStr on the DayOfWeek enum gives its number, Sunday 0 through Saturday 6. All seven
        ' values are covered, so qRetYou is always set.
        z0Ret = ParseInt(CStr(Now.DayOfWeek))
        Select Case z0Ret
            Case 0 : qRetYou = "日曜" '1) The day represents Sunday.
            Case 1 : qRetYou = "月曜" '2) The day represents Monday.
            Case 2 : qRetYou = "火曜" '3) The day represents Tuesday.
            Case 3 : qRetYou = "水曜" '4) The day represents Wednesday.
            Case 4 : qRetYou = "木曜" '5) The day represents Thursday.
            Case 5 : qRetYou = "金曜" '6) The day represents Friday.
            Case 6 : qRetYou = "土曜" '7) The day represents Saturday.
        End Select
        Return z0Ret
    End Function

    ''' <summary> イメージに戻す </summary>
    ''' <param name="qImg"> イメージを変換した文字列 </param>
    ''' <returns> イメージ, 失敗= Nothing </returns>
    Public Function o_ImgBase64(qImg As String) As Image
        Dim z0Ret As Image = Nothing
        Try
            'Base64形式の文字列データをByte型配列にする
            Dim z0Byte As Byte() = Convert.FromBase64String(qImg)
            Dim z0Ic As ImageConverter
            z0Ic = New ImageConverter()
            ' Invalid Base64, Nothing, or bytes that are not an image are caught and give Nothing.
            z0Ret = DirectCast(z0Ic.ConvertFrom(z0Byte), Image)
        Catch ex As Exception
            ' 不正なデータ
        End Try
        Return (z0Ret)
    End Function

    ''' <summary> フォームをビットマップ </summary>
    ''' <param name="oFrm">(Form)フォーム</param>
    ''' <returns>(bmp)ビットマップ</returns>
    Public Function o_ImgFrm(ByRef oFrm As Form) As Image
        '描画先の作成
        Dim z0Ret As New Bitmap(oFrm.Width, oFrm.Height)
        'フォームをすべて描画する
        oFrm.DrawToBitmap(z0Ret, New Rectangle(0, 0, oFrm.Width, oFrm.Height))
        ' The caller owns the returned bitmap and must dispose it.
        Return (z0Ret)
    End Function

    ''' <summary> パネルをビットマップ </summary>
    ''' <param name="oPnl">(Panel)パネル</param>
    ''' <returns>(bmp)ビットマップ</returns>
    Public Function CapturePanelImage(ByRef oPnl As Panel) As Image
        '描画先の作成
        Dim z0Ret As New Bitmap(oPnl.Width, oPnl.Height)
        'パネルをすべて描画する
        oPnl.DrawToBitmap(z0Ret, New Rectangle(0, 0, oPnl.Width, oPnl.Height))
        Return (z0Ret)
    End Function

    ''' <summary> 画像のリサイズ </summary>
    ''' <param name="oImg"> 元画像イメージ </param>
    ''' <param name="nResWid"> 新画像のサイズ 幅 </param>
    ''' <param name="nResHei"> 新画像のサイズ 高さ </param>
    ''' <returns> 新画像オブジェクト, 失敗= Nothing </returns>
    Public Function o_ImgResize1(oImg As Image, nResWid As Integer, nResHei As Integer) As Image
        Dim z0Ret As Image = Nothing
        Dim z0Img As Image = Nothing
        Dim z0Scl As Single = 0.0F
        Dim z0sclY As Single = 0.0F
        Try
            z0Img = oImg
            With z0Img
                'サイズ(Size構造体)を縮小した画像に変更する
                'Width, Height は Int の値
                z0Scl = s_Cchg((nResWid / .Width).ToString)
                z0sclY = s_Cchg((nResHei / .Height).ToString)
                ' The smaller ratio keeps the aspect ratio and fits both limits. For example,
                ' 800x600 into 400x400 gives min(0.5, 0.667) = 0.5, so 400x300. Limits larger than
                ' the source enlarge it.
                z0Scl = Math.Min(z0Scl, z0sclY)

                Dim itemSz As New Size(ParseInt((z0Scl * .Width).ToString), ParseInt((z0Scl * .Height).ToString))

                '描画先とするImageオブジェクトを作成する
                Dim canvas As New Bitmap(itemSz.Width, itemSz.Height)
                'ImageオブジェクトのGraphicsオブジェクトを作成する
                Dim g As Graphics = Graphics.FromImage(canvas)
                '画像を縮小して描画する
                g.DrawImage(z0Img, 0, 0, itemSz.Width, itemSz.Height)
                'リソースを解放する
                g.Dispose()
                ' z0Img is the same object as oImg, so on success the caller's image is disposed
                ' here and must not be used or disposed again. If New Bitmap or the drawing throws
                ' first, oImg is left undisposed and Nothing is returned.
                .Dispose()
                System.GC.Collect()
                z0Ret = canvas
            End With
        Catch ex As Exception
            ' 失敗
        End Try
        Return (z0Ret)
    End Function


    ''' <summary> 画像のリサイズ </summary>
    ''' <param name="qPthFil"> ファイルの完全パス </param>
    ''' <param name="nResWid"> 新画像のサイズ 幅 </param>
    ''' <param name="nResHei"> 新画像のサイズ 高さ </param>
    ''' <returns> 新画像オブジェクト, 失敗= Nothing </returns>
    Public Function o_ImgResize2(qPthFil As String, nResWid As Integer, nResHei As Integer) As Image
        Dim z0Ret As Image = Nothing
        Dim z0Img As Image = Nothing
        Dim z0Scl As Single = 0.0F
        Dim z0sclY As Single = 0.0F
        Try
            z0Img = Image.FromFile(qPthFil)
            With z0Img
                'サイズ(Size構造体)を縮小した画像に変更する
                'Width, Height は Int の値
                z0Scl = s_Cchg((nResWid / .Width).ToString)
                z0sclY = s_Cchg((nResHei / .Height).ToString)
                z0Scl = Math.Min(z0Scl, z0sclY)

                Dim itemSz As New Size(ParseInt((z0Scl * .Width).ToString), ParseInt((z0Scl * .Height).ToString))

                '描画先とするImageオブジェクトを作成する
                Dim canvas As New Bitmap(itemSz.Width, itemSz.Height)
                'ImageオブジェクトのGraphicsオブジェクトを作成する
                Dim g As Graphics = Graphics.FromImage(canvas)
                '画像を縮小して描画する
                g.DrawImage(z0Img, 0, 0, itemSz.Width, itemSz.Height)
                'リソースを解放する
                g.Dispose()
                ' Disposing the loaded image releases the file that Image.FromFile keeps open, so
                ' qPthFil can be moved or deleted after a successful call.
                .Dispose()
                System.GC.Collect()
                z0Ret = canvas
            End With
        Catch ex As Exception
            ' 失敗
            If z0Img IsNot Nothing Then z0Img.Dispose()
        End Try
        Return (z0Ret)
    End Function

    ''' <summary> スクリーンショット </summary>
    ''' <returns> ビットマップ（失敗の場合、黒画像で返る？）</returns>
    Public Function o_ImgScreen() As Image
        'Imageオブジェクトを作成する
        Dim z0Ret As Image = New Bitmap(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height)

        'ImageオブジェクトのGraphicsオブジェクトを作成する
        Dim g As Graphics = Graphics.FromImage(z0Ret)

        'デスクトップ画面を撮る
        g.CopyFromScreen(New Point(0, 0),
                                      New Point(0, 0),
                                      z0Ret.Size)
        'リソースを解放する
        g.Dispose()
        ' Only the primary screen is captured, from its top-left corner. The caller disposes the
        ' bitmap.
        Return (z0Ret)
    End Function

    ''' <summary> 1991/6/5 を起点とした経過日数と時刻(秒)を連結した文字列 </summary>
    ''' <returns> (日数+10000) と (時分秒の秒数+10000) を連結した文字列 </returns>
    Public Function q_Accumulation() As String

        Dim z0Day As Integer = 0
        Dim z0Tme As Integer = 0
        Dim z0Hor As Integer = 0
        Dim z0Min As Integer = 0
        Dim z0Sec As Integer = 0
        Dim qRet As String = ""

        ' [基準]
        '起点を決める
        Dim dUp As New DateTime(1991, 6, 5, 0, 0, 0)
        z0Day = Now.Subtract(dUp).Days

        ' Adding 10000 keeps each part five digits wide while the day count stays below 90000, and
        ' seconds run 10000 to 96399, so the joined string splits by position. 12345 days at
        ' 13:41:34 (49294 s) give "22345" & "59294".
        z0Day += 10000
        Dim qBufRet1 As String = z0Day.ToString

        Dim qTme As String = q_Tme(-1) ' 13:41:34
        z0Hor = ParseInt(q_StrLft(qTme, 2, 0)) * 60 * 60
        z0Min = ParseInt(q_StrMid(qTme, 4, 2, 0)) * 60
        z0Sec = ParseInt(q_StrRit(qTme, 2, 0))

        z0Tme = z0Hor + z0Min + z0Sec
        z0Tme += 10000

        Dim qBufRet2 As String = z0Tme.ToString

        qRet = qBufRet1 & qBufRet2
        Return (qRet)
    End Function

    ''' <summary> 末尾に \ を付加する </summary>
    ''' <param name="qBas"> ベースディレクトリ名 </param>
    ''' <returns>末尾に\ を付加した文字列</returns>
    Public Function q_AddYen(qBas As String) As String
        Dim q_Fol As String = qBas
        ' Empty or whitespace-only input is returned unchanged rather than becoming "\".
        If RTrim(q_Fol) <> "" Then ' [入力文字列]

            '末尾が \ではない
            If q_Fol.Substring(q_Fol.Length - 1) <> "\" Then
                ' 末尾に \を追加
                q_Fol += "\"
            End If
        End If
        Return (q_Fol)

    End Function

    ''' <summary> UPXを作ったアプリケーションを返す </summary>
    ''' <param name="bAddYen"> True=最後に"\"を付ける, False=なし </param>
    ''' <returns> 例 "C:\...\UPXプロジェクト\bin\Debug\" </returns>
    Public Function q_AppPth(bAddYen As Boolean) As String
        Dim q_Ret As String = ""
        ' This is the folder of the assembly containing this module, which differs from
        ' Application.ExecutablePath when the module is built into a library.
        q_Ret = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        If bAddYen Then : q_Ret = q_AddYen(q_Ret) : End If
        Return (q_Ret)
    End Function

    ''' <summary> UPXを作ったアプリケーションを返す </summary>
    ''' <returns> 例 "C:\...\UPXプロジェクト\bin\Debug\UPX.exe" </returns>
    Public Function q_AppPthFil() As String
        Return (Application.ExecutablePath)
    End Function

    ''' <summary>
    ''' 改行コードをタブコードに変換
    ''' </summary>
    ''' <param name="nKnd">1=改行コード→タブコード, 2=タブコード→改行コード</param>
    ''' <param name="qClp">変換前（空もあり）</param>
    ''' <returns>変換後（空もあり)</returns>
    Public Function q_ClpCrlfTab(nKnd As Integer, qClp As String) As String
        Dim qCwk As String = "" ' (Str)作業用バッファ

        Select Case nKnd
            Case 1 'CRLFをTABに変換(戻り値)
                ' CRLF is replaced before single CR and LF, so each pair becomes one tab, not two.
                ' Kind 2 restores only CRLF, so lone CR or LF from the input are not recovered.
                qCwk = qClp.Replace(CrLf, vbTab)
                qCwk = qCwk.Replace(vbCr, vbTab) : qCwk = qCwk.Replace(vbLf, vbTab)
            Case 2 'TABをCRLFに変換(戻り値)
                qCwk = qClp.Replace(vbTab, CrLf)
            Case Else
                qCwk = qClp
        End Select
        Return (qCwk)
    End Function

    ''' <summary> コマンドラインの最初の引数を取得 </summary>
    ''' <returns> 最初の引数, 無い場合 = "" </returns>
    Public Function q_Cmd1() As String
        Dim z0Col As Integer = 0
        Dim z0Ret As String
        Dim z0Cmd() As String

        z0Ret = ""
        z0Cmd = System.Environment.GetCommandLineArgs()
        Try
            ' The second element counted here is the first user argument, after the executable
            ' path.
            For Each z0Str As String In z0Cmd
                z0Col += 1
                If z0Col = 2 Then z0Ret = z0Str
            Next
        Catch ex As Exception
            GoTo Jump_End
        End Try
Jump_End:
        Return z0Ret
    End Function

    ''' <summary> 復 改行文字を除く </summary>
    ''' <param name="qTxt">対象文字列</param>
    ''' <returns>処理後文字列</returns>
    Public Function q_DelCr(qTxt As String) As String

        Dim z0Ret As String = ""

        Try
            ' CR and LF are removed separately, so lone ones go too. Nothing is caught and returns
            ' "".
            z0Ret = qTxt.Replace(vbCr, "").Replace(vbLf, "")
        Catch ex As Exception
        End Try
        Return (z0Ret)

    End Function

End Module
