' A temporary folder for a test class, removed when the class is done.
Public Class Scratch
    Implements IDisposable
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "filetools-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Dir)
    End Sub

    ' A path in the folder, joined with "\" as the module's callers do; the file is written when text is given.
    Public Function File(name As String, Optional text As String = Nothing) As String
        Dim p = Dir & "\" & name
        If text IsNot Nothing Then System.IO.File.WriteAllText(p, text)
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub
End Class
