Imports System.Text.RegularExpressions

' J27 to J30: HTTP, update check, FTP and mail against the servers the test command starts on
' 127.0.0.1, found through the environment as a caller would be given them.
Public Class NetworkTests
    Implements IClassFixture(Of Scratch)
    ''' <summary>
    ''' The class fixture from xUnit, shared by every test here, giving local paths under Dir and
    ''' File.
    ''' </summary>
    Private ReadOnly s As Scratch
    Private Shared ReadOnly Env As Func(Of String, String) = AddressOf Environment.GetEnvironmentVariable
    ''' <summary>
    ''' Read once when the class is first used; an unset variable leaves the field Nothing.
    ''' HTTP_ROOT is the folder served at HTTP_URL, and FTP_ROOT the folder behind FTP_URL.
    ''' </summary>
    Private Shared ReadOnly Http As String = Env("HTTP_URL"), HttpRoot As String = Env("HTTP_ROOT")
    Private Shared ReadOnly Ftp As String = Env("FTP_URL"), FtpRoot As String = Env("FTP_ROOT")
    Private Shared ReadOnly FtpUser As String = Env("FTP_USER"), FtpPassword As String = Env("FTP_PASSWORD")
    Private Shared ReadOnly Sjis As Encoding = Encoding.GetEncoding("shift_jis")
    ''' <summary>
    ''' Port 1 on the loopback address is meant to have no listener, so connections fail at once and
    ''' exercise the error paths.
    ''' </summary>
    Private Const Closed As String = "http://127.0.0.1:1/"

    Public Sub New(scratch As Scratch)
        s = scratch
    End Sub

    ''' <summary>
    ''' Writes the bytes into the served folder and returns their URL; a later call with the same
    ''' name overwrites the file.
    ''' </summary>
    Private Shared Function Serve(name As String, data As Byte()) As String
        File.WriteAllBytes(Path.Combine(HttpRoot, name), data)
        Return Http & "/" & name
    End Function

    <Fact>
    Public Sub HttpDownloadAndText()
        Dim page = "<html><body>日本語のページ</body></html>", ret = "", nErr = 0, qErr = ""
        ' Code 1 reads the Shift_JIS page and code 2 the EUC-JP one, and both must decode to the
        ' same string.
        Assert.True(b_WebHttpGet(1, Serve("sjis.html", Sjis.GetBytes(page)), ret))
        Assert.Equal(page, ret)
        Assert.True(b_WebHttpGet(2, Serve("euc.html", Encoding.GetEncoding("euc-jp").GetBytes(page)), ret))
        Assert.Equal(page, ret)
        ' A page holding z0PgeErr still returns True, but with empty text.
        Assert.True(b_WebHttpGet(1, Serve("gone.html", Sjis.GetBytes("<p>" & z0PgeErr & "</p>")), ret))
        Assert.Equal("", ret)
        Assert.False(b_WebHttpGet(1, Closed & "x.html", ret, nErr, qErr))
        Assert.NotEqual("", qErr)

        ' Here code 2 reads a UTF-8 page; an unreachable URL gives "" rather than an error.
        Assert.Equal(page, DownloadHtml(2, Serve("utf8.html", Encoding.UTF8.GetBytes(page))))
        Assert.Equal(page, DownloadHtml(1, Http & "/sjis.html"))
        Assert.Equal("", DownloadHtml(1, Closed))

        ' 3000 bytes cycling through 0 to 255 cover every byte value, so any text decoding or
        ' truncation of the download shows as a mismatch.
        Dim data = Enumerable.Range(0, 3000).Select(Function(i) CByte(i Mod 256)).ToArray()
        Dim local = s.File("data.bin")
        Assert.True(b_WebHttpDwl(Serve("data.bin", data), local))
        Assert.Equal(data, File.ReadAllBytes(local))
        qErr = ""
        Assert.False(b_WebHttpDwl(Http & "/missing.bin", s.File("missing.bin"), nErr, qErr))
        ' The error text carries the server's 404 status.
        Assert.Contains("404", qErr)

        Dim png As Byte()
        Using bmp As New Drawing.Bitmap(12, 7), ms As New MemoryStream()
            bmp.SetPixel(3, 2, Drawing.Color.Red)
            bmp.Save(ms, Drawing.Imaging.ImageFormat.Png)
            png = ms.ToArray()
        End Using
        Dim saved = Path.Combine(s.Dir, "pic.png")   ' libgdiplus writes the file: a path without "\"
        Assert.True(b_WebHttpPicSve(Serve("pic.png", png), saved))
        Using img As New Drawing.Bitmap(saved)
            Assert.Equal(New Drawing.Size(12, 7), img.Size)
            Assert.Equal(Drawing.Color.Red.ToArgb(), img.GetPixel(3, 2).ToArgb())
        End Using
        Assert.False(b_WebHttpPicSve(Serve("bad.png", {1, 2, 3}), s.File("bad.png")))
    End Sub

    <Fact>
    Public Sub UpdateCheck()
        ' The update file holds a version with a trailing space, then file names with a blank line
        ' among them. Against 1.0.1 the result is True, n = 2 and names at 1 and 2, skipping the
        ' blank line. 1.0.2, 1.0.3 and 1.0.10 all give False. Compared as text, "1.0.10" would
        ' sort below "1.0.2", so the last case shows the parts are compared as numbers.
        Dim url = Serve("upx.txt", Sjis.GetBytes("1.0.2 " & vbCrLf & "upx2.exe" & vbCrLf & vbCrLf & "説明.chm" & vbCrLf))
        Dim n = 0, files() As String = Nothing
        Assert.True(b_WebUpx(url, "1.0.1", n, files))
        Assert.Equal(2, n)
        Assert.Equal({"upx2.exe", "説明.chm"}, {files(1), files(2)})
        n = 0
        Assert.False(b_WebUpx(url, "1.0.2", n, files))
        Assert.False(b_WebUpx(url, "1.0.3", n, files))
        Assert.False(b_WebUpx(url, "1.0.10", n, files))
        Assert.Equal(0, n)
        Assert.False(b_WebUpx(Closed & "upx.txt", "1.0.1", n, files))
    End Sub

    <Fact>
    Public Sub FtpFoldersUploadsAndSize()
        ' A random six-character folder name keeps runs against the same FTP root apart; the
        ' second make of it further down relies on its already existing.
        Dim folder = "up" & Guid.NewGuid().ToString("N").Substring(0, 6), nErr = 0, qErr = ""
        Assert.True(b_WebFtpFolMak(Ftp & "/", FtpUser, FtpPassword, folder))
        Assert.True(Directory.Exists(Path.Combine(FtpRoot, folder)))
        Dim dir = Ftp & "/" & folder
        File.WriteAllText(s.File("a.txt"), "first file")
        File.WriteAllText(s.File("m1.txt"), "m1")
        File.WriteAllText(s.File("m2.txt"), "second")
        Assert.True(b_WebFtpUpl(dir, FtpUser, FtpPassword, s.Dir, "a.txt"))
        ' Both base paths end with a separator here; the upload stores a.txt as renamed.txt.
        Assert.True(b_WebFtpUplRen(dir & "/", FtpUser, FtpPassword, s.Dir & "\", "a.txt", "renamed.txt"))
        ' With count 2 and index 0 unused, only m1.txt and m2.txt are sent; a.txt at index 3 is
        ' already there, from the first upload.
        Assert.True(b_WebFtpUplMlt(dir, FtpUser, FtpPassword, s.Dir, 2, {"", "m1.txt", "m2.txt", "a.txt"}))
        Dim stored = Path.Combine(FtpRoot, folder)
        Assert.Equal({"a.txt", "m1.txt", "m2.txt", "renamed.txt"}, Directory.GetFiles(stored).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal("first file", File.ReadAllText(Path.Combine(stored, "renamed.txt")))
        Assert.Equal("second", File.ReadAllText(Path.Combine(stored, "m2.txt")))
        Dim size = 0L
        Assert.True(b_WebFtpSiz(dir, FtpUser, FtpPassword, "a.txt", size))
        ' 10 is the length of "first file".
        Assert.Equal(10L, size)

        Assert.False(b_WebFtpUpl(dir, FtpUser, "wrong", s.Dir, "a.txt", nErr, qErr))
        ' A wrong password gives FTP reply 530, and making a folder that exists gives 550.
        Assert.Contains("530", qErr)
        qErr = ""
        Assert.False(b_WebFtpFolMak(Ftp, FtpUser, FtpPassword, folder, nErr, qErr))
        Assert.Contains("550", qErr)
        Assert.False(b_WebFtpSiz(dir, FtpUser, FtpPassword, "none.txt", size))
        Assert.False(b_WebFtpUplMlt(dir, FtpUser, FtpPassword, s.Dir, 1, {"", "none.txt"}))
    End Sub

    <Fact>
    Public Sub MailCheckAndSend()
        ' Accepted: a plus sign and a dotted domain. Rejected: a domain without a dot, a space, an
        ' empty local part.
        Assert.True(b_MailChk("taro.yamada+x@example.co.jp"))
        Assert.False(b_MailChk("taro@example"))
        Assert.False(b_MailChk("taro example.com"))
        Assert.False(b_MailChk("@example.com"))

        ' The test SMTP server stores each received message as a file under "new" of SMTP_MAILDIR.
        Dim received = Path.Combine(Env("SMTP_MAILDIR"), "new"), port = Env("SMTP_PORT")
        Dim attach = s.File("見積.txt", "attached text")
        Assert.True(b_MailSend("a@example.com,b@example.com", "", "c@example.com", "d@example.com", "from@example.com", "差出人",
                               "件名テスト", "本文です。" & vbCrLf & "二行目", "127.0.0.1", port, "user", "pass", 1, {"", attach}))
        Assert.True(b_MailSend("named@example.com", "宛先 太郎", "", "", "from@example.com", "", "s2", "b2", "127.0.0.1", port, " ", "", 0, Nothing))
        Dim messages As String() = Nothing
        ' Polls up to 50 × 100 ms, about 5 s, since the stored files can appear after the send
        ' returns.
        For i = 1 To 50
            messages = If(Directory.Exists(received), Directory.GetFiles(received).Select(Function(f) File.ReadAllText(f)).ToArray(), {})
            If messages.Length >= 2 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' A Boolean sort key puts False before True, so the message not addressed to named@ comes
        ' first.
        messages = messages.OrderBy(Function(m) m.Contains("named@")).ToArray()
        Dim first = messages(0)
        ' The envelope lists all four recipients, Bcc's d@ included, yet no Bcc header is written.
        Assert.Contains("X-RcptTo: a@example.com, b@example.com, c@example.com, d@example.com", first)
        Assert.Matches("(?m)^To: a@example.com, b@example.com\r?$", first)
        Assert.Matches("(?m)^Cc: c@example.com\r?$", first)
        Assert.DoesNotMatch("(?m)^Bcc:", first)
        Assert.Contains("iso-2022-jp", first)
        ' Decodes each encoded word, =?charset?B-or-Q?text?=, with base64 for B and
        ' quoted-printable for Q, where "_" stands for a space.
        Dim words = Regex.Matches(first, "=\?([^?]+)\?([BQ])\?([^?]*)\?=", RegexOptions.IgnoreCase).Cast(Of Match).Select(
            Function(m) Encoding.GetEncoding(m.Groups(1).Value).GetString(If(m.Groups(2).Value.ToUpper() = "B",
                Convert.FromBase64String(m.Groups(3).Value), Unquote(m.Groups(3).Value.Replace("_", " "))))).ToList()
        Assert.Contains("件名テスト", words)
        Assert.Contains("差出人", words)
        Assert.Contains("見積.txt", words)
        ' Skips the remaining header lines after the iso-2022-jp charset line, up to the blank
        ' line, then captures the body up to the next boundary line starting with "--".
        Dim body = Regex.Match(first, "charset=iso-2022-jp\r?\n(?:[^\r\n]+\r?\n)*\r?\n([\s\S]*?)\r?\n--").Groups(1).Value
        ' Carriage returns are dropped and the end trimmed, so the check holds whichever line
        ' endings the server stored.
        Assert.Equal("本文です。" & vbLf & "二行目", Encoding.GetEncoding("iso-2022-jp").GetString(Unquote(body)).Replace(vbCr, "").TrimEnd())
        Assert.Contains(Convert.ToBase64String(Encoding.ASCII.GetBytes("attached text")), first)
        Assert.Contains("X-RcptTo: named@example.com", messages(1))
        Assert.Contains("<named@example.com>", messages(1))

        Dim nErr = 0, qErr = ""
        ' A closed port gives False with error text; a port that is not a number and an invalid
        ' address also give False.
        Assert.False(b_MailSend("a@example.com", "", "", "", "from@example.com", "", "s", "b", "127.0.0.1", "1", "", "", 0, Nothing, nErr, qErr))
        Assert.NotEqual("", qErr)
        Assert.False(b_MailSend("a@example.com", "", "", "", "from@example.com", "", "s", "b", "127.0.0.1", "port", "", "", 0, Nothing))
        Assert.False(b_MailSend("not an address", "", "", "", "from@example.com", "", "s", "b", "127.0.0.1", port, "", "", 0, Nothing))
    End Sub

    ' The bytes of quoted-printable text: "=XX" is one byte, "=" at a line end joins the lines.
    Private Shared Function Unquote(text As String) As Byte()
        ' Soft line breaks are removed first so that an "=XX" split across lines joins again.
        Dim joined = Regex.Replace(text, "=\r?\n", "")
        ' A capturing group makes Regex.Split keep each "=XX" token, which becomes one byte; other
        ' text goes through code page 28591, which maps each character from 0 to 255 to the same
        ' byte: "x=3D" gives 0x78, 0x3D. Only uppercase hex digits are matched.
        Return Regex.Split(joined, "(=[0-9A-F]{2})").SelectMany(
            Function(part) If(Regex.IsMatch(part, "^=[0-9A-F]{2}$"), {Convert.ToByte(part.Substring(1), 16)}, Encoding.GetEncoding(28591).GetBytes(part))).ToArray()
    End Function
End Class
