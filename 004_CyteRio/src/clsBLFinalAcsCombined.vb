' Builds a multi-sheet Excel workbook of final accounts for one company and period. fnGenerate
' pushes the public settings into the data layer, reads the balance sheet, P & L, capital, trial
' balance, fixed asset and exception datasets plus company details, then writes each sheet with
' NPOI and saves the file. Schedule letters are worked out first and kept in dicSchLetter and
' lstSchedules, because the statement sides print a schedule reference in place of a group's
' accounts and the Schedules sheet later lists those accounts in letter order. The style fields
' are created once per workbook by prcBuildStyles and shared by every sheet writer, and every cell
' write goes through prcCell or prcNum.
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel

Public Class clsBLFinalAcsCombined

    ''' <summary>
    ''' One data layer instance is reused on every call to fnGenerate, which sets all of its query
    ''' settings again before each read.
    ''' </summary>
    Private objDL As New SolleTix.Galnelin.DataLayer.clsDataLayer()

    ''' <summary>
    ''' The workbook under construction, created fresh in fnGenerate after the data has been read;
    ''' every style field below belongs to it, so the styles must be rebuilt whenever it is
    ''' replaced.
    ''' </summary>
    Private wb As XSSFWorkbook
    ''' <summary>
    ''' Cell styles shared by all sheet writers; they stay Nothing until prcBuildStyles has run on
    ''' the current workbook.
    ''' </summary>
    Private stTitle As ICellStyle
    Private stSubTitle As ICellStyle
    Private stColHead As ICellStyle
    Private stColHeadRight As ICellStyle
    Private stHead As ICellStyle
    Private stHeadAmt As ICellStyle
    Private stGroup As ICellStyle
    Private stGroupAmt As ICellStyle
    Private stAccount As ICellStyle
    Private stAmt As ICellStyle
    Private stTotal As ICellStyle
    Private stTotalAmt As ICellStyle
    Private stRate As ICellStyle
    Private stPlain As ICellStyle
    Private stPlainBold As ICellStyle
    Private stError As ICellStyle
    Private stWarn As ICellStyle

    'Groups marked as Schedules get a letter (A, B, ...).  Keyed on "BSTHead|GroupHead".
    Private dicSchLetter As Dictionary(Of String, String)
    ''' <summary>
    ''' One entry per schedule in letter order, each array holding letter, BSTHead, GroupHead and
    ''' source ("BS" or "PL"); prcSheetSchedules walks it to choose the dataset and the accounts.
    ''' </summary>
    Private lstSchedules As List(Of String())

    Private strDBName As String
    Private intCompanyId As Integer
    Private intPeriodId As Integer
    Private dtStartDate As Date
    Private dtEndDate As Date
    Private blnIncludeMemo As Boolean
    Private blnIgnoreOpBal As Boolean
    Private strDepAcName As String

    Private strFilePath As String
    ''' <summary>
    ''' Outcome text for the caller, cleared at the start of fnGenerate and filled on every path
    ''' that returns False.
    ''' </summary>
    Private strMessage As String

    Public Property DBName As String
        Get
            Return strDBName
        End Get
        Set(ByVal value As String)
            strDBName = value
        End Set
    End Property

    Public Property CompanyId As Integer
        Get
            Return intCompanyId
        End Get
        Set(ByVal value As Integer)
            intCompanyId = value
        End Set
    End Property

    Public Property PeriodId As Integer
        Get
            Return intPeriodId
        End Get
        Set(ByVal value As Integer)
            intPeriodId = value
        End Set
    End Property

    Public Property StartDate As Date
        Get
            Return dtStartDate
        End Get
        Set(ByVal value As Date)
            dtStartDate = value
        End Set
    End Property

    Public Property EndDate As Date
        Get
            Return dtEndDate
        End Get
        Set(ByVal value As Date)
            dtEndDate = value
        End Set
    End Property

    Public Property IncludeMemo As Boolean
        Get
            Return blnIncludeMemo
        End Get
        Set(ByVal value As Boolean)
            blnIncludeMemo = value
        End Set
    End Property

    Public Property IgnoreOpBal As Boolean
        Get
            Return blnIgnoreOpBal
        End Get
        Set(ByVal value As Boolean)
            blnIgnoreOpBal = value
        End Set
    End Property

    Public Property DepAcName As String
        Get
            Return strDepAcName
        End Get
        Set(ByVal value As String)
            strDepAcName = value
        End Set
    End Property

    Public Property FilePath As String
        Get
            Return strFilePath
        End Get
        Set(ByVal value As String)
            strFilePath = value
        End Set
    End Property

    Public ReadOnly Property Message As String
        Get
            Return strMessage
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the data was read, the balance sheet dataset had at least six tables
    ''' and the workbook was written; otherwise it returns False with the reason in Message. All
    ''' reads share one Try, so any data layer exception stops the run before a workbook exists.
    ''' </summary>
    Public Function fnGenerate() As Boolean

        Dim dsBls As DataSet = Nothing
        Dim dsPnl As DataSet = Nothing
        Dim dsCap As DataSet = Nothing
        Dim dsTb As DataSet = Nothing
        Dim dsFa As DataSet = Nothing
        Dim dsEx As DataSet = Nothing
        Dim dtCo As DataTable = Nothing

        strMessage = ""

        Try
            With objDL
                .DBName = strDBName
                .LoggedCompanyId = intCompanyId
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                ' The data layer takes the memo flag as the text "1" or "0", not as a Boolean.
                .Memo = IIf(blnIncludeMemo, "1", "0").ToString
                .IgnoreOpBal = blnIgnoreOpBal
                .Criteria = ""
                ' The financial year start is passed as the yyyymmdd number built by fnToYmd.
                .FinalAcsFYStart = fnToYmd(dtStartDate)
                .FinalAcsDepAcName = strDepAcName

                dsBls = .fnGetFinalAcsBalanceSheet()
                dsPnl = .fnGetFinalAcsPnl()
                dsCap = .fnGetFinalAcsCapital()
                dsTb = .fnGetFinalAcsTrialBalance()
                dsFa = .fnGetFixedAssetSchedule()
                dsEx = .fnGetFinalAcsExceptions()

                ' Id is set just before the company details call; if no table comes back, dtCo
                ' stays Nothing and fnCo returns blanks for every company field in headers and
                ' signature blocks.
                .Id = intCompanyId
                Dim dsCo = .fnGetCompanyDetails()
                If Not dsCo Is Nothing AndAlso dsCo.Tables.Count > 0 Then dtCo = dsCo.Tables(0)
            End With
        Catch ex As Exception
            strMessage = "Could not read the Final A/cs data: " & ex.Message
            Return False
        End Try

        ' Tables 0-2 hold head, group and account rows for the first side and tables 3-5 the same
        ' for the second side; with fewer than six tables the main statement cannot be laid out,
        ' so no file is written.
        If dsBls Is Nothing OrElse dsBls.Tables.Count < 6 Then
            strMessage = "The balance sheet data could not be read.  Nothing has been written."
            Return False
        End If

        Try
            ' A new workbook is made on each run, and the styles have to be created on it before
            ' any sheet writes a cell.
            wb = New XSSFWorkbook()
            prcBuildStyles()

            ' Letters must exist before the statement sheets are built, because fnBuildSide
            ' replaces a scheduled group's accounts with a reference to its letter.
            prcAssignScheduleLetters(dsBls, dsPnl)

            prcSheetStatement(dsBls, "Balance Sheet",
                              "BALANCE SHEET AS AT " & UCase(dtEndDate.ToString("dd MMMM yyyy")),
                              "LIABILITIES", "ASSETS", False, dtCo)

            ' The P & L sheet is left out when its data is missing or short, but the other sheets
            ' are still produced.
            If Not dsPnl Is Nothing AndAlso dsPnl.Tables.Count >= 6 Then
                prcSheetStatement(dsPnl, "P & L",
                                  "PROFIT & LOSS ACCOUNT FOR THE YEAR ENDED " & UCase(dtEndDate.ToString("dd MMMM yyyy")),
                                  "EXPENDITURE", "INCOME", True, dtCo)
            End If

            ' Each of these writers handles a missing or short dataset by printing a note on its
            ' own sheet, so each of these tabs is always created.
            prcSheetCapital(dsCap, dtCo)
            prcSheetSchedules(dsBls, dsPnl, dsFa, dtCo)
            prcSheetTrialBalance(dsTb, dtCo)
            prcSheetFixedAssets(dsFa, dtCo)
            prcSheetExceptions(dsEx, dtCo)

            ' The path is checked only after the workbook is built, so a blank path costs a full
            ' build but still writes nothing.
            If strFilePath Is Nothing OrElse Trim(strFilePath) = "" Then
                strMessage = "No output file name was supplied."
                Return False
            End If

            ' FileMode.Create overwrites an existing file; a file held open by another program
            ' surfaces as the IOException handled below.
            Using fs As New System.IO.FileStream(strFilePath, System.IO.FileMode.Create,
                                                 System.IO.FileAccess.Write)
                wb.Write(fs)
            End Using

        Catch ex As System.IO.IOException
            strMessage = "Could not write " & strFilePath & "." & vbCrLf &
                "If the file is open in Excel, close it and generate again." & vbCrLf & ex.Message
            Return False
        Catch ex As Exception
            strMessage = "Could not build the workbook: " & ex.Message
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Rebuilds the letter map on each run and scans the group tables (1 and 4) of the balance
    ''' sheet and then of the P &amp; L, so lettering runs first side, second side, then the P &amp;
    ''' L. A key met again later keeps the letter and source from its first appearance.
    ''' </summary>
    Private Sub prcAssignScheduleLetters(ByVal dsBls As DataSet, ByVal dsPnl As DataSet)

        dicSchLetter = New Dictionary(Of String, String)()
        lstSchedules = New List(Of String())

        prcCollectSchedules(dsBls, 1, "BS")
        prcCollectSchedules(dsBls, 4, "BS")

        If Not dsPnl Is Nothing AndAlso dsPnl.Tables.Count >= 6 Then
            prcCollectSchedules(dsPnl, 1, "PL")
            prcCollectSchedules(dsPnl, 4, "PL")
        End If

    End Sub

    Private Sub prcCollectSchedules(ByVal ds As DataSet, ByVal intTable As Integer,
                                    ByVal strSource As String)

        ' A dataset that is Nothing or too short to contain the requested table is skipped without
        ' error.
        If ds Is Nothing OrElse ds.Tables.Count <= intTable Then Exit Sub

        For Each dr As DataRow In ds.Tables(intTable).Rows
            If Not fnIsScheduleRow(dr) Then Continue For

            Dim strBst As String = fnStr(dr, "BSTHead")
            Dim strGroup As String = fnStr(dr, "GroupHead")
            Dim strKey As String = strBst & "|" & strGroup

            ' Letters follow the order in which keys are first met: the first new key gets index 0
            ' (A), the next 1 (B), and so on.
            If Not dicSchLetter.ContainsKey(strKey) Then
                Dim strLetter As String = fnLetterFor(dicSchLetter.Count)
                dicSchLetter.Add(strKey, strLetter)
                lstSchedules.Add(New String() {strLetter, strBst, strGroup, strSource})
            End If
        Next

    End Sub

    ''' <summary>
    ''' A row counts as a schedule only when the GP_IsSchedule column exists and holds a non-null
    ''' true value; CBool throws on a value it cannot convert, and fnGenerate then reports a build
    ''' failure.
    ''' </summary>
    Private Function fnIsScheduleRow(ByVal dr As DataRow) As Boolean

        If Not dr.Table.Columns.Contains("GP_IsSchedule") Then Return False
        If IsDBNull(dr("GP_IsSchedule")) Then Return False
        Return CBool(dr("GP_IsSchedule"))

    End Function

    ''' <summary>
    ''' Turns a zero-based index into spreadsheet-column letters: 0 gives A, 25 gives Z, 26 gives
    ''' AA. For 27, 27 Mod 26 = 1 gives B, then n = 27 \ 26 - 1 = 0 puts A in front to make AB, and
    ''' n then falls to -1, ending the loop. The minus one means the scheme has no zero digit, so AA
    ''' follows Z directly.
    ''' </summary>
    Private Function fnLetterFor(ByVal intIndex As Integer) As String

        Dim s As String = ""
        Dim n As Integer = intIndex
        Do
            s = Chr(65 + (n Mod 26)) & s
            n = (n \ 26) - 1
        Loop While n >= 0
        Return s

    End Function

    ''' <summary>
    ''' Lays the two sides of a statement next to each other, side one in columns 0-2 and side two
    ''' in 3-5, with each side's lines built by fnBuildSide. Rows are paired by position, so a
    ''' shorter side leaves blank cells below its last line.
    ''' </summary>
    Private Sub prcSheetStatement(ByVal ds As DataSet, ByVal strSheet As String,
                                  ByVal strTitle As String, ByVal strSide1 As String,
                                  ByVal strSide2 As String, ByVal blnPnl As Boolean,
                                  ByVal dtCo As DataTable)

        Dim sh As ISheet = wb.CreateSheet(strSheet)

        ' prcSheetHeader fills rows 0 and 1 and returns 3, leaving row 2 as a gap.
        Dim r As Integer = prcSheetHeader(sh, dtCo, strTitle, 6)

        ' Widths are in 1/256 of a character, so 46 * 256 is about 46 characters wide.
        sh.SetColumnWidth(0, 46 * 256)
        sh.SetColumnWidth(1, 16 * 256)
        sh.SetColumnWidth(2, 16 * 256)
        sh.SetColumnWidth(3, 46 * 256)
        sh.SetColumnWidth(4, 16 * 256)
        sh.SetColumnWidth(5, 16 * 256)

        prcCell(sh, r, 0, strSide1, stColHead)
        prcCell(sh, r, 1, "", stColHead)
        prcCell(sh, r, 2, "Amount", stColHeadRight)
        prcCell(sh, r, 3, strSide2, stColHead)
        prcCell(sh, r, 4, "", stColHead)
        prcCell(sh, r, 5, "Amount", stColHeadRight)
        r += 1

        Dim decT1 As Decimal = 0
        Dim decT2 As Decimal = 0

        Dim lst1 As List(Of clsLine) = fnBuildSide(ds, 0, 1, 2, decT1)
        Dim lst2 As List(Of clsLine) = fnBuildSide(ds, 3, 4, 5, decT2)

        ' For the P & L, the side with the smaller total gets a balancing line so both totals
        ' agree. For example, expenditure 800 and income 1000 adds Net Profit 200 to the
        ' expenditure side, and both totals print 1000; equal totals add nothing.
        If blnPnl Then
            If decT2 > decT1 Then
                lst1.Add(fnLine("Net Profit", 0, decT2 - decT1))
                decT1 = decT2
            ElseIf decT1 > decT2 Then
                lst2.Add(fnLine("Net Loss", 0, decT1 - decT2))
                decT2 = decT1
            End If
        End If

        For i As Integer = 0 To Math.Max(lst1.Count, lst2.Count) - 1
            If i < lst1.Count Then prcWriteLine(sh, r, 0, lst1(i))
            If i < lst2.Count Then prcWriteLine(sh, r, 3, lst2(i))
            r += 1
        Next

        ' One blank row separates the lines from the totals, and the signature block starts two
        ' rows below, with the auditor part at column 3 so it sits under the second side.
        r += 1
        prcCell(sh, r, 0, "Total", stTotal)
        prcCell(sh, r, 1, "", stTotal)
        prcNum(sh, r, 2, decT1, stTotalAmt)
        prcCell(sh, r, 3, "Total", stTotal)
        prcCell(sh, r, 4, "", stTotal)
        prcNum(sh, r, 5, decT2, stTotalAmt)
        r += 2

        prcSignatureBlock(sh, dtCo, r, 3)

    End Sub

    ''' <summary>
    ''' Builds a line that always carries an amount; a zero amount still shows as a blank cell,
    ''' because prcNum writes zero as empty text.
    ''' </summary>
    Private Function fnLine(ByVal strText As String, ByVal intLevel As Integer,
                            ByVal decAmt As Decimal) As clsLine

        Dim o As New clsLine()
        o.Text = strText
        o.Level = intLevel
        o.Amount = decAmt
        o.HasAmount = True
        Return o

    End Function

    ''' <summary>
    ''' Level sets indent, style and amount column: heads (0) and groups (1) put their amount two
    ''' columns right of the text and accounts (2) one column right, so account figures sit in an
    ''' inner column and group totals in the outer one. Any other level, as used for schedule
    ''' references, prints indented text only.
    ''' </summary>
    Private Sub prcWriteLine(ByVal sh As ISheet, ByVal r As Integer, ByVal intCol As Integer,
                             ByVal o As clsLine)

        Select Case o.Level
            Case 0
                prcCell(sh, r, intCol, o.Text, stHead)
                If o.HasAmount Then prcNum(sh, r, intCol + 2, o.Amount, stHeadAmt)
            Case 1
                prcCell(sh, r, intCol, "   " & o.Text, stGroup)
                If o.HasAmount Then prcNum(sh, r, intCol + 2, o.Amount, stGroupAmt)
            Case 2
                prcCell(sh, r, intCol, "      " & o.Text, stAccount)
                If o.HasAmount Then prcNum(sh, r, intCol + 1, o.Amount, stAmt)
            Case Else
                prcCell(sh, r, intCol, "   " & o.Text, stPlain)
        End Select

    End Sub

    ''' <summary>
    ''' Walks the head, group and account tables for one side and returns its lines in display
    ''' order. decTotal is the sum of the head amounts only, so group and account figures are shown
    ''' but never added a second time. If the dataset has no table at iAcc, the result is empty and
    ''' the total is zero.
    ''' </summary>
    Private Function fnBuildSide(ByVal ds As DataSet, ByVal iHead As Integer,
                                 ByVal iGroup As Integer, ByVal iAcc As Integer,
                                 ByRef decTotal As Decimal) As List(Of clsLine)

        Dim lst As New List(Of clsLine)()
        decTotal = 0

        If ds.Tables.Count <= iAcc Then Return lst

        Dim dtHead As DataTable = ds.Tables(iHead)
        Dim dtGroup As DataTable = ds.Tables(iGroup)
        Dim dtAcc As DataTable = ds.Tables(iAcc)

        ' Heads appear in the order first seen in the head table; a head with a zero total and no
        ' groups is left out.
        For Each strBst As String In fnDistinctInOrder(dtHead, "BSTHead")
            Dim decBst As Decimal = fnPairedTotal(dtHead, "BSTHead", strBst, Nothing, Nothing)
            Dim lstG As List(Of DataRow) = fnPairRows(dtGroup, strBst)
            If decBst = 0 AndAlso lstG.Count = 0 Then Continue For

            lst.Add(fnLine(strBst, 0, decBst))
            decTotal += decBst

            For Each drG As DataRow In lstG
                Dim strG As String = fnStr(drG, "GroupHead")
                Dim decG As Decimal = fnPairedTotal(dtGroup, "BSTHead", strBst,
                                                    "GroupHead", strG)
                lst.Add(fnLine(strG, 1, decG))

                Dim strLetter As String
                ' A scheduled group shows a reference to its letter instead of its accounts, which
                ' are listed on the Schedules sheet.
                If dicSchLetter.TryGetValue(strBst & "|" & strG, strLetter) Then
                    Dim oRef As clsLine = New clsLine()
                    oRef.Text = "(As per Schedule """ & strLetter & """)"
                    oRef.Level = 3
                    lst.Add(oRef)
                    Continue For
                End If

                ' Names go through fnQ so that a single quote in a head or group name does not
                ' break the Select filter.
                Dim drsLeaves() As DataRow = dtAcc.Select("[BSTHead] = '" & fnQ(strBst) &
                    "' AND [GroupHead] = '" & fnQ(strG) & "'")
                For Each drL As DataRow In drsLeaves
                    lst.Add(fnLine(fnStr(drL, "Ac_Name"), 2, fnSigned(drL)))
                Next
            Next
        Next

        Return lst

    End Function

    ''' <summary>
    ''' Gives a row's Amt a sign by comparing its Type with the natural side implied by fatypeid: 1
    ''' and 5 are natural credit, 2 and 6 natural debit. A balance on its natural side is positive
    ''' and one on the opposite side negative. For example, fatypeid 2 with Type CR and Amt 500
    ''' returns -500, while Type DR would return 500. A zero amount, a Type other than DR or CR, or
    ''' any other fatypeid returns Amt unchanged.
    ''' </summary>
    Private Function fnSigned(ByVal dr As DataRow) As Decimal

        Dim decMag As Decimal = fnDec(dr, "Amt")
        If decMag = 0 Then Return 0

        Select Case UCase(Trim(fnStr(dr, "Type")))
            Case "DR", "CR"
            Case Else
                Return decMag
        End Select

        Dim strNatural As String
        ' A missing or unreadable fatypeid reads as 0 and falls through to Case Else.
        Select Case CInt(fnDec(dr, "fatypeid"))
            Case 1, 5
                strNatural = "CR"
            Case 2, 6
                strNatural = "DR"
            Case Else
                Return decMag
        End Select

        If UCase(Trim(fnStr(dr, "Type"))) = strNatural Then Return decMag
        Return -decMag

    End Function

    ''' <summary>
    ''' Gives the amount for a head (one filter column) or for a head and group pair (two columns,
    ''' when strCol2 is given). If the table has a display column and a matching row leaves it
    ''' blank, that row's signed amount is returned on its own as the ready total; otherwise all
    ''' matching rows are summed. No match gives 0.
    ''' </summary>
    Private Function fnPairedTotal(ByVal dt As DataTable, ByVal strCol1 As String,
                                   ByVal strVal1 As String, ByVal strCol2 As String,
                                   ByVal strVal2 As String) As Decimal

        Dim strFilter As String = "[" & strCol1 & "] = '" & fnQ(strVal1) & "'"
        If strCol2 IsNot Nothing Then
            strFilter += " AND [" & strCol2 & "] = '" & fnQ(strVal2) & "'"
        End If

        Dim drs() As DataRow = dt.Select(strFilter)
        If drs.Length = 0 Then Return 0

        Dim strDisp As String = fnDisplayColumn(dt)
        If strDisp <> "" Then
            For Each dr As DataRow In drs
                If Trim(fnStr(dr, strDisp)) = "" Then Return fnSigned(dr)
            Next
        End If

        Dim decTot As Decimal = 0
        For Each dr As DataRow In drs
            decTot += fnSigned(dr)
        Next
        Return decTot

    End Function

    ''' <summary>
    ''' Returns the first column whose name starts with DISP in any case, or an empty string when
    ''' there is none, which turns off the blank-display shortcut in fnPairedTotal.
    ''' </summary>
    Private Function fnDisplayColumn(ByVal dt As DataTable) As String

        For Each col As DataColumn In dt.Columns
            If col.ColumnName.ToUpper.StartsWith("DISP") Then
                Return col.ColumnName
            End If
        Next
        Return ""

    End Function

    ''' <summary>
    ''' Keeps the first row for each GroupHead under the given head, in table order, so each group
    ''' is listed once even when the group table repeats it.
    ''' </summary>
    Private Function fnPairRows(ByVal dt As DataTable, ByVal strBst As String) As List(Of DataRow)

        Dim lst As New List(Of DataRow)()
        Dim lstSeen As New List(Of String)()
        Dim drs() As DataRow = dt.Select("[BSTHead] = '" & fnQ(strBst) & "'")
        For Each dr As DataRow In drs
            Dim strG As String = fnStr(dr, "GroupHead")
            If lstSeen.Contains(strG) Then Continue For
            lstSeen.Add(strG)
            lst.Add(dr)
        Next
        Return lst

    End Function

    ''' <summary>
    ''' Returns the distinct values of one column in first-seen order; values are trimmed by fnStr,
    ''' and missing or null values collapse into a single empty entry.
    ''' </summary>
    Private Function fnDistinctInOrder(ByVal dt As DataTable,
                                       ByVal strCol As String) As List(Of String)

        Dim lst As New List(Of String)()
        For Each dr As DataRow In dt.Rows
            Dim str As String = fnStr(dr, strCol)
            If Not lst.Contains(str) Then lst.Add(str)
        Next
        Return lst

    End Function

    ''' <summary>
    ''' Builds a two-column capital statement. For each head in table 0 it prints the head total
    ''' from fnPairedTotal, then each account in table 1 under that head. A dataset with fewer than
    ''' two tables gets only a note and the signature block.
    ''' </summary>
    Private Sub prcSheetCapital(ByVal ds As DataSet, ByVal dtCo As DataTable)

        Dim sh As ISheet = wb.CreateSheet("Capital Ac")

        Dim r As Integer = prcSheetHeader(sh, dtCo,
                                          "STATEMENT OF CAPITAL AS AT " &
                                          UCase(dtEndDate.ToString("dd MMMM yyyy")), 2)
        sh.SetColumnWidth(0, 52 * 256)
        sh.SetColumnWidth(1, 18 * 256)

        If ds Is Nothing OrElse ds.Tables.Count < 2 Then
            prcCell(sh, r, 0, "The Statement of Capital could not be read for this company.", stAccount)
            prcSignatureBlock(sh, dtCo, r + 2, 2)
            Exit Sub
        End If

        prcCell(sh, r, 0, "Particulars", stColHead)
        prcCell(sh, r, 1, "Amount", stColHeadRight)
        r += 1

        Dim dtMain As DataTable = ds.Tables(0)
        Dim dtAcc As DataTable = ds.Tables(1)

        For Each strBst As String In fnDistinctInOrder(dtMain, "BSTHead")
            Dim decBst As Decimal = fnPairedTotal(dtMain, "BSTHead", strBst, Nothing, Nothing)
            Dim drsLeaves() As DataRow = dtAcc.Select("[BSTHead] = '" & fnQ(strBst) & "'")

            If decBst = 0 AndAlso drsLeaves.Length = 0 Then Continue For

            prcCell(sh, r, 0, strBst, stHead)
            prcNum(sh, r, 1, decBst, stHeadAmt)
            r += 1

            For Each drL As DataRow In drsLeaves
                prcCell(sh, r, 0, "   " & fnStr(drL, "Ac_Name"), stAccount)
                prcNum(sh, r, 1, fnSigned(drL), stAmt)
                r += 1
            Next
        Next

        ' The closing figure comes from the first row of the last table and is printed only when
        ' that table has rows and an Amt column.
        Dim dtClose As DataTable = ds.Tables(ds.Tables.Count - 1)
        If dtClose.Rows.Count > 0 AndAlso dtClose.Columns.Contains("Amt") Then
            r += 1
            prcCell(sh, r, 0, "CLOSING BALANCE", stTotal)
            prcNum(sh, r, 1, fnSigned(dtClose.Rows(0)), stTotalAmt)
            r += 1
        End If

        prcSignatureBlock(sh, dtCo, r + 2, 2)

    End Sub

    ''' <summary>
    ''' Lists each lettered group's accounts in lstSchedules order, reading account rows from both
    ''' account tables (2 and 5) of the dataset the entry came from. Each schedule ends with a total
    ''' row that has a blank label and the sum of the signed amounts.
    ''' </summary>
    Private Sub prcSheetSchedules(ByVal dsBls As DataSet, ByVal dsPnl As DataSet,
                                  ByVal dsFA As DataSet, ByVal dtCo As DataTable)

        Dim sh As ISheet = wb.CreateSheet("Schedules")

        Dim r As Integer = prcSheetHeader(sh, dtCo, "SCHEDULES FORMING PART OF THE ACCOUNTS", 2)
        sh.SetColumnWidth(0, 52 * 256)
        sh.SetColumnWidth(1, 18 * 256)

        ' lstSchedules is empty when no group row was flagged, so the sheet explains how to flag
        ' one instead of staying blank.
        If lstSchedules.Count = 0 Then
            prcCell(sh, r, 0, "No group is ticked as a schedule in Group Master, so there is nothing to list here.", stAccount)
            prcCell(sh, r + 1, 0, "Tick 'Is Schedule' against a group to have its accounts shown on this sheet.", stAccount)
            prcSignatureBlock(sh, dtCo, r + 4, 2)
            Exit Sub
        End If

        prcCell(sh, r, 0, "Particulars", stColHead)
        prcCell(sh, r, 1, "Amount", stColHeadRight)
        r += 1

        Dim lstFABlocks As List(Of String) = fnFixedAssetBlockNames(dsFA)

        For Each a In lstSchedules
            Dim strLetter As String = a(0)
            Dim strBst As String = a(1)
            Dim strG As String = a(2)

            Dim ds As DataSet = dsBls
            If a(3) = "PL" Then ds = dsPnl
            ' An entry whose dataset is missing is skipped, heading included.
            If ds Is Nothing Then Continue For

            prcCell(sh, r, 0, "Schedule """ & strLetter & """ - " & strG, stHead)
            r += 1

            Dim decSch As Decimal = 0
            Dim intRows As Integer = 0
            For Each intTbl As Integer In New Integer() {2, 5}
                If ds.Tables.Count <= intTbl Then Continue For
                Dim drs() As DataRow = ds.Tables(intTbl).Select("[BSTHead] = '" &
                    fnQ(strBst) & "' AND [GroupHead] = '" & fnQ(strG) & "'")
                For Each dr As DataRow In drs
                    Dim decAmt As Decimal = fnSigned(dr)
                    prcCell(sh, r, 0, fnStr(dr, "Ac_Name"), stAccount)
                    prcNum(sh, r, 1, decAmt, stAmt)
                    decSch += decAmt
                    intRows += 1
                    r += 1
                Next
            Next
            ' With no account rows, a note takes the place of the list, and the total below then
            ' shows blank because zero is written as empty text.
            If intRows = 0 Then
                prcCell(sh, r, 0, "No account under this group carries a balance in this year.", stPlain)
                r += 1
            End If

            prcCell(sh, r, 0, "", stTotal)
            prcNum(sh, r, 1, decSch, stTotalAmt)
            r += 1

            ' Group names are matched against block names in upper case, so a schedule whose group
            ' shares a name with a fixed asset block points to the Fixed Asset Schedule sheet.
            If lstFABlocks.Contains(strG.ToUpper) Then
                prcCell(sh, r, 0, "Refer the Fixed Asset Schedule sheet for the block-wise depreciation working.", stPlain)
                r += 1
            End If
            r += 1
        Next

        prcSignatureBlock(sh, dtCo, r + 1, 2)

    End Sub

    ''' <summary>
    ''' Returns the upper-case, distinct, non-blank BlockName values from the first fixed asset
    ''' table, or an empty list when the data or the column is missing.
    ''' </summary>
    Private Function fnFixedAssetBlockNames(ByVal dsFA As DataSet) As List(Of String)

        Dim lst As New List(Of String)()
        If dsFA Is Nothing OrElse dsFA.Tables.Count = 0 Then Return lst

        Dim dt As DataTable = dsFA.Tables(0)
        If Not dt.Columns.Contains("BlockName") Then Return lst

        For Each dr As DataRow In dt.Rows
            Dim str As String = fnStr(dr, "BlockName").ToUpper()
            If str <> "" AndAlso Not lst.Contains(str) Then lst.Add(str)
        Next
        Return lst

    End Function

    ''' <summary>
    ''' Builds a three-level trial balance from tables 0 (heads), 1 (groups) and 2 (accounts), each
    ''' line with its own debit and credit amounts. The grand totals add only head-level rows, so
    ''' group and account figures are not counted twice.
    ''' </summary>
    Private Sub prcSheetTrialBalance(ByVal ds As DataSet, ByVal dtCo As DataTable)

        Dim sh As ISheet = wb.CreateSheet("Trial Balance")

        Dim r As Integer = prcSheetHeader(sh, dtCo,
                                          "TRIAL BALANCE AS AT " &
                                          UCase(dtEndDate.ToString("dd MMMM yyyy")), 3)
        sh.SetColumnWidth(0, 52 * 256)
        sh.SetColumnWidth(1, 18 * 256)
        sh.SetColumnWidth(2, 18 * 256)

        ' A dataset with fewer than three tables gets only a note and the signature block.
        If ds Is Nothing OrElse ds.Tables.Count < 3 Then
            prcCell(sh, r, 0, "The trial balance could not be read for this company.", stAccount)
            prcSignatureBlock(sh, dtCo, r + 2, 2)
            Exit Sub
        End If

        prcCell(sh, r, 0, "Particulars", stColHead)
        prcCell(sh, r, 1, "Debit Amount", stColHeadRight)
        prcCell(sh, r, 2, "Credit Amount", stColHeadRight)
        r += 1

        Dim dtMain As DataTable = ds.Tables(0)
        Dim dtGroup As DataTable = ds.Tables(1)
        Dim dtAcc As DataTable = ds.Tables(2)

        Dim decDr As Decimal = 0
        Dim decCr As Decimal = 0

        For Each drM As DataRow In dtMain.Rows
            Dim strBst As String = fnStr(drM, "BSTHead")

            prcCell(sh, r, 0, strBst, stHead)
            prcNum(sh, r, 1, fnDec(drM, "DAmt"), stHeadAmt)
            prcNum(sh, r, 2, fnDec(drM, "CAmt"), stHeadAmt)
            r += 1

            Dim drsG() As DataRow = dtGroup.Select("[BSTHead] = '" & fnQ(strBst) & "'")
            For Each drG As DataRow In drsG
                Dim strG As String = fnStr(drG, "GroupHead")

                prcCell(sh, r, 0, "  " & strG, stGroup)
                prcNum(sh, r, 1, fnDec(drG, "DAmt"), stGroupAmt)
                prcNum(sh, r, 2, fnDec(drG, "CAmt"), stGroupAmt)
                r += 1

                Dim drsA() As DataRow = dtAcc.Select("[BSTHead] = '" & fnQ(strBst) &
                    "' AND [GroupHead] = '" & fnQ(strG) & "'")
                For Each drA As DataRow In drsA
                    prcCell(sh, r, 0, "    " & fnStr(drA, "AC_Name"), stAccount)
                    prcNum(sh, r, 1, fnDec(drA, "DAmt"), stAmt)
                    prcNum(sh, r, 2, fnDec(drA, "CAmt"), stAmt)
                    r += 1
                Next
            Next

            decDr += fnDec(drM, "DAmt")
            decCr += fnDec(drM, "CAmt")
        Next

        prcCell(sh, r, 0, "Total", stTotal)
        prcNum(sh, r, 1, decDr, stTotalAmt)
        prcNum(sh, r, 2, decCr, stTotalAmt)
        r += 2

        prcSignatureBlock(sh, dtCo, r, 2)

    End Sub

    ''' <summary>
    ''' Builds the block-wise fixed asset schedule from table 0. Each block gets a heading, its
    ''' accounts and a subtotal of the nine amount columns, and the subtotals also feed a grand
    ''' total.
    ''' </summary>
    Private Sub prcSheetFixedAssets(ByVal ds As DataSet, ByVal dtCo As DataTable)

        Dim sh As ISheet = wb.CreateSheet("Fixed Asset Schedule")

        Dim r As Integer = prcSheetHeader(sh, dtCo,
                                          "FIXED ASSET SCHEDULE (INCOME TAX ACT, WDV BLOCK METHOD) FOR THE YEAR ENDED " &
                                          UCase(dtEndDate.ToString("dd MMMM yyyy")), 11)
        sh.SetColumnWidth(0, 40 * 256)
        sh.SetColumnWidth(1, 8 * 256)
        For i As Integer = 2 To 10
            sh.SetColumnWidth(i, 16 * 256)
        Next

        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
            prcCell(sh, r, 0, "No fixed asset account was found for this company.", stAccount)
            prcCell(sh, r + 1, 0, "A fixed asset account is one whose group has 'Belongs To' set to Fixed Assets.", stAccount)
            prcSignatureBlock(sh, dtCo, r + 4, 2)
            Exit Sub
        End If

        Dim dtMain As DataTable = ds.Tables(0)

        prcCell(sh, r, 0, "Particulars", stColHead)
        prcCell(sh, r, 1, "Rate %", stColHeadRight)
        prcCell(sh, r, 2, "Opening WDV", stColHeadRight)
        prcCell(sh, r, 3, "Additions up to " & fnCutoffText(dtMain), stColHeadRight)
        prcCell(sh, r, 4, "Additions after " & fnCutoffText(dtMain), stColHeadRight)
        prcCell(sh, r, 5, "Deductions", stColHeadRight)
        prcCell(sh, r, 6, "Total", stColHeadRight)
        prcCell(sh, r, 7, "Depreciation (IT Act)", stColHeadRight)
        prcCell(sh, r, 8, "Closing WDV (IT Act)", stColHeadRight)
        prcCell(sh, r, 9, "Depreciation Posted", stColHeadRight)
        prcCell(sh, r, 10, "Closing (as per books)", stColHeadRight)
        r += 1

        ' decGrand(8) declares nine elements, indices 0 to 8, one per amount column written to
        ' sheet columns 2 to 10.
        Dim decGrand(8) As Decimal

        For Each strBlock As String In fnDistinctInOrder(dtMain, "BlockName")
            prcCell(sh, r, 0, strBlock, stHead)
            r += 1

            Dim decSub(8) As Decimal
            For Each drA As DataRow In dtMain.Select("[BlockName] = '" & fnQ(strBlock) & "'")
                ' The order here fixes where each value lands: index k goes to column 2 + k,
                ' matching the headers above.
                Dim a() As Decimal = { _
                    fnDec(drA, "OpeningWDV"), fnDec(drA, "AddFirstHalf"), fnDec(drA, "AddSecondHalf"), _
                    fnDec(drA, "Deduction"), fnDec(drA, "Total"), fnDec(drA, "DepComputed"), _
                    fnDec(drA, "ClosingWDV"), fnDec(drA, "DepPosted"), fnDec(drA, "LedgerClosing")}

                ' An account whose nine amounts are all zero is skipped; a rate alone does not
                ' keep it on the sheet.
                Dim blnAny As Boolean = False
                For k As Integer = 0 To 8
                    If a(k) <> 0 Then blnAny = True
                Next
                If Not blnAny Then Continue For

                prcCell(sh, r, 0, "   " & fnStr(drA, "AC_Name"), stAccount)
                prcNum(sh, r, 1, fnDec(drA, "Rate"), stRate)
                For k As Integer = 0 To 8
                    prcNum(sh, r, 2 + k, a(k), stAmt)
                    decSub(k) += a(k)
                Next
                r += 1
            Next

            prcCell(sh, r, 0, "   Total - " & strBlock, stTotal)
            For k As Integer = 0 To 8
                prcNum(sh, r, 2 + k, decSub(k), stTotalAmt)
                decGrand(k) += decSub(k)
            Next
            r += 2
        Next

        ' The grand total appears only when there is more than one block, since with one block it
        ' would repeat that block's subtotal.
        If fnDistinctInOrder(dtMain, "BlockName").Count > 1 Then
            prcCell(sh, r, 0, "GRAND TOTAL", stTotal)
            For k As Integer = 0 To 8
                prcNum(sh, r, 2 + k, decGrand(k), stTotalAmt)
            Next
            r += 2
        End If

        ' The note uses the same cutoff text as the column headers.
        prcCell(sh, r, 0, "Depreciation (IT Act) is computed at the full rate on the opening written down value and on", stPlain)
        r += 1
        prcCell(sh, r, 0, "additions made up to " & fnCutoffText(dtMain) & ", and at half the rate on additions made after that date.", stPlain)
        r += 1
        prcCell(sh, r, 0, "Depreciation Posted is what the daybook actually carries, so Closing (as per books) is the figure", stPlain)
        r += 1
        prcCell(sh, r, 0, "that agrees with the ledger and the Balance Sheet.  Where the two depreciation columns differ the", stPlain)
        r += 1
        prcCell(sh, r, 0, "difference is listed on the Exceptions sheet.  Nothing on this sheet is posted to the books.", stPlain)
        r += 2

        prcSignatureBlock(sh, dtCo, r, 2)

    End Sub

    ''' <summary>
    ''' Reads HalfYearCutoff from the first row as a yyyymmdd number and formats it; missing rows, a
    ''' missing column or a value rejected by fnFromYmd fall back to the fixed text 30 September.
    ''' </summary>
    Private Function fnCutoffText(ByVal dt As DataTable) As String

        If dt.Rows.Count = 0 OrElse Not dt.Columns.Contains("HalfYearCutoff") Then Return "30 September"
        Dim d As Date = fnFromYmd(fnDec(dt.Rows(0), "HalfYearCutoff"))
        ' fnFromYmd returns Nothing on rejection, which compares equal to the default Date.
        If d = Nothing Then Return "30 September"
        Return d.ToString("dd MMMM yyyy")

    End Function

    ''' <summary>
    ''' Writes table 0 of the exceptions dataset as one row per finding with three amount columns.
    ''' Unlike the other sheets, this one adds no signature block.
    ''' </summary>
    Private Sub prcSheetExceptions(ByVal ds As DataSet, ByVal dtCo As DataTable)

        Dim sh As ISheet = wb.CreateSheet("Exceptions")

        Dim r As Integer = prcSheetHeader(sh, dtCo, "EXCEPTIONS", 6)
        sh.SetColumnWidth(0, 10 * 256)
        sh.SetColumnWidth(1, 24 * 256)
        sh.SetColumnWidth(2, 34 * 256)
        sh.SetColumnWidth(3, 60 * 256)
        sh.SetColumnWidth(4, 16 * 256)
        sh.SetColumnWidth(5, 16 * 256)
        sh.SetColumnWidth(6, 16 * 256)

        If ds Is Nothing OrElse ds.Tables.Count = 0 Then
            prcCell(sh, r, 0, "The exception checks could not be run.", stAccount)
            Exit Sub
        End If

        Dim dt As DataTable = ds.Tables(0)
        If dt.Rows.Count = 0 Then
            prcCell(sh, r, 0, "No exceptions.  Every check passed.", stPlainBold)
            Exit Sub
        End If

        prcCell(sh, r, 0, "Severity", stColHead)
        prcCell(sh, r, 1, "Category", stColHead)
        prcCell(sh, r, 2, "Item", stColHead)
        prcCell(sh, r, 3, "Detail", stColHead)
        prcCell(sh, r, 4, "Amount 1", stColHeadRight)
        prcCell(sh, r, 5, "Amount 2", stColHeadRight)
        prcCell(sh, r, 6, "Difference", stColHeadRight)
        r += 1

        For Each dr As DataRow In dt.Rows
            Dim strSev As String = fnStr(dr, "Severity")
            Dim st As ICellStyle = stWarn
            ' Only the exact text ERROR gets the red style; every other severity, including a
            ' lower-case error, uses the bold warning style.
            If strSev = "ERROR" Then st = stError

            prcCell(sh, r, 0, strSev, st)
            prcCell(sh, r, 1, fnStr(dr, "Category"), stAccount)
            prcCell(sh, r, 2, fnStr(dr, "ItemName"), stAccount)
            prcCell(sh, r, 3, fnStr(dr, "Detail"), stAccount)
            prcNum(sh, r, 4, fnDec(dr, "Amount1"), stAmt)
            prcNum(sh, r, 5, fnDec(dr, "Amount2"), stAmt)
            prcNum(sh, r, 6, fnDec(dr, "Difference"), stAmt)
            r += 1
        Next

        r += 1
        prcCell(sh, r, 0, "These are advisory.  No entry has been posted and no figure elsewhere in this workbook has been adjusted.", stPlain)

    End Sub

    ''' <summary>
    ''' Puts the company name in row 0 and the title in row 1, each merged across intCols columns
    ''' but never fewer than two, and returns 3 as the first free row, leaving row 2 as a gap.
    ''' </summary>
    Private Function prcSheetHeader(ByVal sh As ISheet, ByVal dtCo As DataTable,
                                    ByVal strTitle As String, ByVal intCols As Integer) As Integer

        Dim intLast As Integer = Math.Max(intCols - 1, 1)

        prcCell(sh, 0, 0, fnCo(dtCo, "CO_Name"), stTitle)
        sh.AddMergedRegion(New CellRangeAddress(0, 0, 0, intLast))

        prcCell(sh, 1, 0, strTitle, stSubTitle)
        sh.AddMergedRegion(New CellRangeAddress(1, 1, 0, intLast))

        Return 3

    End Function

    ''' <summary>
    ''' Places the company signatory at column 0 and the auditor details at intAuditorCol, starting
    ''' at row r. The FRN, membership number and UDIN lines appear only when their field is
    ''' non-blank, so the block's height varies and the Place and Date lines move up when those
    ''' fields are missing. The Date line is left empty to be filled in by hand.
    ''' </summary>
    Private Sub prcSignatureBlock(ByVal sh As ISheet, ByVal dtCo As DataTable,
                                  ByVal r As Integer, Optional ByVal intAuditorCol As Integer = 2)

        Dim iR As Integer = r
        Dim iC As Integer = intAuditorCol

        prcCell(sh, iR, 0, "For " & fnCo(dtCo, "CO_Name"), stPlainBold)
        prcCell(sh, iR, iC, "For " & fnCo(dtCo, "CO_Auditor_Name"), stPlainBold)
        iR += 1
        prcCell(sh, iR, iC, fnCo(dtCo, "CO_CA_FirmStatus"), stPlain)
        iR += 1
        If fnCo(dtCo, "CO_CA_FRN") <> "" Then
            prcCell(sh, iR, iC, "F.R.N. : " & fnCo(dtCo, "CO_CA_FRN"), stPlain)
            iR += 1
        End If

        ' Two blank rows leave room for signatures.
        iR += 2
        prcCell(sh, iR, 0, fnCo(dtCo, "TDSPerson"), stPlainBold)
        prcCell(sh, iR, iC, fnCo(dtCo, "CO_CA_SignName"), stPlainBold)
        iR += 1
        prcCell(sh, iR, 0, fnBracket(fnCo(dtCo, "TDSDesig")), stPlain)
        prcCell(sh, iR, iC, fnBracket(fnCo(dtCo, "CO_CA_SignDesig")), stPlain)
        iR += 1
        If fnCo(dtCo, "CO_Auditor_Membership_No") <> "" Then
            prcCell(sh, iR, iC, "Membership No. - " & fnCo(dtCo, "CO_Auditor_Membership_No"), stPlain)
            iR += 1
        End If
        If fnCo(dtCo, "CO_CA_UDIN") <> "" Then
            prcCell(sh, iR, iC, "UDIN : " & fnCo(dtCo, "CO_CA_UDIN"), stPlain)
            iR += 1
        End If
        prcCell(sh, iR, iC, "Place : " & fnCo(dtCo, "Co_City"), stPlain)
        iR += 1
        prcCell(sh, iR, iC, "Date  : ", stPlain)

    End Sub

    ''' <summary>
    ''' Wraps a designation in brackets, or returns empty text so that an absent designation leaves
    ''' no stray ().
    ''' </summary>
    Private Function fnBracket(ByVal s As String) As String
        If Trim(s) = "" Then Return ""
        Return "(" & s & ")"
    End Function

    ''' <summary>
    ''' Writes text into a cell, creating the row and cell if needed and reusing them otherwise, so
    ''' a later write to the same spot overwrites the earlier one. Nothing is written as an empty
    ''' string, and a Nothing style leaves the cell's style unchanged.
    ''' </summary>
    Private Sub prcCell(ByVal sh As ISheet, ByVal r As Integer, ByVal c As Integer,
                        ByVal strValue As String, ByVal st As ICellStyle)

        Dim row As IRow = sh.GetRow(r)
        If row Is Nothing Then row = sh.CreateRow(r)
        Dim cel As ICell = row.GetCell(c)
        If cel Is Nothing Then cel = row.CreateCell(c)
        If strValue Is Nothing Then
            cel.SetCellValue("")
        Else
            cel.SetCellValue(strValue)
        End If
        If Not st Is Nothing Then cel.CellStyle = st

    End Sub

    ''' <summary>
    ''' Writes an amount as a number, except zero, which is written as empty text so that zero
    ''' figures show blank. The Decimal is converted to Double because the cell value setter takes a
    ''' Double.
    ''' </summary>
    Private Sub prcNum(ByVal sh As ISheet, ByVal r As Integer, ByVal c As Integer,
                       ByVal decValue As Decimal, ByVal st As ICellStyle)

        Dim row As IRow = sh.GetRow(r)
        If row Is Nothing Then row = sh.CreateRow(r)
        Dim cel As ICell = row.GetCell(c)
        If cel Is Nothing Then cel = row.CreateCell(c)
        If decValue = 0 Then
            cel.SetCellValue("")
        Else
            cel.SetCellValue(Convert.ToDouble(decValue))
        End If
        If Not st Is Nothing Then cel.CellStyle = st

    End Sub

    ''' <summary>
    ''' A Nothing row, an absent column or DBNull gives an empty string; any other value comes back
    ''' trimmed.
    ''' </summary>
    Private Function fnStr(ByVal dr As DataRow, ByVal strCol As String) As String
        If dr Is Nothing Then Return ""
        If Not dr.Table.Columns.Contains(strCol) Then Return ""
        If IsDBNull(dr(strCol)) Then Return ""
        Return Trim(CStr(dr(strCol)))
    End Function

    ''' <summary>
    ''' Reads a number through its text form and Decimal.TryParse under the current culture; a
    ''' Nothing row, an absent column, DBNull or unparsable text all give 0.
    ''' </summary>
    Private Function fnDec(ByVal dr As DataRow, ByVal strCol As String) As Decimal
        If dr Is Nothing Then Return 0
        If Not dr.Table.Columns.Contains(strCol) Then Return 0
        If IsDBNull(dr(strCol)) Then Return 0
        Dim d As Decimal
        If Decimal.TryParse(Convert.ToString(dr(strCol)), d) Then Return d
        Return 0
    End Function

    ''' <summary>
    ''' Company fields come from the first row only; with no company table, every field is blank.
    ''' </summary>
    Private Function fnCo(ByVal dtCo As DataTable, ByVal strCol As String) As String
        If dtCo Is Nothing OrElse dtCo.Rows.Count = 0 Then Return ""
        Return fnStr(dtCo.Rows(0), strCol)
    End Function

    ''' <summary>
    ''' Doubles single quotes for string literals in DataTable.Select filters, so Owner's Capital
    ''' becomes Owner''s Capital; Nothing becomes empty text.
    ''' </summary>
    Private Function fnQ(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Return Replace(s, "'", "''")
    End Function

    ''' <summary>
    ''' Packs a date as year * 10000 + month * 100 + day, the same yyyymmdd number that fnFromYmd
    ''' unpacks.
    ''' </summary>
    Private Function fnToYmd(ByVal dt As Date) As Decimal
        Return CDec(dt.Year * 10000 + dt.Month * 100 + dt.Day)
    End Function

    ''' <summary>
    ''' Unpacks a yyyymmdd number; a value below 19000101, or parts that form no real date such as
    ''' month 13, returns Nothing instead of throwing.
    ''' </summary>
    Private Function fnFromYmd(ByVal decYmd As Decimal) As Date
        Try
            Dim lYmd As Long = Convert.ToInt64(decYmd)
            If lYmd < 19000101 Then Return Nothing
            Return New Date(CInt(lYmd \ 10000), CInt(lYmd \ 100 Mod 100), CInt(lYmd Mod 100))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates every shared font and style on the current workbook, so it must run after wb is
    ''' created and before any sheet writer. Fonts are shared between styles, and each amount style
    ''' gets its own DataFormat lookup of the same format string.
    ''' </summary>
    Private Sub prcBuildStyles()

        Dim fB As IFont = wb.CreateFont()
        fB.IsBold = True

        Dim fBi As IFont = wb.CreateFont()
        fBi.IsBold = True
        fBi.FontHeightInPoints = 12

        Dim fP As IFont = wb.CreateFont()

        Dim fErr As IFont = wb.CreateFont()
        fErr.IsBold = True
        fErr.Color = IndexedColors.Red.Index

        ' Shows amounts with thousands separators and two decimals, and negatives in brackets
        ' without a minus sign: -1234.5 shows as (1,234.50).
        Dim strAmtFmt As String = "#,##0.00;(#,##0.00)"

        stTitle = wb.CreateCellStyle() : stTitle.SetFont(fBi)
        stTitle.Alignment = HorizontalAlignment.Center

        stSubTitle = wb.CreateCellStyle() : stSubTitle.SetFont(fB)
        stSubTitle.Alignment = HorizontalAlignment.Center

        stColHead = wb.CreateCellStyle() : stColHead.SetFont(fB)
        stColHead.FillForegroundColor = IndexedColors.Grey25Percent.Index
        stColHead.FillPattern = FillPattern.SolidForeground
        stColHead.BorderBottom = BorderStyle.Thin

        stColHeadRight = wb.CreateCellStyle() : stColHeadRight.SetFont(fB)
        stColHeadRight.FillForegroundColor = IndexedColors.Grey25Percent.Index
        stColHeadRight.FillPattern = FillPattern.SolidForeground
        stColHeadRight.BorderBottom = BorderStyle.Thin
        stColHeadRight.Alignment = HorizontalAlignment.Right

        stHead = wb.CreateCellStyle() : stHead.SetFont(fB)

        stHeadAmt = wb.CreateCellStyle() : stHeadAmt.SetFont(fB)
        stHeadAmt.DataFormat = wb.CreateDataFormat().GetFormat(strAmtFmt)
        stHeadAmt.Alignment = HorizontalAlignment.Right

        stGroup = wb.CreateCellStyle() : stGroup.SetFont(fB)

        stGroupAmt = wb.CreateCellStyle() : stGroupAmt.SetFont(fB)
        stGroupAmt.DataFormat = wb.CreateDataFormat().GetFormat(strAmtFmt)
        stGroupAmt.Alignment = HorizontalAlignment.Right

        stAccount = wb.CreateCellStyle() : stAccount.SetFont(fP)

        stAmt = wb.CreateCellStyle() : stAmt.SetFont(fP)
        stAmt.DataFormat = wb.CreateDataFormat().GetFormat(strAmtFmt)
        stAmt.Alignment = HorizontalAlignment.Right

        stTotal = wb.CreateCellStyle() : stTotal.SetFont(fB)
        stTotal.BorderTop = BorderStyle.Thin

        stTotalAmt = wb.CreateCellStyle() : stTotalAmt.SetFont(fB)
        stTotalAmt.DataFormat = wb.CreateDataFormat().GetFormat(strAmtFmt)
        stTotalAmt.Alignment = HorizontalAlignment.Right
        stTotalAmt.BorderTop = BorderStyle.Thin
        stTotalAmt.BorderBottom = BorderStyle.Double

        stRate = wb.CreateCellStyle() : stRate.SetFont(fP)
        ' Rates print with two decimals, without separators or brackets.
        stRate.DataFormat = wb.CreateDataFormat().GetFormat("0.00")
        stRate.Alignment = HorizontalAlignment.Right

        stPlain = wb.CreateCellStyle() : stPlain.SetFont(fP)
        stPlainBold = wb.CreateCellStyle() : stPlainBold.SetFont(fB)

        stError = wb.CreateCellStyle() : stError.SetFont(fErr)
        stWarn = wb.CreateCellStyle() : stWarn.SetFont(fB)

    End Sub

    ''' <summary>
    ''' One printed line of a statement side: Level 0 is a head, 1 a group, 2 an account and 3 a
    ''' text-only reference. HasAmount is set by fnLine and left False on reference lines, so
    ''' prcWriteLine prints no figure for them.
    ''' </summary>
    Private Class clsLine
        Public Text As String
        Public Level As Integer
        Public Amount As Decimal
        Public HasAmount As Boolean
    End Class

End Class
