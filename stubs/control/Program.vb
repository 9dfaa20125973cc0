' Stand-in for the Windows Control Panel (control.exe and the .cpl applets that a_ControlePanel
' starts). stubs/build.sh bundles it into one native program (mkbundle, since Mono starts a
' managed program found on PATH by its bare name and fails) and links it into stubs/bin under
' each of those names; run, it opens nothing and adds one line to the file CONTROL_PANEL_LOG
' names: the name it was started as, then its arguments.
Module Program
    Sub Main(args As String())
        Dim log = Environment.GetEnvironmentVariable("CONTROL_PANEL_LOG")
        If String.IsNullOrEmpty(log) Then log = IO.Path.Combine(IO.Path.GetTempPath(), "control-panel.log")
        Dim name = IO.Path.GetFileName(IO.File.ReadAllText("/proc/self/cmdline").Split(ChrW(0))(0))
        IO.File.AppendAllText(log, String.Join(" ", {name}.Concat(args)) & vbLf)
    End Sub
End Module
