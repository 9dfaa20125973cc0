' J16 to J26: paths, files, folders, Shift-JIS and line files, the class and group tables,
' the report title file, the exclusive-use file and XML files.
Public Class FileTests
    Implements IClassFixture(Of Scratch)
    ''' <summary>
    ''' Shared scratch fixture: s.Dir is its folder, s.File joins a name onto it, and s.File with a
    ''' second argument also writes that content, as the kind checks below rely on.
    ''' </summary>
    Private ReadOnly s As Scratch

    Public Sub New(scratch As Scratch)
        s = scratch
    End Sub

    ''' <summary>
    ''' Gives each test its own subfolder with a six-character random suffix, so tests sharing the
    ''' one scratch folder never see each other's files.
    ''' </summary>
    Private Function Sub1(name As String) As String
        Dim d = s.File(name & Guid.NewGuid().ToString("N").Substring(0, 6))
        Directory.CreateDirectory(d)
        Return d
    End Function

    <Fact>
    Public Sub PathChecksAndParts()
        ' All outputs start empty, and b_FilDiv fills them by reference.
        Dim pth = "", fil = "", nme = "", ext = "", nErr = 0, qErr = ""
        Assert.True(b_FilDiv(s.File("a.b.txt"), pth, fil, nme, ext))
        ' The split is folder, full name, name up to the last dot ("a.b", not "a"), and extension
        ' with its dot.
        Assert.Equal({s.Dir, "a.b.txt", "a.b", ".txt"}, {pth, fil, nme, ext})
        Assert.True(b_FilDiv(s.File("noext"), pth, fil, nme, ext))
        Assert.Equal("", ext)
        ' The optional nErr/qErr pair receives the failure; an embedded NUL makes the path
        ' unusable.
        Assert.False(b_FilDiv("a" & ChrW(0) & "b", pth, fil, nme, ext, nErr, qErr))
        Assert.NotEqual(0, nErr)
        Assert.True(IsValidPath("C:\data\a.txt"))
        Assert.False(IsValidPath("  "))
        Assert.False(IsValidPath("a" & ChrW(0)))
        Assert.True(HasValidFileNameChars("a.txt"))
        Assert.False(HasValidFileNameChars("a/b"))
        ' Only ASCII letters, digits, hyphen, underscore and dot pass, and so does the empty
        ' string; a space or a full-width letter fails.
        Assert.True(IsSafeFileName("A-1_b.txt"))
        Assert.True(IsSafeFileName(""))
        Assert.False(IsSafeFileName("a b.txt"))
        Assert.False(IsSafeFileName("ａ.txt"))
        ' GetPathKind answers "fil" for a file, "fol" for a folder and "" when nothing exists.
        Assert.Equal("fil", GetPathKind(s.File("kind.txt", "x")))
        Assert.Equal("fol", GetPathKind(s.Dir))
        Assert.Equal("", GetPathKind(s.File("none")))
        Assert.Equal(s.Dir, GetParentDirectory(s.File("kind.txt")))
        Assert.Equal("", GetParentDirectory(""))
        ' q_AddYen appends a backslash only when one is missing, and leaves blank input unchanged.
        Assert.Equal("C:\x\", q_AddYen("C:\x"))
        Assert.Equal("C:\x\", q_AddYen("C:\x\"))
        Assert.Equal(" ", q_AddYen(" "))
    End Sub

    <Fact>
    Public Sub ExistenceCountsAndLists()
        ' Files are written with "/" through System.IO, but the module is handed backslash paths
        ' and is expected to find the same files.
        Dim d = Sub1("list")
        For Each n In {"a.csv", "b.csv", "c.txt"}
            File.WriteAllText(d & "/" & n, n)
        Next
        Dim exi As Boolean, n2 = 0, names() As String = Nothing
        ' b_Dir1 reports success even for an absent file; existence comes back only through exi.
        Assert.True(b_Dir1(d & "\a.csv", exi))
        Assert.True(exi)
        Assert.True(b_Dir1(d & "\z.csv", exi))
        Assert.False(exi)
        Assert.True(b_Dir2(d & "\*.csv", n2))
        Assert.Equal(2, n2)
        ' b_Dir3 fills names from index 1 and leaves the array longer than the count (4 slots for
        ' 2 matches), so only 1 to n2 are read, sorted because listing order is not fixed.
        Assert.True(b_Dir3(d & "\*.csv", n2, names))
        Assert.Equal(2, n2)
        Assert.Equal(4, names.Length)
        Assert.Equal({"a.csv", "b.csv"}, names.Skip(1).Take(2).Select(Function(x) Path.GetFileName(x)).OrderBy(Function(x) x))
        Dim nErr = 0, qErr = ""
        Assert.False(b_Dir2(d & "\missing\*.csv", n2, nErr, qErr))
        Assert.NotEqual("", qErr)
        ' ListFiles returns the count (5 slots for 3 files) and -1 for a missing folder, while
        ' CountFiles throws an IOException instead.
        Assert.Equal(3, ListFiles(d, names))
        Assert.Equal(5, names.Length)
        Assert.Equal(3, CountFiles(d))
        Assert.Equal(-1, ListFiles(d & "\missing", names))
        Assert.ThrowsAny(Of IOException)(Function() CountFiles(d & "\missing"))

        Dim f = d & "\a.csv"
        ' Fixed stamps let the output format be checked: kind 1 is last write time and kind 3 is
        ' last access time, as yyyy/MM/dd and HH:mm:ss.
        File.SetLastWriteTime(f, New Date(2024, 3, 9, 14, 5, 9))
        File.SetLastAccessTime(f, New Date(2023, 1, 2, 3, 4, 5))
        Dim dte = "", tme = ""
        GetFileDateTime(1, f, dte, tme)
        Assert.Equal({"2024/03/09", "14:05:09"}, {dte, tme})
        GetFileDateTime(3, f, dte, tme)
        Assert.Equal({"2023/01/02", "03:04:05"}, {dte, tme})
        ' Kind 2 is compared against whatever File.GetCreationTime reports rather than against a
        ' fixed value.
        GetFileDateTime(2, f, dte, tme)
        Assert.Equal(File.GetCreationTime(f).ToString("HH:mm:ss"), tme)
        ' For a missing file the outputs are left untouched, and the sentinel proves nothing was
        ' written.
        dte = "keep"
        GetFileDateTime(1, d & "\none.csv", dte, tme)
        Assert.Equal("keep", dte)
    End Sub

    <Fact>
    Public Sub CopyMoveDeleteBackup()
        Dim d = Sub1("copy"), t = Sub1("target")
        Dim a = d & "\a.txt", b = d & "\b.txt"
        File.WriteAllText(a, "A")
        Dim nErr = 0, qErr = ""
        ' With overwrite False an existing target fails with a message; with True the content is
        ' replaced.
        Assert.True(CopyFile(False, a, b))
        Assert.False(CopyFile(False, a, b, nErr, qErr))
        Assert.NotEqual("", qErr)
        File.WriteAllText(a, "A2")
        Assert.True(CopyFile(True, a, b))
        Assert.Equal("A2", File.ReadAllText(b))
        ' A missing source still counts as success.
        Assert.True(CopyFile(False, d & "\none.txt", b))

        ' Both .txt files are copied; a second run without overwrite fails on the existing
        ' targets, and a missing source folder fails too.
        Assert.True(CopyFilesByWildcard(False, d, "*.txt", t))
        Assert.Equal(2, Directory.GetFiles(t).Length)
        Assert.False(CopyFilesByWildcard(False, d, "*.txt", t))
        Assert.True(CopyFilesByWildcard(True, d, "*.txt", t))
        Assert.False(CopyFilesByWildcard(True, d & "\missing", "*.txt", t))

        File.WriteAllText(b, "old")
        ' MoveFile replaces an existing target, and repeating it after the source has gone still
        ' returns True.
        Assert.True(MoveFile(a, b))
        Assert.False(File.Exists(a))
        Assert.Equal("A2", File.ReadAllText(b))
        Assert.True(MoveFile(a, b))

        Dim m = Sub1("move")
        File.WriteAllText(m & "/b.txt", "there")
        ' A name clash in the target folder makes the wildcard move fail and leaves both files as
        ' they were.
        Assert.False(MoveFilesByWildcard(d, "b.txt", m, nErr, qErr))
        Assert.True(File.Exists(b))
        Assert.Equal("there", File.ReadAllText(m & "/b.txt"))
        Dim m2 = Sub1("move")
        Assert.True(MoveFilesByWildcard(t, "*.txt", m2))
        Assert.Equal(0, Directory.GetFiles(t).Length)
        Assert.Equal(2, Directory.GetFiles(m2).Length)

        ' BackupFile turns c.log into c.bak, replacing the older backup.
        File.WriteAllText(d & "\c.log", "1")
        File.WriteAllText(d & "\c.bak", "older")
        Assert.True(BackupFile(d & "\c.log"))
        Assert.False(File.Exists(d & "\c.log"))
        Assert.Equal("1", File.ReadAllText(d & "\c.bak"))

        ' Operation 1 copies and keeps the source, and 2 moves it; moving a file onto itself still
        ' succeeds. After 3 and 4, with an empty target, the file is gone.
        Assert.True(ApplyFileOperation(1, b, d & "\k1.txt"))
        Assert.True(File.Exists(b))
        Assert.True(ApplyFileOperation(2, b, d & "\k1.txt"))
        Assert.False(File.Exists(b))
        Assert.True(ApplyFileOperation(2, d & "\k1.txt", d & "\k1.txt"))
        Assert.True(ApplyFileOperation(3, d & "\k1.txt", ""))
        Assert.True(ApplyFileOperation(4, d & "\k1.txt", ""))
        Assert.False(File.Exists(d & "\k1.txt"))
        Assert.False(ApplyFileOperation(1, d & "\none.txt", d & "\k2.txt", nErr, qErr))

        ' b_FilDel returns True for an already missing file and when handed a folder.
        Assert.True(b_FilDel(d & "\c.bak"))
        Assert.True(b_FilDel(d & "\c.bak"))
        Assert.True(b_FilDel(d))
        ' b_FilDelWil removes the matches, and fails when the folder is missing.
        Assert.True(b_FilDelWil(m, "*.txt"))
        Assert.Equal(0, Directory.GetFiles(m).Length)
        Assert.False(b_FilDelWil(m & "\missing", "*"))
    End Sub

    <Fact>
    Public Sub Folders()
        Dim root = Sub1("fol")
        ' All nested levels are made at once, and repeating the call still succeeds.
        Assert.True(CreateFolder(root & "\a\b\c"))
        Assert.True(CreateFolder(root & "\a\b\c"))
        File.WriteAllText(root & "/a/b/c/x.txt", "x")
        File.WriteAllText(root & "/a/ro.txt", "r")
        ' The read-only file must not stop either copy, including the overwriting second one.
        File.SetAttributes(root & "/a/ro.txt", FileAttributes.ReadOnly)
        Assert.True(CopyFolder(False, root & "\a", root & "\copy"))
        Assert.True(File.Exists(root & "/copy/b/c/x.txt"))
        Assert.False(CopyFolder(False, root & "\a", root & "\copy"))
        Assert.True(CopyFolder(True, root & "\a", root & "\copy"))
        Directory.CreateDirectory(root & "/d")

        ' The top level holds a, copy and d, and both a and copy hold b\c: 3 folders at the top, 7
        ' with every level counted.
        Dim fol() As String = Nothing
        Assert.Equal(3, n_FolSubGen(root, False, fol))
        Assert.Equal(7, n_FolSubGen(root, True, fol))
        Assert.Equal(-1, n_FolSubGen(root & "\missing", True, fol))
        fol = Nothing
        ' With True, n_FolSubRoot lists only folders below the top level: b and c under both a and
        ' copy, 4 in all.
        Assert.Equal(3, n_FolSubRoot(root, False, fol))
        Assert.Equal({"a", "copy", "d"}, fol.Skip(1).Take(3).Select(Function(x) Path.GetFileName(x)).OrderBy(Function(x) x))
        Assert.Equal(4, n_FolSubRoot(root, True, fol))
        Assert.Equal({"b", "b", "c", "c"}, fol.Skip(1).Take(4).Select(Function(x) Path.GetFileName(x)).OrderBy(Function(x) x))
        Assert.Equal(-1, n_FolSubRoot(root & "\missing", True, fol))

        ' Deleting an already deleted folder fails and reports text.
        Assert.True(b_FolDel(root & "\a"))
        Assert.False(Directory.Exists(root & "/a"))
        Dim nErr = 0, qErr = ""
        Assert.False(b_FolDel(root & "\a", nErr, qErr))
        Assert.NotEqual("", qErr)
        ' a_FolDelMak leaves the folder in place but empty; a_DelTmp accepts a trailing separator
        ' and removes the folder itself.
        a_FolDelMak(root & "\copy")
        Assert.True(Directory.Exists(root & "/copy"))
        Assert.Empty(Directory.GetFileSystemEntries(root & "/copy"))
        a_DelTmp(root & "\copy\")
        Assert.False(Directory.Exists(root & "/copy"))

        ' q_AppPth(True) is joined straight onto a file name while q_AppPth(False) is used as a
        ' folder. The random prefix keeps this test's files apart in that shared folder, and both
        ' extensions must move.
        Dim prefix = "hlp" & Guid.NewGuid().ToString("N").Substring(0, 8)
        File.WriteAllText(q_AppPth(True) & prefix & "1.chm", "help")
        File.WriteAllText(q_AppPth(True) & prefix & "2.txt", "help")
        MoveHelpFiles(prefix, root & "\help")
        Assert.Equal(2, Directory.GetFiles(root & "/help", prefix & "*").Length)
        Assert.Empty(Directory.GetFiles(q_AppPth(False), prefix & "*"))
    End Sub

    <Fact>
    Public Sub ShiftJisAndLineFiles()
        ' Full-width and half-width kana together make the byte comparison prove Shift-JIS output
        ' with nothing added before or after.
        Dim p = s.File("sjis.txt"), text = "日本語テキスト" & vbCrLf & "ｶﾅ"
        Assert.True(WriteTextFile(p, text))
        Dim sjis = Encoding.GetEncoding("shift_jis")
        Assert.Equal(sjis.GetBytes(text), File.ReadAllBytes(p))
        Dim back = "", nErr = 0, qErr = ""
        Assert.True(ReadTextFile(p, back))
        Assert.Equal(text, back)
        ' The shorter rewrite must replace the file entirely, with no old bytes left behind.
        Assert.True(WriteTextFile(p, "短い"))
        Assert.Equal(sjis.GetBytes("短い"), File.ReadAllBytes(p))
        ' A missing file fails to read, and a missing folder fails to write.
        Assert.False(ReadTextFile(s.File("none.txt"), back, nErr, qErr))
        Assert.NotEqual("", qErr)
        Assert.False(WriteTextFile(s.File("no\dir.txt"), "x"))

        Dim l = s.File("lines.txt"), rows = 0, all = ""
        ' True starts the file anew and False appends. Each line ends in CrLf, so the whole-text
        ' read ends with one too.
        Assert.True(b_FilTxtO(l, True, "一行目"))
        Assert.True(b_FilTxtO(l, False, "二行目"))
        Assert.True(b_FilTxtI(l, rows, all))
        Assert.Equal(2, rows)
        Assert.Equal("一行目" & vbCrLf & "二行目" & vbCrLf, all)
        ' Only elements 1 to count are written; index 0 and anything past the count are skipped.
        Assert.True(b_FilTxtOA(l, True, 2, {"unused", "a", "b", "not written"}))
        Assert.True(b_FilTxtOA(l, False, 1, {"", "c"}))
        Dim lines() As String = Nothing
        Assert.True(b_FilTxtIA(l, rows, lines))
        Assert.Equal(3, rows)
        ' Lines come back 1-based, with index 0 and one spare trailing slot left Nothing.
        Assert.Equal({Nothing, "a", "b", "c", Nothing}, lines)
        Assert.False(b_FilTxtI(s.File("none.txt"), rows, all, nErr, qErr))
        Assert.False(b_FilTxtIA(s.File("none.txt"), rows, lines))
        Assert.False(b_FilTxtO(s.File("no\dir.txt"), True, "x"))
    End Sub

    <Fact>
    Public Sub ClassAndGroupTables()
        Dim cla = s.File("cla.txt"), exi As Boolean
        ' ClassTexts is 1-based; the checks on item 99 show MaxClassCount reaches at least 99.
        For i = 1 To MaxClassCount : ClassTexts(i) = "分類" & i : Next
        Assert.True(SaveClaData(cla))
        ' Clearing first proves the load itself refills the table.
        Array.Clear(ClassTexts, 0, ClassTexts.Length)
        Assert.True(TryLoadClaData(cla, exi))
        Assert.True(exi)
        Assert.Equal("分類1", ClassTexts(1))
        Assert.Equal("分類99", ClassTexts(99))
        WriteTextFile(cla, String.Join(vbCrLf, Enumerable.Range(1, 150).Select(Function(i) "c" & i)))
        Assert.True(TryLoadClaData(cla, exi))
        Assert.Equal("c99", ClassTexts(99))
        ' A missing class file is success, with exi False.
        Assert.True(TryLoadClaData(s.File("nocla.txt"), exi))
        Assert.False(exi)

        Dim grp = s.File("grp.txt")
        ' Record 2 is left empty to show gaps are written as rows too.
        GroupRecords(1) = New GrpStr With {.nCla = 7, .qCla = "営業", .qGrp = "見積", .nFilS = 4, .qExt = ".xls"}
        GroupRecords(3) = New GrpStr With {.nCla = 8, .qCla = "経理", .qGrp = "請求", .nFilS = 5}
        ' Row 3 is saved with 12 in its count field while the record in memory keeps 5. The file
        ' always splits into 1000 rows, and the fifth field is written empty although qExt was
        ' set.
        Assert.True(SaveGroups(grp, 3, 12))
        Assert.Equal(5, GroupRecords(3).nFilS)
        Dim text = ""
        ReadTextFile(grp, text)
        Dim rows = text.Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal(1000, rows.Length)
        Assert.Equal("7" & vbTab & "営業" & vbTab & "見積" & vbTab & "4" & vbTab, rows(0))
        Assert.Equal("8" & vbTab & "経理" & vbTab & "請求" & vbTab & "12" & vbTab, rows(2))

        ' The rows lack fields to varying degrees: five, one and three fields, with no final CrLf.
        WriteTextFile(grp, "1" & vbTab & "x" & vbTab & "g1" & vbTab & "3" & vbTab & ".doc" & vbCrLf & "2" & vbCrLf & "5" & vbTab & "y" & vbTab & "g3")
        Array.Clear(GroupRecords, 0, GroupRecords.Length)
        ' Cleared because LoadGroups builds these strings.
        ClipboardGroupClass = "" : ClipboardGroupName = ""
        Assert.True(LoadGroups(grp, exi))
        ' The second field is not kept in qCla, which stays Nothing, and missing fields stay
        ' Nothing or 0.
        Assert.Equal({"1", "g1", "3", ".doc"}, {CStr(GroupRecords(1).nCla), GroupRecords(1).qGrp, CStr(GroupRecords(1).nFilS), GroupRecords(1).qExt})
        Assert.Null(GroupRecords(1).qCla)
        Assert.Equal(2, GroupRecords(2).nCla)
        Assert.Null(GroupRecords(2).qGrp)
        Assert.Equal({5, 0}, {GroupRecords(3).nCla, GroupRecords(3).nFilS})
        ' One line per row, each ending in CrLf; a row without a group name gives an empty line.
        Assert.Equal("1" & vbCrLf & "2" & vbCrLf & "5" & vbCrLf, ClipboardGroupClass)
        Assert.Equal("g1" & vbCrLf & vbCrLf & "g3" & vbCrLf, ClipboardGroupName)
        ' A second load yields the same text, so the strings are rebuilt rather than appended to.
        Assert.True(LoadGroups(grp, exi))
        Assert.Equal("g1" & vbCrLf & vbCrLf & "g3" & vbCrLf, ClipboardGroupName)
        Assert.True(LoadGroups(s.File("nogrp.txt"), exi))
        Assert.False(exi)
    End Sub

    <Fact>
    Public Sub ReportTitleBesideLibrary()
        ' TryReadQuotedLine takes a bare name looked up beside the application, and returns the
        ' double-quoted line without its quotes.
        Dim name = "title" & Guid.NewGuid().ToString("N") & ".csv"
        Dim p = q_AppPth(True) & name
        File.WriteAllText(p, "header" & vbCrLf & "1,2" & vbCrLf & """固定資産台帳""" & vbCrLf & "last" & vbCrLf)
        Try
            Dim title = "old"
            Assert.True(TryReadQuotedLine(name, title))
            Assert.Equal("固定資産台帳", title)
            ' A missing file is still success, with the title set empty.
            Assert.True(TryReadQuotedLine("none" & name, title))
            Assert.Equal("", title)
        Finally
            File.Delete(p)
        End Try
    End Sub

    <Fact>
    Public Sub ExclusiveUseFile()
        Dim p = s.File("exc.dat"), bErr As Boolean, exc As ExcStr, nErr = 0, qErr = ""
        ' The file holds text passed through EncryptPassword with key 2, and read decodes it with
        ' q_PwdDec, so the checks see plain CrLf rows.
        Dim write = Sub(rows As String) WriteTextFile(p, EncryptPassword(2, rows, bErr))
        Dim read = Function() As String()
                       Dim t = ""
                       ReadTextFile(p, t)
                       Return q_PwdDec(2, t, bErr).Split({vbCrLf}, StringSplitOptions.None)
                   End Function
        write("g1" & vbCrLf & "g2" & vbCrLf & "g3")
        ' Mode 2 on group 2 claims row index 1, appending date, time, this machine's name and an
        ' empty field, and fills exc to match.
        Assert.Equal(1, ProcessExchangeFile(2, p, 2, exc))
        Assert.Equal(Environment.MachineName, exc.qPcNme)
        Assert.Equal(ParseDateToInt("now"), exc.nDte)
        Dim row = read()(1).Split(ControlChars.Tab)
        Assert.Equal({"g2", CStr(exc.nDte), CStr(exc.nTme), Environment.MachineName, ""}, row)

        exc = New ExcStr
        ' Mode 1 on this machine's own claim returns 1 and refills exc, and on an unclaimed group
        ' it also returns 1.
        Assert.Equal(1, ProcessExchangeFile(1, p, 2, exc))
        Assert.Equal(Environment.MachineName, exc.qPcNme)
        Assert.Equal(1, ProcessExchangeFile(1, p, 1, exc))

        ' Rows 2 and 3 are held by another machine.
        write("g1" & vbCrLf & "g2" & vbTab & "20240101" & vbTab & "93000" & vbTab & "OTHER-PC" & vbTab & "x" & vbCrLf & "g3" & vbTab & "20240101" & vbTab & "1" & vbTab & "OTHER-PC")
        ' Another machine's claim makes mode 1 return -1 and hand back the holder's fields, and
        ' mode 2 is refused the same way.
        Assert.Equal(-1, ProcessExchangeFile(1, p, 2, exc))
        Assert.Equal({"OTHER-PC", "x"}, {exc.qPcNme, exc.qExt})
        Assert.Equal({2, 20240101, 93000}, {exc.nGrp, exc.nDte, exc.nTme})
        Assert.Equal(-1, ProcessExchangeFile(2, p, 2, exc))
        ' Mode 3 strips row 2 back to its bare name despite the foreign claim, leaving row 3
        ' alone; mode 4 then strips every row.
        Assert.Equal(1, ProcessExchangeFile(3, p, 2, exc))
        Assert.Equal("g2", read()(1))
        Assert.Equal("g3" & vbTab & "20240101" & vbTab & "1" & vbTab & "OTHER-PC", read()(2))
        Assert.Equal(1, ProcessExchangeFile(4, p, 0, exc))
        Assert.Equal({"g1", "g2", "g3"}, read().Take(3))

        ' An out-of-range group returns 0 with nErr -1 and a fixed message that carries the group
        ' number; a missing file also gives 0 and -1.
        Assert.Equal(0, ProcessExchangeFile(1, p, 10, exc, nErr, qErr))
        Assert.Equal(-1, nErr)
        Assert.Equal("グループ（10）や データの範囲外です。", qErr)
        Assert.Equal(0, ProcessExchangeFile(2, s.File("none.dat"), 1, exc, nErr, qErr))
        Assert.Equal(-1, nErr)

        ' A file ending in CrLf keeps its rows through every write, and the group past the last is refused.
        write("g1" & vbCrLf & "g2" & vbCrLf)
        For Each k In {2, 3, 4}
            Assert.Equal(1, ProcessExchangeFile(k, p, 2, exc))
            Assert.Equal(3, read().Length)
        Next
        ' Reset so that -1 can only come from this call; group 3 is the empty trailing row, and
        ' refusing it leaves the file unchanged.
        nErr = 0
        Assert.Equal(0, ProcessExchangeFile(2, p, 3, exc, nErr, qErr))
        Assert.Equal(-1, nErr)
        Assert.Equal({"g1", "g2", ""}, read())
    End Sub

    <Fact>
    Public Sub XmlFiles()
        Dim p = s.File("set.xml"), n = 0, tags() As String = Nothing, dat() As String = Nothing
        ' Pairs are written from index 1; index 0 of both arrays is ignored.
        Assert.True(b_XmlOut(p, "設定", 2, {"", "user", "mode"}, {"", "山田", "1"}))
        Assert.True(b_XmlInn(p, "設定", n, tags, dat))
        Assert.Equal(2, n)
        Assert.Equal({"user", "mode"}, {tags(1), tags(2)})
        Assert.Equal({"山田", "1"}, {dat(1), dat(2)})
        Dim v = "", exi As Boolean
        Assert.True(b_XmlGet(p, "mode", v))
        Assert.Equal("1", v)
        ' Add, check, replace and delete act on the same children, so b_XmlInn still finds the
        ' original 2 afterwards.
        Assert.True(b_XmlDocAdd(p, "color", "red"))
        Assert.True(b_XmlDocExi(p, "color", exi))
        Assert.True(exi)
        Assert.True(b_XmlDocRpl(p, "color", "blue"))
        Assert.True(b_XmlGet(p, "color", v))
        Assert.Equal("blue", v)
        Assert.True(b_XmlDocDel(p, "color"))
        Assert.True(b_XmlDocExi(p, "color", exi))
        Assert.False(exi)
        Assert.True(b_XmlInn(p, "設定", n, tags, dat))
        Assert.Equal(2, n)
        ' On a file it did not write, b_XmlDocAdd appends a new child after the existing one under
        ' the root.
        Dim files = s.File("files.xml", "<files><file>a.txt</file></files>"), doc As New Xml.XmlDocument()
        Assert.True(b_XmlDocAdd(files, "file", "b.txt"))
        doc.Load(files)
        Assert.Equal({"a.txt", "b.txt"}, doc.DocumentElement.ChildNodes.Cast(Of Xml.XmlNode).Select(Function(x) x.InnerText))

        Dim none = s.File("none.xml"), nErr = 0, qErr = ""
        ' Every XML function returns False for a missing file, and b_XmlOut fails for a missing
        ' folder.
        Assert.False(b_XmlInn(none, "設定", n, tags, dat, nErr, qErr))
        Assert.NotEqual("", qErr)
        Assert.False(b_XmlGet(none, "mode", v))
        Assert.False(b_XmlDocAdd(none, "a", "b"))
        Assert.False(b_XmlDocExi(none, "a", exi))
        Assert.False(b_XmlDocRpl(none, "a", "b"))
        Assert.False(b_XmlDocDel(none, "a"))
        Assert.False(b_XmlOut(s.File("nodir\set.xml"), "設定", 0, {""}, {""}))
    End Sub
End Class
