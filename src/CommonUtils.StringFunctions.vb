Option Explicit On
Imports System
Imports System.Runtime.InteropServices
Imports System.Text

Partial Module CommonUtils

    '------------------------------------------------------------------------------
    '日付変換
    Public Function FormatDate(nDte As Integer, Optional bEra As Boolean = False, Optional nSty As Integer = 11) As String

        Dim nYea As Integer = 0
        Dim nMon As Integer = 0
        Dim nDay As Integer = 0
        Dim qDte As String = ""

        ' Formats either today (nDte = -1) or a yyyymmdd integer in one of six layouts picked by
        ' nSty (12, 13, 21, 22, 23, and anything else treated as 11). The result is Gregorian, or
        ' the Japanese era form when bEra is set; any other nDte value matches no Case and returns
        ' "". The ja-JP culture with its calendar swapped to JapaneseCalendar is what makes "gg"
        ' print the era name and "y"/"yy" print the year within the era. It is passed to ToString
        ' only in the bEra branches, so the Gregorian branches format with the current culture.
        Dim cCul As New System.Globalization.CultureInfo("ja-JP", True)
        cCul.DateTimeFormat.Calendar = New System.Globalization.JapaneseCalendar()  '元号対応時のカルチャー情報

        ' -1 reads the system clock; 10000101 To 99991231 is taken as a yyyymmdd number.
        Select Case nDte

            Case -1    'システム日付（本日日付）
                If bEra = True Then
                    Select Case nSty
                        Case 12 '2018/ 3/ 9
                            qDte = Now.ToString("ggy/ M/ d", cCul)
                        Case 13 '2018/3/9
                            qDte = Now.ToString("ggy/M/d", cCul)
                        Case 21 '2018年03月09日
                            qDte = Now.ToString("ggyy年MM月dd日", cCul)
                        Case 22 '2018年 3月 9日
                            qDte = Now.ToString("ggy年 M月 d日", cCul)
                        Case 23 '2018年3月9日
                            qDte = Now.ToString("ggy年M月d日", cCul)
                        Case Else
                            '11
                            qDte = Now.ToString("ggyy/MM/dd", cCul)
                    End Select

                    ' Of the era layouts, only style 21 prints the first year as "01年", and styles
                    ' 22 and 23 print it as "1年". These replacements turn the first year of an era
                    ' into 元年: the "01年" rule applies to any era, the single-digit rule only to
                    ' 令和. Slash styles 11, 12 and 13 contain no 年 and pass through unchanged.
                    qDte = qDte.Replace("01年", "元年")
                    qDte = qDte.Replace("令和1年", "令和元年")
                Else
                    Select Case nSty
                        Case 12 '2018/ 3/ 9
                            qDte = Now.ToString("yyyy/ M/ d")
                        Case 13 '2018/3/9
                            qDte = Now.ToString("yyyy/M/d")
                        Case 21 '2018年03月09日
                            qDte = Now.ToString("yyyy年MM月dd日")
                        Case 22 '2018年 3月 9日
                            qDte = Now.ToString("yyyy年 M月 d日")
                        Case 23 '2018年3月9日
                            qDte = Now.ToString("yyyy年M月d日")
                        Case Else
                            '11
                            qDte = Now.ToString("yyyy/MM/dd")
                    End Select
                End If


            ' Numbers outside this range, other than -1, produce "".
            Case 10000101 To 99991231

                Dim dtDte As Date = Date.MinValue
                Dim oExc As Exception

                ' Integer division splits the number, e.g. 20240231 gives nYea 2024, nMon 2, nDay
                ' 31.
                nYea = nDte \ 10000
                nMon = (nDte Mod 10000) \ 100
                nDay = nDte Mod 100

                'エクセプション終了日付を補正
                Do While True
                    ' An impossible day is walked back one at a time until Date accepts it.
                    ' 20240231 tries 31 and 30, then builds 2024/02/29; 20230231 ends at
                    ' 2023/02/28, so a month-end overshoot clamps to the month's last valid day.
                    Try
                        dtDte = New Date(nYea, nMon, nDay)
                        Exit Do
                    Catch oExc
                        ' nDay can start as high as 99, so a bad month can go through up to 99
                        ' caught exceptions before returning "".
                        nDay = nDay - 1
                        '日を減らしても作れない日付（月が 0 や 13 以上、日が 0）は空で返す
                        If nDay < 1 Then Return qDte
                    End Try
                Loop

                If bEra = True Then
                    Select Case nSty
                        Case 12 '2018/ 3/ 9
                            qDte = dtDte.ToString("ggy/ M/ d", cCul)
                        Case 13 '2018/3/9
                            qDte = dtDte.ToString("ggy/M/d", cCul)
                        Case 21 '2018年03月09日
                            qDte = dtDte.ToString("ggyy年MM月dd日", cCul)
                        Case 22 '2018年 3月 9日
                            qDte = dtDte.ToString("ggy年 M月 d日", cCul)
                        Case 23 '2018年3月9日
                            qDte = dtDte.ToString("ggy年M月d日", cCul)
                        Case Else
                            '11
                            qDte = dtDte.ToString("ggyy/MM/dd", cCul)
                    End Select

                    ' Same 元年 rewrite as for today's date.
                    qDte = qDte.Replace("01年", "元年")
                    qDte = qDte.Replace("令和1年", "令和元年")
                Else
                    Select Case nSty
                        Case 12 '2018/ 3/ 9
                            qDte = dtDte.ToString("yyyy/ M/ d")
                        Case 13 '2018/3/9
                            qDte = dtDte.ToString("yyyy/M/d")
                        Case 21 '2018年03月09日
                            qDte = dtDte.ToString("yyyy年MM月dd日")
                        Case 22 '2018年 3月 9日
                            qDte = dtDte.ToString("yyyy年 M月 d日")
                        Case 23 '2018年3月9日
                            qDte = dtDte.ToString("yyyy年M月d日")
                        Case Else
                            '11
                            qDte = dtDte.ToString("yyyy/MM/dd")
                    End Select
                End If

        End Select

        ' "" when nDte is neither -1 nor in range, or when no valid day exists for that year and
        ' month.
        Return qDte

    End Function

    '------------------------------------------------------------------------------
    '日付加算
    Public Function q_DteAdd(qDte As String, nAdd As Integer) As String
        ' DateTime.Parse reads qDte with the current culture and throws on text it cannot parse;
        ' nothing here catches that. The shifted date comes back as yyyy/MM/dd, e.g. "2024/02/28"
        ' with nAdd 2 gives "2024/03/01", and a negative nAdd steps back.
        Dim dDte As DateTime = DateTime.Parse(qDte)

        dDte = dDte.AddDays(nAdd)

        q_DteAdd = dDte.ToString("yyyy/MM/dd")

    End Function

    '------------------------------------------------------------------------------
    'ファイル名採番
    Public Function BuildCalendarCode(ByRef qAdd1 As String, ByRef qAdd2 As String, ByRef qExt As String) As String
        ' Builds a six-character stamp from the current date and time, one character per field
        ' (year, month, day, hour, minute bucket, second bucket), and returns qAdd1 & stamp &
        ' qAdd2 & qExt; the three ByRef arguments are only read. Letters l-o and L-O are never
        ' produced. The stamp is not unique: calls whose fields land in the same buckets give the
        ' same text. Example: 2024/03/15 14:27:05 gives "43feea".
        Dim nInd As Integer = 0
        Dim qFil As String = ""
        ' FormatDate(-1) uses style 11, yyyy/MM/dd, so characters 3-4 are the two-digit year, 6-7
        ' the month and 9-10 the day.
        Dim qDte As String = FormatDate(-1)
        ' The time text is read at positions 1-2, 4-5 and 7-8 for hour, minute and second.
        Dim qTme As String = q_Tme(-1)

        'ベース（年月日時分秒を利用して採番範囲を最大化）
        'a,b,c,～,k,p,q,～,z,A,～,Z
        'a,～,c

        nInd = ParseInt(q_StrMid(qDte, 3, 2, 0))
        ' Years 30-72 each map to one letter: a-k, then p-z, then A-K, then P-Y. Years 73-99 and
        ' 0-20 all collapse to "Z". The remaining 21-29 fall to Case Else and become the single
        ' digit nInd - 20, so 2024 gives "4".
        Select Case nInd
            Case 30
                qFil = "a"
            Case 31
                qFil = "b"
            Case 32
                qFil = "c"
            Case 33
                qFil = "d"
            Case 34
                qFil = "e"
            Case 35
                qFil = "f"
            Case 36
                qFil = "g"
            Case 37
                qFil = "h"
            Case 38
                qFil = "i"
            Case 39
                qFil = "j"
            Case 40
                qFil = "k"
            Case 41
                qFil = "p"
            Case 42
                qFil = "q"
            Case 43
                qFil = "r"
            Case 44
                qFil = "s"
            Case 45
                qFil = "t"
            Case 46
                qFil = "u"
            Case 47
                qFil = "v"
            Case 48
                qFil = "w"
            Case 49
                qFil = "x"
            Case 50
                qFil = "y"
            Case 51
                qFil = "z"
            Case 52
                qFil = "A"
            Case 53
                qFil = "B"
            Case 54
                qFil = "C"
            Case 55
                qFil = "D"
            Case 56
                qFil = "E"
            Case 57
                qFil = "F"
            Case 58
                qFil = "G"
            Case 59
                qFil = "H"
            Case 60
                qFil = "I"
            Case 61
                qFil = "J"
            Case 62
                qFil = "K"
            Case 63
                qFil = "P"
            Case 64
                qFil = "Q"
            Case 65
                qFil = "R"
            Case 66
                qFil = "S"
            Case 67
                qFil = "T"
            Case 68
                qFil = "U"
            Case 69
                qFil = "V"
            Case 70
                qFil = "W"
            Case 71
                qFil = "X"
            Case 72
                qFil = "Y"
            Case 73 To 99, 0 To 20
                qFil = "Z"
            Case Else
                '100年はない
                qFil = CStr(nInd - 20)
        End Select

        ' Months 10-12 become a-c and 1-9 stay one digit, so this field is always one character,
        ' e.g. 03 gives "3".
        nInd = ParseInt(q_StrMid(qDte, 6, 2, 0))
        Select Case nInd
            Case 10
                qFil = qFil & "a"
            Case 11
                qFil = qFil & "b"
            Case 12
                qFil = qFil & "c"
            Case Else
                qFil = qFil & CStr(nInd)
        End Select

        ' Days 10-31 become a-k and p-z, skipping l-o; 1-9 stay digits, e.g. 15 gives "f".
        nInd = ParseInt(q_StrMid(qDte, 9, 2, 0))
        Select Case nInd
            Case 10
                qFil = qFil & "a"
            Case 11
                qFil = qFil & "b"
            Case 12
                qFil = qFil & "c"
            Case 13
                qFil = qFil & "d"
            Case 14
                qFil = qFil & "e"
            Case 15
                qFil = qFil & "f"
            Case 16
                qFil = qFil & "g"
            Case 17
                qFil = qFil & "h"
            Case 18
                qFil = qFil & "i"
            Case 19
                qFil = qFil & "j"
            Case 20
                qFil = qFil & "k"
            Case 21
                qFil = qFil & "p"
            Case 22
                qFil = qFil & "q"
            Case 23
                qFil = qFil & "r"
            Case 24
                qFil = qFil & "s"
            Case 25
                qFil = qFil & "t"
            Case 26
                qFil = qFil & "u"
            Case 27
                qFil = qFil & "v"
            Case 28
                qFil = qFil & "w"
            Case 29
                qFil = qFil & "x"
            Case 30
                qFil = qFil & "y"
            Case 31
                qFil = qFil & "z"
            Case Else
                qFil = qFil & CStr(nInd)
        End Select

        ' Hours 10-24 become a-k and p-s; 0-9 stay digits, e.g. 14 gives "e".
        nInd = ParseInt(q_StrLft(qTme, 2, 0))
        Select Case nInd
            Case 10
                qFil = qFil & "a"
            Case 11
                qFil = qFil & "b"
            Case 12
                qFil = qFil & "c"
            Case 13
                qFil = qFil & "d"
            Case 14
                qFil = qFil & "e"
            Case 15
                qFil = qFil & "f"
            Case 16
                qFil = qFil & "g"
            Case 17
                qFil = qFil & "h"
            Case 18
                qFil = qFil & "i"
            Case 19
                qFil = qFil & "j"
            Case 20
                qFil = qFil & "k"
            Case 21
                qFil = qFil & "p"
            Case 22
                qFil = qFil & "q"
            Case 23
                qFil = qFil & "r"
            Case 24
                qFil = qFil & "s"
            Case Else
                qFil = qFil & CStr(nInd)
        End Select

        ' Minutes are grouped six at a time, from 1-6 as "a" to 49-54 as "i". Both 0 and 55-59
        ' share "j", e.g. 27 gives "e".
        nInd = ParseInt(q_StrMid(qTme, 4, 2, 0))
        Select Case nInd
            Case 1 To 6
                qFil = qFil & "a"
            Case 7 To 12
                qFil = qFil & "b"
            Case 13 To 18
                qFil = qFil & "c"
            Case 19 To 24
                qFil = qFil & "d"
            Case 25 To 30
                qFil = qFil & "e"
            Case 31 To 36
                qFil = qFil & "f"
            Case 37 To 42
                qFil = qFil & "g"
            Case 43 To 48
                qFil = qFil & "h"
            Case 49 To 54
                qFil = qFil & "i"
            Case Else
                qFil = qFil & "j"
        End Select

        ' Seconds use the same six-wide buckets, e.g. 5 gives "a".
        nInd = ParseInt(q_StrMid(qTme, 7, 2, 0))
        Select Case nInd
            Case 1 To 6
                qFil = qFil & "a"
            Case 7 To 12
                qFil = qFil & "b"
            Case 13 To 18
                qFil = qFil & "c"
            Case 19 To 24
                qFil = qFil & "d"
            Case 25 To 30
                qFil = qFil & "e"
            Case 31 To 36
                qFil = qFil & "f"
            Case 37 To 42
                qFil = qFil & "g"
            Case 43 To 48
                qFil = qFil & "h"
            Case 49 To 54
                qFil = qFil & "i"
            Case Else
                qFil = qFil & "j"
        End Select

        qFil = qAdd1 & qFil & qAdd2 & qExt

        Return qFil
    End Function

    '------------------------------------------------------------------------------
    'プリントパターンファイル名の返却
    Public Function BuildPatternFileName(nPtn As Integer) As String
        ' Returns a pattern file path only for nPtn in 1..MaxPatternSize, otherwise "". Adding
        ' 1000 and keeping the right three characters zero-pads the number: 7 becomes "1007", then
        ' "007", giving o0App.qFilDat & "007" & PatternExtension.
        Dim qFil As String = ""

        Select Case nPtn
            Case 1 To MaxPatternSize
                qFil = o0App.qFilDat & q_StrRit(CStr(1000 + nPtn), 3, 0) & PatternExtension
        End Select

        Return qFil

    End Function


    '------------------------------------------------------------------------------
    'ファイルかフォルダか判断する
    Public Function GetPathKind(qChk As String) As String
        ' Returns "fil" for an existing file and "fol" for an existing folder, testing for a file
        ' first. It returns "" when neither check succeeds.
        GetPathKind = ""

        If System.IO.File.Exists(qChk) Then
            GetPathKind = "fil"
        ElseIf System.IO.Directory.Exists(qChk) Then
            GetPathKind = "fol"
        End If

    End Function


    '------------------------------------------------------------------------------
    'フォルダ選択ダイアログ
    Public Function q_FolRef(ByVal qMsg As String, ByVal qPth As String, ByVal bBtnNew As Boolean) As String
        ' Returns the chosen folder, or "" when the dialog closes with anything but OK. qPth
        ' preselects the starting folder, and the dialog is disposed before the With block ends.
        q_FolRef = ""

        '選択ダイアログの表示
        With New System.Windows.Forms.FolderBrowserDialog

            '説明を指定
            .Description = qMsg
            .SelectedPath = qPth
            '"新しいフォルダ"ボタンを表示する
            .ShowNewFolderButton = bBtnNew

            'ダイアログを表示し、結果がOKならば
            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                'パスを取得
                q_FolRef = .SelectedPath
            End If

            .Dispose()

        End With

    End Function


    '------------------------------------------------------------------------------
    'クリップボードから情報を取得( qClp=空白区切り, nKnd=情報位置（1=区切り,2=行）, nNbr=データ位置 )
    Public Function q_GetInClp(qClp As String, nKnd As Integer, nNbr As Integer) As String
        ' Picks one item out of clipboard text: nKnd 1 splits by delimiter, 2 by line break, and
        ' any other nKnd returns "".
        Dim nCol As Integer = 0
        Dim nRow As Integer = 0

        q_GetInClp = ""

        Select Case nKnd
            Case 1
                '区切りの位置
                Dim qBwk(0) As String
                ' The one-element array and the counter go to a_ClpAryCol. The item is read back
                ' only when nNbr is no greater than the count left in nCol; otherwise the result
                ' stays "".
                a_ClpAryCol(qClp, nCol, qBwk)               '区切りの配列を取得

                If nNbr <= nCol Then
                    q_GetInClp = qBwk(nNbr)
                End If
            Case 2
                '改行の位置
                Dim qBwk(0) As String
                ' Same bound check, this time against the row count from a_ClpAryRow.
                a_ClpAryRow(qClp, nRow, qBwk)               '改行の配列を取得

                If nNbr <= nRow Then
                    q_GetInClp = qBwk(nNbr)
                End If
        End Select

    End Function

    '------------------------------------------------------------------------------
    'ＨＴＭＬデータをダウンロード（nKnd=2:utf-8, その他:ShiftJIS）
    Public Function DownloadHtml(nKnd As Integer, qUrl As String) As String
        ' Decodes the body at qUrl as UTF-8 when nKnd is 2 and as Shift_JIS otherwise. Any
        ' exception, such as a network error, bad URL or unknown encoding, is swallowed and yields
        ' "", so an empty page and a failed request look the same.
        Dim qEnc As String = ""
        Dim qHtml As String = ""

        If nKnd = 2 Then
            qEnc = "utf-8"
        Else
            qEnc = "Shift_JIS"
        End If

        ' strm is declared outside the Try so the Catch can close the response stream that
        ' OpenRead returned.
        Dim strm As System.IO.Stream = Nothing

        '指定したWebサイトのデータを取得する
        Try
            Dim client As New System.Net.WebClient()
            'データをダウンロードする
            strm = client.OpenRead(qUrl)
            '指定したエンコーディングで読み取る
            Dim encoding As System.Text.Encoding =
                System.Text.Encoding.GetEncoding(qEnc)
            Dim sr As New System.IO.StreamReader(strm, encoding)

            'すべて読み取る
            qHtml = sr.ReadToEnd()

            ' Closing the reader also closes the stream under it; the second Close has no further
            ' effect.
            sr.Close()
            strm.Close()

        Catch ex As Exception
            If strm IsNot Nothing Then strm.Close()
        End Try

        Return qHtml

    End Function

    '------------------------------------------------------------------------------
    '画像を文字列に変換
    Public Function q_ImgBase64(oImg As Image) As String
        ' ImageConverter turns the image into a byte array, which is returned as Base64 text; any
        ' conversion error leaves "".
        q_ImgBase64 = ""

        Try
            'Base64へ変換
            Dim ic As New ImageConverter
            q_ImgBase64 = Convert.ToBase64String(CType(ic.ConvertTo(oImg, GetType(Byte())), Byte()))
        Catch ex As Exception

        End Try

    End Function

    '------------------------------------------------------------------------------
    'ＰＣのＭＡＣアドレスを取得
    Public Function q_MacAdr() As String
        ' Returns the address of the first interface, in GetAllNetworkInterfaces order, that
        ' passes all four checks. PhysicalAddress.ToString renders it as uppercase hex digits with
        ' no separators. Which adapter is chosen depends on the order the system reports.
        Dim MacAdr As String

        ' コンピュータネットワークインターフェースカードのMacアドレスを取得する
        ' ループバック・トンネル・停止中・アドレスなしのインターフェースは飛ばす（該当なしは空）
        MacAdr = ""
        For Each oNic As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            If oNic.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Loopback _
                AndAlso oNic.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Tunnel _
                AndAlso oNic.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up _
                AndAlso oNic.GetPhysicalAddress().GetAddressBytes().Length > 0 Then
                MacAdr = oNic.GetPhysicalAddress().ToString
                Exit For
            End If
        Next
        ' Macアドレスを返却する
        Return MacAdr
    End Function

    '------------------------------------------------------------------------------
    '■文字列を指定した位置から抽出する
    Public Function q_Mid(qTxt As String, nStt As Integer, nLen As Integer) As String
        ' A 1-based wrapper over Substring: q_Mid("ABCDE", 2, 3) gives "BCD". An out-of-range
        ' start or length makes Substring throw, and the whole result is "" rather than a
        ' shortened piece, so q_Mid("ABCDE", 4, 5) returns "".
        q_Mid = ""

        Try
            q_Mid = qTxt.Substring(nStt - 1, nLen)
        Catch ex As Exception

        End Try

    End Function

    '------------------------------------------------------------------------------
    '■文字列を指定した位置からバイト数で抽出
    '  qTxt=対象文字列、nStt=開始位置、nLenB=抽出バイト数（0の場合は最後まで）
    Public Function q_MidB(qTxt As String, nStt As Integer, nLenB As Integer) As String
        ' Works on Shift_JIS bytes, where a full-width character takes two bytes, so nStt and
        ' nLenB count bytes from 1.
        Dim nLen As Integer = 0
        Dim qStr As String = ""

        ' nLen is the byte count from nStt to the end as measured by n_LenB, capped at nLenB. With
        ' 6 bytes, nStt 3 and nLenB 2, nLen = min(4, 2) = 2, so bytes 3-4 are decoded.
        nLen = n_LenB(qTxt) - nStt + 1
        If nLen > nLenB Then
            nLen = nLenB
        End If

        ' The slice is decoded as raw bytes, so a cut inside a two-byte character does not return
        ' that character whole. There is no Try, so a start past the data throws to the caller.
        Dim sjis As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
        Dim sjisData As Byte() = sjis.GetBytes(qTxt)
        ' nLenB of 0 or below means "to the end" and uses the real byte array length instead of
        ' nLen.
        If nLenB > 0 Then
            qStr = sjis.GetString(sjisData, nStt - 1, nLen)
        Else
            qStr = sjis.GetString(sjisData, nStt - 1, sjisData.Length - nStt + 1)
        End If


        Return qStr
    End Function

    '------------------------------------------------------------------------------
    '英数採番（最終桁を+1する）
    Public Function NextSerialNumber(qNbrNow As String) As String
        ' Increments an alphanumeric serial, carrying leftward like an odometer within three
        ' separate alphabets: 0-9, A-Z and a-z.
        Dim nAsc As Integer = 0
        Dim nPos As Integer = 0
        Dim qChr As String = ""
        Dim qEnd As String = ""
        Dim qTmp As String = ""
        Dim qNbr As String = ""

        'ブランクの時
        If qNbrNow.Trim = "" Then
            ' Blank or all-space input starts the sequence at "1".
            qNbr = "1"
        Else

            '後ろから１つずつ検証していく
            nPos = qNbrNow.Length
            ' Walks from the last character leftward; qTmp holds the tail already processed,
            ' rewritten wherever a carry happened.
            Do While nPos >= 1

                qChr = q_StrMid(qNbrNow, nPos, 1, 0)
                nAsc = Asc(qChr)

                Select Case nAsc
                    ' A character that can simply step up ends the walk. The prefix is kept, this
                    ' character becomes the next code, and the tail is appended, e.g. "A9" becomes
                    ' "B0".
                    Case 48 To 56, 65 To 89, 97 To 121
                        '1～8,A～Y,a～y（次の文字）

                        qNbr = q_StrLft(qNbrNow, nPos - 1, 0) & Chr(nAsc + 1) & qTmp
                        qEnd = "end"
                        Exit Do
                    ' Each carry resets the character to the lowest of its alphabet and keeps
                    ' walking; qEnd records which alphabet carried last.
                    Case 57
                        '9（桁上がり）
                        qTmp = "0" & qTmp
                        qEnd = "num"
                    Case 90
                        'Z（桁上がり）
                        qTmp = "A" & qTmp
                        qEnd = "upp"
                    Case 122
                        'z（桁上がり）
                        qTmp = "a" & qTmp
                        qEnd = "low"
                    Case Else
                        ' Any other character, such as punctuation or full-width text, is copied
                        ' unchanged without stopping the walk or touching qEnd, so "A-9" becomes
                        ' "B-0".
                        qTmp = qChr & qTmp
                End Select

                nPos = nPos - 1

            Loop

            ' "end" means qNbr is already built. Otherwise every character carried or was skipped,
            ' and the string grows by a leading character of the last carried alphabet: "99" gives
            ' "100", "Z9" gives "AA0", "zz" gives "aaa". Input with no alphanumerics, e.g. "--",
            ' comes back unchanged.
            Select Case qEnd
                Case "end"
                    '終了時
                Case "num"
                    qNbr = "1" & qTmp
                Case "upp"
                    qNbr = "A" & qTmp
                Case "low"
                    qNbr = "a" & qTmp
                Case Else
                    '一般文字の時
                    qNbr = qTmp
            End Select

        End If

        Return qNbr

    End Function

    '------------------------------------------------------------------------------
    '数字フォーマット文字列をパスし数字型をフォーマットし文字列で返す
    ' bCma=カンマ(True or False)
    ' bZero=小数点以下の幅をゼロ埋めする(True or False)
    ' nKtaI=整数部桁数
    ' nKtaD=小数部桁数
    Public Function FormatNumber(ByVal bCma As Boolean, ByVal bZero As Boolean, ByVal nKtaI As Integer, ByVal nKtaD As Integer, ByVal jNum As Decimal) As String

        ' Builds a .NET custom format from the integer width nKtaI (1-16), the comma flag, zero
        ' padding and the decimal count nKtaD (1-4), then formats jNum with it.
        Dim qNumFmt As String = ""

        'カンマあり
        If bCma = True Then
            ' Width 10 has no Case of its own and shares Case Else with out-of-range widths, which
            ' gives a 10-digit pattern. The number of # only shapes comma grouping; larger integer
            ' parts are still printed in full.
            Select Case nKtaI
                Case 1
                    qNumFmt = "#"
                Case 2
                    qNumFmt = "##"
                Case 3
                    qNumFmt = "###"
                Case 4
                    qNumFmt = "#,###"
                Case 5
                    qNumFmt = "##,###"
                Case 6
                    qNumFmt = "###,###"
                Case 7
                    qNumFmt = "#,###,###"
                Case 8
                    qNumFmt = "##,###,###"
                Case 9
                    qNumFmt = "###,###,###"
                Case 11
                    qNumFmt = "##,###,###,###"
                Case 12
                    qNumFmt = "###,###,###,###"
                Case 13
                    qNumFmt = "#,###,###,###,###"
                Case 14
                    qNumFmt = "##,###,###,###,###"
                Case 15
                    qNumFmt = "###,###,###,###,###"
                Case 16
                    qNumFmt = "#,###,###,###,###,###"
                Case Else
                    qNumFmt = "#,###,###,###"
            End Select
        Else
            Select Case nKtaI
                Case 1
                    qNumFmt = "#"
                Case 2
                    qNumFmt = "##"
                Case 3
                    qNumFmt = "###"
                Case 4
                    qNumFmt = "####"
                Case 5
                    qNumFmt = "#####"
                Case 6
                    qNumFmt = "######"
                Case 7
                    qNumFmt = "#######"
                Case 8
                    qNumFmt = "########"
                Case 9
                    qNumFmt = "#########"
                Case 11
                    qNumFmt = "###########"
                Case 12
                    qNumFmt = "############"
                Case 13
                    qNumFmt = "#############"
                Case 14
                    qNumFmt = "##############"
                Case 15
                    qNumFmt = "###############"
                Case 16
                    qNumFmt = "################"
                Case Else
                    qNumFmt = "##########"
            End Select
        End If

        ' Turning the last integer # into 0 forces at least one integer digit, so 0 prints "0" and
        ' 0.5 prints "0.5" instead of "" and ".5".
        If bZero = True Then
            qNumFmt = Left(qNumFmt, Len(qNumFmt) - 1) & "0"
        End If

        '少数部桁数を加算
        If bZero = True Then
            Select Case nKtaD
                Case 1
                    qNumFmt = qNumFmt & ".0"
                Case 2
                    qNumFmt = qNumFmt & ".00"
                Case 3
                    qNumFmt = qNumFmt & ".000"
                Case 4
                    qNumFmt = qNumFmt & ".0000"
            End Select
        Else
            Select Case nKtaD
                Case 1
                    qNumFmt = qNumFmt & ".#"
                Case 2
                    qNumFmt = qNumFmt & ".##"
                Case 3
                    qNumFmt = qNumFmt & ".###"
                Case 4
                    qNumFmt = qNumFmt & ".####"
            End Select
        End If

        '数値をフォーマットし文字型で返す
        Return (Format(jNum, qNumFmt))

    End Function

    '------------------------------------------------------------------------------
    'Windows version 取得
    Public Function GetWindowsVersion(Optional ByRef jRetVer As Decimal = 0) As String

        ' Returns a short OS label and passes major.minor back through jRetVer, e.g. version 6.3
        ' gives "8.1" and 6.3.
        Dim qRetOs As String = ""

        'OSバージョン情報を取得
        Dim os As OperatingSystem = Environment.OSVersion
        'プラットフォーム識別子
        Dim pid As PlatformID = os.Platform

        'プラットフォームによる処理の分岐
        If pid = PlatformID.Win32NT Then
            'バージョン情報
            Dim ver As System.Version = os.Version

            'メジャーバージョン
            'ＯＳのバージョンによる処理の分岐
            jRetVer = CDec(ver.Major.ToString + "." + ver.Minor.ToString)

            ' Major 4 or less and 5.0 give "old"; 5.1 and 5.2 give "xp"; 6.0 to 6.3 give "vista",
            ' "7", "8" and "8.1"; 6.4 and up, or any major above 6, give "new". A 5.x minor above
            ' 2 matches no Case and returns "".
            Select Case ver.Major
                Case <= 4
                    qRetOs = "old"                      'Windows NT 4.0,Me,98,95,3.1以前

                Case 5     'Windows２000系
                    Select Case ver.Minor
                        Case < 1
                            qRetOs = "old"              'Windows 2000（想定外でバージョンが低い）
                        Case 1
                            qRetOs = "xp"               'Windows XP
                        Case 2
                            qRetOs = "xp"               'Windows Server 2003
                    End Select

                Case 6     'Windows Vista系
                    Select Case ver.Minor
                        Case 0
                            qRetOs = "vista"            'Windows Vista
                        Case 1
                            qRetOs = "7"                'Windows 7
                        Case 2
                            qRetOs = "8"                'Windows 8
                        Case 3
                            qRetOs = "8.1"              'Windows 8.1
                        Case Is > 3
                            qRetOs = "new"              '10以降
                    End Select

                Case Is > 6
                    qRetOs = "new"                      '10以降
            End Select

            ver = Nothing

        Else
            ' A non-NT platform returns "out" and leaves jRetVer at whatever the caller passed in.
            qRetOs = "out"
        End If

        Return qRetOs

    End Function


    '------------------------------------------------------------------------------
    '郵便番号／住所をバーコード用に整形
    Public Function q_PostBcd(qZip As String, qAdr As String) As String
        ' Builds one barcode string: the zip's digits followed by a reduced address of digits, A-Z
        ' letters and single hyphens, cut to 20 characters. The address goes through four passes,
        ' each rebuilding qWk2 from the previous result. Example: address "1丁目2番3号" becomes "1  2
        ' 3 " after the first pass, "1--2-3-" after the second, "1-2-3-" after the third and
        ' "1-2-3" at the end.
        Dim bChk As Boolean = False
        Dim nCnt As Integer = 0
        Dim nCnt2 As Integer = 0
        Dim nAsc As Integer = 0
        Dim qTmp As String = ""
        Dim qWk1 As String = ""
        Dim qWk2 As String = ""
        Dim qZip2 As String = ""
        Dim qAdr2 As String = ""
        Dim qRet As String = ""

        '郵便番号は、全半角を半角に統一して数字のみ
        qZip2 = StrConv(qZip, VbStrConv.Narrow)
        ' After StrConv Narrow makes full-width digits half-width, only 0-9 survive, so hyphens
        ' and marks in the zip are dropped.
        For nCnt = 1 To qZip2.Length
            qWk1 = q_StrMid(qZip2, nCnt, 1, 0)
            Select Case Asc(qWk1)
                Case 48 To 57
                    qWk2 = qWk2 & qWk1
            End Select
        Next nCnt
        qZip2 = qWk2

        '住所は、全半角を半角に統一してハイフン可
        qAdr2 = StrConv(qAdr.Trim.ToUpper, VbStrConv.Narrow)       '小文字→大文字
        qWk2 = ""
        For nCnt = 1 To qAdr2.Length
            qWk1 = q_StrMid(qAdr2, nCnt, 1, 0)
            nAsc = Asc(qWk1)

            Select Case nAsc
                Case 48 To 57, 45, 65 To 90
                    qWk2 = qWk2 & qWk1
                Case 38, 47
                    '処理しない
                    Continue For
                Case Else
                    If nAsc <> Asc("･") AndAlso nAsc <> 46 AndAlso nAsc <> Asc("､") Then
                        qWk2 = qWk2 & " "
                    End If
            End Select

        Next nCnt
        qAdr2 = qWk2

        '前後の英数大文字の間のスラッシュ、スペース、その他をハイフンへ置換
        qWk2 = ""
        ' Second pass: digits and hyphens pass through and spaces become "-". An F right after a
        ' digit is written as "-" instead of the F. Other letters look ahead: a letter followed by
        ' a non-letter is kept, while a run of letters moves nCnt to the run's last letter.
        For nCnt = 1 To qAdr2.Length
            qWk1 = q_StrMid(qAdr2, nCnt, 1, 0)
            nAsc = Asc(qWk1)
            If nAsc >= 48 AndAlso nAsc <= 57 OrElse nAsc = 45 Then
                '数字・ハイフン
                qWk2 = qWk2 & qWk1
            ElseIf (nAsc >= 65) AndAlso (nAsc <= 90) Then
                '英字
                If nCnt <> qAdr2.Length Then
                    qTmp = qWk1
                    bChk = True

                    If nCnt >= qAdr2.Length Then
                        bChk = False
                    End If

                    '数字の後のFはハイフンに置換
                    If qWk1 = "F" AndAlso nCnt > 1 Then
                        Select Case Asc(q_StrMid(qAdr2, nCnt - 1, 1, 0))
                            Case 48 To 57
                                bChk = False
                                qWk2 = qWk2 & "-"
                        End Select
                    End If

                    '次にアルファベットが続くかチェック
                    If bChk = True Then
                        Select Case Asc(q_StrMid(qAdr2, nCnt + 1, 1, 0))
                            Case 65 To 90
                                For nCnt2 = nCnt + 1 To qAdr2.Length
                                    Select Case Asc(q_StrMid(qAdr2, nCnt2, 1, 0))
                                        Case 65 To 90
                                            qTmp = q_StrMid(qAdr2, nCnt2, 1, 0)
                                        Case Else
                                            nCnt = nCnt2 - 1
                                            Exit For
                                    End Select
                                Next
                            Case Else
                                'あとでハイフン発生する場合
                                qWk2 = qWk2 & qTmp
                        End Select
                    End If
                End If

            Else
                'その他はハイフンに置換
                qWk2 = qWk2 & "-"
            End If
        Next nCnt
        qAdr2 = qWk2


        'ハイフンの整理
        qWk2 = ""
        ' Third pass drops hyphens at the start and any hyphen directly after another, leaving
        ' single separators.
        For nCnt = 1 To qAdr2.Length
            qWk1 = q_StrMid(qAdr2, nCnt, 1, 0)
            nAsc = Asc(qWk1)
            Select Case nAsc
                Case 45
                    'ハイフン
                    If qWk2 = "" OrElse q_StrRit(qWk2, 1, 0) = "-" Then
                        '最初、次もハイフンはスキップ
                    Else
                        qWk2 = qWk2 & qWk1
                    End If
                Case 65 To 90
                    '英字
                    qWk2 = qWk2 & qWk1
                Case Else
                    '数字
                    qWk2 = qWk2 & qWk1
            End Select

        Next nCnt
        qAdr2 = qWk2

        '英字の連続チェック
        qWk2 = ""
        ' Fourth pass removes hyphens touching a letter on either side, then strips a trailing
        ' hyphen.
        For nCnt = 1 To qAdr2.Length
            qWk1 = q_StrMid(qAdr2, nCnt, 1, 0)
            nAsc = Asc(qWk1)
            Select Case nAsc
                Case 65 To 90
                    '英字
                    If qWk2.Length > 1 AndAlso q_StrMid(qWk2, qWk2.Length, 1, 0) = "-" Then
                        '前にハイフンがあれば消す
                        qWk2 = q_StrLft(qWk2, qWk2.Length - 1, 0)
                    End If
                    If nCnt < qAdr2.Length AndAlso q_StrMid(qAdr2, nCnt + 1, 1, 0) = "-" Then
                        '後にハイフンがあれば飛ばす
                        nCnt = nCnt + 1
                    End If
                    qWk2 = qWk2 & qWk1
                Case Else
                    qWk2 = qWk2 & qWk1
            End Select
        Next nCnt
        If q_StrRit(qWk2, 1, 0) = "-" Then
            qWk2 = q_StrLft(qWk2, qWk2.Length - 1, 0)
        End If
        qAdr2 = qWk2


        '結合
        qRet = qZip2 & qAdr2
        ' The zip digits come first, so the 20-character cut falls on the end of the address.
        If qRet.Length > 20 Then
            qRet = q_StrLft(qRet, 20, 0)
        End If

        Return qRet

    End Function

    '------------------------------------------------------------------------------
    'フォルダとファイル名を含む文字列から親フォルダ名を返す
    Public Function GetParentDirectory(qPthFil As String) As String

        ' Example: "C:\a\b.txt" gives "C:\a". GetParent returns Nothing for a root path, so
        ' .FullName throws and is caught; that case and invalid or empty paths return "".
        GetParentDirectory = ""
        Try
            GetParentDirectory = System.IO.Directory.GetParent(qPthFil).FullName
        Catch ex As Exception
            '取得失敗時は空文字
        End Try

    End Function

    '------------------------------------------------------------------------------
    'DESによる文字列の復号化（nKnd=1:通常キー, 2:p-c用キー qDec : 復号対象文字列 戻り値 : 復号化文字列 bRetErr=エラー有無）
    Public Function q_PwdDec(nKnd As Integer, qDec As String, ByRef bRetErr As Boolean) As String

        ' Decrypts Base64 text made by EncryptPassword with the same nKnd: 2 picks z0PwdKey2 and
        ' anything else picks z0PwdKey.
        Dim qKey As String = ""
        Dim qReDec As String = ""

        bRetErr = False

        Select Case nKnd
            Case 2
                qKey = z0PwdKey2
            Case Else
                qKey = z0PwdKey
        End Select

        Try
            'DESCryptoServiceProviderオブジェクトを作成する
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()

            'キーを設定する
            Dim key As Byte() = System.Text.Encoding.UTF8.GetBytes(qKey)

            'キーとIVの値をbyt_ResizeAryAの戻り値に変更
            des.Key = byt_ResizeAryA(des.Key.Length, key)
            ' Key and IV both come from the same UTF-8 key bytes, sized by byt_ResizeAryA to the
            ' DES lengths. Decryption only matches encryption when both sides use this same
            ' derivation.
            des.IV = byt_ResizeAryA(des.IV.Length, key)

            '復号化するストリームを作成する
            Dim stStsh As System.IO.MemoryStream =
                New System.IO.MemoryStream(System.Convert.FromBase64String(qDec))

            '復号化するためのオブジェクトを作成する
            Dim decryptor As System.Security.Cryptography.ICryptoTransform =
                des.CreateDecryptor()

            '復号化されたデータを取得するための、CryptoStreamを作成する
            Dim stCrypt As System.Security.Cryptography.CryptoStream =
                New System.Security.Cryptography.CryptoStream(stStsh, decryptor,
                    System.Security.Cryptography.CryptoStreamMode.Read)

            'CrypotoStreamから読み取るためのStreamReaderを作成する
            Dim srDcpt As New System.IO.StreamReader(stCrypt,
                System.Text.Encoding.UTF8)
            '復号化する
            qReDec = srDcpt.ReadToEnd()

            'リソースを解放する
            srDcpt.Close()
            stCrypt.Close()
            stStsh.Close()

        Catch ex As Exception
            '取得する場合はエラーコードを返却（暫定）
            bRetErr = True

        End Try

        ' On any failure, such as bad Base64, the wrong key or bad padding, bRetErr is True and
        ' the result is "", since qReDec is set only after a full read.
        Return qReDec

    End Function

    '------------------------------------------------------------------------------
    'DESによる文字列の暗号化（nKnd=1:通常キー, 2:p-c用キー qEnc : 暗号対象文字列 戻り値 : 暗号化文字列 bRetErr=エラー有無）
    Public Function EncryptPassword(nKnd As Integer, qEnc As String, ByRef bRetErr As Boolean) As String

        ' Mirrors q_PwdDec: the UTF-8 bytes are DES-encrypted with the key chosen by nKnd and
        ' returned as Base64.
        Dim qKey As String = ""
        Dim qEncK As String = ""

        bRetErr = False

        Select Case nKnd
            Case 2
                qKey = z0PwdKey2
            Case Else
                qKey = z0PwdKey
        End Select

        Try
            '暗号化する文字列
            Dim srcStr As Byte() =
                System.Text.Encoding.UTF8.GetBytes(qEnc)

            'DESCryptoServiceProviderオブジェクトを作成する
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()


            'キーを設定する
            Dim key As Byte() = System.Text.Encoding.UTF8.GetBytes(qKey)

            'キーとIVの値をbyt_ResizeAryAの戻り値に変更
            des.Key = byt_ResizeAryA(des.Key.Length, key)
            des.IV = byt_ResizeAryA(des.IV.Length, key)

            '暗号化されたデータを出力するためのMemoryStreamを作成する
            Dim stDcpt As New System.IO.MemoryStream()
            '暗号化のためのオブジェクトを作成する
            Dim encryptor As System.Security.Cryptography.ICryptoTransform =
                des.CreateEncryptor()
            '暗号化されたデータを書き込むための、CryptStreamを作成する
            Dim stCrypto As System.Security.Cryptography.CryptoStream =
                New System.Security.Cryptography.CryptoStream(stDcpt,
                    encryptor, System.Security.Cryptography.CryptoStreamMode.Write)
            '書き込む
            stCrypto.Write(srcStr, 0, srcStr.Length)
            ' FlushFinalBlock writes the padded last block; without it ToArray would lack that
            ' block and decryption would fail. The output is a whole number of 8-byte blocks, e.g.
            ' 5 input bytes give 8 bytes, which is 12 Base64 characters.
            stCrypto.FlushFinalBlock()

            '暗号化されたデータを取得する
            Dim encStr As Byte() = stDcpt.ToArray()

            'リソースを解放する
            stCrypto.Close()
            stDcpt.Close()

            'Base64で文字列に変更
            qEncK = System.Convert.ToBase64String(encStr)

        Catch ex As Exception
            '取得する場合はエラーコードを返却（暫定）
            bRetErr = True

        End Try

        ' "" with bRetErr True when any step throws.
        Return qEncK

    End Function


    '------------------------------------------------------------------------------
    'ファイルパスから関連付けてあるアプリのファイルパスを返す
    Public Function q_RefFil(qPthFil As String) As String

        ' FindExecutable fills the 255-character buffer with the program associated with the
        ' file's type. A return of 32 or less means failure and gives "", as does any exception.
        q_RefFil = ""
        Try
            Dim sRefExe As New System.Text.StringBuilder(255)
            If FindExecutable(qPthFil, Nothing, sRefExe) > 32 Then
                q_RefFil = sRefExe.ToString
            End If

        Catch ex As Exception
            '失敗
        End Try

    End Function

    '------------------------------------------------------------------------------
    'アポストロフィＤｏｕｂｌｅＱｕｏｔｅの半角を全角に
    Public Function EscapeQuotes(ByVal qStr As String) As String

        ' Swaps the half-width apostrophe for ’ and the half-width double quote for its full-width
        ' form from StrConv Wide, so neither ASCII quote remains in the text.
        Dim qRet As String = ""
        Dim qQuo As String = ControlChars.Quote
        Dim qDQt As String = StrConv(qQuo, VbStrConv.Wide)

        ' A VB comparison with Nothing is also true for "", so both Nothing and empty input return
        ' "" without calling Replace.
        If qStr = Nothing Then
            qRet = ""

        Else

            qRet = qStr.Replace("'", "’")
            qRet = qRet.Replace(qQuo, qDQt)

        End If

        Return qRet

    End Function

    '------------------------------------------------------------------------------
    'SQLで使用可能なワイルドカードに変換する
    Public Function q_SqlWld(qBas As String) As String

        ' Escapes LIKE wildcards by wrapping them in brackets, and qBas must not be Nothing. "["
        ' has to be replaced first; done later, it would re-escape the brackets added around _ and
        ' %. Example: "a_b%[" becomes "a[_]b[%][[]".
        q_SqlWld = qBas.Replace("[", "[[]").Replace("_", "[_]").Replace("%", "[%]")

    End Function

    '------------------------------------------------------------------------------
    '■文字列に文字列を追加したものを返す
    '   qTxt=ベース文字列（qAdd を追加する文字列）、qAdd=追加文字列
    '　nSiz=初期サイズ（省略の場合: 0）
    Public Function q_StrAdd(qTxt As String, qAdd As String, Optional nSiz As Integer = 0) As String
        ' Joins qTxt and qAdd through a StringBuilder. nSiz only presets the capacity, and a value
        ' smaller than the result just lets the builder grow. Zero or negative nSiz keeps the
        ' default capacity, and any exception yields "".
        q_StrAdd = ""

        Try
            Dim qStr As New System.Text.StringBuilder

            If nSiz > 0 Then
                '初期サイズを設定する
                qStr.Capacity = nSiz
            End If

            qStr.Append(qTxt)
            qStr.Append(qAdd)

            q_StrAdd = qStr.ToString

            qStr = Nothing
        Catch ex As Exception

        End Try

    End Function


End Module
