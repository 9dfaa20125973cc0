Imports Microsoft.Win32

' J11 (natural order), J31 to J37: the jobs that reach Windows DLLs and programs (stand-ins in
' stubs/ on LD_LIBRARY_PATH and PATH), the registry, the machine and processes.
Public Class SystemTests
    Implements IClassFixture(Of Scratch)
    ''' <summary>
    ''' One Scratch folder serves the whole class through IClassFixture, so files made here outlive
    ''' a single test and are deleted only after the last test in the class.
    ''' </summary>
    Private ReadOnly s As Scratch

    Public Sub New(scratch As Scratch)
        s = scratch
    End Sub

    ''' <summary>
    ''' Polls the condition up to 100 times, 100 ms apart, and returns False after about ten seconds
    ''' instead of throwing, so each caller decides whether a timeout fails the test.
    ''' </summary>
    Private Shared Function Wait(test As Func(Of Boolean)) As Boolean
        For i = 1 To 100
            If test() Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    <Fact>
    Public Sub NaturalOrderSort()
        Dim a = {"file10", "File2", "file1", "a", "file2b"}
        ' Kind 2 compares digit runs by value and ignores case: file1, File2 and file10 order as 1
        ' < 2 < 10, and file2b follows File2 because it extends it.
        SortStrings(2, a)
        Assert.Equal({"a", "file1", "File2", "file2b", "file10"}, a)
        Dim cmp As IComparer = New LogicalStringComparer()
        Assert.Equal(0, cmp.Compare("ABC1", "abc1"))
        ' The digit runs 9 and 09 have equal values, yet the result is negative rather than zero.
        Assert.True(cmp.Compare("x9", "x09a") < 0)
    End Sub

    <Fact>
    Public Sub NetworkDrive()
        ' Mapping a drive letter that is already mapped still succeeds.
        Assert.True(b_NetDrvOnn("\\server\share", "", "Q:", False))
        Assert.True(b_NetDrvOnn("\\server\share", "", "Q:", False))
        ' Only the first disconnect succeeds, because once Q: is unmapped there is nothing left to
        ' remove.
        Assert.True(b_NetDrvOff("Q:", False))
        Assert.False(b_NetDrvOff("Q:", False))
        Assert.True(b_NetCom())
        ' the address of an adapter that is up and not loopback, "" when there is none
        Dim ups = Directory.GetDirectories("/sys/class/net").Where(Function(d) Path.GetFileName(d) <> "lo" AndAlso File.ReadAllText(d & "/operstate").Trim() = "up").
            Select(Function(d) File.ReadAllText(d & "/address").Trim().Replace(":", "").ToUpper()).ToList()
        ' Contains rather than Equal, because with several adapters up the test does not fix which
        ' one q_MacAdr reports.
        If ups.Count = 0 Then Assert.Equal("", q_MacAdr()) Else Assert.Contains(q_MacAdr(), ups)
    End Sub

    <Fact>
    Public Sub AssociatedProgram()
        ' A path to an existing program comes back unchanged.
        Assert.Equal("/bin/sh", q_RefFil("/bin/sh"))
        Dim txt = s.File("readme.txt", "x")
        Dim prog = q_RefFil(txt)
        Assert.True(File.Exists(prog), prog)
        Dim programs = File.ReadAllLines("/etc/mailcap").Where(Function(l) l.StartsWith("text/plain;")).
            Select(Function(l) l.Split(";"c)(1).Trim().Split(" "c)(0))
        ' The program returned for a .txt file is the first text/plain handler in /etc/mailcap
        ' whose command exists in /usr/bin or /bin.
        Assert.Equal(Path.GetFileName(prog), programs.First(Function(p) File.Exists("/usr/bin/" & p) OrElse File.Exists("/bin/" & p)))
        ' A file that does not exist and an extension with no handler both give "".
        Assert.Equal("", q_RefFil(s.File("none.txt")))
        Assert.Equal("", q_RefFil(s.File("data.unknownext", "x")))
        Dim ico As Drawing.Icon = Nothing
        Assert.True(b_AppIco(txt, True, ico))
        ' True asks for the large icon (32×32) and False for the small one (16×16).
        Assert.Equal(New Drawing.Size(32, 32), ico.Size)
        Assert.True(b_AppIco(txt, False, ico))
        Assert.Equal(New Drawing.Size(16, 16), ico.Size)
        Dim given = ico
        Assert.True(b_AppIco(s.File("none.ico"), True, ico))
        ' For a missing file the call still returns True and leaves the passed icon object as it
        ' was.
        Assert.Same(given, ico)
    End Sub

    <Fact>
    Public Sub ControlPanelApplets()
        Dim log = Environment.GetEnvironmentVariable("CONTROL_PANEL_LOG")
        ' one applet at a time: what the stand-in program records when the code is opened
        Dim opens = Function(code As String) As String
                        File.WriteAllText(log, "")
                        a_ControlePanel(code)
                        ' The launched program writes asynchronously, so the log is read only
                        ' after a trailing newline shows the line is complete.
                        Wait(Function() File.ReadAllText(log).EndsWith(vbLf))
                        Return File.ReadAllText(log).TrimEnd()
                    End Function
        ' Each code maps either to a .cpl name or to control.exe with arguments.
        Assert.Equal("intl.cpl", opens("ARA"))
        Assert.Equal("control.exe fonts", opens("fnt"))
        Assert.Equal("control.exe main.cpl @1", opens("Kbd"))
        Assert.Equal("telephon.cpl", opens("tel"))
        File.WriteAllText(log, "")
        a_ControlePanel("zzz")
        ' An unknown code should launch nothing, so there is no line to wait for and a fixed pause
        ' is used.
        Threading.Thread.Sleep(500)
        Assert.Equal("", File.ReadAllText(log))
        Assert.Throws(Of NullReferenceException)(Sub() a_ControlePanel(Nothing))
    End Sub

    <Fact>
    Public Sub RegistrySettings()
        ' A GUID in the application name gives each run its own registry area, and the non-ASCII
        ' value checks that Unicode survives a round trip.
        Dim app = "FileToolsTest" & Guid.NewGuid().ToString("N"), v = "値1", nErr = 0, qErr = ""
        Assert.True(b_Reg(2, app, "sec", "key", v))
        v = ""
        Assert.True(b_Reg(1, app, "sec", "key", v))
        Assert.Equal("値1", v)
        ' Kind 2 writes, 1 reads into v and 4 deletes; reading a deleted key still returns True
        ' but with "".
        Assert.True(b_Reg(4, app, "sec", "key", v))
        Assert.True(b_Reg(1, app, "sec", "key", v))
        Assert.Equal("", v)
        ' Deleting a key that is already gone fails and fills the error text.
        Assert.False(b_Reg(4, app, "sec", "key", v, nErr, qErr))
        Assert.NotEqual("", qErr)
        Assert.True(b_Reg(3, app, "sec", "key", v))

        SaveSetting(app, "a", "k", "1")
        SaveSetting(app, "b", "k", "2")
        ' b_RegDel removes every section of the application, so a second call finds nothing and
        ' returns False.
        Assert.True(b_RegDel(app))
        Assert.Equal("", GetSetting(app, "b", "k", ""))
        Assert.False(b_RegDel(app))

        ' Select is lazy, so the lambda and its asserts run only when ToArray enumerates the
        ' values on the last line.
        Dim values = {7, 8, 9, 10, 11}.Select(Function(ver)
                                                   Assert.True(b_RegBrwIE(ver))
                                                   Using key = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION")
                                                       Assert.Equal(key.GetValue("sin1.exe"), key.GetValue("sin1.vshost.exe"))
                                                       Return CInt(key.GetValue("sin1.exe"))
                                                   End Using
                                               End Function)
        ' Worked mapping from version to emulation value: 7→7000, 8→8888, 9→9999, 10→10001,
        ' 11→11000, written equally under both executable names.
        Assert.Equal({7000, 8888, 9999, 10001, 11000}, values.ToArray())
    End Sub

    <Fact>
    Public Sub ProgramAndMachineFacts()
        Dim ok As Boolean, typ = "", nme = "", vol = "", free = 0L, all = 0L, nErr = 0, qErr = ""
        Assert.True(GetDriveInfo("/", ok, typ, nme, vol, free, all))
        Assert.True(ok)
        Assert.Equal("/", nme)
        Assert.True(all > 0 AndAlso free <= all)
        Assert.Contains(typ, {"HDD", "DVD", "RAM", "REM", "NET", "NON", "UNK"})
        ' An empty path makes GetDriveInfo return False and fill the error text.
        Assert.False(GetDriveInfo("", ok, typ, nme, vol, free, all, nErr, qErr))
        Assert.NotEqual("", qErr)

        Dim args = Environment.GetCommandLineArgs(), cmd() As String = Nothing
        ' n_Cmd2 returns the argument count without the program; cmd has two more slots than there
        ' are arguments, and its entries from index 1 onward hold the arguments.
        Assert.Equal(args.Length - 1, n_Cmd2(cmd))
        Assert.Equal(args.Length + 1, cmd.Length)
        Assert.Equal(args.Skip(1), cmd.Skip(1).Take(args.Length - 1))
        Assert.Equal(If(args.Length > 1, args(1), ""), q_Cmd1())

        Dim libDir = Path.GetDirectoryName(GetType(CommonUtils).Assembly.Location)
        Assert.Equal(libDir, q_AppPth(False))
        ' q_AppPth gives the folder of the assembly that holds CommonUtils, with "\" appended when
        ' True.
        Assert.Equal(libDir & "\", q_AppPth(True))
        Assert.True(File.Exists(q_AppPthFil()))
        Assert.False(b_Dev())
        Dim ver = 1.5D
        Assert.Equal("out", GetWindowsVersion(ver))
        ' GetWindowsVersion returns "out" here and leaves the ByRef value at 1.5.
        Assert.Equal(1.5D, ver)
        Assert.Equal("out", GetWindowsVersion())
    End Sub

    <Fact>
    Public Sub StartStopAndOneInstance()
        ' The script records its own PID and then execs sleep, so that PID belongs to the sleeping
        ' process; "\" becomes "/" because Scratch joins paths with "\".
        Dim pidFile = s.File("pid"), script = s.File("long.sh", "#!/bin/sh" & vbLf & "echo $$ > " & pidFile.Replace("\", "/") & vbLf & "exec sleep 60" & vbLf)
        ' The script must be made executable before a_AppOtr can start it.
        Process.Start("chmod", "+x " & script.Replace("\", "/")).WaitForExit()
        Dim pidWritten As Func(Of Boolean) = Function() File.Exists(pidFile) AndAlso File.ReadAllText(pidFile).Trim() <> ""
        a_AppOtr(1, script.Replace("\", "/"))
        Assert.True(Wait(pidWritten))
        Dim started = Process.GetProcessById(CInt(File.ReadAllText(pidFile).Trim()))
        Assert.False(started.HasExited)
        ' Kind 2 stops what kind 1 started, and the process must exit within five seconds.
        a_AppOtr(2, "")
        Assert.True(started.WaitForExit(5000))
        a_AppOtr(3, "")
        ' Calls with kinds 3 and 2 after the program has exited must not throw.
        a_AppOtr(2, "")
        ' The old PID file is deleted so that Wait sees only the PID of the second start.
        File.Delete(pidFile)
        a_AppOtr(1, script.Replace("\", "/"))
        Assert.True(Wait(pidWritten))
        a_AppOtr(2, "")

        Dim id = "FileToolsTestOne", other As Boolean?
        Dim fromOther = Sub()
                            Dim t = New Threading.Thread(Sub() other = b_AppOne("stt", id, "テスト", False))
                            t.Start() : t.Join()
                        End Sub
        Assert.True(b_AppOne("stt", id, "テスト", False))
        fromOther()
        ' While the id is claimed, a claim from another thread returns False, so the guard is not
        ' limited to one thread.
        Assert.False(other)
        Assert.True(b_AppOne("end", id, "テスト", False))
        Dim t2 = New Threading.Thread(Sub()
                                           other = b_AppOne("stt", id, "テスト", False)
                                           b_AppOne("end", id, "テスト", False)
                                       End Sub)
        t2.Start() : t2.Join()
        ' After "end" releases the id, another thread can claim it and release it again.
        Assert.True(other)

        Dim watch = Stopwatch.StartNew()
        a_Sleep(0.3)
        ' a_Sleep takes seconds, so 0.3 must take at least about 290 ms; the upper bound leaves
        ' room for slow machines.
        Assert.InRange(watch.ElapsedMilliseconds, 290, 3000)
    End Sub
End Class
