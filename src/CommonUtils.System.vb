' Shared helpers for writing text files, copying, creating and deleting folders, loading and
' saving a tab-separated group table, re-encoding and thumbnailing images, checking and sending
' mail, network and mapped-drive control, a wake-up timer and per-user registry settings. Most
' functions return True on success and catch exceptions instead of rethrowing them; the caller
' then reads Err.Number and Err.Description from the optional ByRef nRetErr and qRetErr. Functions
' that leave through Exit Function return the Boolean default False, not the local bRet.
' LoadGroups and SaveGroups share GroupRecords, MaxGroupCount and the clipboard group strings with
' the rest of the module. b_OsResumeSet hands out the timer handle that b_OsResumeCancel takes
' later.
Imports Microsoft.Win32

Partial Module CommonUtils

    '#########################################################################################################
    '#
    '#   機能      :  ファイルに書込む
    '#   関数名    :  b_FilTxtO(qPthFil,bUpd,qTxt,[nRetErr],[qRetErr])
    '#   機能説明  :  
    '#   備考      :
    '#
    '#   引数
    '#       I/O     qPthFil     :(I) パス＋ファイル名
    '#               bUpd        :(I) True=上書き、False＝追記
    '#               qTxt        :(I) 書込む文字列
    '#       O       nRetErr     :(O)  0=正常　0以外=異常 (省略可）
    '#       O       qRetErr     :(O) エラー内容 (省略可)
    '#
    '#########################################################################################################
    Public Function b_FilTxtO(ByVal qPthFil As String, _
                              ByVal bUpd As Boolean, _
                              ByVal qTxt As String, _
                     Optional ByRef nRetErr As Integer = 0, _
                     Optional ByRef qRetErr As String = "") As Boolean

        ' Starts as success and is cleared only in the Catch, so reaching the end of the Try means
        ' the line was written and the file was closed.
        Dim bRet As Boolean = True

        ' FreeFile supplies the next unused file number for the VB file functions. Taking it
        ' before the Try lets the Catch close the same number.
        Dim nHFil As Integer = FreeFile()

        Try
            ' Output mode creates or truncates the file, and Append mode creates it or adds to its
            ' end. With bUpd = False, two calls therefore leave two lines in the file.
            Select Case bUpd
                Case True
                    FileOpen(nHFil, qPthFil, OpenMode.Output, OpenAccess.Default, OpenShare.Default)
                Case Else
                    FileOpen(nHFil, qPthFil, OpenMode.Append, OpenAccess.Default, OpenShare.Default)
            End Select

            ' PrintLine adds a line break after qTxt, so each call ends the file with a new line.
            PrintLine(nHFil, qTxt)
            FileClose(nHFil)

        Catch ex As Exception
            ' In a VB Catch block the Err object holds the caught exception, so its number and
            ' description are copied to the optional outputs for the caller.
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            ' Closes the file number on the failure path as well, so a failed write does not keep
            ' it open.
            FileClose(nHFil)

            bRet = False
        End Try

        Return bRet

    End Function

    '#########################################################################################################
    '#
    '#   機能      :  ファイルに書込む（一括処理）
    '#   関数名    :  b_FilTxtOA(qPthFil,bUpd,nLinS,qLinA(),[nRetErr],[qRetErr])
    '#   機能説明  :  
    '#   備考      :
    '#
    '#   引数
    '#       I/O     qPthFil     :(I) パス＋ファイル名
    '#               bUpd        :(I) True=上書き、False＝追記
    '#               nLinS       :(I) 列数
    '#               qLinA()     :(I/O) Lineデータ
    '#       O       nRetErr     :(O)  0=正常　0以外=異常 (省略可）
    '#       O       qRetErr     :(O) エラー内容 (省略可)
    '#
    '#########################################################################################################
    Public Function b_FilTxtOA(ByVal qPthFil As String, _
                               ByVal bUpd As Boolean, _
                               ByVal nLinS As Integer, _
                               ByRef qLinA() As String, _
                      Optional ByRef nRetErr As Integer = 0, _
                      Optional ByRef qRetErr As String = "") As Boolean

        ' Only the Catch sets this to False. An early failure, such as a missing directory, leaves
        ' the file untouched.
        Dim bRet As Boolean = True

        Dim nCR As Integer = 0
        ' The file number is taken outside the Try so the Catch can close it.
        Dim nHFil As Integer = FreeFile()

        Try
            ' Uses the same open rule as b_FilTxtO: True truncates or creates the file, and False
            ' appends to it.
            Select Case bUpd
                Case True
                    FileOpen(nHFil, qPthFil, OpenMode.Output, OpenAccess.Default, OpenShare.Default)
                Case Else
                    FileOpen(nHFil, qPthFil, OpenMode.Append, OpenAccess.Default, OpenShare.Default)
            End Select

            ' The array is read from index 1, so qLinA(0) is never written. With nLinS = 0 the
            ' file is still opened (and emptied when bUpd is True), but no line is added. If nLinS
            ' passes the array's upper bound, the lines before that point stay in the file, the
            ' index error is caught, and the function returns False.
            For nCR = 1 To nLinS
                PrintLine(nHFil, qLinA(nCR))
            Next nCR

            FileClose(nHFil)

        Catch ex As Exception
            ' Copies the caught exception's number and text out through Err, the same as in the
            ' other helpers.
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            FileClose(nHFil)

            bRet = False
        End Try

        Return bRet

    End Function

    '#########################################################################################################
    '#
    '#   機能      :  フォルダコピー
    '#   関数名    :  CopyFolder(bOverWrite,qFolOrg,qFolCpy,[nRetErr],[qRetErr])
    '#   機能説明  :  
    '#   備考      :
    '#
    '#   引数
    '#                bOverWrite  :(I) 上書き
    '#                qFolOrg     :(I) コピー元
    '#                qFolCpy     :(I) コピー先
    '#       O        nRetErr     :(O)  0=正常　0以外=異常 (省略可）
    '#       O        qRetErr     :(O) エラー内容 (省略可)
    '#
    '#########################################################################################################
    Public Function CopyFolder(ByVal bOverWrite As Boolean, _
                               ByVal qFolOrg As String, _
                               ByVal qFolCpy As String, _
                      Optional ByRef nRetErr As Integer = 0, _
                      Optional ByRef qRetErr As String = "") As Boolean

        ' Any exception from the copy clears this. Files copied before the failure stay at the
        ' destination.
        Dim bRet As Boolean = True

        Try
            ' With True, files that already exist in qFolCpy are replaced. Without the flag,
            ' CopyDirectory throws when a destination file already exists, and the function
            ' returns False.
            Select Case bOverWrite
                Case True
                    My.Computer.FileSystem.CopyDirectory(qFolOrg, qFolCpy, True)

                Case Else
                    My.Computer.FileSystem.CopyDirectory(qFolOrg, qFolCpy)

            End Select

        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With

            bRet = False
        End Try

        Return bRet

    End Function

    '#########################################################################################################
    '#
    '#   機能      :  フォルダ削除
    '#   関数名    :  b_FolDel(qFol,[nRetErr],[qRetErr])
    '#   機能説明  :  
    '#   備考      :
    '#
    '#   引数
    '#                qFol        :(I) 削除するフォルダ名
    '#       O        nRetErr     :(O)  0=正常　0以外=異常 (省略可）
    '#       O        qRetErr     :(O) エラー内容 (省略可)
    '#
    '#########################################################################################################
    Public Function b_FolDel(ByVal qFol As String, _
                    Optional ByRef nRetErr As Integer = 0, _
                    Optional ByRef qRetErr As String = "") As Boolean

        ' False is returned for any failure, including a folder that does not exist, because
        ' DirectoryInfo.Delete throws in that case.
        Dim bRet As Boolean = True

        Try
            ' DirectoryInfo only records the path here; nothing is touched until the calls below.
            Dim di As New System.IO.DirectoryInfo(qFol)

            ' The same DirectoryInfo goes to ClearReadOnlyAttributes first, and only then to the
            ' recursive Delete(True).
            ClearReadOnlyAttributes(di)
            ' Passing True removes the folder together with all its files and subfolders.
            di.Delete(True)

        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With

            bRet = False
        End Try

        Return bRet

    End Function

    '#########################################################################################################
    '#
    '#   機能      :  フォルダ作成
    '#   関数名    :  CreateFolder(qFol,[nRetErr],[qRetErr])
    '#   機能説明  :  
    '#   備考      :
    '#
    '#   引数
    '#                qFol        :(I) 作成するフォルダ名
    '#       O        nRetErr     :(O)  0=正常　0以外=異常 (省略可）
    '#       O        qRetErr     :(O) エラー内容 (省略可)
    '#
    '#########################################################################################################
    Public Function CreateFolder(ByVal qFol As String, _
                        Optional ByRef nRetErr As Integer = 0, _
                        Optional ByRef qRetErr As String = "") As Boolean

        ' CreateDirectory also builds missing parent folders and does not fail when the folder
        ' already exists, so False means a real error such as a bad path or denied access.
        Dim bRet As Boolean = True

        Try
            My.Computer.FileSystem.CreateDirectory(qFol)

        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With

            bRet = False
        End Try

        Return bRet

    End Function

    '#########################################################################################################
    '#
    '#   機能      :  グループ情報読込
    '#   関数名    :  LoadGroups(qPthFil,bRetExi,[nRetErr],[qRetErr])
    '#   機能説明  :  
    '#   備考      :
    '#
    '#   引数
    '#              qPthFil      :(I) パス＋ファイル名
    '#       O    bRetExi      :(O) True=ファイルあり、False=ファイルなし
    '#       O    nRetErr      :(O)  0=正常　0以外=異常 (省略可）
    '#       O    qRetErr      :(O) エラー内容 (省略可)
    '#
    '#########################################################################################################
    Public Function LoadGroups(ByVal qPthFil As String, _
                               ByRef bRetExi As Boolean, _
                      Optional ByRef nRetErr As Integer = 0, _
                      Optional ByRef qRetErr As String = "") As Boolean

        ' Starts False, so this stays False only when b_Dir1 or ReadTextFile reports failure. A
        ' missing file is not a failure.
        Dim bRet As Boolean = False
        ' Set once before the loop. The clipboard strings are filled only when ClipboardGroupName
        ' is empty on entry, so a second load does not append the table twice.
        Dim bNmeNon As Boolean = False

        Dim nCol As Integer = 0
        Dim nRow As Integer = 0
        Dim nClm As Integer = 0
        Dim nLin As Integer = 0

        Dim qTxtIO As String = ""
        ' Both arrays are resized by the splitting helpers. Their element 0 is not read; the loops
        ' below start at 1.
        Dim qClmA(0) As String
        Dim qLinA(0) As String

        ' b_Dir1 fills bRetExi. When it fails, the function returns False and GroupRecords is not
        ' touched.
        If b_Dir1(qPthFil, bRetExi, nRetErr, qRetErr) = True Then

            ' With no file, the call succeeds with bRetExi = False and leaves GroupRecords as it
            ' was.
            If bRetExi = False Then
                bRet = True

            Else
                ' The whole file is read into qTxtIO first, and then split into lines and columns.
                If ReadTextFile(qPthFil, qTxtIO, nRetErr, qRetErr) = True Then
                    If ClipboardGroupName = "" Then
                        bNmeNon = True
                    End If

                    ' Splits the text into nLin lines in qLinA, starting at index 1 as the loop
                    ' below expects.
                    a_ClpAryRow(qTxtIO, nLin, qLinA)
                    ' The cap matches the MaxGroupCount rows SaveGroups writes, the last index of
                    ' GroupRecords. Lines past it are dropped silently.
                    If nLin > MaxGroupCount Then
                        nLin = MaxGroupCount
                    End If

                    ' Rows after nLin are not cleared, so a shorter file leaves the older values
                    ' in the higher GroupRecords rows.
                    For nRow = 1 To nLin
                        a_ClpAryCol(qLinA(nRow), nClm, qClmA)

                        ' One line is added for each row even when a column is missing, so line n
                        ' of ClipboardGroupClass and of ClipboardGroupName stays matched to row n.
                        ' Text that ClipboardGroupClass already held stays in front.
                        If bNmeNon = True Then
                            If nClm >= 1 Then
                                ClipboardGroupClass = ClipboardGroupClass & qClmA(1) & CrLf
                            Else
                                ClipboardGroupClass = ClipboardGroupClass & CrLf
                            End If

                            If nClm >= 3 Then
                                ClipboardGroupName = ClipboardGroupName & qClmA(3) & CrLf
                            Else
                                ClipboardGroupName = ClipboardGroupName & CrLf
                            End If
                        End If

                        ' Only the columns that are present are assigned. For example, the line
                        ' "3<TAB>x<TAB>Red" sets .nCla from "3" and .qGrp = "Red", and leaves
                        ' .nFilS and .qExt unchanged. Column 2 is never read, so .qCla keeps its
                        ' earlier value.
                        With GroupRecords(nRow)
                            For nCol = 1 To nClm
                                Select Case nCol
                                    Case 1
                                        .nCla = ParseInt(qClmA(nCol))
                                    Case 3
                                        .qGrp = qClmA(nCol)
                                    Case 4
                                        .nFilS = ParseInt(qClmA(nCol))
                                    Case 5
                                        .qExt = qClmA(nCol)
                                End Select
                            Next nCol
                        End With
                    Next nRow

                    ' Reached only after ReadTextFile succeeded. Parsing the rows does not turn
                    ' the result to False.
                    bRet = True
                End If

            End If
        End If

        Return bRet

    End Function

    '#########################################################################################################
    '#
    '#   機能      :  グループ情報保存
    '#   関数名    :  SaveGroups(qPthFil,nGrpPrc,nGrpFilS,[nRetErr],[qRetErr])
    '#   機能説明  :  
    '#   備考      :
    '#
    '#   引数
    '#               qPthFil      :(I) パス＋ファイル名
    '#               nGrpPrc      :(I) グループ情報
    '#               nGrpFilS     :(I) 対象ファイル数
    '#       O       nRetErr      :(O)  0=正常　0以外=異常 (省略可）
    '#       O       qRetErr      :(O) エラー内容 (省略可)
    '#
    '#########################################################################################################
    Public Function SaveGroups(ByVal qPthFil As String, _
                               ByVal nGrpPrc As Integer, _
                               ByVal nGrpFilS As Integer, _
                      Optional ByRef nRetErr As Integer = 0, _
                      Optional ByRef qRetErr As String = "") As Boolean


        ' The result depends only on WriteTextFile; building the text cannot fail.
        Dim bRet As Boolean = False

        Dim nRow As Integer = 0
        Dim nGrpFilS1 As Integer = 0

        Dim qTxtIO As String = ""

        ' All MaxGroupCount rows are always written, used or not. Each line carries nCla, qCla,
        ' qGrp and the file count, followed by a trailing tab. qExt is not saved, even though
        ' LoadGroups reads column 5 into it.
        For nRow = 1 To MaxGroupCount
            ' Rows are read from index 1 to MaxGroupCount, so GroupRecords must reach at least
            ' that index.
            With GroupRecords(nRow)
                ' Only the row numbered nGrpPrc takes its count from nGrpFilS, and GroupRecords
                ' itself is not changed. For example, nGrpPrc = 3 and nGrpFilS = 12 write "12" in
                ' row 3 whatever .nFilS holds. An nGrpPrc outside 1 to MaxGroupCount overrides no
                ' row.
                If nRow = nGrpPrc Then
                    nGrpFilS1 = nGrpFilS
                Else
                    nGrpFilS1 = .nFilS
                End If

                ' For example, nCla 2, qCla "A", qGrp "Red" and a count of 5 give the line
                ' "2<TAB>A<TAB>Red<TAB>5<TAB>" followed by CrLf. The whole table is gathered into
                ' one string and written in a single call.
                qTxtIO = qTxtIO & .nCla.ToString & vbTab & .qCla & vbTab & .qGrp & vbTab & nGrpFilS1.ToString & vbTab & CrLf
            End With
        Next nRow

        ' The write's error number and text pass straight through to the caller's nRetErr and
        ' qRetErr.
        If WriteTextFile(qPthFil, qTxtIO, nRetErr, qRetErr) = True Then
            bRet = True
        End If

        Return bRet

    End Function

    '#########################################################################################################
    '#
    '#   機能      :  画像イメージのサイズ変更
    '#   関数名    :  b_ImgChgSiz(nKndImg,qImgOrg,qImgChg,[nRetErr],[qRetErr])
    '#   機能説明  :  
    '#   備考      :
    '#
    '#   引数
    '#       I        nKndImg      :(I) 画像の種類
    '#                qImgOrg      :(I) 元のイメージファイル
    '#                qImgChg      :(I) 更新後のイメージファイル
    '#       O        nRetErr      :(O)  0=正常　0以外=異常 (省略可）
    '#       O        qRetErr      :(O) エラー内容 (省略可)
    '#
    '#########################################################################################################
    Public Function b_ImgChgSiz(ByVal nKndImg As Integer, _
                                ByVal qImgOrg As String, _
                                ByVal qImgChg As String, _
                       Optional ByRef nRetErr As Integer = 0, _
                       Optional ByRef qRetErr As String = "") As Boolean

        ' Cleared only in the Catch, so True means the image was both loaded and saved.
        Dim bRet As Boolean = True
        ' Declared outside the Try, so the Catch can dispose a bitmap that was already loaded.
        Dim oBmp As Drawing.Bitmap = Nothing

        Try
            ' The bitmap keeps its source file open until it is disposed.
            oBmp = New Drawing.Bitmap(qImgOrg)

            ' Picks the output format by number: 2 EMF, 3 EXIF, 4 GIF, 5 Icon, 6 JPEG, 7 PNG, 8
            ' TIFF, 9 WMF, and any other value, 0 or 1 included, BMP. For example, nKndImg = 6
            ' saves qImgChg as JPEG. The image keeps its size.
            Select Case nKndImg
                Case 2
                    oBmp.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Emf)

                Case 3
                    oBmp.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Exif)

                Case 4
                    oBmp.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Gif)

                Case 5
                    oBmp.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Icon)

                Case 6
                    oBmp.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Jpeg)

                Case 7
                    oBmp.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Png)

                Case 8
                    oBmp.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Tiff)

                Case 9
                    oBmp.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Wmf)

                Case Else
                    oBmp.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Bmp)
            End Select

            ' Releases the bitmap and the lock on qImgOrg once the save is done.
            oBmp.Dispose()

        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            ' Checked for Nothing because the constructor itself may have thrown before oBmp was
            ' set.
            If oBmp IsNot Nothing Then oBmp.Dispose()

            bRet = False
        End Try

        Return bRet

    End Function

    '#########################################################################################################
    '#
    '#   機能      :  サムネイルへの変換
    '#   関数名    :  b_ImgChgThumbnail(nKndImg,nKndSIz,sSizWid,sSizHei,qImgOrg,qImgChg,[nRetErr],[qRetErr])
    '#   機能説明  :  
    '#   備考      :
    '#
    '#   引数
    '#       I        nKndImg      :(I) 画像の種類
    '#                nKndSIz      :(I) 画像サイズの種類 2=比率 それ以外=固定
    '#                sSizWid      :(I) 幅
    '#                sSizHei      :(I) 高さ
    '#                qImgOrg      :(I) 元のイメージファイル
    '#                qImgChg      :(I) 更新後のイメージファイル
    '#       O        nRetErr      :(O)  0=正常　0以外=異常 (省略可）
    '#       O        qRetErr      :(O) エラー内容 (省略可)
    '#
    '#########################################################################################################
    Public Function b_ImgChgThumbnail(ByVal nKndImg As Integer, _
                                      ByVal nKndSIz As Integer, _
                                      ByVal sSizWid As Single, _
                                      ByVal sSizHei As Single, _
                                      ByVal qImgOrg As String, _
                                      ByVal qImgChg As String, _
                             Optional ByRef nRetErr As Integer = 0, _
                             Optional ByRef qRetErr As String = "") As Boolean

        ' Only the Catch sets this to False.
        Dim bRet As Boolean = True
        Dim nHSiz As Integer = 0
        Dim nVSiz As Integer = 0
        ' Both images are declared outside the Try, so the Catch can dispose whichever ones were
        ' created.
        Dim oBmp As Drawing.Bitmap = Nothing
        Dim oThum As Drawing.Image = Nothing

        Try
            oBmp = New Drawing.Bitmap(qImgOrg)

            ' With 2, the width and height are scale factors: an 800 x 600 image with 0.25 and 0.5
            ' gives 200 x 300. Any other value uses them directly as pixels. CInt rounds half to
            ' even, so 2.5 becomes 2.
            Select Case nKndSIz
                Case 2
                    nHSiz = CInt(oBmp.Width * sSizWid)
                    nVSiz = CInt(oBmp.Height * sSizHei)
                Case Else
                    nHSiz = CInt(sSizWid)
                    nVSiz = CInt(sSizHei)
            End Select

            ' GetThumbnailImage requires an abort callback and a data pointer in its signature;
            ' here they are Nothing and IntPtr.Zero.
            oThum = oBmp.GetThumbnailImage(nHSiz, nVSiz, Nothing, IntPtr.Zero)

            ' Uses the same number-to-format table as b_ImgChgSiz, with BMP for every number
            ' outside 2 to 9.
            Select Case nKndImg
                Case 2
                    oThum.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Emf)

                Case 3
                    oThum.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Exif)

                Case 4
                    oThum.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Gif)

                Case 5
                    oThum.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Icon)

                Case 6
                    oThum.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Jpeg)

                Case 7
                    oThum.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Png)

                Case 8
                    oThum.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Tiff)

                Case 9
                    oThum.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Wmf)

                Case Else
                    oThum.Save(qImgChg, System.Drawing.Imaging.ImageFormat.Bmp)
            End Select

            ' Both images are released after a successful save, and that also frees the source
            ' file.
            oBmp.Dispose()
            oThum.Dispose()

        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            ' Disposes only the images that were created before the failure.
            If oBmp IsNot Nothing Then oBmp.Dispose()
            If oThum IsNot Nothing Then oThum.Dispose()

            bRet = False
        End Try

        Return bRet

    End Function

    '#########################################################################################################
    '#
    '#   機能      :  メールアドレスチェック
    '#   関数名    :  b_MailChk
    '#   機能説明  :  
    '#   備考      :
    '#
    '#       true    :正常
    '#       false   :異常
    '#
    '#########################################################################################################
    Public Function b_MailChk(ByVal qAdr As String) As Boolean

        ' Returns only True or False; invalid input does not produce an error code here.
        Dim bRet As Boolean = False
        Dim Reg As String = ""

        Reg = "^[A-Z0-9._%+-]+@[A-Z0-9.-]+\.[A-Z]{2,}$"
        ' A Nothing address makes Regex.IsMatch throw, and that exception reaches the caller
        ' because nothing here catches it.
        If System.Text.RegularExpressions.Regex.IsMatch(qAdr, Reg, System.Text.RegularExpressions.RegexOptions.IgnoreCase) = True Then
            bRet = True
        End If

        Return bRet
    End Function

    '#########################################################################################################
    '#
    '#   機能      :  メールの送信
    '#   関数名    :  b_MailSend
    '#   機能説明  :  
    '#   備考      :
    '#
    '#          true    :正常
    '#          false   :異常
    '#
    '#########################################################################################################
    Public Function b_MailSend(ByVal qAdrToS As String, _
                               ByVal qNmeTo As String, _
                               ByVal qAdrCcS As String, _
                               ByVal qAdrBccS As String, _
                               ByVal qAdrFrom As String, _
                               ByVal qNmeFrom As String, _
                               ByVal qSubject As String, _
                               ByVal qBody As String, _
                               ByVal qSvrSmtp As String, _
                               ByVal qSvrPrt As String, _
                               ByVal qCreUsr As String, _
                               ByVal qCrePwd As String, _
                               ByVal nFilAddS As Integer, _
                               ByVal qFilAddA() As String, _
                      Optional ByRef nRetErr As Integer = 0, _
                      Optional ByRef qRetErr As String = "") As Boolean

        ' Only an exception sets this to False. Any failure in building or sending lands in the
        ' single Catch.
        Dim bRet As Boolean = True
        Dim nToS As Integer = 0

        ' Created outside the Try so it can be disposed after the Try on both paths.
        Dim o_Mai As New System.Net.Mail.MailMessage
        Try
            With o_Mai
                ' The body is sent in the iso-2022-jp encoding.
                .BodyEncoding = System.Text.Encoding.GetEncoding("iso-2022-jp")
                .IsBodyHtml = False
                'To
                Select Case qNmeTo
                    ' Without a display name, qAdrToS may hold several comma-separated addresses,
                    ' each added on its own. With a name, the whole string is treated as one
                    ' address with that name. An empty qAdrToS with no name adds no To address.
                    Case ""
                        If qAdrToS <> "" Then
                            Dim aTo() As String = qAdrToS.Split(","c)
                            ' The loop runs up to the bound from n_Ubound1, starting at element 0
                            ' of the Split result.
                            For nToS = 0 To n_Ubound1(aTo)
                                .To.Add(New System.Net.Mail.MailAddress(aTo(nToS)))
                            Next
                        End If
                    Case Else
                        .To.Add(New System.Net.Mail.MailAddress(qAdrToS, qNmeTo))
                End Select

                'From
                .From = New System.Net.Mail.MailAddress(qAdrFrom, qNmeFrom)

                'CC
                If qAdrCcS <> "" Then
                    ' A malformed entry makes MailAddress throw, so the whole send is abandoned
                    ' and the function returns False.
                    Dim aTo() As String = qAdrCcS.Split(","c)
                    For nToS = 0 To n_Ubound1(aTo)
                        .CC.Add(New System.Net.Mail.MailAddress(aTo(nToS)))
                    Next
                End If
                'BCC
                If qAdrBccS <> "" Then
                    Dim aTo() As String = qAdrBccS.Split(","c)
                    For nToS = 0 To n_Ubound1(aTo)
                        .Bcc.Add(New System.Net.Mail.MailAddress(aTo(nToS)))
                    Next
                End If
                '表題
                .Subject = qSubject
                '本文
                .Body = qBody
                '添付ファイル
                For nToS = 1 To nFilAddS
                    ' Attachments are read from index 1 to nFilAddS, so qFilAddA(0) is not
                    ' attached. Each entry is opened as a file path.
                    .Attachments.Add(New System.Net.Mail.Attachment(qFilAddA(nToS)))
                Next
            End With

            Dim smtp As New System.Net.Mail.SmtpClient
            With smtp
                .Host = qSvrSmtp
                ' An empty port or "0" means 25. Any other text goes through CInt, and text that
                ' is not numeric throws and returns False.
                Select Case qSvrPrt
                    Case "", "0"
                        .Port = 25
                    Case Else
                        .Port = CInt(qSvrPrt)
                End Select
                ' The timeout is in milliseconds, so 100000 allows the send 100 seconds.
                .Timeout = 100000       '10万ミリセカンド
                ' Credentials and the EnableSsl setting from b0EnableSsl are applied only when a
                ' user name other than blanks is given; otherwise the client's defaults stay in
                ' place.
                If qCreUsr.TrimEnd <> "" Then
                    .Credentials = New System.Net.NetworkCredential(qCreUsr, qCrePwd)
                    .EnableSsl = CBool(b0EnableSsl)
                End If
                .Send(o_Mai)
            End With
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With

            bRet = False
        End Try

        ' Disposing the message after the Try runs on both the success and the failure paths, and
        ' it also releases the attachment files.
        o_Mai.Dispose()

        Return bRet
    End Function

    '#########################################################################################################
    '#
    '#   機能      :  Microsoftか否か
    '#   関数名    :  b_Microsft(qPthFil,[nRetErr],[qRetErr])
    '#   機能説明  :  
    '#   備考      :
    '#
    '#    true    :制御
    '#    false   :異常
    '#
    '#    引数
    '#          ByRef         qPthFil  :パス付ファイル名
    '#      O   ByRef         nRetErr  :(O)  0=正常　0以外=異常 (省略可）
    '#      O   Optional  ByRef qRetErr  :エラー時の内容（省略可）
    '#
    '#########################################################################################################
    Public Function b_Microsft(ByRef qPthFil As String, _
                      Optional ByRef nRetErr As Integer = 0, _
                      Optional ByRef qRetErr As String = "") As Boolean

        ' Stays False when b_Dir1 itself fails, so the result does not tell a failed check apart
        ' from a missing file.
        Dim bRet As Boolean = False
        Dim bRetExi As Boolean = False

        ' qPthFil is passed on ByRef, so anything b_Dir1 writes to it reaches the caller.
        If b_Dir1(qPthFil, bRetExi, nRetErr, qRetErr) = True Then
            bRet = bRetExi
        End If

        Return bRet
    End Function

    '#########################################################################################################
    '#
    '#   機能      :  ネットワーク接続の有無
    '#   関数名    :  b_NetCom()
    '#   機能説明  :  
    '#   備考      :
    '#
    '#        true    :接続あり
    '#        false   :接続なし（切断）
    '#
    '#########################################################################################################
    Public Function b_NetCom() As Boolean

        Dim bRet As Boolean = False

        Try
            ' Reports only whether some network interface is up; it does not test whether any
            ' particular host can be reached.
            If System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable() = False Then
                Exit Function
            End If
        Catch ex As Exception

            ' Any exception from the check counts as "not connected" and returns False.
            Exit Function
        End Try

        bRet = True

        Return bRet

    End Function

    '#########################################################################################################
    '#
    '#   機能      :   ネットワークドライブを切断する
    '#   関数名    :   b_NetDrvOff(qLcl,bMsg)
    '#   機能説明  :  
    '#   備考      :
    '#
    '#         true    :正常
    '#         false   :異常
    '# 
    '#   引数
    '#         I           qLcl  :ローカルドライブ                                   z0NetDrv
    '#         I           bMsg  :メッセージの表示  true=する、false=しない
    '#
    '#########################################################################################################
    Public Function b_NetDrvOff(ByVal qLcl As String, ByVal bMsg As Boolean) As Boolean

        Dim bRet As Boolean = False
        ' Starts as a normal disconnect. It is set to True only after the call returns 2401, and
        ' then the next loop pass retries with the force flag.
        Dim bFC As Boolean = False  '強制切断
        Dim n_Ret As Integer = 0


        Try
            ' The loop ends only when the call returns 0 or an Exit Function path is taken. 0
            ' leads to True; every other exit returns False.
            Do While True
                n_Ret = WNetCancelConnection(qLcl, bFC)
                Select Case n_Ret
                    Case 0
                        Exit Do
                    ' When bMsg is False, the retry is forced without asking the user. When bMsg
                    ' is True, the user is asked, and declining returns False.
                    Case 2401
                        If bMsg = False Then
                            bFC = True
                        Else
                            ' q0Msg and q0Ttl are shared module fields, so this prompt overwrites
                            ' their earlier contents.
                            q0Msg = "ネットワークドライブ先で、開いているファイルがありますので、切断できません。" & vbCrLf &
                                    vbCrLf &
                                    "強制切断しますか？" & vbCrLf &
                                    vbCrLf &
                                    "（できれば、開いているファイルを先に閉じた後、強制切断してください）"
                            q0Ttl = "■ ネットワークドライブの切断 ■"
                            If MessageBox.Show(q0Msg, q0Ttl, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> System.Windows.Forms.DialogResult.Yes Then
                                Exit Function
                            Else
                                bFC = True
                            End If
                        End If
                    ' Any other return code gives False at once. With bMsg set, a message showing
                    ' the numeric code is displayed first.
                    Case Else
                        If bMsg = False Then
                            Exit Function
                        End If
                        q0Msg = "ネットワークドライブの切断時にエラー（" & n_Ret.ToString & "）が発生しました。"
                        q0Ttl = "■ ネットワークドライブの切断 ■"
                        MessageBox.Show(q0Msg, q0Ttl, MessageBoxButtons.OK, MessageBoxIcon.Error)

                        Exit Function
                End Select
            Loop
        Catch ex As Exception

            ' Any exception, for example from the API call, returns False silently.
            Exit Function
        End Try

        bRet = True

        Return bRet

    End Function

    '#########################################################################################################
    '#
    '#   機能      :  ネットワークドライブの割当
    '#   関数名    :  b_NetDrvOnn(qNet,qPwd,qLcl,bMsg)
    '#   機能説明  :  
    '#   備考      :
    '#     true    :正常
    '#     false   :異常
    '# 
    '#   引数
    '#          I       qNet  :ネットワーク情報                                   z0NetDir
    '#          I       qPwd  :パスワード                                         z0NetPsw
    '#          I       qLcl  :ローカルドライブ                                   z0NetDrv
    '#          I       bMsg  :メッセージの表示  true=する、false=しない
    '#
    '#########################################################################################################
    Public Function b_NetDrvOnn(ByVal qNet As String, _
                                ByVal qPwd As String, _
                                ByVal qLcl As String, _
                                ByVal bMsg As Boolean) As Boolean

        ' Becomes True only when the loop exits through a result treated as success.
        Dim bRet As Boolean = False
        Dim n_Ret As Integer = 0

        Try
            Do While True
                ' The same network path, password and drive letter are used on every retry.
                n_Ret = WNetAddConnection(qNet, qPwd, qLcl)
                Select Case n_Ret
                    ' Both 0 and 85 are treated as success and end the loop.
                    Case 0, 85          '正常
                        Exit Do
                End Select

                ' When bMsg is False, the first failure returns False without a retry. When bMsg
                ' is True, answering Yes repeats the call, so the loop runs until success or No.
                If bMsg = True Then
                    q0Msg = "ネットワークドライブ割当エラーです。" & vbCrLf &
                            vbCrLf &
                            "　＜ご不便をおかけして申し訳ございません＞" & vbCrLf &
                            vbCrLf &
                            "エラー内容(" & n_Ret.ToString & ")" & vbCrLf &
                            vbCrLf &
                            "再試行しますか？"
                    q0Ttl = "■ ネットワークドライブ割当エラー ■"
                    If MessageBox.Show(q0Msg, q0Ttl, MessageBoxButtons.YesNo, MessageBoxIcon.Error) = System.Windows.Forms.DialogResult.No Then
                        Exit Function
                    End If
                Else
                    Exit Function
                End If
            Loop
        Catch ex As Exception

            ' An exception returns False without any message, whatever bMsg is.
            Exit Function
        End Try

        bRet = True

        Return bRet

    End Function

    '#########################################################################################################
    '#
    '#   機能      :  再開タイマーを停止する
    '#   関数名    :  b_OsResumeCancel(nHTmr,[nRetErr],[qRetErr])
    '#   機能説明  :  
    '#   備考      :
    '#
    '#      true    :制御
    '#      false   :異常
    '#
    '#    引数
    '#             I        nHTmr  :タイマーのハンドル
    '#       O     ByRef    nRetErr  :(O)  0=正常　0以外=異常 (省略可）
    '#       O     Optional  ByRef qRetErr  :エラー時の内容（省略可）
    '#
    '#########################################################################################################
    Public Function b_OsResumeCancel(ByVal nHTmr As Integer, _
                                     Optional ByRef nRetErr As Integer = 0, _
                                     Optional ByRef qRetErr As String = "") As Boolean

        ' Stays False when CancelWaitableTimer reports failure; nRetErr and qRetErr are left
        ' unchanged in that case.
        Dim bRet As Boolean = False

        Try
            ' nHTmr is meant to be the handle stored by b_OsResumeSet. This call only stops the
            ' timer and does not close the handle.
            If CancelWaitableTimer(nHTmr) = False Then
                Exit Function
            End If
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With

            Exit Function
        End Try

        bRet = True

        Return bRet

    End Function

    '#########################################################################################################
    '#
    '#   機能      :  再開タイマーに時間をセット
    '#   関数名    :  b_OsResumeSet(nMinuteS,nRetHTmr,[nRetErr],[qRetErr])
    '#   機能説明  :  
    '#   備考      :
    '#
    '#      true    :制御
    '#      false   :異常
    '#
    '#    引数
    '#             I                  nMinuteS  :再開までの時間（分）
    '#      O     ByRef              nRetHTmr  :タイマーのハンドル
    '#       O     ByRef    nRetErr  :(O)  0=正常　0以外=異常 (省略可）
    '#       O     Optional  ByRef qRetErr  :エラー時の内容（省略可）
    '#
    '#########################################################################################################
    Public Function b_OsResumeSet(ByVal nMinuteS As Integer, _
                                  ByRef nRetHTmr As Integer, _
                         Optional ByRef nRetErr As Integer = 0, _
                         Optional ByRef qRetErr As String = "") As Boolean

        ' Every early Exit Function returns False. Only the exception path fills nRetErr and
        ' qRetErr.
        Dim bRet As Boolean = False

        Try
            '１）再開タイマハンドルの取得
            nRetHTmr = CreateWaitableTimer(0, False, Nothing)
            ' A zero handle means the timer could not be created. Because nRetHTmr is ByRef, the
            ' caller receives the handle even when a later step fails.
            If nRetHTmr = 0 Then
                Exit Function
            End If

            '２）時間をセット
            Dim dtTmr As DateTime = Now.AddMinutes(nMinuteS)
            ' The local wake time is packed field by field. wDayOfWeek is left unset, and
            ' SystemTimeToFileTime does not use it.
            Dim sitm As SYSTEMTIME
            With sitm
                .wYear = CShort(dtTmr.Year)
                .wMonth = CShort(dtTmr.Month)
                .wDay = CShort(dtTmr.Day)
                .wHour = CShort(dtTmr.Hour)
                .wMinute = CShort(dtTmr.Minute)
                .wSecond = CShort(dtTmr.Second)
                .wMilliseconds = CShort(dtTmr.Millisecond)
            End With

            '２－１）システムのタイムをファイルタイムへ変換
            Dim fiTmg As FILETIME
            ' The fields are still local time at this point, so the FILETIME produced here holds
            ' local time as well. For example, 10:55 plus 30 minutes gives 11:25 local.
            If SystemTimeToFileTime(sitm, fiTmg) = 0 Then
                Exit Function
            End If

            '２－２）ローカルタイムをファイルタイムへ変換
            Dim fiTmL As FILETIME
            ' Turns the local FILETIME into UTC. SetWaitableTimer reads a positive due time as an
            ' absolute UTC instant, so leaving this step out would shift the wake time by the UTC
            ' offset.
            If LocalFileTimeToFileTime(fiTmg, fiTmL) = 0 Then
                Exit Function
            End If

            '３）再開タイマに時間セット
            If SetWaitableTimer(nRetHTmr, fiTmL, 0, 0, 0, True) = 0 Then
                Exit Function
            End If
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With

            Exit Function
        End Try

        bRet = True

        Return bRet

    End Function

    '#########################################################################################################
    '#
    '#   機能      :  レジストリの制御
    '#   関数名    :  b_Reg(nKnd,qAppId,qSec,qKnd,qRetVal,[nRetErr],[qRetErr])
    '#   機能説明  :  
    '#   備考      :
    '#
    '#    true    :制御
    '#    false   :異常
    '#
    '#       I           nKnd  :(I) 1=読込み、2=書込み、4=削除
    '#       I           qAppId  :(I)  アプリケーション名
    '#       I           qSec  :(I) セクション名
    '#       I           qKnd  :(I) 種類 （キーコード）
    '#       I/O         qRetVal  :(I/O) 戻り値
    '#      O  ByRef    nRetErr  :(O)  0=正常　0以外=異常 (省略可）
    '#      O  Optional  ByRef qRetErr  :(O)  エラー時の内容（省略可）
    '#
    '#########################################################################################################
    Public Function b_Reg(ByVal nKnd As Integer, _
                          ByVal qAppId As String, _
                          ByVal qSec As String, _
                          ByVal qKnd As String, _
                          ByRef qRetVal As String, _
                   Optional ByRef nRetErr As Integer = 0, _
                   Optional ByRef qRetErr As String = "") As Boolean

        ' Only an exception clears this. An nKnd other than 1, 2 or 4 does nothing and still
        ' returns True.
        Dim bRet As Boolean = True

        Try
            ' GetSetting, SaveSetting and DeleteSetting keep their values under
            ' HKEY_CURRENT_USER\Software\VB and VBA Program Settings\qAppId\qSec, the same root
            ' that b_RegDel removes.
            Select Case nKnd
                Case 1                    '読込み
                    ' When the key is missing, the default "" is returned rather than an error.
                    qRetVal = GetSetting(qAppId, qSec, qKnd, "")

                Case 2                  '書込
                    ' The value to store comes in through qRetVal, so the same ByRef parameter
                    ' carries input when writing and output when reading.
                    SaveSetting(qAppId, qSec, qKnd, qRetVal)

                Case 4                    '削除
                    ' Deleting a key that does not exist throws, so the function returns False.
                    DeleteSetting(qAppId, qSec, qKnd)

            End Select
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With

            bRet = False
        End Try

        Return bRet

    End Function

    '#########################################################################################################
    '#
    '#   機能      :  レジストリの削除(バージョン依存、会社依存キーは後で削除しても良い）
    '#   関数名    :  b_RegDel(qDelKey,[nRetErr],[qRetErr])
    '#   機能説明  :  
    '#
    '#    true    :制御
    '#    false   :異常
    '#
    '#   備考      :
    '#
    '#       I           qDelKey  :(I) 削除キー（サブキーのディレクトリ位置）
    '#      O  ByRef    nRetErr  :(O)  0=正常　0以外=異常 (省略可）
    '#      O  Optional  ByRef qRetErr  :(O)  エラー時の内容（省略可）
    '#
    '#########################################################################################################
    Public Function b_RegDel(ByVal qDelKey As String, _
                    Optional ByRef nRetErr As Integer = 0, _
                    Optional ByRef qRetErr As String = "") As Boolean

        ' A subtree that does not exist throws and gives False, so the caller cannot tell a
        ' missing key from a denied deletion.
        Dim bRet As Boolean = True

        Try
            ' Removes qDelKey and every key under it, below the same root that GetSetting and
            ' SaveSetting use in b_Reg.
            Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\VB and VBA Program Settings\" & qDelKey)
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With

            bRet = False
        End Try

        Return bRet

    End Function

    '#########################################################################################################
    '#
    '#   機能      :  レジストリの制御
    '#   関数名    :  b_RegBrwIE(nBrwVer,[nRetErr],[qRetErr])
    '#   機能説明  :  
    '#
    '#    true    :制御
    '#    false   :異常
    '#
    '#   備考      :
    '#
    '#       I           nBrwVer  :(I) IEのバージョン 7,8,9,10,11
    '#      O  ByRef    nRetErr  :(O)  0=正常　0以外=異常 (省略可）
    '#      O  Optional  ByRef qRetErr  :(O)  エラー時の内容（省略可）
    '#
    '#########################################################################################################
    Public Function b_RegBrwIE(ByVal nBrwVer As Integer, _
                      Optional ByRef nRetErr As Integer = 0, _
                      Optional ByRef qRetErr As String = "") As Boolean

        ' The version mapping cannot fail; only the registry write below can clear this.
        Dim bRet As Boolean = True
        Dim nVal As Integer = 0

        ' Maps the version to a registry value: 7 gives 7000, 8 gives 8888, 9 gives 9999, 10 gives
        ' 10001, and any other number, 11 included, gives 11000.
        Select Case nBrwVer
            Case 7
                nVal = 7000
            Case 8
                nVal = 8888
            Case 9
                nVal = 9999
            Case 10
                nVal = 10001
            Case Else
                nVal = 11000
        End Select

        Try
            Dim regKey As RegistryKey
            ' CreateSubKey opens the key when it already exists and creates it otherwise, so
            ' repeated calls are accepted.
            regKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION", RegistryKeyPermissionCheck.ReadWriteSubTree)

            ' The same Integer value is stored as a DWORD under two executable names, sin1.exe and
            ' sin1.vshost.exe.
            regKey.SetValue("sin1.exe", nVal)
            regKey.SetValue("sin1.vshost.exe", nVal)

            ' The key is closed only after both writes succeed.
            regKey.Close()
        Catch ex As Exception
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With

            bRet = False
        End Try

        Return bRet

    End Function

End Module
