' A short caller of FileTools: a Shift-JIS file written and read back, a date with its era, a tax.
Module Program
    Sub Main()
        Dim qPthFil = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "filetools-example.txt")
        Dim qTxt = "", nErr = 0, qErr = ""
        ' AndAlso skips the read when the write fails, so nErr and qErr then describe the write
        ' error.
        If WriteTextFile(qPthFil, "見積書 No." & NextSerialNumber("A19"), nErr, qErr) AndAlso ReadTextFile(qPthFil, qTxt, nErr, qErr) Then
            Console.WriteLine("Shift-JIS file: " & qTxt & " (" & New System.IO.FileInfo(qPthFil).Length & " bytes)")
        Else
            Console.WriteLine("file error " & nErr & ": " & qErr)
        End If
        ' This call sits after the If, so it runs whether or not the write and read succeeded.
        b_FilDel(qPthFil)

        ' The same date is formatted twice, differing only in the second argument, so both forms
        ' print side by side.
        Console.WriteLine("Date: " & FormatDate(20190501, False, 23) & " = " & FormatDate(20190501, True, 23))

        Dim jInc, jNon, jTax As Decimal
        CalculateTax(4, 0, 0.1D, 1980D, jInc, jNon, jTax)
        Console.WriteLine("Tax: " & CommonUtils.FormatNumber(True, False, 6, 0, jNon) & " + " & CommonUtils.FormatNumber(True, False, 6, 0, jTax) & " = " & CommonUtils.FormatNumber(True, False, 6, 0, jInc))
    End Sub
End Module
