Imports System.Runtime.InteropServices
Imports System.Threading


Partial Module CommonUtils

    '**************************************************************************************************************
    '   Description   : Delete string
    '   Function name : q_StrDel()
    '   Parameter     : qTxt as String [Canー]         : Original string
    '                 : nStt as intger [Pose]         : Start position of del
    '                 : nLen as integer [Length]      : Length of del
    '                 : nSiz as integer [Capa](Option): Capacity of string
    '   Return        : Replaced string
    '   creat date    : 2009.10.19
    '   last  update  :
    '**************************************************************************************************************
    Public Function q_StrDel(ByVal qTxt As String _
                            , ByVal nStt As Integer _
                            , ByVal nLen As Integer _
                            , Optional ByVal nSiz As Integer = 0) As String

        Dim nTxtLen As Integer = 0
        Dim qRetTxt As String = ""

        Try
            Dim wTxt As New System.Text.StringBuilder

            ' Capacity is only a starting allocation: Append grows the builder past it, so a
            ' too-small nSiz still returns the full text. Length is zero here, so setting any
            ' positive capacity cannot fail.
            If nSiz > 0 Then
                wTxt.Capacity = nSiz
            End If

            ' Appending Nothing adds no characters, so a Nothing input behaves as an empty one.
            wTxt.Append(qTxt)

            nTxtLen = wTxt.Length

            ' Positions are 1-based, and the delete runs only when the whole range lies inside the
            ' text; otherwise the text comes back unchanged. "abcdef" with start 2 and length 3
            ' gives "aef". A negative length throws in Remove and yields an empty string.
            If nStt >= 1 And nStt + nLen <= nTxtLen + 1 Then
                wTxt.Remove(nStt - 1, nLen)
            End If

            qRetTxt = wTxt.ToString()

            wTxt = Nothing

        Catch ex As Exception
        End Try

        Return qRetTxt

    End Function

    '**************************************************************************************************************
    '   Description   : Insert string
    '   Function name : q_StrIns()
    '   Parameter     : qTxt as String [Canー]         : Original string
    '                 : nIns as intger [Pose]         : Start point of ins
    '                 : qIns as String [KonyuString]  : ins String
    '                 : nSiz as integer [Capa](Option): Capacity of string
    '   Return        : Inserted string
    '   creat date    : 2009.10.19
    '   last  update  :
    '**************************************************************************************************************
    Public Function q_StrIns(ByVal qTxt As String _
                            , ByVal nIns As Integer _
                            , ByVal qIns As String _
                            , Optional ByVal nSiz As Integer = 0) As String

        Dim nTxtLen As Integer = 0
        Dim qRetTxt As String = ""

        Try
            Dim wTxt As New System.Text.StringBuilder

            If nSiz > 0 Then
                wTxt.Capacity = nSiz
            End If

            ' The insert point is clamped to 1 through length + 1; a position past the end
            ' appends, so "abc" with position 9 and "x" gives "abcx".
            If nIns < 1 Then
                nIns = 1
            End If

            wTxt.Append(qTxt)

            nTxtLen = wTxt.Length

            If nIns > nTxtLen + 1 Then
                nIns = nTxtLen + 1
            End If

            wTxt.Insert(nIns - 1, qIns)

            qRetTxt = wTxt.ToString()

            wTxt = Nothing

        Catch ex As Exception
        End Try

        Return qRetTxt

    End Function

    '**************************************************************************************************************
    '   Description   : Left string
    '   Function name : q_StrLft()
    '   Parameter     : qTxt as String [Canー]         : Original string
    '                 : nLen as intger [Pose]         : Length of original string
    '                 : nSiz as integer [Capa](Option): Capacity of string
    '   Return        : Left string
    '   creat date    : 2009.10.19
    '   last  update  :
    '**************************************************************************************************************
    Public Function q_StrLft(ByVal qTxt As String _
                            , ByVal nLen As Integer _
                            , Optional ByVal nSiz As Integer = 0) As String

        Dim nLenDel As Integer = 0
        Dim qRetTxt As String = ""

        Try
            Dim wTxt As New System.Text.StringBuilder

            If nSiz > 0 Then
                wTxt.Capacity = nSiz
            End If

            wTxt.Append(qTxt)

            ' A length at or above the text length returns the whole text; "abcdef" with 2 gives
            ' "ab". A negative length makes Remove throw, and the result is empty.
            nLenDel = wTxt.Length - nLen

            If nLenDel > 0 Then
                wTxt.Remove(nLen, nLenDel)
            End If

            qRetTxt = wTxt.ToString()

            wTxt = Nothing

        Catch ex As Exception
        End Try

        Return qRetTxt

    End Function

    '**************************************************************************************************************
    '   Description   : Mid string
    '   Function name : q_StrMid()
    '   Parameter     : qTxt as String [Canー]         : Original string
    '                 : nStt as integer [Pose]         : Start position of mid
    '                 : nLen as integer [Length]      : Length needed
    '                 : nSiz as integer [Capa](Option): Capacity of string
    '   Return        : Mid string
    '   creat date    : 2009.10.19
    '   last  update  :
    '**************************************************************************************************************
    Public Function q_StrMid(ByVal qTxt As String _
                            , ByVal nStt As Integer _
                            , ByVal nLen As Integer _
                            , Optional ByVal nSiz As Integer = 0) As String

        Dim nLenDel As Integer = 0
        Dim qRetTxt As String = ""

        Try
            Dim wTxt As New System.Text.StringBuilder

            If nSiz > 0 Then
                wTxt.Capacity = nSiz
            End If

            If nStt < 1 Then
                nStt = 1
            End If

            wTxt.Append(qTxt)

            ' The tail beyond the wanted range is removed first, while positions still count from
            ' the original start; removing the head first would shift that index by nStt - 1. For
            ' "abcdef", 2, 3 the tail cut leaves "abcd" and the head cut then leaves "bcd".
            nLenDel = wTxt.Length - (nStt + nLen - 1)

            If nLenDel > 0 Then
                wTxt.Remove(nStt + nLen - 1, nLenDel)
            End If

            ' A start past the end makes this Remove throw, and the caught exception turns the
            ' result into an empty string.
            wTxt.Remove(0, nStt - 1)

            qRetTxt = wTxt.ToString()

            wTxt = Nothing

        Catch ex As Exception
        End Try

        Return qRetTxt

    End Function

    '**************************************************************************************************************
    '   Description   : Right string
    '   Function name : q_StrRit()
    '   Parameter     : qTxt as String [Canー]         : Original string
    '                 : nLen as intger [Pose]         : Length of original string
    '                 : nSiz as integer [Capa](Option): Capacity of string
    '   Return        : Right string
    '   creat date    : 2009.10.19
    '   last  update  :
    '**************************************************************************************************************
    Public Function q_StrRit(ByVal qTxt As String _
                            , ByVal nLen As Integer _
                            , Optional ByVal nSiz As Integer = 0) As String

        Dim nLenDel As Integer = 0
        Dim qRetTxt As String = ""

        Try
            Dim wTxt As New System.Text.StringBuilder

            If nSiz > 0 Then
                wTxt.Capacity = nSiz
            End If

            wTxt.Append(qTxt)

            ' Keeps the last nLen characters: "abcdef" with 2 gives "ef". A length at or above the
            ' text length returns the whole text.
            nLenDel = wTxt.Length - nLen

            If nLenDel > 0 Then
                wTxt.Remove(0, nLenDel)
            End If

            qRetTxt = wTxt.ToString()

            wTxt = Nothing

        Catch ex As Exception
        End Try

        Return qRetTxt

    End Function

    '**************************************************************************************************************
    '   Description   : Replace string
    '   Function name : q_StrRpl()
    '   Parameter     : qTxt as String [Canー]         : Original string
    '                 : qBef as String [Main]         : String to look for
    '                 : qAft as String [Sub]          : Replace come in
    '                 : nSiz as integer [Capa](Option): Capacity of string
    '   Return        : Replaced string
    '   creat date    : 2009.10.19
    '   last  update  :
    '**************************************************************************************************************
    Public Function q_StrRpl(ByVal qTxt As String _
                            , ByVal qBef As String _
                            , ByVal qAft As String _
                            , Optional ByVal nSiz As Integer = 0) As String
        Dim qRetTxt As String = ""

        Try
            Dim wTxt As New System.Text.StringBuilder

            If nSiz > 0 Then
                wTxt.Capacity = nSiz
            End If

            wTxt.Append(qTxt)

            ' The replacement is ordinal and case-sensitive and covers every occurrence. An empty
            ' or Nothing qBef throws, and the caught exception leaves an empty result.
            wTxt.Replace(qBef, qAft)

            qRetTxt = wTxt.ToString()

            wTxt = Nothing

        Catch ex As Exception
        End Try

        Return qRetTxt

    End Function

    '**************************************************************************************************************
    '   Description   : System comand
    '   Function name : q_SysCmd()
    '   Return        : Product of year, month and day of today
    '   creat date    : 2017.08.04
    '   last  update  :
    '**************************************************************************************************************
    Public Function q_SysCmd() As String
        ' The product is not unique to one day: month 2 day 6 and month 3 day 4 of the same year
        ' give the same value.
        Return (Now.Year * Now.Month * Now.Day).ToString
    End Function

    '**************************************************************************************************************
    '   Description   : Write time
    '   Function name : q_Tme()
    '   Parameter     : nTme as Integer       : Format of [Zika]
    '   Return        : Format string of [Zika]
    '   creat date    : 2008.01.17
    '   last  update  :
    '**************************************************************************************************************
    Public Function q_Tme(ByVal nTme As Integer) As String

        Dim nHou As Integer = 0
        Dim nMin As Integer = 0
        Dim nSec As Integer = 0
        Dim qTme As String = ""

        Select Case nTme
            ' -1 asks for the current clock time instead of a packed value.
            Case -1
                qTme = Now.ToString("HH:mm:ss")

            ' nTme packs the time as HHMMSS in one integer; 93005 splits into 9, 30 and 5 and is
            ' written "09:30:05".
            Case 0 To 235959
                nHou = nTme \ 10000
                nMin = (nTme Mod 10000) \ 100
                nSec = nTme Mod 100

                ' A part out of range, such as minute 60 in 126000, leaves qTme empty. So does any
                ' value below 0 other than -1.
                Select Case nHou
                    Case 0 To 23
                        Select Case nMin
                            Case 0 To 59
                                Select Case nSec
                                    Case 0 To 59
                                        ' Adding 100 before taking the right two digits pads each
                                        ' part to two places, so hour 9 becomes 109 and then "09".
                                        qTme = Right((nHou + 100).ToString, 2) & ":" _
                                             & Right((nMin + 100).ToString, 2) & ":" _
                                             & Right((nSec + 100).ToString, 2)
                                End Select
                        End Select
                End Select
        End Select

        Return qTme

    End Function

    '**************************************************************************************************************
    '   Description   : Trim String
    '   Function name : q_Trim()
    '   Parameter     : nKnd as integer   [Syubetu]   : Trim Kind
    '                 : qStr as String   [Character]  : String
    '   Return        : Trimed string
    '   creat date    : 2009.08.13
    '   last  update  :
    '**************************************************************************************************************
    Public Function q_Trim(ByVal nKnd As Integer _
                          , ByVal qStr As String) As String

        Dim qRte As String = ""

        Try
            ' 1 trims the start, 2 the end, any other kind both ends. A Nothing string throws on
            ' the call and returns an empty string.
            Select Case nKnd
                Case 1
                    qRte = qStr.TrimStart()
                Case 2
                    qRte = qStr.TrimEnd()
                Case Else
                    qRte = qStr.Trim()
            End Select
        Catch ex As Exception
        End Try

        Return qRte

    End Function

    '**************************************************************************************************************
    '   Description   : Change Single
    '   Function name : s_Cchg()
    '   Parameter     : qNum as String        : CChg Source
    '   Return        : Cchg Result
    '   creat date    : 2009.05.08
    '   last  update  :
    '**************************************************************************************************************
    Public Function s_Cchg(ByVal qNum As String) As Single
        Dim sRet As Single = 0

        Try
            ' In a VB string comparison Nothing equals "", so both cases return 0 without calling
            ' CSng. CSng parses with the current culture; text it cannot parse also returns 0.
            Select Case qNum
                Case "", Nothing
                Case Else
                    sRet = CSng(qNum)
            End Select
        Catch ex As Exception
        End Try

        Return sRet

    End Function

    '**************************************************************************************************************
    '   Description   : Change Inch to Mm
    '   Function name : s_FromInchToMm()
    '   Parameter     : sInch as single  : Inch
    '   Return        : Mm
    '   creat date    : 2008.04.18
    '   last  update  :
    '**************************************************************************************************************
    Public Function s_FromInchToMm(ByVal sInch As Single) As Single
        Return sInch * 25.4!
    End Function
    '**************************************************************************************************************
    '   Description   : Change Mm to Inch
    '   Function name : s_FromMmToInch()
    '   Parameter     : sMm as single    : mm
    '   Return        : Inch
    '   creat date    : 2008.02.04
    '   last  update  :
    '**************************************************************************************************************
    Public Function s_FromMmToInch(ByVal sMm As Single) As Single
        ' 0.03937 is 1/25.4 rounded, so converting back is not exact: 25.4 mm gives 0.999998 inch.
        Return sMm * 0.03937!
    End Function
    Public Function s_FromMmToPix(ByVal sDpi As Single _
                                , ByVal sMm As Single) As Single
        Dim sPix As Single = 0

        Try
            ' 25.4 mm per inch, so at 96 dpi 25.4 mm gives 96 pixels.
            sPix = sMm * sDpi / 25.4!
        Catch ex As Exception
            sPix = 0
        End Try

        Return sPix

    End Function
    Public Function s_FromMmToPoint(ByVal sMm As Single) As Single
        Dim sPoint As Single = 0

        Try
            ' 0.352777778 mm per point is 25.4 / 72, since a point is 1/72 inch; 10 points is
            ' about 3.53 mm.
            sPoint = 0.352777778
            sPoint = sMm / sPoint
        Catch ex As Exception
            sPoint = 0
        End Try

        Return sPoint

    End Function
    Public Function s_FromPixToMm(ByVal sDpi As Single _
                                , ByVal sPix As Single) As Single
        Dim sMm As Single = 0

        Try
            ' Divides by pixels per millimetre; at 96 dpi, 96 pixels give 25.4 mm.
            sMm = sDpi / 25.4!
            sMm = sPix / sMm
        Catch ex As Exception
            sMm = 0
        End Try

        Return sMm

    End Function
    Public Function s_FromPointToMm(ByVal sPoint As Single) As Single
        Dim sMm As Single = 0

        Try
            sMm = 0.352777778
            sMm = sPoint * sMm
        Catch ex As Exception
            sMm = 0
        End Try

        Return sMm

    End Function

    '**************************************************************************************************************
    '   Description   : Resize byte Array
    '   Function name : byt_ResizeAryA()
    '   Parameter     : nSiz as Integer       : Array Size
    '                 : bytAryA as Byte[]     : Byte Arrayー
    '   Return        : Byte Array
    '   creat date    : 2007.02.01
    '   last  update  :
    '**************************************************************************************************************
    Private Function byt_ResizeAryA(ByVal nSiz As Integer _
                                  , ByVal bytAryA() As Byte) As Byte()

        Dim nLenA As Integer = 0
        Dim nLenB As Integer = 0
        ' The result is always exactly nSiz bytes. A shorter input is copied to the front and the
        ' rest stays zero; a longer input is folded by XOR-ing each byte into position i Mod nSiz,
        ' so {1, 2, 4} with nSiz 2 gives {5, 2}.
        Dim bytAryB(nSiz - 1) As Byte

        ' Unlike the string helpers, nothing here is caught, so a Nothing array throws to the
        ' caller.
        If bytAryA.Length <= nSiz Then
            For nLenB = 0 To bytAryA.Length - 1
                bytAryB(nLenB) = bytAryA(nLenB)
            Next
        Else
            For nLenB = 0 To bytAryA.Length - 1
                bytAryB(nLenA) = bytAryB(nLenA) Xor bytAryA(nLenB)
                nLenA += 1
                If nLenA >= bytAryB.Length Then
                    nLenA = 0
                End If
            Next
        End If

        Return bytAryB

    End Function
    Public Class ClaMod
        Public Const nNor As Integer = 1
        Public Const nDsp As Integer = 2
        Public Const nSel1 As Integer = 3
        Public Const nSelx As Integer = 4
    End Class

    Public Class LogicalStringComparer
        Implements IComparer, IComparer(Of String)

        ''' <summary>
        ''' StrCmpLogicalW is the Windows shell's natural-order compare: digit runs compare by
        ''' numeric value, so "file2" sorts before "file10", and letters compare without regard to
        ''' case.
        ''' </summary>
        <DllImport("shlwapi.dll", EntryPoint:="StrCmpLogicalW", ExactSpelling:=True, CharSet:=CharSet.Unicode)> _
        Private Shared Function StrCmpLogicalW(ByVal x As String, ByVal y As String) As Integer
        End Function

        Public Function Compare(ByVal x As String, ByVal y As String) As Integer _
        Implements IComparer(Of String).Compare
            Return StrCmpLogicalW(x, y)
        End Function

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
        Implements System.Collections.IComparer.Compare
            ' ToString is called directly on both items, so a Nothing item throws
            ' NullReferenceException instead of sorting first.
            Return Compare(x.ToString, y.ToString)
        End Function
    End Class
    Public Structure GrpStr
        Dim nCla As Integer
        Dim qCla As String
        Dim qGrp As String
        Dim nFilS As Integer
        Dim qExt As String
    End Structure
    Public Structure AppStr
        Dim qFilDat As String 'File Name
        Dim nGrpS As Integer 'Screen Group Size
        Dim nSvrS As Integer 'Control
        Dim qApp As String 'Application Name              e.g. "nazo"
        Dim qVer As String 'Application Version           e.g. "1.0"
        Dim qPwdMdb As String 'Backup Password
        Dim qMyPc As String 'PC Name
        Dim qMacAdr As String 'LAN Board MacAddress
        Dim qAdrFrom As String 'From Address
        Dim qNmeFrom As String 'From Name                 e.g. Test
        Dim qSvrSmtp As String 'Smtp
        Dim qSvrPrt As String 'Port
        Dim qCreUsr As String 'SendMail Create Account            ID
        Dim qCrePwd As String 'SendMail Create Account           PWD
        Dim nPrdSbs As Integer 'Trial Period (number of days)
        Dim nPrdKnd As Integer 'Period Kind（0:Unlimited 1:Number of Days）
        Dim bOfflin As Boolean 'Offline
        Dim bLclStt As Boolean 'Setting Clear
        Dim qNbx As String 'SVR NBX Check
        Dim nLmt As Integer 'Date Limit
        Dim qEdi As String 'COOKIE VALUE
        Dim nIstS As Integer 'INIT SK
        Dim qUsrNme As String 'User name
        Dim qUsrMal As String 'User mail address
        Dim qPwd As String 'Password
        Dim nSvrNbr As Integer 'Server No
        Dim qCst As String 'Customer
        Dim qPay As String 'Pay
        Dim qClpSkv As Object 'Clipboard Data(save)
        Dim qAppNme As String 'App Name
        Dim qLicInf As String 'lic info
        Dim qUsrReg As String 'Registration
        Dim qMesDtx As String 'Mess
        Dim qCldBak As String 'CloudBak
        Dim qCldBax As String 'CloudBakx
        Dim qCldBaq As String 'CloudBakq
        Dim qPwdMry As String 'PasswordMemory
        Dim nGrpNow As Integer 'CurrentGroup
        Dim nCtg As Integer 'Categ Sort
        Dim qFolDatE As String 'Folder Data Except
        Dim qFolDatF As String 'Folder Data Filter
        Dim qFolDatS As String 'Folder Data Sort
        Dim qFolTmp As String 'Folder Temp Data
        Dim nMdiWin As Integer 'MDIウィンドウ State
        Dim nMdiLft As Integer 'MDIウィンドウPOS X
        Dim nMdiTop As Integer 'MDIウィンドウPOS Y
        Dim nMdiWid As Integer 'MDIウィンドウSIZ X
        Dim nMdiHei As Integer 'MDIウィンドウSIZ Y
    End Structure
    Public Structure ExcStr
        Dim nGrp As Integer
        Dim nDte As Integer
        Dim nTme As Integer
        Dim qPcNme As String
        Dim qExt As String
    End Structure
    Public Structure InpStr
        Dim qTtl As String
        Dim qInpTtl As String
        Dim qInp As String
        Dim bInpIme As Boolean
        Dim qMsg As String
        Dim nTme As Integer
        Dim qRet As String
    End Structure
    Public Structure MsbStr
        Dim nKnd As Integer
        Dim qMsg As String
        Dim qTtl As String
        Dim nTme As Integer
        Dim bFocYes As Boolean
        Dim nRet As Integer
    End Structure
    Public Structure PwdStr
        Dim nLen As Integer
        Dim qMsg As String
        Dim qTtl As String
        Dim qPwdMry As String
        Dim bSecDsp As Boolean
        Dim bEnt As Boolean
        Dim qRet As String
    End Structure
    ''' <summary>
    ''' Fields follow the order and 16-bit sizes of the Win32 SYSTEMTIME structure; reordering or
    ''' resizing them breaks that match.
    ''' </summary>
    Public Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Short
    End Structure
    ''' <summary>
    ''' The two 32-bit halves of the Win32 FILETIME 64-bit value, low part first.
    ''' </summary>
    Public Structure FILETIME
        Dim dwLowDateTime As Integer
        Dim dwHighDateTime As Integer
    End Structure
    Public Structure Upx2Str
        Dim qExe As String
        Dim qNme As String
        Dim qFol As String
    End Structure
    Private Structure SHFILEINFO
        Dim hIcon As IntPtr
        Dim iIcon As IntPtr
        Dim dwAttributes As Integer
        ''' <summary>
        ''' 260 and 80 are the fixed buffer lengths of the native SHFILEINFO; other sizes shift the
        ''' marshalled layout.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Dim szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Dim szTypeName As String
    End Structure
End Module
