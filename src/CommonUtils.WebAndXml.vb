Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

Partial Module CommonUtils

    Private StartTime As DateTime

    '' ***************************************************************************************************
    '' WEB関連
    '' ***************************************************************************************************
    Public Function b_WebFtpFolMak( _
                                    ByVal qSvr As String _
                                  , ByVal qLgi As String _
                                  , ByVal qPwd As String _
                                  , ByVal qFol As String _
                                  , Optional ByRef nRetErr As Integer = 0 _
                                  , Optional ByRef qRetErr As String = "" _
                                   ) As Boolean
        ' Creates one remote folder over FTP with MKD. Returns True only when the server accepts
        ' the command; otherwise it returns False with nRetErr and qRetErr filled from Err. On
        ' success those two outputs keep whatever the caller passed in, so callers that read them
        ' should reset them first.
        Dim b_RtnVal As Boolean = False
        Dim qUri As String = ""

        Try
            If q_StrRit(qSvr, 1, 0) = "/" Then
                qUri = qSvr & qFol
            Else
                qUri = qSvr & "/" & qFol
            End If
            'フォルダ作成
            Dim ftpReq As FtpWebRequest = DirectCast(WebRequest.Create(New Uri(qUri)), FtpWebRequest)
            ftpReq.Credentials = New NetworkCredential(qLgi, qPwd)
            ftpReq.Method = "MKD"
            ' GetResponse is what actually sends the command. A failure reply from the server or a
            ' network error is thrown as an exception and handled in the Catch, so reaching the
            ' next line means the folder was created.
            Dim ftpResp As FtpWebResponse = DirectCast(ftpReq.GetResponse(), FtpWebResponse)
            ftpResp.Close()
        Catch ex As Exception
            '例外が発生した時の処理
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            ' Exit Function leaves without assigning the function's own return value, so the
            ' caller receives False. The other Try/Catch functions here that return b_RtnVal end
            ' their error path the same way.
            Exit Function
        End Try
        b_RtnVal = True
        Return b_RtnVal
    End Function

    'Web
    Public Function b_WebFtpSiz( _
                                ByVal qSvr As String _
                              , ByVal qLgi As String _
                              , ByVal qPwd As String _
                              , ByVal qFil As String _
                              , ByRef mRetSiz As Long _
                              , Optional ByRef nRetErr As Integer = 0 _
                              , Optional ByRef qRetErr As String = "" _
                               ) As Boolean
        ' Asks the FTP server for one file's size with SIZE and writes it to mRetSiz. mRetSiz
        ' changes only on success; on failure the function returns False with the Err number and
        ' text.
        Dim b_RtnVal As Boolean = False
        Dim qUri As String = ""

        Try
            ' サーバーのファイルサイズを取得する関数
            If q_StrRit(qSvr, 1, 0) = "/" Then
                qUri = qSvr & qFil
            Else
                qUri = qSvr & "/" & qFil
            End If
            'サイズ取得
            Dim ftpReq As FtpWebRequest = DirectCast(WebRequest.Create(New Uri(qUri)), FtpWebRequest)
            ftpReq.Credentials = New NetworkCredential(qLgi, qPwd)
            ftpReq.Method = "SIZE"
            Dim ftpResp As FtpWebResponse = DirectCast(ftpReq.GetResponse(), FtpWebResponse)
            ' ContentLength carries the byte count the server returned for the SIZE command.
            mRetSiz = ftpResp.ContentLength
            ftpResp.Close()
        Catch ex As Exception
            '例外が発生した時の処理
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            Exit Function
        End Try
        b_RtnVal = True
        Return b_RtnVal
    End Function

    Public Function b_WebFtpUpl( _
                                ByVal qSvr As String _
                              , ByVal qLgi As String _
                              , ByVal qPwd As String _
                              , ByVal qPthLcl As String _
                              , ByVal qFil As String _
                               , Optional ByRef nRetErr As Integer = 0 _
                               , Optional ByRef qRetErr As String = "" _
                               ) As Boolean
        ' Uploads a local file to the FTP folder qSvr under the same name. Despite its name,
        ' qPthSvr holds the local source path, built from qPthLcl and qFil; qFil is reused as the
        ' remote name.
        Dim b_RtnVal As Boolean = False
        Dim qUri As String = ""
        Dim qPthSvr As String = ""
        Dim w As Net.WebClient = Nothing

        Try
            'ファイル・アップロード
            If q_StrRit(qSvr, 1, 0) <> "/" Then qSvr = qSvr & "/"
            qUri = qSvr & qFil
            qPthSvr = q_AddYen(qPthLcl) & qFil
            w = New Net.WebClient()
            w.Credentials = New System.Net.NetworkCredential(qLgi, qPwd)
            ' UploadFile(address, fileName) sends the local file qPthSvr to qUri. Any failure
            ' raises an exception and is caught below.
            w.UploadFile(qUri, qPthSvr)
            w.Dispose()
        Catch ex As Exception
            '例外が発生した時の処理
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            ' w is still Nothing if the exception came before the client was created, so Dispose
            ' is guarded.
            If w IsNot Nothing Then w.Dispose()
            Exit Function
        End Try
        b_RtnVal = True
        Return b_RtnVal
    End Function

    Public Function b_WebFtpUplRen( _
                                ByVal qSvr As String _
                              , ByVal qLgi As String _
                              , ByVal qPwd As String _
                              , ByVal qPthLcl As String _
                              , ByVal qFilLcl As String _
                              , ByVal qFilSvr As String _
                               , Optional ByRef nRetErr As Integer = 0 _
                               , Optional ByRef qRetErr As String = "" _
                               ) As Boolean
        ' Works like b_WebFtpUpl, except that the local name qFilLcl and the remote name qFilSvr
        ' differ, so the file is stored under a new name. For example, qFilLcl "a.csv" with
        ' qFilSvr "b.csv" reads q_AddYen(qPthLcl) & "a.csv" and writes to qSvr & "b.csv".
        Dim b_RtnVal As Boolean = False
        Dim qUri As String = ""
        Dim qPthSvr As String = ""
        Dim w As Net.WebClient = Nothing

        Try
            'ファイル・アップロード
            If q_StrRit(qSvr, 1, 0) <> "/" Then qSvr = qSvr & "/"
            qUri = qSvr & qFilSvr
            qPthSvr = q_AddYen(qPthLcl) & qFilLcl

            w = New Net.WebClient()
            w.Credentials = New System.Net.NetworkCredential(qLgi, qPwd)
            w.UploadFile(qUri, qPthSvr)
            w.Dispose()
        Catch ex As Exception
            '例外が発生した時の処理
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            If w IsNot Nothing Then w.Dispose()
            Exit Function
        End Try
        b_RtnVal = True
        Return b_RtnVal
    End Function

    Public Function b_WebFtpUplMlt( _
                                    ByVal qSvr As String _
                                 , ByVal qLgi As String _
                                 , ByVal qPwd As String _
                                 , ByVal qPthLcl As String _
                                 , ByVal nFilS As Integer _
                                 , ByVal qFilA() As String _
                              , Optional ByRef nRetErr As Integer = 0 _
                              , Optional ByRef qRetErr As String = "" _
                                   ) As Boolean
        ' Uploads a batch of files from one local folder to one FTP folder with a single
        ' WebClient; each file keeps its name on the server.
        Dim b_RtnVal As Boolean = False
        Dim nCnt As Integer = 0
        Dim qUri As String = ""
        Dim qPthSvr As String = ""
        ' The local folder prefix is built once before the loop and shared by every file.
        Dim qPthTmp As String = q_AddYen(qPthLcl)
        Dim w As Net.WebClient = Nothing

        Try
            If q_StrRit(qSvr, 1, 0) <> "/" Then qSvr = qSvr & "/"
            w = New Net.WebClient()
            w.Credentials = New System.Net.NetworkCredential(qLgi, qPwd)
            ' qFilA is read as 1-based: entries 1 to nFilS are uploaded and entry 0 is ignored. An
            ' nFilS of 0 uploads nothing and returns True. The loop stops at the first failed
            ' upload, so earlier files are already on the server while the function reports False.
            For nCnt = 1 To nFilS
                qUri = qSvr & qFilA(nCnt)
                qPthSvr = qPthTmp & qFilA(nCnt)
                w.UploadFile(qUri, qPthSvr)
            Next
            w.Dispose()
            w = Nothing
        Catch ex As Exception
            '例外が発生した時の処理
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            If w IsNot Nothing Then w.Dispose()
            Exit Function
        End Try
        b_RtnVal = True
        Return b_RtnVal
    End Function

    Public Function b_WebHttpDwl( _
                                ByVal qUrlFil As String _
                                , ByVal qPthFil As String _
                                , Optional ByRef nRetErr As Integer = 0 _
                                , Optional ByRef qRetErr As String = "" _
                              ) As Boolean
        ' Downloads an HTTP resource to a local file. FileMode.Create creates or truncates qPthFil
        ' before the first byte arrives, so a failed download can leave a partial or empty file
        ' behind.
        Dim b_RtnVal As Boolean = False
        Dim nRdThru As Integer = 0
        Dim resStrm As Stream = Nothing
        Dim fs As FileStream = Nothing

        Try
            Dim req As HttpWebRequest = DirectCast( _
               HttpWebRequest.Create(qUrlFil), HttpWebRequest)
            Dim res As HttpWebResponse = DirectCast( _
               req.GetResponse(), HttpWebResponse)
            resStrm = res.GetResponseStream()

            fs = New FileStream( _
               qPthFil, FileMode.Create, FileAccess.Write)
            ' Copies one byte at a time. ReadByte returns -1 only at end of stream and otherwise a
            ' value from 0 to 255, so Convert.ToByte cannot overflow here.
            Do
                nRdThru = resStrm.ReadByte()
                If nRdThru = (-1) Then
                    ' The end of the file has been reached.
                    Exit Do
                End If
                fs.WriteByte(Convert.ToByte(nRdThru))
            Loop
            fs.Close()
            resStrm.Close()
        Catch ex As Exception
            '例外が発生した時の処理
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            ' On the error path each stream that was opened is closed; a stream never created is
            ' still Nothing and is skipped.
            If fs IsNot Nothing Then fs.Close()
            If resStrm IsNot Nothing Then resStrm.Close()
            Exit Function
        End Try
        b_RtnVal = True
        Return b_RtnVal
    End Function

    'WEBのデータを取得する
    Public Function b_WebHttpGet( _
                                   ByVal nKndEnc As Integer _
                                 , ByVal qUrlFil As String _
                                 , ByRef qRetGet As String _
                                , Optional ByRef nRetErr As Integer = 0 _
                                , Optional ByRef qRetErr As String = "" _
                                   ) As Boolean
        ' Fetches a web page as text. nKndEnc 2 decodes it as EUC-JP and any other value as
        ' Shift-JIS; no other encoding can be requested.
        Dim b_RtnVal As Boolean = False
        Dim qEnc As String = ""

        Select Case nKndEnc
            Case 2      '2:EUC-JP
                qEnc = "euc-jp"
            Case Else
                qEnc = "SHIFT-JIS"
        End Select
        Dim stm As Stream = Nothing

        Try
            Dim w As New Net.WebClient()
            stm = w.OpenRead(qUrlFil)
            Dim trd As StreamReader = New StreamReader( _
                                                       stm _
                                                     , System.Text.Encoding.GetEncoding(qEnc) _
                                                      )
            qRetGet = trd.ReadToEnd()
            ' When the fetched text contains z0PgeErr anywhere, qRetGet is emptied but the
            ' function still returns True. Callers must therefore treat an empty qRetGet as a
            ' failed page rather than rely on the return value alone.
            If InStr(qRetGet, z0PgeErr) > 0 Then
                qRetGet = ""
            End If
            trd.Close()
            stm.Close()
            trd.Dispose()
            stm.Dispose()
            w.Dispose()
        Catch ex As Exception
            '例外が発生した時の処理
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            ' Only the raw stream is closed here. qRetGet keeps its earlier value when the
            ' exception came before ReadToEnd finished.
            If stm IsNot Nothing Then stm.Close()
            Exit Function
        End Try

        b_RtnVal = True
        Return b_RtnVal
    End Function


    'ＷＥＢ・ＪＰＧの画像をダウンロードする関数
    Public Function b_WebHttpPicSve( _
                                    ByVal qWebPic As String _
                                  , ByVal qSvePic As String _
                                  , Optional ByRef nRetErr As Integer = 0 _
                                  , Optional ByRef qRetErr As String = "" _
                                    ) As Boolean
        ' Downloads the image bytes into memory, lets ImageConverter decode them into an Image,
        ' then writes that image to qSvePic. Bytes that do not decode as an image fail in
        ' ConvertFrom and return False.
        Dim b_RtnVal As Boolean = False

        Try
            Dim w As New Net.WebClient()
            Dim imageData As Byte()
            imageData = w.DownloadData(qWebPic)
            Dim converter As New System.Drawing.ImageConverter()
            Dim img As Image = CType(converter.ConvertFrom(imageData), Image)
            img.Save(qSvePic)
            img.Dispose()
            w.Dispose()
        Catch ex As Exception
            '例外が発生した時の処理
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            Exit Function
        End Try
        b_RtnVal = True
        Return b_RtnVal
    End Function

    Public Function b_WebUpx(ByVal qWebUpx As String, ByVal qAppVer As String, ByRef nRetFilS As Integer, ByRef qRetFilA() As String) As Boolean
        ' Checks a remote version list. The text at qWebUpx is fetched with b_WebHttpGet, split
        ' into rows, and row 1 is compared with qAppVer. Only a newer remote version returns True,
        ' with the remaining rows in qRetFilA. An older or equal version, a length mismatch, a
        ' failed fetch or no rows all return False, without error details.
        Dim b_RtnVal As Boolean = False
        Dim nCnt As Integer = 0
        Dim nRowS As Integer = 0
        Dim qGetVer As String = ""
        Dim qGetLtr As String = ""
        Dim qGetRow(0) As String            '取得した行

        Try
            ' The value 1 falls into the Case Else branch of b_WebHttpGet, so the list is decoded
            ' as Shift-JIS.
            Dim nKndEnc As Integer = 1      '指定文字でエンコード
            If Not b_WebHttpGet(nKndEnc, qWebUpx, qGetVer) Then Exit Function
            'ＣＳＶから行を取得
            a_ClpAryRow(qGetVer, nRowS, qGetRow)
            If nRowS <= 0 Then Exit Function
            '登録してある情報チェック
            ReDim qRetFilA(nRowS + 1)
            For nCnt = 1 To nRowS
                If qGetRow(nCnt) <> "" Then
                    If nCnt = 1 Then
                        qGetLtr = qGetRow(nCnt).TrimEnd()
                        ' The n_LenB byte lengths must match before the text comparison, so
                        ' comparing strings acts like comparing versions of one format. For
                        ' example, "1.10" against "1.09" has equal length, and "1.10" > "1.09"
                        ' holds because "1" > "0" at the third character.
                        If n_LenB(qGetLtr) <> n_LenB(qAppVer) Then Exit Function
                        ' A newer remote version continues to the file rows; an equal or older one
                        ' leaves with False.
                        If qGetLtr > qAppVer Then Continue For
                        Exit Function
                    Else
                        ' nRetFilS is ByRef and counts up from the caller's value, so it must be 0
                        ' on entry for the rows to start at qRetFilA(1). Empty rows are skipped
                        ' and take no slot.
                        nRetFilS = nRetFilS + 1
                        qRetFilA(nRetFilS) = qGetRow(nCnt)
                    End If
                End If
            Next
        Catch ex As Exception
            Exit Function
        End Try
        b_RtnVal = True
        Return b_RtnVal
    End Function


    '' ***************************************************************************************************
    '' XML関連
    '' ***************************************************************************************************
    'XMLドキュメント　要素　追加
    Public Function b_XmlDocAdd( _
                                    ByVal qPthFil As String _
                                     , ByVal qAddTag As String _
                                     , ByVal qAddDat As String _
                                     , Optional ByRef nRetErr As Integer = 0 _
                                     , Optional ByRef qRetErr As String = "" _
                                      ) As Boolean
        ' Appends a new element named qAddTag as the last child of the root, sets its text to
        ' qAddDat and writes the whole document back over qPthFil. A missing file or malformed XML
        ' fails and returns False.
        Dim b_RtnVal As Boolean = False
        Try
            Dim xmlDoc As New XmlDocument()
            Dim docRoot As XmlElement
            Dim elem As XmlElement
            Dim nodeList As XmlNodeList

            'ファイルを読み込む
            xmlDoc.Load(qPthFil)

            'ルート要素を取得する
            docRoot = xmlDoc.DocumentElement

            '新しい要素を作成する
            elem = xmlDoc.CreateElement(qAddTag)
            docRoot.AppendChild(elem)

            xmlDoc.AppendChild(docRoot)

            '新しい要素にテキストノードを追加して値を設定
            nodeList = docRoot.GetElementsByTagName(qAddTag)
            ' GetElementsByTagName lists matches in document order, and the element just appended
            ' is the root's last child. The last item is therefore the new element even when
            ' earlier elements share the tag.
            If nodeList.Count > 0 Then
                nodeList.Item(nodeList.Count - 1).InnerText = qAddDat
            End If

            'ファイルに上書き保存する
            xmlDoc.Save(qPthFil)
        Catch ex As Exception
            '例外が発生した時の処理
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            Exit Function
        End Try
        b_RtnVal = True
        Return b_RtnVal
    End Function

    'XMLドキュメント　要素　削除
    Public Function b_XmlDocDel( _
                                ByVal qPthFil As String _
                               , ByVal qDelTag As String _
                                 , Optional ByRef nRetErr As Integer = 0 _
                                 , Optional ByRef qRetErr As String = "" _
                                  ) As Boolean
        ' Removes the first element named qDelTag found anywhere under the root, together with its
        ' children, and saves the file. With no match the file is re-saved unchanged and True is
        ' returned.
        Dim b_RtnVal As Boolean = False

        Try
            Dim xmlDoc As New XmlDocument()
            Dim docRoot As XmlElement
            Dim nodeList As XmlNodeList

            'ファイルを読み込む
            xmlDoc.Load(qPthFil)

            'ルート要素を取得する
            docRoot = xmlDoc.DocumentElement

            '要素を削除する
            '一つ目だけ操作する場合
            nodeList = docRoot.GetElementsByTagName(qDelTag)
            If nodeList.Count > 0 Then
                ' Removal goes through ParentNode because the match can be nested at any depth,
                ' not only directly under the root.
                nodeList.Item(0).ParentNode.RemoveChild(nodeList.Item(0))
            End If

            'ファイルに上書き保存する
            xmlDoc.Save(qPthFil)
        Catch ex As Exception
            '例外が発生した時の処理
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            Exit Function
        End Try
        b_RtnVal = True
        Return b_RtnVal
    End Function

    'XMLドキュメント　要素　存在チェック
    Public Function b_XmlDocExi( _
                                ByVal qPthFil As String _
                              , ByVal qExiTag As String _
                               , ByRef bRetExi As Boolean _
                                , Optional ByRef nRetErr As Integer = 0 _
                                , Optional ByRef qRetErr As String = "" _
                                 ) As Boolean
        ' Reports through bRetExi whether any element named qExiTag exists below the root; the
        ' return value only says whether the file could be read. GetElementsByTagName on the root
        ' element searches its descendants, so a root element with that name alone gives False.
        Dim b_RtnVal As Boolean = False

        Try
            Dim xmlDoc As New XmlDocument()
            'ファイルを読み込む
            xmlDoc.Load(qPthFil)
            '存在チェック
            If xmlDoc.DocumentElement.GetElementsByTagName(qExiTag).Count > 0 Then
                bRetExi = True
            Else
                bRetExi = False
            End If
        Catch ex As Exception
            '例外が発生した時の処理
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            Exit Function
        End Try
        b_RtnVal = True
        Return b_RtnVal
    End Function

    Public Function b_XmlDocRpl( _
                                ByVal qPthFil As String _
                           , ByVal qRplTag As String _
                               , ByVal qRplDat As String _
                                 , Optional ByRef nRetErr As Integer = 0 _
                                   , Optional ByRef qRetErr As String = "" _
                                    ) As Boolean
        ' Replaces the text of the first element named qRplTag under the root and saves the file.
        ' With no match nothing changes, but the file is still rewritten and True is returned.
        Dim b_RtnVal As Boolean = False

        Try
            Dim xmlDoc As New XmlDocument()
            Dim docRoot As XmlElement
            Dim nodeList As XmlNodeList

            'ファイルを読み込む
            xmlDoc.Load(qPthFil)

            'ドキュメントのルート要素を取得する
            docRoot = xmlDoc.DocumentElement

            '要素を検索する
            nodeList = docRoot.GetElementsByTagName(qRplTag)
            ' Setting InnerText replaces every child node of that element, so nested elements
            ' under it are lost, not just the text.
            If nodeList.Count > 0 Then
                '入れ替える
                nodeList.Item(0).InnerText = qRplDat
            End If

            'ファイルに上書き保存する
            xmlDoc.Save(qPthFil)
        Catch ex As Exception
            '例外が発生した時の処理
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            Exit Function
        End Try
        b_RtnVal = True
        Return b_RtnVal
    End Function

    'XMLタグから値を取得
    Public Function b_XmlGet( _
                             ByVal qPthFil As String _
                           , ByVal qTagGet As String _
                               , ByRef qRetGet As String _
                                 , Optional ByRef nRetErr As Integer = 0 _
                               , Optional ByRef qRetErr As String = "" _
                                 ) As Boolean
        ' Streams through the file with XmlTextReader instead of loading it, and stops at the
        ' first element, root included, whose LocalName equals qTagGet. The prefix is ignored, so
        ' "a:name" matches "name". If no element matches, qRetGet keeps its incoming value and
        ' True is still returned.
        Dim b_RtnVal As Boolean = False
        Dim xtr As XmlTextReader = Nothing
        Try
            xtr = New XmlTextReader(qPthFil)

            While (xtr.Read())
                If xtr.NodeType = XmlNodeType.Element Then
                    If xtr.LocalName = qTagGet Then
                        ' ReadString returns the element's text content; an empty element gives
                        ' "".
                        qRetGet = xtr.ReadString()
                        Exit While
                    End If
                End If
            End While

            xtr.Close()
            xtr = Nothing
        Catch ex As Exception
            '例外が発生した時の処理
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            If xtr IsNot Nothing Then xtr.Close()
            Exit Function
        End Try
        b_RtnVal = True
        Return b_RtnVal
    End Function

    Public Function b_XmlInn( _
                            ByVal qPthFil As String _
                            , ByVal qTagRoot As String _
                            , ByRef nRetInnS As Integer _
                            , ByRef qRetTagA() As String _
                            , ByRef qRetDatA() As String _
                            , Optional ByRef nRetErr As Integer = 0 _
                            , Optional ByRef qRetErr As String = "" _
                              ) As Boolean
        ' Reads every element except those named qTagRoot into the 1-based parallel arrays
        ' qRetTagA and qRetDatA, with nRetInnS as the count; this is the reader for files written
        ' by b_XmlOut. On error it returns False through bRtn and keeps whatever was collected
        ' before the failure.
        Dim bRtn As Boolean = True
        Dim nSizMax As Integer = 0
        Dim bDatSet As Boolean = False

        nRetInnS = 0
        ' The arrays start with slots 0 to 1001. When the count reaches nSizMax, capacity grows by
        ' 1000 (for example to slots 0 to 2000 at the 1000th element), so the index used next
        ' always fits.
        nSizMax = 1000
        ReDim qRetTagA(nSizMax + 1)
        ReDim qRetDatA(nSizMax + 1)
        Dim reader As XmlTextReader = Nothing
        Try
            reader = New XmlTextReader(qPthFil)

            '現在のノードを読み込む
            While (reader.Read())
                '現在のノードの種類とその値を表示する
                If reader.NodeType = XmlNodeType.Element Then
                    ' reader.Name includes any prefix, so qTagRoot must be given exactly as it is
                    ' written in the file. Nesting is not tracked: child elements at any depth are
                    ' listed flat.
                    If reader.Name <> qTagRoot Then
                        nRetInnS = nRetInnS + 1
                        If nRetInnS >= nSizMax Then
                            nSizMax = nSizMax + 1000
                            ReDim Preserve qRetTagA(nSizMax)
                            ReDim Preserve qRetDatA(nSizMax)
                        End If
                        qRetTagA(nRetInnS) = reader.Name
                        ' bDatSet marks that the newest element has not yet received its text. The
                        ' first Text node after it fills qRetDatA at the same index and clears the
                        ' flag, so an element with no text leaves its data slot Nothing. For
                        ' example, <r><a>1</a><b/></r> gives tags a and b with data "1" and
                        ' Nothing.
                        bDatSet = True
                    End If
                End If
                '値，末尾の改行，間の改行なら閉じタグ，属性値を表示する
                If reader.NodeType = XmlNodeType.Text Then
                    If bDatSet = True Then
                        qRetDatA(nRetInnS) = reader.Value
                        bDatSet = False
                    End If
                End If
            End While
            '閉じる
            reader.Close()
            reader = Nothing
        Catch ex As Exception
            '例外が発生した時の処理
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            If reader IsNot Nothing Then reader.Close()
            bRtn = False
        End Try
        Return bRtn
    End Function

    Public Function b_XmlOut( _
                                ByVal qPthFil As String _
                                 , ByVal qTagRoot As String _
                               , ByVal nOutS As Integer _
                               , ByVal qTagA() As String _
                               , ByVal qDatA() As String _
                                 , Optional ByRef nRetErr As Integer = 0 _
                                   , Optional ByRef qRetErr As String = "" _
                                    ) As Boolean
        ' Writes qTagRoot as the root, with one child element for each of entries 1 to nOutS of
        ' qTagA and qDatA (entry 0 unused), indented by four spaces; the file is created or
        ' overwritten. No WriteStartDocument call is made, so no XML declaration is emitted.
        ' b_XmlInn reads the result back.
        Dim bRtn As Boolean = True
        Dim nCnt As Integer = 0
        Dim xw As XmlTextWriter = Nothing

        Try
            xw = New XmlTextWriter(qPthFil, New System.Text.UTF8Encoding())
            With xw
                'ルートタグを開く
                .Formatting = Formatting.Indented
                .Indentation = 4

                .WriteStartElement(qTagRoot)
                'タグと値を出力
                For nCnt = 1 To nOutS
                    ' WriteElementString escapes special characters in the value text, so values
                    ' containing "<" or "&" are stored safely as text.
                    .WriteElementString(qTagA(nCnt), qDatA(nCnt))
                Next
                '閉じタグを設定
                .WriteEndElement()

                '閉じる
                .Close()
            End With
        Catch ex As Exception
            '例外が発生した時の処理
            With Err()
                nRetErr = .Number
                qRetErr = .Description
            End With
            If xw IsNot Nothing Then xw.Close()
            bRtn = False
        End Try
        Return bRtn
    End Function


    'シリアルナンバー 復号化
    Public Function b_XsvDec( _
                                   ByVal qCod As String _
                                 , ByRef nRetKnd As Integer _
                                 , ByRef qRetPrd As String _
                                 , ByRef qRetLmt As String _
                                 , ByRef qRetIdx As String) As Boolean
        ' Reverses EncodeSerialCode: q_PwdDec with mode 2 matches the EncryptPassword mode 2 used
        ' when encoding, and the fields are then read back from fixed offsets. It returns False
        ' only when q_PwdDec reports an error through bRtnErr; the outputs are then left
        ' unchanged.
        Dim b_RtnVal As Boolean = False
        Dim bRtnErr As Boolean = False
        Dim qDec As String = ""
        Dim qSub As String = ""
        Dim qRev As String = ""

        'デコード
        qDec = q_PwdDec(2, qCod, bRtnErr)
        ' The offsets follow the widths EncodeSerialCode writes: kind fills characters 1 to 5,
        ' period 6 to 10, limit 11 to 20, and the index starts at 21. Only the leading 1, 4 and 8
        ' characters of the first three fields are taken; the rest of each field is filler.
        If Not bRtnErr Then
            '区分 1
            nRetKnd = ParseInt(q_StrMid(qDec, 1, 1, 0))
            '期間 4
            qRetPrd = q_StrMid(qDec, 6, 4, 0)
            '有効期限 8
            qRetLmt = q_StrMid(qDec, 11, 8, 0)
            'マイナス符号を消す
            qRev = ""
            ' Walks qRetLmt from its last character to its first and prepends every character that
            ' is not "-", which keeps the order while dropping the signs. For example, "12-34-56"
            ' becomes "123456".
            For nCnt = qRetLmt.Length() To 1 Step -1
                qSub = q_StrMid(qRetLmt, nCnt, 1, 0)
                If qSub <> "-" Then
                    qRev = qSub & qRev
                End If
            Next
            qRetLmt = qRev

            'インデックス z0MinRow
            qRetIdx = q_StrMid(qDec, 21, z0MinRow, 0)

            ' The same "-" removal is applied to the index field, which is read with width
            ' z0MinRow to match the encoder's ID field.
            qRev = ""
            For nCnt = qRetIdx.Length() To 1 Step -1
                qSub = q_StrMid(qRetIdx, nCnt, 1, 0)
                If qSub <> "-" Then
                    qRev = qSub & qRev
                End If
            Next
            qRetIdx = qRev


            '戻り値　セット
            b_RtnVal = True
        End If
        Return b_RtnVal
    End Function

    'シリアルナンバー 暗号化
    Public Function EncodeSerialCode( _
                                   ByVal nAdd As Integer _
                                 , ByVal nKnd As Integer _
                                 , ByVal qPrd As String _
                                 , ByVal qLmt As String _
                                 , ByVal qIdx As String _
                                 , ByRef qRetCod As String) As Boolean
        ' Builds a plain code from fixed-width fields and encrypts it with EncryptPassword mode 2;
        ' b_XsvDec reverses this. qRetCod is set only when encryption reports no error.
        Dim b_RtnVal As Boolean = False
        Dim bRtnErr As Boolean = False
        Dim qEnc As String = ""
        Dim nCnt As Integer = 0
        Dim qCod(19) As String

        ' The qCod entries are filler. Each field is the value followed by one entry, then cut to
        ' the field width, so short values are padded and over-long ones truncated.
        qCod(1) = "xpfw2jbnmkr4pjaop5kvhckzpc9qln"
        qCod(2) = "kbwqsu7cepnkt3kqydr2mthbef6nqc"
        qCod(3) = "mbc7qjsdhlbu2wo5cvap0jfuct7pgk"
        qCod(4) = "nexowmrk7xzynbpw5cmpez7qaplw0m"
        qCod(5) = "cogou3wqkaqt3dhfemk4pjaop5kvc3"

        qCod(6) = "ky2p7w5ymewt0cuxkcjznb3bqkstig"
        qCod(7) = "nngou3wqkaqt3dhfemk4pjaop5kvc2"
        qCod(8) = "kb4mcownalsmf5bwkyjqwdj2quck8p"
        qCod(9) = "nkbmhu5dpbc0hgkrb5pkmhox6hsmvb"
        qCod(10) = "op5kvhckzpc9qlnxpfw2jbnmkr4pja"

        qCod(11) = "qydr2mthbef6nqckbwqsu7cepnkt3k"
        qCod(12) = "5cvap0jfuct7pgkmbc7qjsdhlbu2wo"
        qCod(13) = "w5cmpez7qaplw0mnexowmrk7xzynbp"
        qCod(14) = "femk4pjaop5kvc3cogou3wqkaqt3dh"
        qCod(15) = "xkcjznb3bqkstigky2p7w5ymewt0cu"

        qCod(16) = "femk4pjaop5kvc2nngou3wqkaqt3dh"
        qCod(17) = "wkyjqwdj2quck8pkb4mcownalsmf5b"
        qCod(18) = "rb5pkmhox6hsmvbnkbmhu5dpbc0hgk"

        Rem 区分・期間・有効期限・ＩＤ
        '区分 5
        nCnt = nAdd
        ' nAdd chooses the first filler entry and each following field uses the next one, so the
        ' five entries nAdd to nAdd + 4 are taken. Only entries 1 to 18 are filled, so nAdd must
        ' stay within 1 to 14 for all five to have text. For example, nKnd 3 with nAdd 1 yields
        ' "3" plus the first four characters of qCod(1).
        qEnc = q_StrLft(nKnd.ToString & qCod(nCnt), 5, 0)
        '期間 5
        nCnt = nCnt + 1
        qEnc = qEnc & q_StrLft(qPrd & qCod(nCnt), 5, 0)
        '有効期限 10
        nCnt = nCnt + 1
        ' The limit field is 10 wide, but b_XsvDec reads back only its first 8 characters, so a
        ' longer qLmt is cut when decoded.
        qEnc = qEnc & q_StrLft(qLmt & qCod(nCnt), 10, 0)
        'ID z0MinRow
        nCnt = nCnt + 1
        qEnc = qEnc & q_StrLft(qIdx & qCod(nCnt), z0MinRow, 0)
        '予備　5
        nCnt = nCnt + 1
        ' The last five characters are pure filler from the next entry and carry no value.
        qEnc = qEnc & q_StrLft(qCod(nCnt), 5, 0)

        qEnc = EncryptPassword(2, qEnc, bRtnErr)
        If Not bRtnErr Then
            qRetCod = qEnc
            '戻り値　セット
            b_RtnVal = True
        End If
        Return b_RtnVal
    End Function

    '' ***************************************************************************************************
    '' 数値変換系（ｄ型）
    '' ***************************************************************************************************

    ' 浮動小数点数型（ｄ型）に変換する
    Public Function ParseDouble(ByVal qNum As String) As Double
        ' Returns 0 for "", Nothing or text that cannot be converted, because the conversion error
        ' is swallowed. A result of 0 therefore does not show whether the input was "0" or
        ' invalid.
        Dim w_RtnNum As Double = 0
        Try
            Select Case qNum
                Case "", Nothing

                Case Else
                    w_RtnNum = CType(qNum, Double)
            End Select
        Catch ex As Exception
        End Try
        ParseDouble = w_RtnNum
    End Function

    ' 浮動小数点数型（ｊ型）に変換する
    Public Function ParseDecimal(ByVal qNum As String) As Decimal
        ' Follows the same rules as ParseDouble but produces a Decimal; j_Num45 uses it to turn
        ' numeric text back into a Decimal.
        Dim w_RtnNum As Decimal = 0
        Try
            Select Case qNum
                Case "", Nothing

                Case Else
                    w_RtnNum = CType(qNum, Decimal)
            End Select
        Catch ex As Exception
        End Try
        ParseDecimal = w_RtnNum
    End Function

    ' 浮動小数点数型（ｄ型）をＪ型に変換する
    Public Function ToDecimalSafe(ByVal dNum As Double) As Decimal
        ' 0 is returned directly. NaN, infinities or values beyond the Decimal range make the
        ' constructor throw; the error is swallowed and also gives 0.
        Dim w_RtnNum As Decimal = 0
        Try
            Select Case dNum
                Case 0
                Case Else
                    w_RtnNum = New Decimal(dNum)
            End Select
        Catch ex As Exception
        End Try
        ToDecimalSafe = w_RtnNum
    End Function

    ' 指定桁で端数処理する
    Public Function j_Num45(ByVal nKnd As Integer, ByVal jNum As Decimal, ByVal nDigits As Integer) As Decimal
        ' Rounds jNum to nDigits decimal places by scaling with 10^nDigits: nKnd 2 truncates
        ' toward zero, 3 rounds away from zero, and any other value rounds half away from zero. A
        ' negative nDigits rounds to tens, hundreds and so on; for example, nDigits -1 scales by
        ' 0.1. Any conversion or overflow error gives 0.
        Dim w_CalNum As Decimal = 0
        Dim w_CalTmp As Decimal = 0
        Try
            '10^nDigits倍して少数以下を処理
            w_CalNum = ParseDecimal((10 ^ nDigits).ToString)

            Select Case nKnd
                Case 2 '切り捨て
                    ' The sign test swaps Floor and Ceiling for negatives. With nDigits 2, 1.239
                    ' becomes Floor(123.9)/100 = 1.23, and -1.239 becomes Ceiling(-123.9)/100 =
                    ' -1.23.
                    If jNum > 0 Then
                        w_CalTmp = System.Math.Floor(jNum * w_CalNum) / w_CalNum
                    Else
                        w_CalTmp = System.Math.Ceiling(jNum * w_CalNum) / w_CalNum
                    End If
                Case 3 '切り上げ
                    If jNum > 0 Then
                        ' With nDigits 2, 1.231 becomes Ceiling(123.1)/100 = 1.24, and -1.231
                        ' becomes Floor(-123.1)/100 = -1.24.
                        w_CalTmp = System.Math.Ceiling(jNum * w_CalNum) / w_CalNum
                    Else
                        w_CalTmp = System.Math.Floor(jNum * w_CalNum) / w_CalNum
                    End If
                Case Else '四捨五入
                    If jNum > 0 Then
                        ' Adding the Double literal 0.5 makes the expression Double, so the result
                        ' returns to Decimal through its string form. With nDigits 2, 1.235 gives
                        ' Floor(124.0)/100 = 1.24, and -1.235 gives Ceiling(-124.0)/100 = -1.24.
                        w_CalTmp = ParseDecimal((System.Math.Floor((jNum * w_CalNum) + 0.5) / w_CalNum).ToString)
                    Else
                        w_CalTmp = ParseDecimal((System.Math.Ceiling((jNum * w_CalNum) - 0.5) / w_CalNum).ToString)
                    End If
            End Select
        Catch ex As Exception
        End Try
        j_Num45 = w_CalTmp
    End Function

    ' Ｌｎｇ型に変換する
    Public Function ParseLong(ByVal qNum As String) As Long
        ' Works like ParseDouble but for Long: empty or Nothing text, text that is not a number,
        ' or a value outside the Long range all yield 0.
        Dim w_RtnNum As Long = 0
        Try
            Select Case qNum
                Case "", Nothing

                Case Else
                    w_RtnNum = CType(qNum, Long)
            End Select
        Catch ex As Exception
        End Try
        ParseLong = w_RtnNum
    End Function

    ' Ｉｎｔ型に変換する
    Public Function ParseInt(ByVal qNum As String) As Integer
        ' Follows the same rules for Integer. b_XsvDec uses it to read the one-character kind
        ' field, so a non-digit character there gives kind 0.
        Dim w_RtnNum As Integer = 0
        Try
            Select Case qNum
                Case "", Nothing

                Case Else
                    w_RtnNum = CType(qNum, Integer)
            End Select
        Catch ex As Exception
        End Try
        ParseInt = w_RtnNum
    End Function

End Module
