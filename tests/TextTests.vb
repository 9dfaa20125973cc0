' J1 to J15: text, numbers, dates, names, sorting, random numbers, encryption, serial codes, barcodes.
' Run as the README's test command runs them, in a Japanese culture (LANG=ja_JP.UTF-8).
Public Class TextTests

    <Fact>
    Public Sub StringEditing()
        ' q_StrDel counts from 1: removing 3 characters at position 2 of "abcdef" leaves "aef".
        Assert.Equal("aef", q_StrDel("abcdef", 2, 3))
        ' A deletion running past the end leaves the string unchanged rather than cutting it
        ' short.
        Assert.Equal("abcdef", q_StrDel("abcdef", 5, 3))
        ' An insert position past the end appends, and a negative position prepends.
        Assert.Equal("abcx", q_StrIns("abc", 9, "x"))
        Assert.Equal("xabc", q_StrIns("abc", -1, "x"))
        Assert.Equal("ab", q_StrLft("abcdef", 2))
        Assert.Equal("bcd", q_StrMid("abcdef", 2, 3))
        ' q_StrMid with a start past the end gives "".
        Assert.Equal("", q_StrMid("abc", 5, 1))
        Assert.Equal("ef", q_StrRit("abcdef", 2))
        Assert.Equal("ayby", q_StrRpl("aXbX", "X", "y"))
        Assert.Equal("abcd", q_StrAdd("ab", "cd", 2))
        Assert.Equal("bcd", q_Mid("abcdef", 2, 3))
        ' Unlike Mid, which would give "c", q_Mid returns "" when the span runs past the end.
        Assert.Equal("", q_Mid("abc", 3, 5))
        ' q_Trim kind 1 trims the left, kind 2 the right and kind 0 both sides.
        Assert.Equal("a ", q_Trim(1, " a "))
        Assert.Equal(" a", q_Trim(2, " a "))
        Assert.Equal("a", q_Trim(0, " a "))
        ' q_DelCr removes CR and LF in any combination, alone or paired.
        Assert.Equal("ab", q_DelCr("a" & vbCrLf & vbLf & "b" & vbCr))
        ' The apostrophe becomes U+2019 and each double quote becomes fullwidth U+FF02; Nothing
        ' gives "".
        Assert.Equal("it’s " & ChrW(&HFF02) & "x" & ChrW(&HFF02), EscapeQuotes("it's ""x"""))
        Assert.Equal("", EscapeQuotes(Nothing))
        ' q_SqlWld brackets _, % and [ so that a LIKE pattern treats them as literal characters.
        Assert.Equal("a[_]b[%][[]", q_SqlWld("a_b%["))
        ' True makes the search case-insensitive; the result is a 1-based position, and a start of
        ' 2 finds the second "a" at position 4.
        Assert.Equal(2, n_Instr("ABC", "b", True))
        Assert.Equal(0, n_Instr("ABC", "b", False))
        Assert.Equal(4, n_Instr("abcabc", "a", False, 2))
    End Sub

    <Fact>
    Public Sub ShiftJisLengthAndCut()
        ' Lengths are counted in Shift_JIS bytes: 1 for "a" and 2 for "あ" gives 3.
        Assert.Equal(3, n_LenB("aあ"))
        Assert.Equal("あ", q_MidB("aあい", 2, 2))
        ' q_MidB works in bytes: a length of 0 means up to the end, and a span past the end is
        ' shortened to what is there.
        Assert.Equal("あい", q_MidB("aあい", 2, 0))
        Assert.Equal("い", q_MidB("aあい", 4, 9))
    End Sub

    <Fact>
    Public Sub TabAndCrLfSplit()
        Dim n As Integer, a() As String = Nothing
        a_ClpAryCol("a" & vbTab & "b" & vbTab & "c", n, a)
        Assert.Equal(3, n)
        ' The tab-separated fields fill slots 1 to n, and slot 0 and one slot past the end stay
        ' Nothing.
        Assert.Equal({Nothing, "a", "b", "c", Nothing}, a)
        a_ClpAryRow("r1" & vbCrLf & "r2" & vbLf & "x" & vbCrLf, n, a)
        Assert.Equal(3, n)
        ' Rows split only on CRLF, so a lone LF stays inside a row, and a trailing CRLF adds an
        ' empty last row that is counted in n.
        Assert.Equal("r2" & vbLf & "x", a(2))
        Assert.Equal("", a(3))
        a_ClpAryCol(Nothing, n, a)
        ' Nothing still counts as one field.
        Assert.Equal(1, n)
        Assert.Equal("b", q_GetInClp("a" & vbTab & "b", 1, 2))
        ' q_GetInClp takes a 1-based row and column and returns "" when either is out of range.
        Assert.Equal("", q_GetInClp("a" & vbTab & "b", 1, 3))
        Assert.Equal("y", q_GetInClp("x" & vbCrLf & "y", 2, 2))
        Assert.Equal("", q_GetInClp("x", 3, 1))
        ' n_ClpRowS counts line breaks, so a single line gives 0.
        Assert.Equal(0, n_ClpRowS("a"))
        Assert.Equal(1, n_ClpRowS("a" & vbCrLf & "b"))
        ' n_TxtRowS counts lines: "" is one line, a trailing CRLF opens a second, and Nothing
        ' gives 0.
        Assert.Equal(1, n_TxtRowS(""))
        Assert.Equal(2, n_TxtRowS("a" & vbCrLf))
        Assert.Equal(0, n_TxtRowS(Nothing))
        ' Kind 1 turns both CRLF and a lone LF into tabs; kind 2 turns tabs into CRLF.
        Assert.Equal("a" & vbTab & "b" & vbTab & "c", q_ClpCrlfTab(1, "a" & vbCrLf & "b" & vbLf & "c"))
        Assert.Equal("a" & vbCrLf & "b", q_ClpCrlfTab(2, "a" & vbTab & "b"))
        Assert.Equal("a" & vbTab, q_ClpCrlfTab(3, "a" & vbTab))
    End Sub

    <Fact>
    Public Sub NumberParsing()
        Assert.Equal(12, ParseInt("12"))
        Assert.Equal(0, ParseInt("x"))
        Assert.Equal(0, ParseInt(""))
        ' Text that is not a number, an empty string and a value too large for Integer all give 0.
        Assert.Equal(0, ParseInt("3000000000"))
        Assert.Equal(3000000000L, ParseLong("3000000000"))
        Assert.Equal(1.5, ParseDouble("1.5"))
        Assert.Equal(0.0, ParseDouble(Nothing))
        Assert.Equal(1.25D, ParseDecimal("1.25"))
        Assert.Equal(0D, ParseDecimal("one"))
        ' ToDecimalSafe returns exactly 0.1D for the Double 0.1 and 0 for NaN.
        Assert.Equal(0.1D, ToDecimalSafe(0.1))
        Assert.Equal(0D, ToDecimalSafe(Double.NaN))
        Assert.Equal(2.5F, s_Cchg("2.5"))
        Assert.Equal(0F, s_Cchg("z"))
        For Each q In {"True", "true", "1", "-1", "Checked", "checked"}
            Assert.True(TryParseBool(q), q)
        Next
        ' Only the listed spellings count as true, so "TRUE" in capitals is false.
        Assert.False(TryParseBool("TRUE"))
        Assert.False(TryParseBool(Nothing))
    End Sub

    <Fact>
    Public Sub RoundingKindsOnBothSigns()
        ' kind 1 rounds half away from zero, 2 cuts toward zero, 3 rounds away from zero
        Assert.Equal(1.3D, j_Num45(1, 1.25D, 1))
        ' Half is rounded away from zero on both signs, so -1.25 gives -1.3, where banker's
        ' rounding would give -1.2.
        Assert.Equal(-1.3D, j_Num45(1, -1.25D, 1))
        Assert.Equal(-1.2D, j_Num45(1, -1.24D, 1))
        Assert.Equal(1.2D, j_Num45(2, 1.29D, 1))
        Assert.Equal(-1.2D, j_Num45(2, -1.29D, 1))
        Assert.Equal(1.3D, j_Num45(3, 1.21D, 1))
        Assert.Equal(-1.3D, j_Num45(3, -1.21D, 1))
        ' A negative digit count rounds left of the point: -1 rounds 123 to the tens, 120.
        Assert.Equal(120D, j_Num45(1, 123D, -1))
    End Sub

    <Fact>
    Public Sub NumberFormatting()
        ' The first argument adds thousands separators, and the fourth sets the number of
        ' decimals.
        Assert.Equal("1,234,567.89", FormatNumber(True, False, 7, 2, 1234567.891D))
        Assert.Equal("1234567.9", FormatNumber(False, False, 7, 1, 1234567.891D))
        ' Decimals are padded with zeros, as "12.50" and "0.000" show, and 0 decimals rounds 12.4
        ' to 12.
        Assert.Equal("12.50", FormatNumber(False, True, 5, 2, 12.5D))
        Assert.Equal("0.000", FormatNumber(True, True, 4, 3, 0D))
        Assert.Equal("12", FormatNumber(True, False, 3, 0, 12.4D))
    End Sub

    <Fact>
    Public Sub ConsumptionTax()
        Dim inc, non, tax As Decimal
        CalculateTax(1, 0, 0.1D, 1100D, inc, non, tax)        ' tax included, rounded
        Assert.Equal({1100D, 1000D, 100D}, {inc, non, tax})
        CalculateTax(2, 0, 0.1D, 1000D, inc, non, tax)        ' tax included, cut
        ' Kinds 1 to 3 read the amount as tax-included: 1000 / 1.1 = 909.09 is cut to 909 or
        ' rounded up to 910, and the tax is what is left over (91 or 90).
        Assert.Equal({1000D, 909D, 91D}, {inc, non, tax})
        CalculateTax(3, 0, 0.1D, 1000D, inc, non, tax)        ' tax included, rounded up
        Assert.Equal({1000D, 910D, 90D}, {inc, non, tax})
        CalculateTax(4, 0, 0.08D, 1005D, inc, non, tax)       ' tax excluded
        ' Kind 4 adds tax to the amount: 1005 × 0.08 = 80.4 becomes 80; kind 6 gives 81, so it
        ' rounds up.
        Assert.Equal({1085D, 1005D, 80D}, {inc, non, tax})
        CalculateTax(6, 0, 0.08D, 1005D, inc, non, tax)
        Assert.Equal({1086D, 1005D, 81D}, {inc, non, tax})
        CalculateTax(4, 0, 0D, 1005D, inc, non, tax)          ' tax free
        Assert.Equal({1005D, 1005D, 0D}, {inc, non, tax})
    End Sub

    <Fact>
    Public Sub DatesAndTimes()
        Assert.Equal("2024/02/29", FormatDate(20240229))
        ' A day past the end of the month is clamped to the last day: 2023-02-31 becomes
        ' 2023/02/28.
        Assert.Equal("2023/02/28", FormatDate(20230231))
        Assert.Equal("2024年 3月 9日", FormatDate(20240309, False, 22))
        ' With the era on, 2019-05-01 is the first year of Reiwa ("元年"); format 21 zero-pads month
        ' and day, and format 23 does not.
        Assert.Equal("令和元年05月01日", FormatDate(20190501, True, 21))
        Assert.Equal("令和元年5月1日", FormatDate(20190501, True, 23))
        ' The day before, 2019-04-30, still falls in Heisei 31.
        Assert.Equal("平成31年04月30日", FormatDate(20190430, True, 21))
        Assert.Equal("令和06/03/09", FormatDate(20240309, True))
        ' Input that is not a yyyymmdd number gives "".
        Assert.Equal("", FormatDate(123))
        ' The call runs on a task with a five-second limit, so month 13 must both finish and
        ' return "".
        Dim month13 = Threading.Tasks.Task.Run(Function() FormatDate(20241301))
        Assert.True(month13.Wait(5000))
        Assert.Equal("", month13.Result)
        ' -1 means today.
        Assert.Equal(Now.ToString("yyyy/MM/dd"), FormatDate(-1))
        ' Adding 2 days to 2024/02/28 passes the leap day and reaches 2024/03/01.
        Assert.Equal("2024/03/01", q_DteAdd("2024/02/28", 2))
        Assert.Equal(20240229, ParseDateToInt("2024/02/29"))
        ' ParseDateToInt needs zero-padded yyyy/MM/dd and gives 0 otherwise; "NOW" gives today.
        Assert.Equal(0, ParseDateToInt("2024/2/9"))
        Assert.Equal(0, ParseDateToInt("not a date"))
        Assert.Equal(CInt(Now.ToString("yyyyMMdd")), ParseDateToInt("NOW"))
        Assert.Equal(90530, ParseTimeToInt("09:05:30"))
        ' ParseTimeToInt needs a two-digit hour and rejects hour 24 and minute 60 with 0.
        Assert.Equal(0, ParseTimeToInt("9:05:30"))
        Assert.Equal(0, ParseTimeToInt("24:00:00"))
        Assert.Equal(0, ParseTimeToInt("23:60:00"))
        Assert.Equal("09:30:05", q_Tme(93005))
        ' q_Tme turns HHmmss back into text, and 126000, minute 60, gives "".
        Assert.Equal("", q_Tme(126000))
        Assert.Equal(29, n_DayS(2024, 2))
        Assert.Equal(30, n_DayS(2023, 11))

        Dim y, m, d As Integer, you As String = ""
        ' Kind 2 gives the short day name and kind 3 the full one; the date parts are filled as
        ' well.
        Assert.True(GetDayOfWeek("2024/03/09", 2, y, m, d, you))
        Assert.Equal({2024, 3, 9}, {y, m, d})
        Assert.Equal("土曜", you)
        Assert.True(GetDayOfWeek("2024/03/10", 3, y, m, d, you))
        Assert.Equal("日曜日", you)
        you = "keep"
        ' On a bad date the result is False and the name passed in is left untouched.
        Assert.False(GetDayOfWeek("2024/13/40", 1, y, m, d, you))
        Assert.Equal("keep", you)

        Dim names = {"日曜", "月曜", "火曜", "水曜", "木曜", "金曜", "土曜"}
        Dim today = GetDayOfWeekName(you)
        ' The returned index counts from Sunday as 0, the same as DayOfWeek.
        Assert.Equal(CInt(Now.DayOfWeek), today)
        Assert.Equal(names(today), you)

        ' The minutes from now to a given time of day can be -1 for the current minute if the
        ' clock ticks between reading Now and the call.
        Assert.InRange(n_FromNowM(Now.Hour, Now.Minute), -1, 0)
        Assert.True(n_FromNowM(23, 59) >= 0)
        Assert.True(n_FromNowM(0, 0) <= 0)
        Dim acc = q_Accumulation()
        Assert.Equal((Date.Today - New Date(1991, 6, 5)).Days + 10000, CInt(acc.Substring(0, 5)))
        ' After the five-digit day count come 10000 plus a value below 86400, so the digits stay
        ' in 10000 to 96399.
        Assert.InRange(CInt(acc.Substring(5)), 10000, 96399)
        ' q_SysCmd is the product year × month × day written as text.
        Assert.Equal((Now.Year * Now.Month * Now.Day).ToString, q_SysCmd())
    End Sub

    <Fact>
    Public Sub NamesFromClockAndPattern()
        Dim before = Now
        Dim code = BuildCalendarCode("p", "s", ".txt")
        Dim after = Now
        Dim days = "abcdefghijkpqrstuvwxyz"
        Dim expect = Function(t As Date) As String
                         ' Minutes and seconds fall into 6-unit bands: 1–6 is "a" and 7–12 is "b",
                         ' while 0 and 55 or more give "j".
                         Dim part = Function(v As Integer) If(v = 0 OrElse v >= 55, "j", ChrW(97 + (v - 1) \ 6).ToString)
                         ' Worked example: 2024-11-15 13:07:00 gives "p4bfdbjs.txt": 24−20=4,
                         ' month 11 "b", day 15 "f", hour 13 "d", minute 7 "b", second 0 "j".
                         Return "p" & CStr(t.Year Mod 100 - 20) & If(t.Month >= 10, "abc"(t.Month - 10).ToString, CStr(t.Month)) &
                             If(t.Day >= 10, days(t.Day - 10).ToString, CStr(t.Day)) &
                             If(t.Hour >= 10, days(t.Hour - 10).ToString, CStr(t.Hour)) & part(t.Minute) & part(t.Second) & "s.txt"
                     End Function
        ' The clock may tick during the call, so the code must match the time before or after it.
        Assert.Contains(code, {expect(before), expect(after)})

        ' qFilDat is shared state and must be set before BuildPatternFileName reads it.
        o0App.qFilDat = "dat\ptn"
        ' The number is zero-padded to three digits, given ".ptn", and 0 gives "".
        Assert.Equal("dat\ptn005.ptn", BuildPatternFileName(5))
        Assert.Equal("dat\ptn999.ptn", BuildPatternFileName(999))
        Assert.Equal("", BuildPatternFileName(0))
    End Sub

    <Fact>
    Public Sub SerialIncrement()
        Assert.Equal("A20", NextSerialNumber("A19"))
        Assert.Equal("100", NextSerialNumber("99"))
        ' The last character is incremented, carrying leftward and keeping case; when every
        ' position overflows a new place is added: "99"→"100", "Z"→"AA", "zz"→"aaa".
        Assert.Equal("AA", NextSerialNumber("Z"))
        Assert.Equal("ba", NextSerialNumber("az"))
        Assert.Equal("aaa", NextSerialNumber("zz"))
        ' A blank code restarts at "1", and a code with nothing to increment comes back unchanged.
        Assert.Equal("1", NextSerialNumber("  "))
        Assert.Equal("-", NextSerialNumber("-"))
    End Sub

    <Fact>
    Public Sub UnitConversion()
        Assert.Equal(25.4F, s_FromInchToMm(1))
        Assert.Equal(1.0F, s_FromMmToInch(25.4F), 4)
        ' The first argument is dots per inch, so 25.4 mm at 96 dpi is 96 pixels; points use 72
        ' per inch.
        Assert.Equal(96.0F, s_FromMmToPix(96, 25.4F), 3)
        Assert.Equal(25.4F, s_FromPixToMm(96, 96), 3)
        Assert.Equal(72.0F, s_FromMmToPoint(25.4F), 3)
        Assert.Equal(25.4F, s_FromPointToMm(72), 3)
    End Sub

    <Fact>
    Public Sub SortingAndSwaps()
        Dim a = {"b", "c", "a"}
        SortStrings(1, a)
        Assert.Equal({"a", "b", "c"}, a)
        Dim j1 = 5D, j2 = 3D
        a_SwapDml(True, j1, j2)
        Assert.Equal({3D, 5D}, {j1, j2})
        a_SwapDml(False, j1, j2)
        Assert.Equal({5D, 3D}, {j1, j2})
        Dim n1 = 1, n2 = 2
        a_SwapInt(True, n1, n2)
        ' True keeps the smaller value first and False puts the larger first, swapping only when
        ' needed.
        Assert.Equal({1, 2}, {n1, n2})
        a_SwapInt(False, n1, n2)
        Assert.Equal({2, 1}, {n1, n2})
        Dim q1 = "bb", q2 = "a"
        a_SwapStr(True, q1, q2)
        Assert.Equal({"a", "bb"}, {q1, q2})
        q1 = "ab" : q2 = "b"
        a_SwapStr(False, q1, q2)
        ' a_SwapStr ranks a longer string as larger before it compares text, so "ab" beats "b",
        ' and for equal lengths "ac" beats "ab".
        Assert.Equal({"ab", "b"}, {q1, q2})
        q1 = "ab" : q2 = "ac"
        a_SwapStr(False, q1, q2)
        Assert.Equal({"ac", "ab"}, {q1, q2})
        a_SwapStr(True, q1, q2)
        Assert.Equal({"ab", "ac"}, {q1, q2})
    End Sub

    <Fact>
    Public Sub RandomNumbersAndBounds()
        For i = 1 To 50
            ' n_Rnd excludes its upper bound, and n_RndHrd(4) returns 0 to 3.
            Assert.InRange(n_Rnd(3, 6), 3, 5)
            Assert.InRange(n_RndHrd(4), 0, 3)
        Next
        Assert.Throws(Of DivideByZeroException)(Function() n_RndHrd(0))
        Dim err = 0, msg = ""
        Assert.Equal(2, n_Ubound1({"a", "b", "c"}))
        ' A null array gives -1 and sets a non-zero error code.
        Assert.Equal(-1, n_Ubound1(Nothing, err, msg))
        Assert.NotEqual(0, err)
        Dim two(2, 4) As String, three(1, 2, 3) As String
        Assert.Equal(2, n_Ubound2(two))
        Assert.Equal(4, n_Ubound2(two, 2))
        ' The second argument is a 1-based dimension that defaults to 1, and a dimension beyond
        ' the rank gives -1.
        Assert.Equal(-1, n_Ubound2(two, 3))
        Assert.Equal(3, n_Ubound3(three, 3))
        Assert.Equal(-1, n_Ubound3(Nothing))
    End Sub

    <Fact>
    Public Sub PasswordEncryption()
        Dim bErr As Boolean
        Dim enc = EncryptPassword(1, "パスワード123", bErr)
        Assert.False(bErr)
        Assert.NotEqual("パスワード123", enc)
        ' Kind 1 round-trips Japanese text, and kind 2 produces a different cipher text.
        Assert.Equal("パスワード123", q_PwdDec(1, enc, bErr))
        Assert.False(bErr)
        Assert.NotEqual(enc, EncryptPassword(2, "パスワード123", bErr))
        ' Text that is not valid Base64, and kind 2 input that is valid Base64 but too short, both
        ' set bErr.
        q_PwdDec(1, "not a cipher!", bErr)
        Assert.True(bErr)
        q_PwdDec(2, Convert.ToBase64String(Encoding.ASCII.GetBytes("12345678")), bErr)
        Assert.True(bErr)
    End Sub

    <Fact>
    Public Sub SerialCodesAndLicenceData()
        Dim cod = "", knd = 0, prd = "", lmt = "", idx = ""
        Assert.True(EncodeSerialCode(3, 2, "0012", "20271231", "AB-CD", cod))
        ' The decoded index keeps the given text without its dash, and it is 14 characters long.
        Assert.True(b_XsvDec(cod, knd, prd, lmt, idx))
        Assert.Equal(2, knd)
        Assert.Equal("0012", prd)
        Assert.Equal("20271231", lmt)
        Assert.StartsWith("ABCD", idx)
        Assert.Equal(14, idx.Length)
        Assert.False(b_XsvDec("garbage", knd, prd, lmt, idx))

        ' licence data 5: every character but the 11th is shifted up by the digit standing 11th
        Dim plain = New StringBuilder(New String("."c, 80))
        ' Writes s at a 1-based position in the 80-character plain text.
        Dim put = Sub(pos As Integer, s As String)
                      For i = 0 To s.Length - 1 : plain(pos - 1 + i) = s(i) : Next
                  End Sub
        ' Fields start at positions 21 (app id), 31 (edition), 41 (three-digit user count), 51
        ' (extension id), 61 and 71 (extension info).
        put(21, "AP01") : put(31, "PRO") : put(41, "025") : put(51, "X01") : put(61, "05") : put(71, "HELLO")
        Dim shifted = Function() String.Concat(Enumerable.Range(1, plain.Length).Select(
                          Function(i) If(i = 11, "3"c, ChrW(AscW(plain(i - 1)) + 3))))
        Dim users = 0, appId = "", edi = "", extId = "", extInf = ""
        a_Lic5Dec(shifted(), users, appId, edi, extId, extInf)
        Assert.Equal({"AP01", "PRO", "X01", "HELLO"}, {appId, edi, extId, extInf})
        Assert.Equal(25, users)
        ' When field 51 holds z0FilMdbSet, the extension id and extension info come back empty.
        put(51, z0FilMdbSet)
        a_Lic5Dec(shifted(), users, appId, edi, extId, extInf)
        Assert.Equal({"AP01", "", ""}, {appId, extId, extInf})
        ' garbage: in a single-byte code page a character below the shift has no code, and every field is cleared
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' A single-byte culture is set only for this call and restored in Finally, so other tests
        ' keep the Japanese culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            a_Lic5Dec(New String(ChrW(1), 10) & "9" & New String(ChrW(1), 60), users, appId, edi, extId, extInf)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal({"", "", "", ""}, {appId, edi, extId, extInf})
        ' The user count returns to 0 along with the cleared fields.
        Assert.Equal(0, users)
    End Sub

    <Fact>
    Public Sub PostalBarcodeText()
        ' Fullwidth digits and the dash are made ASCII, the postal code drops its dash, and the
        ' address keeps its part from the first digit, so 丁目 becomes "-" and 号 is dropped.
        Assert.Equal("1000001" & "1-2-3", q_PostBcd("１００－０００１", "千代田区千代田１－２－３"))
        Assert.Equal("5300001" & "3-4A501", q_PostBcd("530-0001", "大阪市北区梅田３丁目４Ａ５０１号"))
        ' The address part is cut to 13 characters, so the result is 7 + 13 = 20 characters long.
        Assert.Equal("12345678901234567890", q_PostBcd("1234567", "8901234567890123456789"))
    End Sub
End Class
