' Builds a grid on the caller's form that compares one sales executive's sales, collections,
' outstanding balances, samples and headquarter expenses, with one column per period and a final
' Total column. The executive is the msr row numbered head1. That row's pcode (tccode) filters
' invoices and receipts by salesperson number, and samples and vouchers by party. head1 itself
' selects the parties assigned to the executive. The method first steps through the periods with
' ReturnDate to size the header, then writes fixed row labels. It then loops once per period,
' running aggregate ADODB queries over one shared connection and writing each figure into that
' period's column while adding it to running totals, and finally fills the Total column, closes
' the progress window and writes a user log entry.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.ControlChars
Imports System
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsMGTReportNet4


    Sub SalesExeSalesExpenseSub(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal head1 As Long, ByVal tHead As Long, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any statement that fails is skipped and execution continues, so a failed query leaves
        ' its figure at the zero it was reset to for that period.
        On Error Resume Next
        Dim mErrorLog As New clsPmsErrorLog
        Dim i As Object
        ' Despite its name this is the single connection that every recordset below is opened on;
        ' it stays open until the end of the method.
        Dim rst As New ADODB.Connection
        rst.Open(constring)
        Dim s As String
        Dim tccode As Integer
        Dim mRow As Integer
        Dim tr As Integer
        Dim mCol As Integer
        Dim mAmount As Double
        Dim mNamount As Double
        Dim mExpDesc As Double
        Dim mLifeTime As Double
        Dim mMrup As String
        Dim mCumulative As Double
        Dim mBalance As String
        Dim TTR As String
        Dim mTotCols As Integer
        Dim mHead() As String
        Dim toamt As Integer
        Dim TD1 As Date, TD2 As Date
        Dim mFreeMrVat As Double
        Dim mDescription As String
        Dim mProcess As Integer
        Dim fd As Date, td As Date, TM1D As Date, TM2D As Date, mMonthDate As Date
        Dim ExpenseHQ As Double
        Dim mSample As Double
        Dim mHQExp As Double
        Dim mCurrentSale As Double
        Dim mTransAmt As Double
        Dim mCrAmount As Double
        Dim mMrAmount As Double
        Dim rsSampleExpenseByMR As New ADODB.Recordset
        Dim rsPayment As New ADODB.Recordset
        Dim rsReceipt As New ADODB.Recordset
        Dim rsLifeTime As New ADODB.Recordset
        Dim rsLifeTimeCredit As New ADODB.Recordset
        Dim rsExe As New ADODB.Recordset
        Dim rsgross As New ADODB.Recordset
        Dim rsExpense As New ADODB.Recordset
        Dim rsW As New ADODB.Recordset
        Dim rsNetSale As New ADODB.Recordset
        Dim rsGrp As New ADODB.Recordset
        Dim rsMr As New ADODB.Recordset
        Dim mgross, R1, R3, TotalReceipt, TotalRatio, TotalNetSale, R4, TotalFree, R5, r9, TLTReceipt, TNetReceipt, r12, TotalCollection, TLTSample, TotalExpense As Double
        Dim tMainformat As Integer
        Dim tTransferformat As Integer
        Dim rsTotalCredit As New ADODB.Recordset
        Dim rsExpHQ As New ADODB.Recordset
        Dim rsMsr As New ADODB.Recordset

        ' A zero letterformat shows the form and a progress window; any other value hides the
        ' form, but the grid is still filled in the same way.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString(), CSng(myform.Label3.Font.size), System.Drawing.FontStyle.Bold)
        myform.Text = "Sales Exe Wise Sales Vs Expense Report"
        myform.Label3.Text = "Sales Exe Wise Sales Vs Expense Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' tHead brings the invoice types the caller ticked: sale always, transferout when 2.
        tMainformat = 1
        ' Order matters here: tHead's incoming value is saved as the transfer switch before tHead
        ' is overwritten with head1 on the next line.
        tTransferformat = tHead
        tHead = head1
        ' Looks up the executive's own party code; with no matching msr row tccode becomes 0, and
        ' the salesperson and pcode filters then match on 0.
        s = "Select * from msr where msrno=" & tHead
        If rsMsr.State = 1 Then rsMsr.Close()
        rsMsr.Open(s, rst, ADODB.CursorTypeEnum.adOpenStatic)
        If rsMsr.RecordCount > 0 Then
            tccode = rsMsr.Fields("pcode").Value
        Else
            tccode = 0
        End If
        ' Starting values; most of the per-period figures are reset again at the top of every pass
        ' of the main loop.
        mRow = 2
        tr = 1
        mAmount = 0
        R1 = 0
        mNamount = 0
        mMrAmount = 0
        mCrAmount = 0
        mExpDesc = 0
        mLifeTime = 0
        mMrup = CStr(0)
        mCumulative = 0
        mCurrentSale = 0
        mBalance = CStr(0)
        mHQExp = 0
        mSample = 0
        TotalNetSale = 0
        R3 = 0
        TotalReceipt = 0
        R4 = 0
        R5 = 0
        r9 = 0
        TLTReceipt = 0
        TNetReceipt = 0
        r12 = 0
        TotalCollection = 0
        TTR = CStr(0)
        TotalExpense = 0
        TLTSample = 0
        TotalFree = 0
        TM1D = cdt1
        TM2D = cdt2
        fd = TM1D
        td = TM2D
        ' Counts columns: one for Description, one per period and one for Total; for example, a
        ' range of three periods gives mTotCols = 5, with grid columns 0 to 4.
        mTotCols = 1
        Do While fd <= td
            mTotCols = mTotCols + 1
            ' TD1 and TD2 are read back after ReturnDate as the bounds of the period holding fd,
            ' and fd jumps by that span plus one day (TD1 = day 1, TD2 = day 31 gives DateDiff 30,
            ' so 31 days) to the first day of the next period.
            ReturnDate(fd, TD1, TD2)
            fd = fd.AddDays(DateDiff("d", TD1, TD2) + 1)
        Loop
        mTotCols = mTotCols + 1
        ' mHead is used from index 1, so header text i goes to grid column i - 1 below.
        ReDim mHead(mTotCols)
        mHead(1) = "Description"
        mRow = 2
        mMonthDate = TM1D
        ' Labels each period column with the month and year of its first date, stepping with the
        ' same ReturnDate arithmetic as the counting loop so labels and columns stay aligned.
        Do While mRow < mTotCols
            mHead(mRow) = UCase(Format(mMonthDate, "MMM yyyy"))
            ReturnDate(mMonthDate, TD1, TD2)
            mMonthDate = mMonthDate.AddDays(DateDiff("d", TD1, TD2) + 1)
            mRow = mRow + 1
        Loop
        mHead(mRow) = "Total"

        ' Rows 1 to 24 hold the report lines, and rows 4, 10, 15 and 19 are left blank as spacers.
        myform.MSHFlexGrid1.Rows = 27
        myform.MSHFlexGrid1.set_cols(mTotCols)
        myform.MSHFlexGrid1.Fixedrows = 1
        myform.MSHFlexGrid1.set_ColWidth(0, 4000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        ' Column 0 is left-aligned (1) for labels, and each figure column is right-aligned (7) and
        ' given the same width.
        For i = 1 To mTotCols - 1
            myform.MSHFlexGrid1.set_ColAlignment(i, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
            myform.MSHFlexGrid1.set_ColWidth(i, 2000)
        Next
        For i = 1 To mTotCols
            myform.MSHFlexGrid1.set_TextMatrix(0, i - 1, mHead(i))
        Next

        If letterformat = 0 Then
            mDescription = "Sales Exe Wise Sales Vs Expense Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            mProcess = pmsSetProcess("Please Wait !!! Preparing Report.....", mDescription)
        End If

        myform.MSHFlexGrid1.set_TextMatrix(1, 0, "Sale (Current)")
        myform.MSHFlexGrid1.set_TextMatrix(2, 0, "Sale (Life Time)")


        ' Cell formatting properties act on the current cell, so Row and Col must be set before
        ' CellBackColor or CellFontBold; the same pattern repeats for every highlighted cell.
        myform.MSHFlexGrid1.Row = 3
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(3, 0, "Gross Sale : ")

        myform.MSHFlexGrid1.set_TextMatrix(5, 0, "Net Sale")
        myform.MSHFlexGrid1.set_TextMatrix(6, 0, "Free Amt")
        myform.MSHFlexGrid1.set_TextMatrix(7, 0, "Net-Free Amt")
        myform.MSHFlexGrid1.set_TextMatrix(8, 0, "Credit Note")

        myform.MSHFlexGrid1.Row = 9
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(9, 0, "Net Sale-Credit Note")
        myform.MSHFlexGrid1.set_TextMatrix(11, 0, "Collection (Current Sale)")
        myform.MSHFlexGrid1.set_TextMatrix(12, 0, "Collection (Back Sale)")
        myform.MSHFlexGrid1.set_TextMatrix(13, 0, "Collection (Life Time)")

        myform.MSHFlexGrid1.Row = 14
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(14, 0, "Total Collection : ")
        myform.MSHFlexGrid1.set_TextMatrix(16, 0, "Outstanding As On")
        myform.MSHFlexGrid1.set_TextMatrix(17, 0, "Sample/Gift Evaluation")
        myform.MSHFlexGrid1.Row = 18
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(18, 0, "Total Exp In HQtr : ")
        myform.MSHFlexGrid1.Row = 20
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(20, 0, "Gross Sale Vs Collection :")
        myform.MSHFlexGrid1.Row = 21
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(21, 0, "Net Sale Vs Credit Note")
        myform.MSHFlexGrid1.Row = 22
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(22, 0, "Net Sale Vs Sample/Gift")
        myform.MSHFlexGrid1.Row = 23
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(23, 0, "Net Sale Vs Sample+Expense")
        myform.MSHFlexGrid1.Row = 24
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(24, 0, "Collection Vs Sample+Expense")


        ' mCol is the column being filled; each period adds one, so when the loop ends it points
        ' at the Total column.
        mCol = 1
        Do While Not TM1D > TM2D
            ReturnDate(TM1D, TD1, TD2)
            ' The date parameters are reused as the current period's bounds; the title text was
            ' built from the full range before this point.
            cdt1 = TD1
            cdt2 = TD2
            mNamount = 0
            mMrAmount = 0
            toamt = 0
            mCrAmount = 0
            mExpDesc = 0
            mCurrentSale = 0
            mLifeTime = 0
            mMrup = CStr(0)
            mCumulative = 0
            mBalance = CStr(0)
            mHQExp = 0
            mSample = 0
            mFreeMrVat = 0
            mTransAmt = 0
            mgross = 0
            mAmount = 0
            If tMainformat = 1 Then
                If rsMr.State = 1 Then rsMr.Close()
                ' Builds #MM-dd-yyyy# date literals from cdt1 and cdt2.
                rsMr.Open("select sum(gross) as mgross from  sale where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (salespersonno=" & LTrim(RTrim(Str(tccode))) & "))", rst, ADODB.CursorTypeEnum.adOpenStatic)
                ' A SUM over no matching rows returns NULL, so each IsDBNull check leaves the
                ' figure at zero for an empty period.
                If IsDBNull(rsMr.Fields("mgross").Value) = False Then
                    mgross = rsMr.Fields("mgross").Value
                    mAmount = mgross
                End If
            End If
            If tTransferformat = 2 Then
                If rsGrp.State = 1 Then rsGrp.Close()
                ' Transfer invoices are added only when the caller passed 2; this
                ' salesperson-based query has no postinginreport filter, unlike the party-based
                ' one below.
                rsGrp.Open("select sum(gross) as mgross from  transferout where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (salespersonno=" & LTrim(RTrim(Str(tccode))) & "))", rst, ADODB.CursorTypeEnum.adOpenStatic)
                If IsDBNull(rsGrp.Fields("mgross").Value) = False Then
                    mgross = mgross + rsGrp.Fields("mgross").Value
                    mAmount = mgross
                End If
            End If
            ' TotalNetSale adds up row 1 (salesperson-based gross), not row 5, despite its name.
            TotalNetSale = TotalNetSale + mAmount
            myform.MSHFlexGrid1.set_TextMatrix(1, mCol, Format(mgross, "########0.00"))
            If tMainformat = 1 Then
                If rsNetSale.State = 1 Then rsNetSale.Close()
                ' Row 3 gross counts invoices for every party assigned to the executive
                ' (party.msrno = head1), whoever is recorded as salesperson on them.
                rsNetSale.Open("select sum(gross) as mgross from  sale where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from  party where msrno=" & LTrim(RTrim(Str(head1))) & ")))", rst, ADODB.CursorTypeEnum.adOpenStatic)
                If IsDBNull(rsNetSale.Fields("mgross").Value) = False Then
                    mTransAmt = rsNetSale.Fields("mgross").Value
                    mNamount = mTransAmt
                End If
            End If
            If tTransferformat = 2 Then
                If rsW.State = 1 Then rsW.Close()
                ' Only transfer invoices flagged postinginreport are counted in the party-based
                ' gross.
                rsW.Open("select sum(gross) as mgross from  transferout where (((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from  party where msrno=" & LTrim(RTrim(Str(head1))) & ")))) and postinginreport=true", rst, ADODB.CursorTypeEnum.adOpenStatic)
                If IsDBNull(rsW.Fields("mgross").Value) = False Then
                    mTransAmt = mTransAmt + rsW.Fields("mgross").Value
                    mNamount = mNamount + rsW.Fields("mgross").Value
                End If
            End If
            TotalReceipt = TotalReceipt + mNamount
            myform.MSHFlexGrid1.Row = 3
            myform.MSHFlexGrid1.Col = mCol
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

            myform.MSHFlexGrid1.set_TextMatrix(3, mCol, Format(mTransAmt, "########0.00"))
            ' Row 2 is party-based gross minus salesperson-based gross; for example, 12000 on row
            ' 3 and 9000 on row 1 shows 3000.
            myform.MSHFlexGrid1.set_TextMatrix(2, mCol, Format((mTransAmt - mgross), "########0.00"))
            ' With Option Strict Off the formatted string converts back to Double, so each
            ' period's row 2 value is rounded to two decimals before it enters R3.
            R1 = Format((mTransAmt - mgross), "########0.00")
            R3 = R3 + R1
            If tMainformat = 1 Then
                If rsgross.State = 1 Then rsgross.Close()
                ' Row 5 net sale is taken from invoice lines as quantity times rate less discount,
                ' for the same parties and dates as row 3.
                rsgross.Open("select sum((quantity*rate)-discount) as m711 from  saledetail where invno in (select sale.invno from  sale where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from  party where msrno=" & LTrim(RTrim(Str(head1))) & "))))", rst, ADODB.CursorTypeEnum.adOpenStatic)
                ' Clearing mTransAmt here is safe because the row 3 value was already written to
                ' the grid.
                mTransAmt = 0
                If IsDBNull(rsgross.Fields("m711").Value) = False Then
                    mTransAmt = rsgross.Fields("m711").Value
                    mMrAmount = mTransAmt
                End If
            End If
            If tTransferformat = 2 Then
                If rsExpense.State = 1 Then rsExpense.Close()
                rsExpense.Open("select sum((quantity*rate)-discount) as m711 from  transferoutdetail where invno in (select transferout.invno from  transferout where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from  party where msrno=" & LTrim(RTrim(Str(head1))) & "))))", rst, ADODB.CursorTypeEnum.adOpenStatic)
                If IsDBNull(rsExpense.Fields("m711").Value) = False Then
                    mTransAmt = mTransAmt + rsExpense.Fields("m711").Value
                    mMrAmount = mMrAmount + rsExpense.Fields("m711").Value
                End If
            End If
            R4 = R4 + mMrAmount
            myform.MSHFlexGrid1.set_TextMatrix(5, mCol, Format(mTransAmt, "########0.00"))
            If tMainformat = 1 Then
                If rsExe.State = 1 Then rsExe.Close()
                ' Free goods are valued at the line rate times free quantity; the result goes to
                ' row 6, and row 7 subtracts it from the row 5 figure.
                rsExe.Open("select sum((freequantity*rate)) as m711 from  saledetail where invno in (select sale.invno from  sale where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from  party where msrno=" & LTrim(RTrim(Str(head1))) & "))))", rst, ADODB.CursorTypeEnum.adOpenStatic)
                mFreeMrVat = 0
                If IsDBNull(rsExe.Fields("m711").Value) = False Then
                    mFreeMrVat = rsExe.Fields("m711").Value
                    toamt = toamt + mFreeMrVat
                End If
            End If
            If tTransferformat = 2 Then
                If rsLifeTimeCredit.State = 1 Then rsLifeTimeCredit.Close()
                rsLifeTimeCredit.Open("select sum((freequantity*rate)) as m711 from  transferoutdetail where invno in (select transferout.invno from  transferout where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from  party where msrno=" & LTrim(RTrim(Str(head1))) & "))))", rst, ADODB.CursorTypeEnum.adOpenStatic)
                If IsDBNull(rsLifeTimeCredit.Fields("m711").Value) = False Then
                    mFreeMrVat = mFreeMrVat + rsLifeTimeCredit.Fields("m711").Value
                    toamt = toamt + rsLifeTimeCredit.Fields("m711").Value
                End If
            End If
            TotalFree = TotalFree + toamt
            myform.MSHFlexGrid1.set_TextMatrix(6, mCol, Format(mFreeMrVat, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(7, mCol, Format((mTransAmt - mFreeMrVat), "########0.00"))
            rsTotalCredit = Nothing
            ' A fresh recordset is created for each query that reuses rsTotalCredit, rather than
            ' closing and reopening the previous one.
            rsTotalCredit = New ADODB.Recordset
            ' Credit notes are valued as amount less lessdiscount for the executive's parties in
            ' the period.
            rsTotalCredit.Open("select sum(amount-lessdiscount) as m7 from  credit where ((creditdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from  party where msrno=" & LTrim(RTrim(Str(head1))) & ")))", rst, ADODB.CursorTypeEnum.adOpenStatic)
            mTransAmt = 0
            If IsDBNull(rsTotalCredit.Fields("m7").Value) = False Then
                mTransAmt = rsTotalCredit.Fields("m7").Value
                mCrAmount = mTransAmt
                R5 = R5 + mCrAmount
            End If
            myform.MSHFlexGrid1.set_TextMatrix(8, mCol, Format(mTransAmt, "########0.00"))
            myform.MSHFlexGrid1.Row = 9
            myform.MSHFlexGrid1.Col = mCol
            myform.MSHFlexGrid1.CellFontBold = True
            ' Row 9 is row 5 net sale minus row 8 credit notes, and r9 keeps its running total.
            myform.MSHFlexGrid1.set_TextMatrix(9, mCol, Format((mMrAmount - mCrAmount), "########0.00"))
            mExpDesc = mMrAmount - mCrAmount
            r9 = r9 + (mMrAmount - mCrAmount)
            If rsLifeTime.State = 1 Then rsLifeTime.Close()
            ' Current-sale collection counts receipts dated in the period from parties that
            ' received an invoice from this salesperson in the same period.
            rsLifeTime.Open("select sum(cramount) as m7 from  moneydetail where ((mdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select distinct sale.pcode from  sale where (invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (salespersonno=" & LTrim(RTrim(Str(tccode))) & "))))", rst, ADODB.CursorTypeEnum.adOpenStatic)
            mTransAmt = 0
            If IsDBNull(rsLifeTime.Fields("m7").Value) = False Then
                mTransAmt = rsLifeTime.Fields("m7").Value
                mLifeTime = mTransAmt
                TLTReceipt = TLTReceipt + mLifeTime
            End If
            myform.MSHFlexGrid1.set_TextMatrix(11, mCol, Format(mTransAmt, "########0.00"))
            If rsReceipt.State = 1 Then rsReceipt.Close()
            ' Back-sale collection starts from every receipt line on money vouchers carrying this
            ' salesperson's number; the table name is bracketed so it is read as an identifier.
            rsReceipt.Open("select sum(cramount) as m7 from  moneydetail where ((mdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and mno in (select [money].mno from  [money] where salespersonno=" & LTrim(RTrim(Str(tccode))) & "))", rst, ADODB.CursorTypeEnum.adOpenStatic)
            mTransAmt = 0
            If IsDBNull(rsReceipt.Fields("m7").Value) = False Then
                ' The current-sale amount is taken out only when it fits; for example, 5000
                ' received against 3000 current gives 2000, but 2000 received against 3000 current
                ' stays 2000.
                If rsReceipt.Fields("m7").Value >= mLifeTime Then
                    mTransAmt = rsReceipt.Fields("m7").Value - mLifeTime
                Else
                    mTransAmt = rsReceipt.Fields("m7").Value
                End If
                ' mMrup holds the back-sale figure as text and is converted with CDbl where used;
                ' it is reset to "0" each period so that conversion still works when the query
                ' returned NULL.
                mMrup = CStr(mTransAmt)
                TNetReceipt = TNetReceipt + CDbl(mMrup)
            End If
            myform.MSHFlexGrid1.set_TextMatrix(12, mCol, Format(mTransAmt, "########0.00"))
            rsTotalCredit = Nothing
            rsTotalCredit = New ADODB.Recordset
            ' Total collection is every receipt line in the period for the executive's parties,
            ' and it is shown on row 14.
            rsTotalCredit.Open("select sum(cramount) as m7 from  moneydetail where ((mdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from  party where msrno=" & LTrim(RTrim(Str(head1))) & ")))", rst, ADODB.CursorTypeEnum.adOpenStatic)
            mTransAmt = 0
            If IsDBNull(rsTotalCredit.Fields("m7").Value) = False Then
                mTransAmt = rsTotalCredit.Fields("m7").Value
                mCurrentSale = mTransAmt
                TotalCollection = TotalCollection + mCurrentSale
            End If
            If IsNothing(rsTotalCredit) = False Then
                If rsTotalCredit.State = 1 Then rsTotalCredit.Close()
                rsTotalCredit = Nothing
            End If


            myform.MSHFlexGrid1.Row = 14
            myform.MSHFlexGrid1.Col = mCol
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(14, mCol, Format(mTransAmt, "########0.00"))
            ' Row 13 is what is left of total collection after the current and back-sale figures;
            ' for example, 10000 total, 3000 current and 2000 back gives 5000.
            myform.MSHFlexGrid1.set_TextMatrix(13, mCol, Format((mTransAmt - mLifeTime - CDbl(mMrup)), "########0.00"))

            ' mCumulative is reset each period, so it holds just this period's row 13 value, and
            ' r12 sums those values for the Total column.
            mCumulative = mCumulative + CDbl(Format((mTransAmt - mLifeTime - CDbl(mMrup)), "########0.00"))
            r12 = r12 + mCumulative


            If rsPayment.State = 1 Then rsPayment.Close()
            rsPayment.Open("select party.* from  party where msrno=" & LTrim(RTrim(Str(head1))), rst, ADODB.CursorTypeEnum.adOpenStatic)
            Dim ccode As Integer
            mTransAmt = 0
            ' Outstanding is the sum of ReturnBalance over every party assigned to the executive,
            ' taken at cdt2, the last day of the period.
            If rsPayment.RecordCount > 0 Then
                rsPayment.MoveFirst()
                Do While rsPayment.EOF = False
                    ccode = rsPayment.Fields("pcode").Value
                    mTransAmt = mTransAmt + ReturnBalance(ccode, cdt2, rst, "")
                    rsPayment.MoveNext()
                Loop
            End If

            myform.MSHFlexGrid1.set_TextMatrix(16, mCol, Format((mTransAmt), "########0.00"))
            If rsSampleExpenseByMR.State = 1 Then rsSampleExpenseByMR.Close()
            ' Samples are matched on the executive's own pcode, tccode.
            rsSampleExpenseByMR.Open("select sum(total-prodwisediscount) as m7111 from  sample where invno in (select sample.invno from  sample where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode = " & LTrim(RTrim(Str(tccode))) & ")))", rst, ADODB.CursorTypeEnum.adOpenStatic)
            mTransAmt = 0
            If IsDBNull(rsSampleExpenseByMR.Fields("m7111").Value) = False Then
                mTransAmt = rsSampleExpenseByMR.Fields("m7111").Value
                mSample = mTransAmt
                TLTSample = TLTSample + mSample
            End If

            myform.MSHFlexGrid1.set_TextMatrix(17, mCol, Format((mTransAmt), "########0.00"))

            'For Expense in HQtr
            rsExpHQ = Nothing
            rsExpHQ = New ADODB.Recordset
            ' Headquarter expense is the sum of dramount over voucher lines in the period posted
            ' against the executive's own pcode, added up row by row.
            rsExpHQ.Open("select voucherdetail.*  from  voucherdetail where ((mdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode=" & LTrim(RTrim(Str(tccode))) & "))", rst, ADODB.CursorTypeEnum.adOpenStatic)
            mTransAmt = 0
            If rsExpHQ.RecordCount > 0 Then
                rsExpHQ.MoveFirst()
                Do While rsExpHQ.EOF = False
                    mTransAmt = mTransAmt + rsExpHQ.Fields("dramount").Value
                    rsExpHQ.MoveNext()

                Loop
            End If
            If IsNothing(rsExpHQ) = False Then
                If rsExpHQ.State = 1 Then rsExpHQ.Close()
                rsExpHQ = Nothing
            End If

            myform.MSHFlexGrid1.Row = 18
            myform.MSHFlexGrid1.Col = mCol
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(18, mCol, Format((mTransAmt), "########0.00"))
            mHQExp = mTransAmt
            TotalExpense = TotalExpense + mHQExp
            ExpenseHQ = 0

            ' Each ratio row is a percentage that stays 0 unless both the numerator and the
            ' denominator are positive; row 20 is total collection over row 3 gross, so 8000
            ' against 10000 shows 80.00.
            If mCurrentSale > 0 And mNamount > 0 Then
                ExpenseHQ = CDbl(mCurrentSale / mNamount * 100)
            End If
            myform.MSHFlexGrid1.Row = 20
            myform.MSHFlexGrid1.Col = mCol
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(20, mCol, Format((ExpenseHQ), "########0.00"))
            ExpenseHQ = 0


            ' Row 21 is credit notes as a percentage of row 5 net sale.
            If mMrAmount > 0 And mCrAmount > 0 Then
                ExpenseHQ = CDbl(mCrAmount / mMrAmount * 100)
            End If
            myform.MSHFlexGrid1.Row = 21
            myform.MSHFlexGrid1.Col = mCol
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(21, mCol, Format((ExpenseHQ), "########0.00"))
            ExpenseHQ = 0


            ' Row 22 is sample value as a percentage of row 5 net sale.
            If mMrAmount > 0 And mSample > 0 Then
                ExpenseHQ = CDbl(mSample / mMrAmount * 100)
            End If
            myform.MSHFlexGrid1.Row = 22
            myform.MSHFlexGrid1.Col = mCol
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(22, mCol, Format((ExpenseHQ), "########0.00"))
            ExpenseHQ = 0

            ' Row 23 is sample value plus headquarter expense as a percentage of row 5 net sale.
            If mMrAmount > 0 And mSample + mHQExp > 0 Then
                ExpenseHQ = CDbl((mSample + mHQExp) / mMrAmount * 100)
            End If
            myform.MSHFlexGrid1.Row = 23
            myform.MSHFlexGrid1.Col = mCol
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(23, mCol, Format((ExpenseHQ), "########0.00"))
            ExpenseHQ = 0

            ' Row 24 is sample value plus headquarter expense as a percentage of total collection
            ' (row 14).
            If mCurrentSale > 0 And mSample + mHQExp > 0 Then
                ExpenseHQ = CDbl((mSample + mHQExp) / mCurrentSale * 100)
            End If
            myform.MSHFlexGrid1.Row = 24
            myform.MSHFlexGrid1.Col = mCol
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(24, mCol, Format((ExpenseHQ), "########0.00"))

            mCol = mCol + 1
            ' The step uses TD1 and TD2 as set by the ReturnDate call at the top of this pass, so
            ' the loop advances one period at a time until TM1D passes TM2D.
            ReturnDate(TM1D, Nothing, Nothing)
            TM1D = TM1D.AddDays(DateDiff("d", TD1, TD2) + 1)
        Loop
        ' mCol now points at the Total column, which is filled from the running totals; row 16
        ' outstanding gets no total.
        myform.MSHFlexGrid1.set_TextMatrix(1, mCol, Format((TotalNetSale), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(2, mCol, Format((R3), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(3, mCol, Format((TotalReceipt), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(5, mCol, Format((R4), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(6, mCol, Format((TotalFree), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(7, mCol, Format((R4 - TotalFree), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(8, mCol, Format((R5), "########0.00"))
        myform.MSHFlexGrid1.Row = 9
        myform.MSHFlexGrid1.Col = mCol
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(9, mCol, Format((r9), "########0.00"))

        myform.MSHFlexGrid1.set_TextMatrix(11, mCol, Format((TLTReceipt), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(12, mCol, Format((TNetReceipt), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(13, mCol, Format((r12), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(14, mCol, Format((TotalCollection), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(17, mCol, Format((TLTSample), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(18, mCol, Format((TotalExpense), "########0.00"))

        ' Total-column ratios are worked out from the range totals, not averaged from the period
        ' percentages, and use the same positive-only guards as the period rows.
        TotalRatio = 0
        If TotalCollection > 0 And TotalReceipt > 0 Then
            TotalRatio = TotalCollection / TotalReceipt * 100
        End If
        myform.MSHFlexGrid1.set_TextMatrix(20, mCol, Format((TotalRatio), "########0.00"))
        TotalRatio = 0
        If R4 > 0 And R5 > 0 Then
            TotalRatio = R5 / R4 * 100
        End If
        myform.MSHFlexGrid1.set_TextMatrix(21, mCol, Format((TotalRatio), "########0.00"))
        TotalRatio = 0
        If R4 > 0 And TLTSample > 0 Then
            TotalRatio = TLTSample / R4 * 100
        End If
        myform.MSHFlexGrid1.set_TextMatrix(22, mCol, Format((TotalRatio), "########0.00"))
        TotalRatio = 0
        If R4 > 0 And TLTSample + TotalExpense > 0 Then
            TotalRatio = (TLTSample + TotalExpense) / R4 * 100
        End If
        myform.MSHFlexGrid1.set_TextMatrix(23, mCol, Format((TotalRatio), "########0.00"))
        TotalRatio = 0
        If TotalCollection > 0 And TLTSample + TotalExpense > 0 Then
            TotalRatio = (TLTSample + TotalExpense) / TotalCollection * 100
        End If
        myform.MSHFlexGrid1.set_TextMatrix(24, mCol, Format((TotalRatio), "########0.00"))

        ' mProcess is set only when the progress window was opened, so with a nonzero letterformat
        ' it is passed here still at zero.
        pmsCloseProcess(mProcess)

        ' The log entry records the report title and at most the first 200 characters of the
        ' heading label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' Closing the shared connection comes last because every query above ran on it.
        rst.Close()
        rsTotalCredit = Nothing
        rsExpHQ = Nothing

        GC.Collect()
    End Sub
End Class
