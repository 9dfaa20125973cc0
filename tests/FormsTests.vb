Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Reflection
Imports System.Windows.Forms

' J38 to J46: printing, form placement, gradients, text box editing, tooltips and keys, message
' boxes, dialogs and pictures, with Mono's Windows Forms under Xvfb and CUPS with one queue.
Public Class FormsTests
    Implements IClassFixture(Of Scratch)
    ''' <summary>
    ''' The class fixture xUnit passes to the constructor, shared by every test here; its Dir and
    ''' File members give the paths the dialog and image tests read and write.
    ''' </summary>
    Private ReadOnly s As Scratch

    Public Sub New(scratch As Scratch)
        s = scratch
    End Sub

    ' Acts on the next form to show, from a timer of this thread that ticks inside its modal loop.
    Private Shared Sub WhenShown(act As Action(Of Form))
        ' A Windows Forms timer, not a threading one, so Tick runs on this thread through the
        ' message loop that a blocking ShowDialog keeps pumping; it must be started before the
        ' call that opens the form, and it polls every 100 ms.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               ' LastOrDefault takes the most recently opened visible modal form,
                               ' so a dialog stacked over another is the one acted on; while none
                               ' is open the tick just returns and tries again.
                               Dim f = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Visible AndAlso x.Modal)
                               If f Is Nothing Then Return
                               ' The timer is disposed before act runs, so act runs once even if
                               ' it outlasts the interval or the form stays open.
                               t.Dispose()
                               act(f)
                           End Sub
        t.Start()
    End Sub

    ''' <summary>
    ''' Collects every control of type T below root, but not root itself: the direct children first,
    ''' then each child's subtree in turn. Dialogs nest their buttons, lists and combo boxes inside
    ''' panels, so a search of only the top level would miss them.
    ''' </summary>
    Private Shared Function All(Of T As Control)(root As Control) As List(Of T)
        Dim found = root.Controls.OfType(Of T).ToList()
        For Each c As Control In root.Controls
            found.AddRange(All(Of T)(c))
        Next
        Return found
    End Function

    ''' <summary>
    ''' Presses the first button whose caption matches exactly; First throws if there is none, so a
    ''' caption the dialog lacks fails the test here rather than leaving it to hang.
    ''' </summary>
    Private Shared Sub Click(f As Form, text As String)
        All(Of Button)(f).First(Function(b) b.Text = text).PerformClick()
    End Sub

    ''' <summary>
    ''' Shows a modeless form at (20, 20), 300 by 200 unless told otherwise, and pumps messages once
    ''' so its handle and layout exist before the helpers read or paint it; the caller disposes it.
    ''' </summary>
    Private Shared Function Shown(Optional w As Integer = 300, Optional h As Integer = 200) As Form
        Dim f As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(20, 20), .Size = New Size(w, h)}
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    <Fact>
    Public Sub PrintersAndPreview()
        Dim names() As String = Nothing
        ' The assertions fix the array's layout: n + 2 entries, with the printer names at indexes
        ' 1 to n, so with one CUPS queue n is 1, names has 3 entries and the queue is names(1).
        Dim n = ListInstalledPrinters(names)
        Assert.True(n >= 1)
        Assert.Contains("TestPrinter", names.Skip(1).Take(n))
        Assert.Equal(n + 2, names.Length)

        ' PrintPage sets HasMorePages while pages < 2: the first call leaves pages = 1 and asks
        ' for more, the second leaves pages = 2 and stops, giving exactly two pages.
        Dim pages = 0
        Using doc As New PrintDocument()
            AddHandler doc.PrintPage, Sub(sender, e)
                                          pages += 1
                                          e.Graphics.DrawString("見積書", SystemFonts.DefaultFont, Brushes.Black, 10, 10)
                                          e.HasMorePages = pages < 2
                                      End Sub
            ' ShowPrintPreview blocks in a modal dialog, so a timer closes it from inside that
            ' dialog's loop: it waits until both pages have been drawn, or gives up after 100
            ' ticks of 200 ms (about 20 s) so that a stalled preview fails the page count instead
            ' of hanging.
            Dim t As New Timer With {.Interval = 200}
            Dim ticks = 0
            AddHandler t.Tick, Sub()
                                   ticks += 1
                                   If pages < 2 AndAlso ticks < 100 Then Return
                                   t.Dispose()
                                   ' Single throws unless exactly one preview dialog is open.
                                   Application.OpenForms.OfType(Of PrintPreviewDialog).Single().Close()
                               End Sub
            t.Start()
            ShowPrintPreview(doc)
        End Using
        Assert.Equal(2, pages)
    End Sub

    <Fact>
    Public Sub FormPlacementAndSize()
        Dim workW = 0, workH = 0, allW = 0, allH = 0
        ' The assertions pin the modes: 1 yields the primary screen's working area and 2 its full
        ' bounds.
        a_ScreenSiz(1, workW, workH)
        a_ScreenSiz(2, allW, allH)
        Assert.Equal(Screen.PrimaryScreen.WorkingArea.Size, New Size(workW, workH))
        Assert.Equal(Screen.PrimaryScreen.Bounds.Size, New Size(allW, allH))
        Using f = Shown()
            CenterForm(f)
            ' Centring uses integer halves of the leftover working area: a 1024 by 768 area and a
            ' 300 by 200 form give ((1024 - 300) \ 2, (768 - 200) \ 2) = (362, 284).
            Assert.Equal(New Point((workW - 300) \ 2, (workH - 200) \ 2), f.Location)
            Assert.False(f.TopMost)
            ' Only the True second argument makes the form topmost; the plain call leaves TopMost
            ' False.
            CenterForm(f, True)
            Assert.True(f.TopMost)
            ' The form is now wider than the working area, so centring would go negative; the
            ' assertion expects the left edge to be held at 0.
            f.Width = workW + 100
            CenterForm(f)
            Assert.Equal(0, f.Left)

            f.Size = New Size(300, 200)
            ' Per the assertions, mode 3 keeps the size, mode 1 sets width to ratio times working
            ' width and recentres horizontally, mode 2 sets height and recentres vertically, and
            ' no mode scales both. With a 1024-wide area, 0.5 gives width 512 and Left (1024 -
            ' 512) \ 2 = 256, a width the mode 2 call then leaves alone.
            ScaleForm(f, 0.5, 3)
            Assert.Equal(New Size(300, 200), f.Size)
            ScaleForm(f, 0.5, 1)
            Assert.Equal(New Size(CInt(workW * 0.5), 200), f.Size)
            Assert.Equal((workW - f.Width) \ 2, f.Left)
            ScaleForm(f, 0.4, 2)
            Assert.Equal(New Size(CInt(workW * 0.5), CInt(workH * 0.4)), f.Size)
            Assert.Equal((workH - f.Height) \ 2, f.Top)
            ScaleForm(f, 0.3)
            Assert.Equal(New Size(CInt(workW * 0.3), CInt(workH * 0.3)), f.Size)

            Dim dx, dy As Single
            ' The values come back through the ByRef arguments; only their being positive is
            ' checked, since the Xvfb resolution is not fixed here.
            a_ScreenDpi(f, dx, dy)
            Assert.True(dx > 0 AndAlso dy > 0)
            a_FrmPadding(f, 5)
            Assert.Equal(New Padding(5), f.Padding)
            Dim tab As New TabControl()
            tab.TabPages.AddRange({New TabPage("1"), New TabPage("2"), New TabPage("3")})
            f.Controls.Add(tab)
            a_TabPadding(tab, 4)
            Assert.All(tab.TabPages.Cast(Of TabPage), Sub(p) Assert.Equal(New Padding(4), p.Padding))
            tab.SelectedIndex = 2
            ' With the last of three pages selected (index 2), Down yields 3, one past the last
            ' index, and Up yields 0.
            Assert.Equal(3, n_TabDwn(tab, New KeyEventArgs(Keys.Down)))
            Assert.Equal(0, n_TabDwn(tab, New KeyEventArgs(Keys.Up)))

            a_ShwTskBar(f)
            Assert.True(f.Visible AndAlso f.ShowInTaskbar)
            ' False moves the form to minus the working area size, e.g. (-1024, -768) for a 1024
            ' by 768 area, and keeps it visible; True hides it.
            MoveFormOffscreen(f, False)
            Assert.Equal(New Point(-workW, -workH), f.Location)
            Assert.True(f.Visible)
            MoveFormOffscreen(f, True)
            Assert.False(f.Visible)
        End Using
    End Sub

    ' The colour the screen shows at a point of a control.
    Private Shared Function ScreenPixel(c As Control, x As Integer, y As Integer) As Color
        ' CopyFromScreen reads what is really on the screen at the control's point converted to
        ' screen coordinates, so the form must be shown and painted first, with nothing covering
        ' it.
        Using bmp As New Bitmap(1, 1), g = Graphics.FromImage(bmp)
            g.CopyFromScreen(c.PointToScreen(New Point(x, y)), Point.Empty, New Size(1, 1))
            Return bmp.GetPixel(0, 0)
        End Using
    End Function

    Private Shared Sub Near(expect As Color, actual As Color)
        ' CInt keeps each subtraction in Integer, where a Byte difference could go below zero. The
        ' check passes when the three channel gaps sum to under 60: red (255, 0, 0) against (240,
        ' 10, 5) sums 15 + 10 + 5 = 30. Alpha is not compared.
        Assert.True(Math.Abs(CInt(expect.R) - actual.R) + Math.Abs(CInt(expect.G) - actual.G) + Math.Abs(CInt(expect.B) - actual.B) < 60, $"{expect} vs {actual}")
    End Sub

    <Fact>
    Public Sub GradientsAndColourParts()
        Using f = Shown(), pnl As New Panel With {.Bounds = New Rectangle(10, 10, 200, 100)}
            f.Controls.Add(pnl)
            ' Lets the panel be created and painted before the gradient is applied and read back
            ' from the screen.
            Application.DoEvents()
            ' Mode 1 is checked across the panel, red at the left and blue at the right; mode 2
            ' down the form, lime at the top and yellow at the bottom. Pixels are taken a pixel or
            ' two inside the edges, where the blend is still within Near's tolerance.
            a_GradPnl(pnl, Color.Red, Color.Blue, 1)
            Near(Color.Red, ScreenPixel(pnl, 1, 50))
            Near(Color.Blue, ScreenPixel(pnl, 198, 50))
            a_GradFrm(f, Color.Lime, Color.Yellow, 2)
            Near(Color.Lime, ScreenPixel(f, f.ClientSize.Width - 5, 1))
            Near(Color.Yellow, ScreenPixel(f, f.ClientSize.Width - 5, f.ClientSize.Height - 2))
        End Using
        Dim r = 0, g = 0, b = 0
        a_DivRGB(Color.FromArgb(10, 20, 30), r, g, b)
        Assert.Equal({10, 20, 30}, {r, g, b})
    End Sub

    <Fact>
    Public Sub TextBoxEditingAndMenuState()
        Using f = Shown(), txt As New TextBox With {.Text = "hello world"}, strip As New MenuStrip()
            f.Controls.Add(txt)
            Dim undo As New ToolStripMenuItem("undo"), cut As New ToolStripMenuItem("cut"), copy As New ToolStripMenuItem("copy"), paste As New ToolStripMenuItem("paste")
            ' The clipboard is preset so that copy and cut with an empty selection can be shown to
            ' leave both it and the text untouched.
            Clipboard.SetText("keep")
            txt.Select(0, 0)
            a_EdtTxtCopy(txt)
            a_EdtTxtCut(txt)
            Assert.Equal("keep", Clipboard.GetText())
            Assert.Equal("hello world", txt.Text)
            ' The asserted rules: cut and copy are off without a selection and on with one, paste
            ' is on while the clipboard holds text and off when it holds only an image, and undo
            ' is on after a cut.
            a_EdtStatus(txt, undo, cut, copy, paste)
            Assert.False(cut.Enabled Or copy.Enabled)
            Assert.True(paste.Enabled)

            a_EdtTxtAll(txt)
            ' Selecting all of "hello world" selects its 11 characters.
            Assert.Equal(11, txt.SelectionLength)
            txt.Select(0, 5)
            a_EdtStatus(txt, undo, cut, copy, paste)
            Assert.True(cut.Enabled And copy.Enabled)
            a_EdtTxtCopy(txt)
            Assert.Equal("hello", Clipboard.GetText())
            ' Characters 5 to 10 are " world" with its leading space, so the cut leaves "hello"
            ' and puts " world" on the clipboard.
            txt.Select(5, 6)
            a_EdtTxtCut(txt)
            Assert.Equal(" world", Clipboard.GetText())
            Assert.Equal("hello", txt.Text)
            a_EdtStatus(txt, undo, cut, copy, paste)
            Assert.True(undo.Enabled)
            a_EdtTxtUndo(txt)
            Assert.Equal("hello world", txt.Text)
            txt.Select(11, 0)
            ' With the caret at the end (11) and " world" still on the clipboard, the paste gives
            ' "hello world world".
            a_EdtTxtPaste(txt)
            Assert.Equal("hello world world", txt.Text)

            Clipboard.SetImage(New Bitmap(2, 2))
            a_EdtTxtPaste(txt)
            Assert.Equal("hello world world", txt.Text)
            a_EdtStatus(txt, undo, cut, copy, paste)
            Assert.False(paste.Enabled)

            txt.Text = "hello"
            txt.Select(1, 2)
            ' On the first F2 the selection (1, 2) collapses to a caret at the end (5, 0); the
            ' second F2 selects all five characters; F3 leaves an empty selection as it is.
            a_TxtF02(txt, New KeyEventArgs(Keys.F2))
            Assert.Equal({5, 0}, {txt.SelectionStart, txt.SelectionLength})
            a_TxtF02(txt, New KeyEventArgs(Keys.F2))
            Assert.Equal(5, txt.SelectionLength)
            txt.Select(0, 0)
            a_TxtF02(txt, New KeyEventArgs(Keys.F3))
            Assert.Equal(0, txt.SelectionLength)
            ' From an empty selection this selects all five characters.
            a_TxtRev(txt)
            Assert.Equal(5, txt.SelectionLength)
        End Using
    End Sub

    <Fact>
    Public Sub ToolTipKeysAndHiddenGroup()
        Using f = Shown(), btn As New Button(), grp As New GroupBox With {.Visible = False}
            f.Controls.AddRange({btn, grp})
            ' The asserted settings: initial delay 700, auto-pop 3000, reshow 100 and ShowAlways
            ' False.
            ShowToolTip(btn, "保存します", 700, 3000)
            ' the tooltip is found through the handler it hooks to the control's MouseEnter
            Dim events = DirectCast(GetType(System.ComponentModel.Component).GetProperty("Events", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(btn), System.ComponentModel.EventHandlerList)
            Dim key = GetType(Control).GetField("MouseEnterEvent", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
            ' Single requires exactly one ToolTip among the targets of the MouseEnter handlers.
            Dim tip = events(key).GetInvocationList().Select(Function(d) d.Target).OfType(Of ToolTip).Single()
            Assert.Equal("保存します", tip.GetToolTip(btn))
            Assert.Equal({700, 3000, 100}, {tip.InitialDelay, tip.AutoPopDelay, tip.ReshowDelay})
            Assert.False(tip.ShowAlways)

            ' The flags start as True so the assertion proves ReadModifierKeys writes False for
            ' each while no key is held.
            Dim sft = True, ctl = True, alt = True
            ReadModifierKeys(sft, ctl, alt)
            Assert.Equal({False, False, False}, {sft, ctl, alt})
            ShowHiddenGroup(grp)
            a_DoEvents()
            Assert.False(grp.Visible)
            Assert.Empty(Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal))
        End Using
    End Sub

    ' The text a Mono message box shows.
    Private Shared Function MessageText(f As Form) As String
        ' GetField returns Nothing when the form has no such private field, and GetValue on that
        ' Nothing throws NullReferenceException, so this works only on Mono's message box form.
        Return CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
    End Function

    <Fact>
    Public Sub MessageBoxes()
        Dim text = "", title = ""
        ' The first call takes a start time; after a 0.2 s sleep the second shows a message box,
        ' which blocks, hence WhenShown before it.
        a_SttEnd(1)
        a_Sleep(0.2)
        WhenShown(Sub(m)
                      text = MessageText(m) : title = m.Text
                      Click(m, "OK")
                  End Sub)
        a_SttEnd(2, "集計")
        ' StringSplitOptions.None keeps empty entries, so the blank line comes back as "" in
        ' parts(2), followed by the label.
        Dim parts = text.Split({vbCrLf}, StringSplitOptions.None)
        Assert.Matches("^[0-9.]+ミリ秒$", parts(0))
        ' The lower bound of 200 is the 0.2 s sleep in milliseconds; the upper bound of 5000
        ' leaves room for a slow machine.
        Assert.InRange(CDbl(parts(0).Replace("ミリ秒", "")), 200, 5000)
        Assert.Matches("^[0-9.]+秒$", parts(1))
        Assert.Equal({"", "集計"}, parts.Skip(2))

        ShowVersionInfo("名前", "1.0")
        ' Only checks that no modal form is left open afterwards.
        Assert.Empty(Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal))

        Dim id = "FileToolsTestMessage"
        ' The first "stt" call with the id returns True; the same call on a second thread with
        ' True as last argument returns False and shows the asserted message box, and "end" with
        ' the same id follows.
        Assert.True(b_AppOne("stt", id, "販売管理", False))
        Dim other As Boolean? = Nothing
        ' The second thread sets up its own WhenShown timer, which ticks in the modal loop of the
        ' box that thread opens.
        Dim t = New Threading.Thread(Sub()
                                          WhenShown(Sub(m)
                                                        text = MessageText(m) : title = m.Text
                                                        Click(m, "OK")
                                                    End Sub)
                                          other = b_AppOne("stt", id, "販売管理", True)
                                      End Sub)
        t.Start()
        ' Join with a 30 s limit makes a box that is never closed fail the test instead of hanging
        ' it.
        Assert.True(t.Join(30000))
        Assert.False(other)
        Assert.Equal("販売管理 はすでに起動しています。", text)
        Assert.Equal("■ 販売管理 多重起動 ■", title)
        b_AppOne("end", id, "販売管理", False)
    End Sub

    <Fact>
    Public Sub FileFontAndFolderDialogs()
        Dim a = s.File("a.txt", "a"), b = s.File("b.csv", "b")
        Dim ret = "", filter = ""
        WhenShown(Sub(d)
                      ' In Mono's file dialog the filter combo is the one with text and the file
                      ' name combo the empty one; paths are typed with "/" as Linux expects.
                      filter = All(Of ComboBox)(d).First(Function(c) c.Text <> "").Text
                      All(Of ComboBox)(d).First(Function(c) c.Text = "").Text = a.Replace("\", "/")
                      Click(d, "Open")
                  End Sub)
        Assert.True(ShowOpenFileDialog(41, s.Dir, "", ret))
        Assert.Equal(a.Replace("\", "/"), ret)
        Assert.Equal("ＸＭＬファイル(*.xml)", filter)

        ret = "start"
        WhenShown(Sub(d)
                      ' Several files go in as quoted names separated by a space.
                      All(Of ComboBox)(d).First(Function(c) c.Text = "").Text = """a.txt"" ""b.csv"""
                      Click(d, "Open")
                  End Sub)
        ' With True, the picked paths are appended to ret separated by tabs, giving e.g. "start",
        ' tab, ".../a.txt", tab, ".../b.csv".
        Assert.True(ShowOpenFileDialog(0, s.Dir, "", ret, True, "CSV|*.csv|all|*.*"))
        Assert.Equal({"start", a.Replace("\", "/"), b.Replace("\", "/")}, ret.Split(ControlChars.Tab))

        ret = "unchanged"
        ' Cancel returns False and leaves ret as it was.
        WhenShown(Sub(d) Click(d, "Cancel"))
        Assert.False(ShowOpenFileDialog(1, s.Dir, "", ret))
        Assert.Equal("unchanged", ret)

        WhenShown(Sub(d)
                      filter = All(Of ComboBox)(d).First(Function(c) c.Text <> "").Text
                      All(Of ComboBox)(d).First(Function(c) c.Text = "").Text = "new.xlsx"
                      Click(d, "Save")
                  End Sub)
        Assert.True(ShowSaveFileDialog(51, s.Dir, "", ret))
        ' The typed name is combined with the starting folder, keeping its extension.
        Assert.Equal(Path.Combine(s.Dir, "new.xlsx"), ret)
        Assert.Equal("エクセルファイル(*.xls*)", filter)
        ret = "unchanged"
        WhenShown(Sub(d) Click(d, "Cancel"))
        Assert.False(ShowSaveFileDialog(1, s.Dir, "x.txt", ret))
        Assert.Equal("unchanged", ret)

        Dim family = FontFamily.GenericMonospace.Name, size = 0F, name = ""
        WhenShown(Sub(d)
                      Dim lists = All(Of ListBox)(d)
                      ' The family and the size are each picked in whichever list holds them, so
                      ' the test does not rely on the order of the lists.
                      lists.First(Function(l) l.Items.Contains(family)).SelectedItem = family
                      Dim sizes = lists.First(Function(l) l.Items.Cast(Of Object).Any(Function(i) i.ToString() = "14"))
                      sizes.SelectedItem = sizes.Items.Cast(Of Object).First(Function(i) i.ToString() = "14")
                      Click(d, "OK")
                  End Sub)
        ' A blank name and size 0 as starting values still come back as the chosen family and 14.
        Assert.True(ShowFontDialog(" ", 0, name, size))
        Assert.Equal({family, "14"}, {name, CStr(size)})
        WhenShown(Sub(d) Click(d, "Cancel"))
        name = "unchanged"
        Assert.False(ShowFontDialog(family, 9, name, size))
        Assert.Equal("unchanged", name)

        WhenShown(Sub(d) Click(d, "OK"))
        ' OK returns the folder the dialog started in; Cancel returns "".
        Assert.Equal(s.Dir, q_FolRef("保存先", s.Dir, True))
        WhenShown(Sub(d) Click(d, "Cancel"))
        Assert.Equal("", q_FolRef("保存先", s.Dir, False))
    End Sub

    <Fact>
    Public Sub ImageFiles()
        Dim src = Path.Combine(s.Dir, "src.png")   ' libgdiplus opens the files: paths without "\"
        Using bmp As New Bitmap(80, 40)
            bmp.SetPixel(0, 0, Color.Red)
            bmp.Save(src, Imaging.ImageFormat.Png)
        End Using
        ' The format codes as asserted through RawFormat: 7 PNG, 6 JPEG, 4 GIF, 1 BMP. The targets
        ' have no extension, so the format is read from the file's content, and the size stays 80
        ' by 40.
        For Each kind In {(7, Imaging.ImageFormat.Png), (6, Imaging.ImageFormat.Jpeg), (4, Imaging.ImageFormat.Gif), (1, Imaging.ImageFormat.Bmp)}
            Dim dst = Path.Combine(s.Dir, "out" & kind.Item1)
            Assert.True(b_ImgChgSiz(kind.Item1, src, dst))
            Using img = Image.FromFile(dst)
                Assert.Equal(kind.Item2.Guid, img.RawFormat.Guid)
                Assert.Equal(New Size(80, 40), img.Size)
            End Using
        Next
        Dim nErr = 0, qErr = ""
        ' A missing source gives False and fills the error text.
        Assert.False(b_ImgChgSiz(7, Path.Combine(s.Dir, "none.png"), Path.Combine(s.Dir, "x.png"), nErr, qErr))
        Assert.NotEqual("", qErr)

        Dim thumb = Path.Combine(s.Dir, "thumb.png")
        ' Mode 1 takes exact sizes (20 by 30); mode 2 takes scale factors: 80 × 0.25 = 20 and 40 ×
        ' 0.5 = 20 give 20 by 20, and code 6 makes it JPEG.
        Assert.True(b_ImgChgThumbnail(7, 1, 20, 30, src, thumb))
        Using img = Image.FromFile(thumb)
            Assert.Equal(New Size(20, 30), img.Size)
        End Using
        Assert.True(b_ImgChgThumbnail(6, 2, 0.25, 0.5, src, thumb))
        Using img = Image.FromFile(thumb)
            Assert.Equal(New Size(20, 20), img.Size)
            Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, img.RawFormat.Guid)
        End Using
        ' A missing source gives False here as well.
        Assert.False(b_ImgChgThumbnail(7, 1, 20, 30, Path.Combine(s.Dir, "none.png"), thumb))

        ' Both resize helpers keep the aspect ratio, using the smaller of the two scale factors:
        ' 80 by 40 into 40 by 40 scales by min(0.5, 1) to 40 by 20, and into 400 by 100 by min(5,
        ' 2.5) to 200 by 100. A missing file gives Nothing.
        Using small = o_ImgResize1(Image.FromFile(src), 40, 40)
            Assert.Equal(New Size(40, 20), small.Size)
        End Using
        Using big = o_ImgResize2(src, 400, 100)
            Assert.Equal(New Size(200, 100), big.Size)
        End Using
        Assert.Null(o_ImgResize2(Path.Combine(s.Dir, "none.png"), 10, 10))

        Using img = Image.FromFile(src)
            ' The round trip through base64 keeps the size and the red pixel at (0, 0).
            Dim text = q_ImgBase64(img)
            Using back = DirectCast(o_ImgBase64(text), Bitmap)
                Assert.Equal(img.Size, back.Size)
                Assert.Equal(Color.Red.ToArgb(), back.GetPixel(0, 0).ToArgb())
            End Using
        End Using
        ' Text that is not base64, and valid base64 of bytes that are not an image, both yield
        ' Nothing; a Nothing image yields "".
        Assert.Null(o_ImgBase64("not base64!"))
        Assert.Null(o_ImgBase64(Convert.ToBase64String({1, 2, 3})))
        Assert.Equal("", q_ImgBase64(Nothing))
    End Sub

    <Fact>
    Public Sub ScreenFormAndPanelPictures()
        Using shot = o_ImgScreen()
            Assert.Equal(Screen.PrimaryScreen.Bounds.Size, shot.Size)
        End Using
        ' Mono's DrawToBitmap paints the control itself, not its children, clipped to its bounds
        ' in its parent: a corner away from the parent's origin shows the control's own colour.
        Using f = Shown(320, 240), pnl As New Panel With {.Bounds = New Rectangle(10, 10, 150, 100), .BackColor = Color.Magenta}
            f.BackColor = Color.Cyan
            f.Controls.Add(pnl)
            Application.DoEvents()
            Using pic = DirectCast(CapturePanelImage(pnl), Bitmap)
                Assert.Equal(pnl.Size, pic.Size)
                ' (140, 90) is near the bottom right corner of the 150 by 100 panel.
                Assert.Equal(Color.Magenta.ToArgb(), pic.GetPixel(140, 90).ToArgb())
            End Using
            Using pic = DirectCast(o_ImgFrm(f), Bitmap)
                Assert.Equal(f.Size, pic.Size)
                ' On a 320 by 240 form the point (280, 200) lies outside the panel, which spans 10
                ' to 160 across and 10 to 110 down, so it shows the form's cyan.
                Assert.Equal(Color.Cyan.ToArgb(), pic.GetPixel(f.Width - 40, f.Height - 40).ToArgb())
            End Using
        End Using
    End Sub
End Class
