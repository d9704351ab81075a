' Builds a headquarters-wise month cycle report of sale and transfer-out values in myform's
' MSHFlexGrid1. The date range comes from the arguments, from the company year range or from
' Sk_CallDateDialog. The months in that range and the districts with targets in them go to the
' Sk_ModCusparty selection dialog, whose grids and Text1 box are then read for the chosen months,
' districts, value type and cycle length. Each chosen month becomes a row with one summed value
' per district and a row total, while FinalArr sums the current cycle and FmtArr the whole report.
' Subtotal and grand total rows follow, then the run is written to the user log.
Imports ADODB

Partial Public Class PmsMGTReportNet4
Public Sub SK_MonthCycleSaleReport(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String)
    Dim sql As String
    Dim cmth1 As String
    Dim cmth2 As String
    Dim Colmn As Integer
    Dim li As Integer
    ' Holds one running total per report column for the whole report and is never reset, so it
    ' feeds the G TOTAL row.
    Dim FmtArr() As Object
    Dim X As Object
    Dim Cntr As Integer
    Dim Qty As Double
    Dim SaleQty As Double
    Dim TransQty As Double
    Dim totqty As Double
    Dim TmpCnt As Integer
    Dim TmpMnth As String
    Dim ColCntr As Integer
    ' Selects which sums fill a cell: 1 is sales only, 2 is transfer-outs only, 3 is both added
    ' together.
    Dim BudgetType As Integer
    ' Holds counts as text, used through Val and numeric comparison; it is reused first for
    ' checked months and then for checked districts.
    Dim VCondtn As String
    Dim valArr() As Object
    Dim AbsRowCnt As Integer
    Dim MnthCnt As Integer
    Dim MonthCheck As String
    Dim MTHCOND As String
    Dim Mm As String
    Dim Zz As Integer
    ' One recordset object is reused for every lookup and sum, so each Open below is paired with a
    ' Close before the next Open.
    Dim rsHQ As ADODB.Recordset
    Dim santh As Integer
    Dim sm As Integer
    Dim xi As Integer
    Dim santhrowcount As Integer
    Dim Hqt As String
    Dim i2 As Object
    ' Holds one running total per report column for the current cycle only; it is zeroed after
    ' each cycle subtotal row.
    Dim FinalArr() As Object
    Dim rsUseYearDate As ADODB.Recordset
    Dim yrFrm As Date
    Dim CnnSaleType As ADODB.Connection

    ' From here on a failing statement is skipped instead of raising, so a failed step leaves its
    ' variables at their prior values.
    On Error Resume Next
    Dim objErrLog As New clsPmsErrorLog
    ' The same connection serves the year lookup, the selection dialog and every report query;
    ' every Exit Sub below closes it first.
    CnnSaleType = New ADODB.Connection
    CnnSaleType.Open(constring)

    ' The form's grid is emptied before the range is resolved, so a cancelled run leaves no old
    ' figures on screen.
    myform.mshflexgrid1.rows = 0
    myform.mshflexgrid1.set_cols(0)

    ' cdt1 and cdt2 are declared outside this method and hold the working range from here on.
    cdt1 = cddt1
    cdt2 = cddt2
    ' Without the universal report date, a date that is not valid or reads as the bare time
    ' 12:00:00 AM counts as not supplied, and the company's yearfrom and yearto replace both ends.
    If UseReportDateUniv = False Then
        rsUseYearDate = New ADODB.Recordset
        sql = "SELECT yearfrom, yearto,prefix From company"
        rsUseYearDate.Open(sql, CnnSaleType, ADODB.CursorTypeEnum.adOpenStatic)
        If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
            ' Only the first row of the company table is read for the year range.
            cdt1 = rsUseYearDate.Fields("yearfrom").Value
            cdt1.AddDays(-1)
            cdt2 = rsUseYearDate.Fields("yearto").Value
            cdt1.AddDays(+1)
            yrFrm = rsUseYearDate.Fields("yearfrom").Value
            cdt1.AddDays(-1)
        Else
            cdt1 = cddt1
            cdt2 = cddt2
        End If
        rsUseYearDate.Close()
        ' The date dialog is always shown on this branch; a return value of 5 ends the report
        ' before any grid work.
        If Sk_CallDateDialog(constring, 0) = 5 Then
            CnnSaleType.Close()
            Exit Sub
        End If
    Else
        ' With the universal report date, the dialog appears only when either end of the range is
        ' missing.
        If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
            If Sk_CallDateDialog(constring, 0) = 5 Then
                CnnSaleType.Close()
                Exit Sub
            End If
        End If
    End If
    cmth1 = Format(cdt1, "MM/dd/yyyy")
    cmth2 = Format(cdt2, "MM/dd/yyyy")

    cddt1 = cdt1
    cddt2 = cdt2
    ' Both ends must be valid dates before any month list is built.
    If Not IsDate(cdt1) Then CnnSaleType.Close() : Exit Sub
    If Not IsDate(cdt2) Then CnnSaleType.Close() : Exit Sub

    myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.Size, Drawing.FontStyle.Bold)
    ' This caption is also the text written to the user log at the end, cut to 200 characters.
    myform.Label3.Text = "HQtr Wise Budget Planning From : " & Format(cdt1, "MMM yy") & " To " & Format(cdt2, "MMM yy")
    myform.Text = "||HQtr Wise Budget Planning||"

    With myform
        rsHQ = New ADODB.Recordset

        Dim BudgetMnth As String
        Dim TotLn As String
        Dim mdtBudget As Date
        Dim mdtBudgetEnd As Date
        ' Steps one day at a time from start to end and records each new month once. Because dates
        ' only move forward, comparing with the previous month is enough. Example: 15 Jan 24 to 10
        ' Mar 24 gives BudgetMnth 'Jan 24','Feb 24','Mar 24' and TotLn Jan 24,Feb 24,Mar 24.
        mdtBudget = cdt1
        mdtBudgetEnd = cdt2
        sm = 2
        MTHCOND = ""
        Do Until mdtBudget > mdtBudgetEnd
            TmpMnth = Format(mdtBudget, "MMM yy")
            If UCase(TmpMnth) <> UCase(MonthCheck) Then
                MonthCheck = Format(mdtBudget, "MMM yy")
                If BudgetMnth = "" Then
                    BudgetMnth = "'" & Format(mdtBudget, "MMM yy") & "'"
                Else
                    BudgetMnth = BudgetMnth & ",'" & Format(mdtBudget, "MMM yy") & "'"
                End If
                If TotLn = "" Then
                    TotLn = Format(mdtBudget, "MMM yy")
                Else
                    TotLn = TotLn & "," & Format(mdtBudget, "MMM yy")
                End If
            End If
            mdtBudget = DateAdd("d", 1, mdtBudget)
        Loop
        'Fetch Column Name 1st
        sql = ""
        ' Lists each district that has at least one target in the chosen months, matching the
        ' months as the same MMM YY text. This list is what the dialog offers as columns.
        sql = "Select Distinct District.Districtname As Hqr From Target INNER JOIN District On Target.Districtno = District.Districtno Where Format(Target.targetmonth,'MMM YY') In(" & BudgetMnth & ") order by District.Districtname "

        ' All eleven names are declared As String; they are the captions, widths and option lists
        ' passed to the dialog below.
        Dim xrelfld, xArythird, xRelSecnd, xrelThird, xwthqt1, xcolhdr1, xwthqt3, XCntn1, xColHdr2, xwthqt4, xrelthrd1 As String
        xrelfld = "Select HQtr"
        xArythird = "3000"
        xRelSecnd = "1"
        xrelThird = TotLn
        xcolhdr1 = "MONTH CYCLE"
        xwthqt1 = "1000"
        xwthqt3 = "1"
        ' The type options offered here are read back as rows 1 and 2 of MSHFlexGrid3 when
        ' BudgetType is chosen.
        XCntn1 = "|SL|DISTRIBUTION, TRANSFEROUT"

        xColHdr2 = "SELECT:"
        xwthqt4 = "2500"
        xrelthrd1 = "1"

        ' Presets the cycle length the dialog shows; whatever Text1 holds afterwards becomes
        ' budgLimit, so the default "03" gives three months per cycle.
        Sk_ModCusparty.SK_FrmCusparty.Text1.Text = "03"

        ' Receives the district query, the month list TotLn and the type options. Every grid read
        ' below is one this dialog fills, so it must run first.
        Sk_ModCusparty.Sk_LoadCusparty(sql, 0, xrelfld, xArythird, xRelSecnd, 1, CnnSaleType, 0, "MONTH CYCLE:", "", xrelThird, 1, xcolhdr1, xwthqt1, xwthqt3, 1, CnnSaleType, XCntn1, 1, xColHdr2, xwthqt4, xrelthrd1, 1, CnnSaleType, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A checked cbCheckReject ends the report without drawing anything.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then CnnSaleType.Close() : Exit Sub

        Dim budgLimit As Integer
        budgLimit = Val(Sk_ModCusparty.SK_FrmCusparty.Text1.Text)
        ' Row 1 alone gives 1, row 2 alone gives 2, and both rows or neither row gives 3. Example:
        ' only row 2 ticked leads to the else branch with row 2 = 1, so BudgetType is 2.
        If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1)) = 1 Then
            If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1)) = 1 Then
                BudgetType = 3
            Else
                BudgetType = 1
            End If
        Else
            If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1)) = 1 Then
                BudgetType = 2
            Else
                BudgetType = 3
            End If
        End If

        Dim dfcnt As Integer
        ' Counts the month rows whose column 1 holds 1, starting from row 0.
        For dfcnt = 0 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(dfcnt, 1)) = 1 Then
                VCondtn = Val(VCondtn) + 1
            End If
        Next
        ' Example: a dialog grid of 4 rows (header plus 3 months) gives AbsRowCnt 2, so valArr
        ' gets indexes 0 to 2.
        AbsRowCnt = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 2
        If AbsRowCnt < 0 Then AbsRowCnt = 0
        ' If any month is checked, only the checked months are reported. Otherwise every month row
        ' below the header is used, so valArr needs Rows - 1 slots (index 0 to Rows - 2).
        If VCondtn > 0 Then ReDim valArr(VCondtn - 1)
        If VCondtn = 0 Then ReDim valArr(AbsRowCnt)

        BudgetMnth = ""
        dfcnt = 0
        ' Row 0 is skipped as the header; each used row puts its trimmed column 2 month text into
        ' the next free valArr slot, in grid order.
        For ColCntr = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
            If VCondtn = 0 Or Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ColCntr, 1)) = 1 Then
                valArr(dfcnt) = LTrim(RTrim(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ColCntr, 2)))
                If BudgetMnth = "" Then
                    BudgetMnth = "'" & LTrim(RTrim(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ColCntr, 2))) & "'"
                Else
                    BudgetMnth = BudgetMnth & " , '" & LTrim(RTrim(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ColCntr, 2))) & "'"
                End If
                dfcnt = dfcnt + 1
            End If
        Next ColCntr

        'Check to See Party Codes are selected Or not
        VCondtn = "0"
        ' Counts the checked district rows, the same way the months were counted.
        For ColCntr = 0 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
            If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ColCntr, 1)) = 1 Then
                VCondtn = VCondtn + 1
            End If
        Next
        AbsRowCnt = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows

        If AbsRowCnt <= 0 Then AbsRowCnt = 0
        ' One slot is needed per district column plus one for TOTAL at the last index. Example: 3
        ' checked districts fill columns 1 to 3 with TOTAL in column 4, matching indexes 0 to 3 of
        ' ReDim(3).
        If VCondtn > 0 Then ReDim FinalArr(VCondtn) : ReDim FmtArr(VCondtn) Else ReDim FinalArr(AbsRowCnt) : ReDim FmtArr(AbsRowCnt)

        ' The grid is rebuilt from a single MONTH column, so each district column added next sits
        ' at index Cols before it is added.
        .MSHFlexGrid1.Clear()
        .MSHFlexGrid1.Rows = 1
        .MSHFlexGrid1.set_Cols(1)
        .MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH")
        .MSHFlexGrid1.set_ColWidth(0, 2000)
        .MSHFlexGrid1.set_ColAlignment(0, 1)
        .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        Cntr = 0
        ' Adds one column per chosen district, taking its header from the dialog's column 2. That
        ' header text is later used to look up the district number.
        For ColCntr = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If VCondtn = 0 Or Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ColCntr, 1)) = 1 Then
                FinalArr(Cntr) = 0
                FmtArr(Cntr) = 0

                Cntr = Cntr + 1
                Colmn = .MSHFlexGrid1.get_Cols
                .MSHFlexGrid1.set_Cols(Colmn + 1)
                .MSHFlexGrid1.set_TextMatrix(0, Colmn, Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ColCntr, 2))

                .MSHFlexGrid1.set_ColWidth(Colmn, 2000)
                .MSHFlexGrid1.set_ColAlignment(Colmn, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(Colmn, 1)
            End If
        Next ColCntr
        Colmn = .MSHFlexGrid1.get_Cols
        .MSHFlexGrid1.set_Cols(Colmn + 1)
        .MSHFlexGrid1.set_TextMatrix(0, Colmn, "TOTAL")
        .MSHFlexGrid1.set_ColAlignment(Colmn, 7)
        .MSHFlexGrid1.set_ColAlignmentFixed(Colmn, 1)
        ' When Colmn is 2 there is only one district column and the total would just repeat it, so
        ' that column is narrowed to width 1.
        If Colmn = 2 Then
            .MSHFlexGrid1.set_ColWidth(Colmn, 1)
        Else
            .MSHFlexGrid1.set_ColWidth(Colmn, 2000)
        End If

        ' li is the valArr index that closes the first cycle. Example: budgLimit 3 gives li 2, and
        ' later cycles close at indexes 5, 8 and so on.
        li = budgLimit - 1
        MnthCnt = 1

        If X = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        Dim chkmnth As Integer

        ' One pass per chosen month; santhrowcount counts these passes to decide later whether a
        ' grand total is shown.
        For Zz = LBound(valArr) To UBound(valArr)
            santhrowcount = Val(santhrowcount) + 1

            totqty = 0
            santh = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = santh + 1
            .MSHFlexGrid1.set_TextMatrix(santh, 0, UCase(valArr(Zz)))

            ' Columns 1 to Cols - 2 are districts; the last column is TOTAL and is filled after
            ' this loop.
            For xi = 1 To .MSHFlexGrid1.get_Cols - 2
                Mm = .MSHFlexGrid1.get_TextMatrix(0, xi)

                ' Turns the column header back into a district number, doubling any quote so the
                ' name stays inside the SQL string.
                rsHQ.Open("Select * From District Where districtname = '" & Replace(Mm, "'", "''") & "'", CnnSaleType, ADODB.CursorTypeEnum.adOpenStatic)

                If Not IsDBNull(rsHQ.Fields("Districtno").Value) Then
                    Hqt = rsHQ.Fields("Districtno").Value
                End If
                rsHQ.Close()
                If BudgetType = 1 Then
                    ' Sums quantity times rate less discount over sale lines whose party's
                    ' district, read through Val, matches the number and whose invoice month text
                    ' equals the row's month.
                    rsHQ.Open("Select Sum(Saledetail.Quantity * Saledetail.Rate  - Saledetail.discount) As Amount From Saledetail INNER JOIN (Sale INNER JOIN Party On Sale.Pcode = Party.Pcode) On Sale.Invno = Saledetail.Invno Where Val(Party.Partydistrict) = '" & Replace(Hqt, "'", "''") & "' And Format(Sale.Invdate,'MMM YY') = '" & Replace(valArr(Zz), "'", "''") & "'", CnnSaleType, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rsHQ.Fields("Amount").Value) Then
                        Qty = rsHQ.Fields("Amount").Value
                    Else
                        Qty = 0
                    End If
                    rsHQ.Close()
                ElseIf BudgetType = 2 Then
                    ' The same sum taken over transfer-out lines instead of sale lines.
                    rsHQ.Open("Select Sum(TransferOutdetail.Quantity * TransferOutdetail.Rate  - TransferOutdetail.discount) As Amount From TransferOutdetail INNER JOIN (TransferOut INNER JOIN Party On TransferOut.Pcode = Party.Pcode) On TransferOut.Invno = TransferOutdetail.Invno Where Val(Party.Partydistrict) = '" & Replace(Hqt, "'", "''") & "' And Format(TransferOut.Invdate,'MMM YY') = '" & Replace(valArr(Zz), "'", "''") & "'", CnnSaleType, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rsHQ.Fields("Amount").Value) Then
                        Qty = rsHQ.Fields("Amount").Value
                    Else
                        Qty = 0
                    End If
                    rsHQ.Close()
                ElseIf BudgetType = 3 Then
                    ' Type 3 runs both sums, sales then transfer-outs, and adds them.
                    rsHQ.Open("Select Sum(Saledetail.Quantity * Saledetail.Rate  - Saledetail.discount) As Amount From Saledetail INNER JOIN (Sale INNER JOIN Party On Sale.Pcode = Party.Pcode) On Sale.Invno = Saledetail.Invno Where Val(Party.Partydistrict) = '" & Replace(Hqt, "'", "''") & "' And Format(Sale.Invdate,'MMM YY') = '" & Replace(valArr(Zz), "'", "''") & "'", CnnSaleType, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rsHQ.Fields("Amount").Value) Then
                        SaleQty = rsHQ.Fields("Amount").Value
                    Else
                        SaleQty = 0
                    End If
                    rsHQ.Close()

                    rsHQ.Open("Select Sum(TransferOutdetail.Quantity * TransferOutdetail.Rate  - TransferOutdetail.discount) As Amount From TransferOutdetail INNER JOIN (TransferOut INNER JOIN Party On TransferOut.Pcode = Party.Pcode) On TransferOut.Invno = TransferOutdetail.Invno Where Val(Party.Partydistrict) = '" & Replace(Hqt, "'", "''") & "' And Format(TransferOut.Invdate,'MMM YY') = '" & Replace(valArr(Zz), "'", "''") & "'", CnnSaleType, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rsHQ.Fields("Amount").Value) Then
                        TransQty = rsHQ.Fields("Amount").Value
                    Else
                        TransQty = 0
                    End If
                    rsHQ.Close()
                    Qty = Val(SaleQty) + Val(TransQty)
                End If
                ' The totals re-read the formatted cell text, so row, cycle and grand totals add
                ' the two-decimal figures shown rather than the raw sums.
                .MSHFlexGrid1.set_TextMatrix(santh, xi, Format(Val(Qty), "########0.00"))

                totqty = Val(totqty) + Val(.MSHFlexGrid1.get_TextMatrix(santh, xi))
                FinalArr(xi - 1) = Val(FinalArr(xi - 1)) + Val(.MSHFlexGrid1.get_TextMatrix(santh, xi))
                FmtArr(xi - 1) = Val(FmtArr(xi - 1)) + Val(.MSHFlexGrid1.get_TextMatrix(santh, xi))
            Next
            ' The last column gets the row total, and its accumulator slot is Cols - 2, one past
            ' the last district slot.
            TmpCnt = .MSHFlexGrid1.get_Cols - 1
            .MSHFlexGrid1.set_TextMatrix(santh, TmpCnt, Format(Val(totqty), "########0.00"))
            FinalArr(TmpCnt - 1) = Val(FinalArr(TmpCnt - 1)) + Val(.MSHFlexGrid1.get_TextMatrix(santh, TmpCnt))
            FmtArr(TmpCnt - 1) = Val(FmtArr(TmpCnt - 1)) + Val(.MSHFlexGrid1.get_TextMatrix(santh, TmpCnt))

            TmpMnth = LCutting(valArr(Zz))
            ' Closes a cycle after every budgLimit months. Example: budgLimit 3 and 7 months give
            ' subtotals after indexes 2 and 5, and the seventh month is left to the block after
            ' the loop.
            If Zz = li Then
                santh = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = santh + 1

                ' Labels exist only for cycles 1 to 12; a higher MnthCnt leaves column 0 of the
                ' subtotal row empty.
                If MnthCnt = 1 Then
                    .MSHFlexGrid1.set_TextMatrix(santh, 0, "1ST CYCLE")
                End If
                If MnthCnt = 2 Then
                    .MSHFlexGrid1.set_TextMatrix(santh, 0, "2ND CYCLE")
                End If
                If MnthCnt = 3 Then
                    .MSHFlexGrid1.set_TextMatrix(santh, 0, "3RD CYCLE")
                End If
                If MnthCnt = 4 Then
                    .MSHFlexGrid1.set_TextMatrix(santh, 0, "4TH CYCLE")
                End If
                If MnthCnt = 5 Then
                    .MSHFlexGrid1.set_TextMatrix(santh, 0, "5TH CYCLE")
                End If
                If MnthCnt = 6 Then
                    .MSHFlexGrid1.set_TextMatrix(santh, 0, "6TH CYCLE")
                End If
                If MnthCnt = 7 Then
                    .MSHFlexGrid1.set_TextMatrix(santh, 0, "7TH CYCLE")
                End If
                If MnthCnt = 8 Then
                    .MSHFlexGrid1.set_TextMatrix(santh, 0, "8TH CYCLE")
                End If
                If MnthCnt = 9 Then
                    .MSHFlexGrid1.set_TextMatrix(santh, 0, "9TH CYCLE")
                End If
                If MnthCnt = 10 Then
                    .MSHFlexGrid1.set_TextMatrix(santh, 0, "10TH CYCLE")
                End If
                If MnthCnt = 11 Then
                    .MSHFlexGrid1.set_TextMatrix(santh, 0, "11TH CYCLE")
                End If
                If MnthCnt = 12 Then
                    .MSHFlexGrid1.set_TextMatrix(santh, 0, "12TH CYCLE")
                End If
                ' Fills every column, TOTAL included, from the current cycle's totals.
                For xi = 1 To .MSHFlexGrid1.get_Cols - 1
                    .MSHFlexGrid1.set_TextMatrix(santh, xi, Format(Val(FinalArr(xi - 1)), "########0.00"))
                Next
                ' Adds an empty spacer row after each subtotal.
                santh = .MSHFlexGrid1.Rows

                .MSHFlexGrid1.Rows = santh + 1

                ' Only the cycle totals are cleared; FmtArr keeps growing for the grand total.
                For i2 = LBound(FinalArr) To UBound(FinalArr)
                    FinalArr(i2) = 0
                Next i2
                li = li + budgLimit
                MnthCnt = MnthCnt + 1
                ' Records the spacer row index, so the block after the loop can tell whether month
                ' rows follow the last subtotal.
                chkmnth = santh
            End If

        Next Zz

        ' If month rows follow the last spacer, their partial cycle still needs a subtotal.
        ' Example: a spacer at row 9 (chkmnth 9) and one more month at row 10 give 10 > 9. With no
        ' cycle closed, chkmnth stays 0, so any month row qualifies.
        santh = .MSHFlexGrid1.Rows - 1
        If santh > chkmnth Then
            santh = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = santh + 1

            If MnthCnt = 1 Then
                .MSHFlexGrid1.set_TextMatrix(santh, 0, "1ST CYCLE")
            End If
            If MnthCnt = 2 Then
                .MSHFlexGrid1.set_TextMatrix(santh, 0, "2ND CYCLE")
            End If
            If MnthCnt = 3 Then
                .MSHFlexGrid1.set_TextMatrix(santh, 0, "3RD CYCLE")
            End If
            If MnthCnt = 4 Then
                .MSHFlexGrid1.set_TextMatrix(santh, 0, "4TH CYCLE")
            End If
            If MnthCnt = 5 Then
                .MSHFlexGrid1.set_TextMatrix(santh, 0, "5TH CYCLE")
            End If
            If MnthCnt = 6 Then
                .MSHFlexGrid1.set_TextMatrix(santh, 0, "6TH CYCLE")
            End If
            If MnthCnt = 7 Then
                .MSHFlexGrid1.set_TextMatrix(santh, 0, "7TH CYCLE")
            End If
            If MnthCnt = 8 Then
                .MSHFlexGrid1.set_TextMatrix(santh, 0, "8TH CYCLE")
            End If
            If MnthCnt = 9 Then
                .MSHFlexGrid1.set_TextMatrix(santh, 0, "9TH CYCLE")
            End If
            If MnthCnt = 10 Then
                .MSHFlexGrid1.set_TextMatrix(santh, 0, "10TH CYCLE")
            End If
            If MnthCnt = 11 Then
                .MSHFlexGrid1.set_TextMatrix(santh, 0, "11TH CYCLE")
            End If
            If MnthCnt = 12 Then
                .MSHFlexGrid1.set_TextMatrix(santh, 0, "12TH CYCLE")
            End If
            For xi = 1 To .MSHFlexGrid1.get_Cols - 1
                .MSHFlexGrid1.set_TextMatrix(santh, xi, Format(Val(FinalArr(xi - 1)), "########0.00"))
            Next
            santh = .MSHFlexGrid1.Rows

            .MSHFlexGrid1.Rows = santh + 1

            For i2 = LBound(FinalArr) To UBound(FinalArr)
                FinalArr(i2) = 0
            Next i2
        End If

        ' A grand total is shown only for two or more months; a blank row is added first, then G
        ' TOTAL filled from FmtArr.
        If Val(santhrowcount) > 1 Then
            santh = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = santh + 1
            santh = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = santh + 1
            .MSHFlexGrid1.set_TextMatrix(santh, 0, "G TOTAL")
            For xi = 1 To .MSHFlexGrid1.get_Cols - 1
                .MSHFlexGrid1.set_TextMatrix(santh, xi, Format(Val(FmtArr(xi - 1)), "########0.00"))
            Next xi
        End If

        ' One empty row is always left at the bottom of the report.
        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

        ' Row 0 is fixed as the header and the cursor starts on the first data cell.
        .MSHFlexGrid1.FixedRows = 1
        .MSHFlexGrid1.Row = 1
        .MSHFlexGrid1.Col = 0

        'Log Success Report
        WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)

    End With
    ' Closing the shared connection on the normal path matches each early exit above.
    CnnSaleType.Close()
End Sub
End Class
