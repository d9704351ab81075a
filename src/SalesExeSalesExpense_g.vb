' Builds a period-by-period sales versus expense report for one sales executive in the
' MSHFlexGrid1 grid of Form111. It first settles the date range from the arguments, the company
' year or a date dialog. The user then picks invoice types and an executive through
' SK_FrmCusparty, and the executive's msrno is mapped to a pcode. The spans that ReturnDate yields
' across the range set the grid size: one column per span, plus Description and Total. For each
' span it runs aggregate queries, writes fixed rows and keeps running sums that fill the Total
' column. The shared cdt1 and cdt2 hold the whole range first and each span's bounds later.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsMGTReportNet4

    Public Sub SalesExeSalesExpense_g(ByVal Form111 As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement, such as a query Open, a Fields read, a grid call or a conversion,
        ' is skipped and the run goes on. A failed read therefore leaves its variable at the value
        ' it had before, which is usually the 0 set at the top of the period.
        On Error Resume Next
        Dim i11, c As Object
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' The grid and captions are cleared before any prompt, so a run that stops early leaves an
        ' empty form rather than the previous report.
        Form111.mshflexgrid1.rows = 0
        Form111.mshflexgrid1.set_cols(0)
        Form111.Label3.Text = ""
        Form111.Text = ""

        Dim SearchStr, tDate1, tDate2 As String
        Dim LastDate1 As Date

        Dim CallModule, RptHead As String
        Dim colWidth, ColAlignment, colWidth1, ColAlignment1 As String
        Dim mssmsrname As String
        Dim mssmsrcode As String

        Dim nooftransposetrans As Integer
        Dim i10 As Integer
        Dim msrpcode As Integer
        Dim ColIndex As Integer
        Dim rowindex As Integer

        Dim tempGrossSale As Double
        Dim tempGrosssaleBack As Double
        Dim tempNetSaleCreditNoteCurrent As Double
        Dim tempCollectionCurrent As Double
        Dim tempOutstanding As String
        Dim tempbltCollection As Double
        Dim tempOutstanding2, tempOutstandingAsOn As String
        Dim cnt11 As Integer
        Dim RPS As Double
        Dim d1, d2 As Date
        Dim tempfreeAmtCurrent As Double
        Dim tempSaleCaption As String
        Dim iProcess As Integer
        Dim tempcollection As Double
        Dim tempsample As Double
        Dim TotalExpInHq As Double
        Dim templifecollection As Double
        Dim RP1 As Double
        Dim tempCreditNoteCurrent As Double
        Dim tempnetsaleCurrent As Double

        Dim rssample As ADODB.Recordset = New ADODB.Recordset
        Dim rspcode As ADODB.Recordset = New ADODB.Recordset
        Dim rsmoneyx As ADODB.Recordset = New ADODB.Recordset
        Dim rsMoneyDetail As ADODB.Recordset = New ADODB.Recordset
        Dim rstransferoutdetail As ADODB.Recordset = New ADODB.Recordset
        Dim rssaledetail As ADODB.Recordset = New ADODB.Recordset
        Dim rssaleleDis As ADODB.Recordset = New ADODB.Recordset
        Dim rstransferoutleDis As ADODB.Recordset = New ADODB.Recordset
        Dim rstransferout As ADODB.Recordset = New ADODB.Recordset
        Dim rssale As ADODB.Recordset = New ADODB.Recordset
        Dim rstransferoutDis As ADODB.Recordset = New ADODB.Recordset
        Dim rssaleDis As ADODB.Recordset = New ADODB.Recordset

        Dim tempGrosssaleCurrent As Double
        Dim quantityAmount As Double
        Dim tempnetsaleLifeTime As Double
        Dim GrossSaleTotal As Double
        Dim TotalRatio As Double
        Dim tempGrosssaleLifeTime As Double
        Dim netsaleTotal As Double
        Dim freeAmtTotal As Double
        Dim CreditNoteTotal As Double
        Dim tempNetSaleCreditNoteTotal As Double
        Dim tempCollectionTotal As Double
        Dim tempCollectionBack As Double
        Dim tempCollectionLifeTime As Double
        Dim TotalCollection As Double
        Dim templifesample As Double
        Dim TotalExpBack As Double

        Dim PcodeOfTheParty As Integer
        Dim TempCChk As Integer

        Dim rsmoney As ADODB.Recordset = New ADODB.Recordset
        Dim rsvoucherdetail As ADODB.Recordset = New ADODB.Recordset

        ' cdt1 and cdt2 are not declared here, so they are shared state. They hold the whole range
        ' until the period loop, which overwrites them with each span's bounds.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim rs21 As ADODB.Recordset

        If UseReportDateUniv = False Then
            rs21 = New ADODB.Recordset
            SearchStr = "SELECT yearfrom, yearto,prefix From company"
            rs21.Open(SearchStr, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' A range counts as unset when a bound is not a date or equals the empty Date value
            ' (midnight of day one). In that case the company's yearfrom and yearto become the
            ' range.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs21.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs21.Fields("yearto").Value
                cdt1.AddDays(1)
                LastDate1 = rs21.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs21.Close()
            ' The date dialog is still called after the company year is loaded. A return value of
            ' 5 closes the connection and ends the report before anything is drawn.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Sub
            End If
        Else
            ' When UseReportDateUniv is True, the dialog is called only if a passed date is unset.
            ' Otherwise cddt1 and cddt2, already copied into cdt1 and cdt2, are used as given.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Sub
                End If
            End If
        End If

        tDate1 = Format(cdt1, "MM/dd/yyyy")
        tDate2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' CallModule lists the invoice types Distribution and Transferout in that order. The code
        ' later reads row 1 of the picker's first grid as sales and row 2 as transfer-out.
        CallModule = "|SL|Distribution,Transferout"

        RptHead = "Select:"

        colWidth = "3000"
        ColAlignment = "1"

        ' The second list comes from this query: MSR names with their msrno, headed MSR and CODE.
        mssmsrcode = "select msrname,msrno from msr order by msrname"
        mssmsrname = "MSR,CODE"

        colWidth1 = "3000,1000"
        ColAlignment1 = "1,1"

        Const FormCaption As String = "Select Invoice Type / MSR Wise Report"
        ' Sk_LoadCusparty fills and shows SK_FrmCusparty. Everything after this reads the user's
        ' choices from that form's two grids and its reject checkbox.
        Call Sk_LoadCusparty(CallModule, 1, RptHead, colWidth, ColAlignment, 1, cn, 0, "", "", mssmsrcode, 0, mssmsrname, colWidth1, ColAlignment1, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, FormCaption, "", "", False)

        ' A ticked reject box jumps to Nextx at the very end, skipping the progress close, the
        ' user log and the cleanup.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            GoTo Nextx
        End If

        nooftransposetrans = 0

        Dim xmsrno, i3 As Long

        xmsrno = 0
        i3 = 0
        ' A first grid holding only its header row means there are no invoice types to choose, so
        ' the report ends.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Sub
        End If

        ' Each row of the MSR grid whose column 1 reads 1 is counted. xmsrno takes that row's
        ' column 3, so with several ticked rows the last one ticked decides the executive.
        For i11 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i11, 1) = 1 Then
                xmsrno = Val(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i11, 3))
                i10 = i10 + 1
                nooftransposetrans = nooftransposetrans + 1
            End If
        Next
        ' xmsrno stays 0 only when no row was ticked or the ticked code is not numeric. Val turns
        ' such text into 0.
        If xmsrno = 0 Then
            MsgBox("No MSR Selected, So Exiting!!")
            cn.Close()
            GoTo Nextx
        End If

        Dim reportsale, ReportTransferOut As Integer
        reportsale = 0
        ReportTransferOut = 0

        ' The two flags work independently. With neither ticked, the sale rows stay 0, but credit
        ' notes, collections, outstanding, samples and expenses are still filled.
        If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 Then
            reportsale = 1
        End If
        If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Then
            ReportTransferOut = 2
        End If

        Dim RSmsr As ADODB.Recordset = New ADODB.Recordset
        ' msrno picks the executive's parties through party.msrno. The pcode read here stands for
        ' the same executive in salespersonno, voucherdetail.pcode and sample.pcode. An msrno
        ' with no msr row leaves msrpcode at 0.
        i3 = xmsrno
        SearchStr = "Select * from msr where msrno=" & CStr(i3)
        If RSmsr.State = 1 Then RSmsr.Close()
        RSmsr.Open(SearchStr, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If RSmsr.RecordCount > 0 Then
            msrpcode = RSmsr.Fields("pcode").Value
        Else
            msrpcode = 0
        End If

        ColIndex = 2
        rowindex = 1
        tempGrossSale = 0
        quantityAmount = 0
        tempGrosssaleBack = 0
        tempnetsaleCurrent = 0
        tempCreditNoteCurrent = 0
        tempNetSaleCreditNoteCurrent = 0
        tempCollectionCurrent = 0
        tempOutstanding = CStr(0)
        tempbltCollection = 0
        templifecollection = 0
        tempOutstanding2 = CStr(0)
        TotalExpInHq = 0
        tempsample = 0
        tempGrosssaleLifeTime = 0
        tempnetsaleLifeTime = 0
        GrossSaleTotal = 0
        netsaleTotal = 0
        CreditNoteTotal = 0
        tempNetSaleCreditNoteTotal = 0
        tempCollectionTotal = 0
        tempCollectionBack = 0
        tempCollectionLifeTime = 0
        TotalCollection = 0
        tempOutstandingAsOn = CStr(0)
        TotalExpBack = 0
        templifesample = 0
        freeAmtTotal = 0

        Dim ReportFromDate, ReportToDate, RptMonthYear, XMonthYear, TmonthYear As Date

        ' ReportFromDate is advanced span by span in the main loop. RptMonthYear and TmonthYear
        ' walk the same range separately, only to size the grid and label it.
        ReportFromDate = cdt1
        ReportToDate = cdt2
        RptMonthYear = ReportFromDate
        XMonthYear = ReportToDate

        cnt11 = 1
        ' Counts the columns. cnt11 starts at 1 for Description, gains one for each span stepped
        ' while the start is on or before the end date, and gains one more for Total. Three steps
        ' give cnt11 = 5: Description, three period columns and Total, so the grid gets columns 0
        ' to 4.
        While RptMonthYear <= XMonthYear
            cnt11 = cnt11 + 1
            ReturnDate(RptMonthYear, d1, d2)
            ' Each step moves the start forward by the span's length in days, d1 to d2 inclusive.
            ' If ReturnDate gives d1 = 1 April and d2 = 30 April, DateDiff is 29, so the start
            ' moves 30 days.
            RptMonthYear = RptMonthYear.AddDays(DateDiff("d", d1, d2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1)
        End While
        cnt11 = cnt11 + 1

        ' The array runs from 0 to cnt11, with index 0 unused. ary(c) becomes the header of grid
        ' column c-1.
        Dim ary(cnt11) As String
        ary(1) = "Description"

        ColIndex = 2
        TmonthYear = ReportFromDate
        ' The labelling loop starts at the same date and steps the same way as the counting loop,
        ' so it fills ary(2) to ary(cnt11-1). For example, with cnt11 = 5 it labels indexes 2, 3
        ' and 4 with each span's start month, and ColIndex ends at 5 for Total.
        While ColIndex < cnt11

            ary(ColIndex) = UCase(Format(TmonthYear, "MMM yyyy"))
            ReturnDate(TmonthYear, d1, d2)

            TmonthYear = TmonthYear.AddDays(DateDiff("d", d1, d2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1)

            ColIndex = ColIndex + 1
        End While

        ary(ColIndex) = "Total"

        ' Rows 0 to 26 are fixed. Labels go in rows 1-3, 5-9, 11-14, 16-18 and 20-24. Rows 4, 10,
        ' 15, 19, 25 and 26 stay blank as spacers.
        Form111.MSHFlexGrid1.Rows = 27
        Form111.MSHFlexGrid1.set_cols(cnt11)

        Form111.MSHFlexGrid1.Fixedrows = 1

        Form111.MSHFlexGrid1.set_ColWidth(0, 4000)
        Form111.MSHFlexGrid1.set_ColAlignment(0, 1)
        Form111.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        ' Column 0 holds the row labels and gets the wider width. Every column from 1 to the Total
        ' column shares one alignment and width.
        For c = 1 To cnt11 - 1
            Form111.MSHFlexGrid1.set_ColAlignment(c, 7)
            Form111.MSHFlexGrid1.set_ColAlignmentFixed(c, 7)
            Form111.MSHFlexGrid1.set_ColWidth(c, 2000)
        Next c
        For c = 1 To cnt11
            Form111.MSHFlexGrid1.set_TextMatrix(0, c - 1, ary(c))
        Next c

        ' The progress window is opened only when letterformat is 0. Otherwise iProcess stays 0
        ' when it is passed to pmsCloseProcess.
        If letterformat = 0 Then
            tempSaleCaption = "Sales Exe Wise Sales Vs Expense Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            iProcess = pmsSetProcess("Please Wait !!! Preparing Report.....", tempSaleCaption)
        End If

        ' These captions read cdt1 and cdt2 before the period loop overwrites them, so they show
        ' the whole report range.
        Form111.Label3.Font = New System.Drawing.Font(Form111.Label3.Font.name.ToString, Form111.Label3.Font.size, FontStyle.Bold)
        Form111.Text = "Sales Exe Wise Sales Vs Expense Report"
        Form111.Label3.Text = "Sales Exe Wise Sales Vs Expense Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        Form111.MSHFlexGrid1.set_TextMatrix(1, 0, "Sale (Current)")
        Form111.MSHFlexGrid1.set_TextMatrix(2, 0, "Sale (Life Time)")
        ' CellBackColor and CellFontBold act on the current cell, which is why Row and Col are set
        ' before each styled label.
        Form111.MSHFlexGrid1.Row = 3
        Form111.MSHFlexGrid1.Col = 0
        Form111.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        Form111.MSHFlexGrid1.set_TextMatrix(3, 0, "Gross Sale : ")
        Form111.MSHFlexGrid1.set_TextMatrix(5, 0, "Net Sale")
        Form111.MSHFlexGrid1.set_TextMatrix(6, 0, "Free Amt")
        Form111.MSHFlexGrid1.set_TextMatrix(7, 0, "Net-Free Amt")

        Form111.MSHFlexGrid1.set_TextMatrix(8, 0, "Credit Note")

        Form111.MSHFlexGrid1.Row = 9
        Form111.MSHFlexGrid1.Col = 0
        Form111.MSHFlexGrid1.CellFontBold = True

        Form111.MSHFlexGrid1.set_TextMatrix(9, 0, "Net Sale-Credit Note")

        Form111.MSHFlexGrid1.set_TextMatrix(11, 0, "Collection (Current Sale)")
        Form111.MSHFlexGrid1.set_TextMatrix(12, 0, "Collection (Back Sale)")
        Form111.MSHFlexGrid1.set_TextMatrix(13, 0, "Collection (Life Time)")

        Form111.MSHFlexGrid1.Row = 14
        Form111.MSHFlexGrid1.Col = 0
        Form111.MSHFlexGrid1.CellFontBold = True
        Form111.MSHFlexGrid1.set_TextMatrix(14, 0, "Total Collection : ")

        Form111.MSHFlexGrid1.set_TextMatrix(16, 0, "Outstanding As On")
        Form111.MSHFlexGrid1.set_TextMatrix(17, 0, "Sample/Gift Evaluation")

        Form111.MSHFlexGrid1.Row = 18
        Form111.MSHFlexGrid1.Col = 0
        Form111.MSHFlexGrid1.CellFontBold = True
        Form111.MSHFlexGrid1.set_TextMatrix(18, 0, "Total Exp In HQtr : ")

        Form111.MSHFlexGrid1.Row = 20
        Form111.MSHFlexGrid1.Col = 0
        Form111.MSHFlexGrid1.CellFontBold = True
        Form111.MSHFlexGrid1.set_TextMatrix(20, 0, "Gross Sale Vs Collection :")

        Form111.MSHFlexGrid1.Row = 21
        Form111.MSHFlexGrid1.Col = 0
        Form111.MSHFlexGrid1.CellFontBold = True
        Form111.MSHFlexGrid1.set_TextMatrix(21, 0, "Net Sale Vs Credit Note")

        Form111.MSHFlexGrid1.Row = 22
        Form111.MSHFlexGrid1.Col = 0
        Form111.MSHFlexGrid1.CellFontBold = True
        Form111.MSHFlexGrid1.set_TextMatrix(22, 0, "Net Sale Vs Sample/Gift")

        Form111.MSHFlexGrid1.Row = 23
        Form111.MSHFlexGrid1.Col = 0
        Form111.MSHFlexGrid1.CellFontBold = True
        Form111.MSHFlexGrid1.set_TextMatrix(23, 0, "Net Sale Vs Sample+Expense")

        Form111.MSHFlexGrid1.Row = 24
        Form111.MSHFlexGrid1.Col = 0
        Form111.MSHFlexGrid1.CellFontBold = True
        Form111.MSHFlexGrid1.set_TextMatrix(24, 0, "Collection Vs Sample+Expense")

        TempCChk = 1

        ' Each pass fills one column, TempCChk, starting at 1. After the last span TempCChk is
        ' cnt11-1, the column headed Total.
        While ReportFromDate <= ReportToDate

            ReturnDate(ReportFromDate, d1, d2)
            cdt1 = d1
            cdt2 = d2

            ' Per-period values are reset so that a query returning NULL, or a type that was not
            ' ticked, shows 0 instead of the previous span's figure.
            tempGrosssaleBack = 0
            tempnetsaleCurrent = 0
            RPS = 0
            tempCreditNoteCurrent = 0
            tempNetSaleCreditNoteCurrent = 0
            templifecollection = 0
            tempCollectionCurrent = 0
            tempOutstanding = CStr(0)
            tempbltCollection = 0
            tempOutstanding2 = CStr(0)
            TotalExpInHq = 0
            tempsample = 0
            tempfreeAmtCurrent = 0
            RP1 = 0
            tempGrosssaleCurrent = 0
            tempGrossSale = 0

            'Sale (Current) by the sales person
            If reportsale = 1 Then
                If rssaleDis.State = 1 Then rssaleDis.Close()
                ' The date literals are cdt1 and cdt2 formatted as #month-day-year#, which is read
                ' month first.
                rssaleDis.Open("select sum(gross) as mgross from  sale where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (salespersonno=" & LTrim(RTrim(Str(msrpcode))) & "))", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not IsDBNull(rssaleDis.Fields("mgross").Value) Then
                    tempGrosssaleCurrent = rssaleDis.Fields("mgross").Value
                    tempGrossSale = tempGrosssaleCurrent
                End If
            End If
            If ReportTransferOut = 2 Then
                If rstransferoutDis.State = 1 Then rstransferoutDis.Close()
                rstransferoutDis.Open("select sum(gross) as mgross from  transferout where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (salespersonno=" & LTrim(RTrim(Str(msrpcode))) & "))", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not IsDBNull(rstransferoutDis.Fields("mgross").Value) Then
                    tempGrosssaleCurrent = tempGrosssaleCurrent + rstransferoutDis.Fields("mgross").Value
                    tempGrossSale = tempGrosssaleCurrent
                End If
            End If
            ' tempGrossSale is the same figure shown in row 1, so the Total column's row 1 is the
            ' sum of row 1 across spans.
            tempGrosssaleLifeTime = tempGrosssaleLifeTime + tempGrossSale

            Form111.MSHFlexGrid1.set_TextMatrix(1, TempCChk, Format(tempGrosssaleCurrent, "########0.00"))

            'Gross sale of the parties of the MSR
            If reportsale = 1 Then
                If rssale.State = 1 Then rssale.Close()
                rssale.Open("select sum(gross) as mgross from  sale where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from  party where msrno=" & LTrim(RTrim(Str(xmsrno))) & ")))", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not IsDBNull(rssale.Fields("mgross").Value) Then
                    RP1 = rssale.Fields("mgross").Value
                    tempGrosssaleBack = RP1
                End If
            End If
            If ReportTransferOut = 2 Then
                If rstransferout.State = 1 Then rstransferout.Close()
                ' Only this transfer-out gross query also requires postinginreport to be true. The
                ' transfer-out net and free queries do not filter on it.
                rstransferout.Open("select sum(gross) as mgross from  transferout where (((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from  party where msrno=" & LTrim(RTrim(Str(xmsrno))) & ")))) and postinginreport=true", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not IsDBNull(rstransferout.Fields("mgross").Value) Then
                    RP1 = RP1 + rstransferout.Fields("mgross").Value
                    tempGrosssaleBack = tempGrosssaleBack + rstransferout.Fields("mgross").Value
                End If
            End If
            ' GrossSaleTotal sums the row 3 figure, because tempGrosssaleBack and RP1 take the
            ' same values in both branches.
            GrossSaleTotal = GrossSaleTotal + tempGrosssaleBack

            Form111.MSHFlexGrid1.Row = 3
            Form111.MSHFlexGrid1.Col = TempCChk
            Form111.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            Form111.MSHFlexGrid1.set_TextMatrix(3, TempCChk, Format(RP1, "########0.00"))

            'Sale (Life Time)
            Form111.MSHFlexGrid1.set_TextMatrix(2, TempCChk, Format(RP1 - tempGrosssaleCurrent, "########0.00"))

            ' Format returns text, which Option Strict Off turns back into a Double. The Total
            ' column therefore sums values already rounded to two decimals: 1234.567 becomes
            ' 1234.57.
            quantityAmount = Format(RP1 - tempGrosssaleCurrent, "########0.00")
            tempnetsaleLifeTime = tempnetsaleLifeTime + quantityAmount

            'Net Sale
            If reportsale = 1 Then
                If rssaleleDis.State = 1 Then rssaleleDis.Close()
                rssaleleDis.Open("select sum((quantity*rate)-discount) as m711 from  saledetail where invno in (select sale.invno from  sale where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from  party where msrno=" & LTrim(RTrim(Str(xmsrno))) & "))))", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                RP1 = 0

                If Not IsDBNull(rssaleleDis.Fields("m711").Value) Then
                    RP1 = rssaleleDis.Fields("m711").Value
                    tempnetsaleCurrent = RP1
                End If
            End If

            If ReportTransferOut = 2 Then
                If rstransferoutleDis.State = 1 Then rstransferoutleDis.Close()
                rstransferoutleDis.Open("select sum((quantity*rate)-discount) as m711 from  transferoutdetail where invno in (select transferout.invno from  transferout where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from  party where msrno=" & LTrim(RTrim(Str(xmsrno))) & "))))", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not IsDBNull(rstransferoutleDis.Fields("m711").Value) Then
                    RP1 = RP1 + rstransferoutleDis.Fields("m711").Value
                    tempnetsaleCurrent = tempnetsaleCurrent + rstransferoutleDis.Fields("m711").Value
                End If
            End If
            netsaleTotal = netsaleTotal + tempnetsaleCurrent

            Form111.MSHFlexGrid1.set_TextMatrix(5, TempCChk, Format(RP1, "########0.00"))

            'Free Amt
            If reportsale = 1 Then
                If rssaledetail.State = 1 Then rssaledetail.Close()
                rssaledetail.Open("select sum((freequantity*rate)) as m711 from  saledetail where invno in (select sale.invno from  sale where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from  party where msrno=" & LTrim(RTrim(Str(xmsrno))) & "))))", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                tempfreeAmtCurrent = 0

                If Not IsDBNull(rssaledetail.Fields("m711").Value) Then
                    tempfreeAmtCurrent = rssaledetail.Fields("m711").Value
                    RPS = RPS + tempfreeAmtCurrent
                End If
            End If

            If ReportTransferOut = 2 Then
                If rstransferoutdetail.State = 1 Then rstransferoutdetail.Close()
                rstransferoutdetail.Open("select sum((freequantity*rate)) as m711 from  transferoutdetail where invno in (select transferout.invno from  transferout where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from  party where msrno=" & LTrim(RTrim(Str(xmsrno))) & "))))", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not IsDBNull(rstransferoutdetail.Fields("m711").Value) Then
                    tempfreeAmtCurrent = tempfreeAmtCurrent + rstransferoutdetail.Fields("m711").Value
                    RPS = RPS + rstransferoutdetail.Fields("m711").Value
                End If
            End If
            freeAmtTotal = freeAmtTotal + RPS

            Form111.MSHFlexGrid1.set_TextMatrix(6, TempCChk, Format(tempfreeAmtCurrent, "########0.00"))
            ' Row 7 is the net sale just shown in row 5 less the free amount. For example, net
            ' 8000 with free 500 gives 7500.
            Form111.MSHFlexGrid1.set_TextMatrix(7, TempCChk, Format(RP1 - tempfreeAmtCurrent, "########0.00"))

            'CreditNote
            rsmoney = Nothing
            rsmoney = New ADODB.Recordset
            ' The credit note value is amount less lessdiscount for credits dated in the span, for
            ' parties assigned to the executive.
            rsmoney.Open("select sum(amount-lessdiscount) as m7 from  credit where ((creditdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from  party where msrno=" & LTrim(RTrim(Str(xmsrno))) & ")))", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            RP1 = 0

            If Not IsDBNull(rsmoney.Fields("m7").Value) Then
                RP1 = rsmoney.Fields("m7").Value
                tempCreditNoteCurrent = RP1
                CreditNoteTotal = CreditNoteTotal + tempCreditNoteCurrent
            End If
            Form111.MSHFlexGrid1.set_TextMatrix(8, TempCChk, Format(RP1, "########0.00"))
            Form111.MSHFlexGrid1.Row = 9
            Form111.MSHFlexGrid1.Col = TempCChk
            Form111.MSHFlexGrid1.CellFontBold = True
            Form111.MSHFlexGrid1.set_TextMatrix(9, TempCChk, Format(tempnetsaleCurrent - tempCreditNoteCurrent, "########0.00"))

            ' Row 9 is net sale less credit notes. The running total feeds the Total column's row
            ' 9 directly, without recomputing it from the other totals.
            tempNetSaleCreditNoteCurrent = tempnetsaleCurrent - tempCreditNoteCurrent
            tempNetSaleCreditNoteTotal = tempNetSaleCreditNoteTotal + (tempnetsaleCurrent - tempCreditNoteCurrent)

            'Collection (Current Sale)
            If rsMoneyDetail.State = 1 Then rsMoneyDetail.Close()
            ' Current-sale collection is any credit amount dated in the span, for parties that had
            ' a sale booked under the executive's pcode in the same span.
            rsMoneyDetail.Open("select sum(cramount) as m7 from  moneydetail where ((mdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select distinct sale.pcode from  sale where (invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (salespersonno=" & LTrim(RTrim(Str(msrpcode))) & "))))", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            RP1 = 0
            If Not IsDBNull(rsMoneyDetail.Fields("m7").Value) Then
                RP1 = rsMoneyDetail.Fields("m7").Value
                tempCollectionCurrent = RP1
                tempCollectionTotal = tempCollectionTotal + tempCollectionCurrent
            End If

            Form111.MSHFlexGrid1.set_TextMatrix(11, TempCChk, Format(RP1, "########0.00"))

            'Collection (Back Sale)
            If rsmoneyx.State = 1 Then rsmoneyx.Close()
            ' Back-sale collection starts from credit lines in the span on money vouchers whose
            ' salespersonno is the executive. When that sum is at least the current-sale
            ' collection, the current part is taken off: 5000 against 3000 gives 2000. When it is
            ' smaller it is kept whole: 2000 against 3000 stays 2000.
            rsmoneyx.Open("select sum(cramount) as m7 from  moneydetail where ((mdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and mno in (select [money].mno from  [money] where salespersonno=" & LTrim(RTrim(Str(msrpcode))) & "))", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            RP1 = 0
            If Not IsDBNull(rsmoneyx.Fields("m7").Value) Then
                If rsmoneyx.Fields("m7").Value >= tempCollectionCurrent Then
                    RP1 = rsmoneyx.Fields("m7").Value - tempCollectionCurrent
                Else
                    RP1 = rsmoneyx.Fields("m7").Value
                End If

                ' tempOutstanding is a String, and it takes part in the sums below through Option
                ' Strict Off conversion.
                tempOutstanding = RP1

                tempCollectionBack = tempCollectionBack + tempOutstanding
            End If

            Form111.MSHFlexGrid1.set_TextMatrix(12, TempCChk, Format(RP1, "########0.00"))

            'Total Collection
            rsmoney = Nothing
            rsmoney = New ADODB.Recordset
            ' The total collection row sums every credit line in the span for parties assigned to
            ' the executive, whoever is on the voucher.
            rsmoney.Open("select sum(cramount) as m7 from  moneydetail where ((mdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from  party where msrno=" & LTrim(RTrim(Str(xmsrno))) & ")))", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            RP1 = 0
            If Not IsDBNull(rsmoney.Fields("m7").Value) Then
                RP1 = rsmoney.Fields("m7").Value
                templifecollection = RP1
                TotalCollection = TotalCollection + templifecollection
            End If
            If Not IsNothing(rsmoney) Then
                If rsmoney.State = 1 Then rsmoney.Close()
                rsmoney = Nothing
            End If

            Form111.MSHFlexGrid1.Row = 14
            Form111.MSHFlexGrid1.Col = TempCChk
            Form111.MSHFlexGrid1.CellFontBold = True
            Form111.MSHFlexGrid1.set_TextMatrix(14, TempCChk, Format(RP1, "########0.00"))
            ' Row 13 is the remainder once current and back collections are taken out. For
            ' example, total 10000, current 3000 and back 2000 give 5000. The value can be
            ' negative, because the parts are chosen by different rules.
            Form111.MSHFlexGrid1.set_TextMatrix(13, TempCChk, Format(RP1 - tempCollectionCurrent - tempOutstanding, "########0.00"))
            ' tempbltCollection is reset every period, so it equals this span's row 13.
            ' tempCollectionLifeTime therefore ends as the sum of row 13 across spans.
            tempbltCollection = tempbltCollection + Format(RP1 - tempCollectionCurrent - tempOutstanding, "########0.00")
            tempCollectionLifeTime = tempCollectionLifeTime + tempbltCollection

            '******************************************************
            'OutStanding as on
            '******************************************************
            If rspcode.State = 1 Then rspcode.Close()
            ' Outstanding is the sum of ReturnBalance for each party assigned to the executive,
            ' taken at the span's end date cdt2. The Total column leaves row 16 blank.
            rspcode.Open("select party.* from  party where msrno=" & LTrim(RTrim(Str(xmsrno))), cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            RP1 = 0
            If rspcode.RecordCount > 0 Then
                rspcode.MoveFirst()
                While Not rspcode.EOF
                    PcodeOfTheParty = rspcode.Fields("pcode").Value

                    RP1 = RP1 + ReturnBalance(PcodeOfTheParty, cdt2, cn, "")

                    rspcode.MoveNext()
                End While
            End If
            Form111.MSHFlexGrid1.set_TextMatrix(16, TempCChk, Format(RP1, "########0.00"))

            '******************************************************
            'Sample Adjust
            '*****************************************************
            If rssample.State = 1 Then rssample.Close()
            ' Sample/gift value is total less prodwisediscount for the sample invoices of the
            ' executive's own pcode dated in the span.
            rssample.Open("select sum(total-prodwisediscount) as m7111 from  sample where invno in (select sample.invno from  sample where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode = " & LTrim(RTrim(Str(msrpcode))) & ")))", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            RP1 = 0
            If Not IsDBNull(rssample.Fields("m7111").Value) Then
                RP1 = rssample.Fields("m7111").Value

                tempsample = RP1
                templifesample = templifesample + tempsample
            End If

            Form111.MSHFlexGrid1.set_TextMatrix(17, TempCChk, Format(RP1, "########0.00"))

            'Expense In HQtr
            rsvoucherdetail = Nothing
            rsvoucherdetail = New ADODB.Recordset
            ' Expense is summed row by row over dramount in voucherdetail entries dated in the
            ' span and posted to the executive's own pcode.
            rsvoucherdetail.Open("select voucherdetail.*  from  voucherdetail where ((mdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode=" & LTrim(RTrim(Str(msrpcode))) & "))", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            RP1 = 0
            If rsvoucherdetail.RecordCount > 0 Then
                rsvoucherdetail.MoveFirst()
                While Not rsvoucherdetail.EOF
                    RP1 = RP1 + rsvoucherdetail.Fields("dramount").Value
                    rsvoucherdetail.MoveNext()
                End While
            End If

            If Not IsNothing(rsvoucherdetail) Then
                If rsvoucherdetail.State = 1 Then rsvoucherdetail.Close()
                rsvoucherdetail = Nothing
            End If
            Form111.MSHFlexGrid1.Row = 18
            Form111.MSHFlexGrid1.Col = TempCChk
            Form111.MSHFlexGrid1.CellFontBold = True
            Form111.MSHFlexGrid1.set_TextMatrix(18, TempCChk, Format(RP1, "########0.00"))
            TotalExpInHq = RP1
            TotalExpBack = TotalExpBack + TotalExpInHq

            'Gross Sale Vs Collection
            tempcollection = 0
            If templifecollection > 0 And tempGrosssaleBack > 0 Then
                tempcollection = templifecollection / tempGrosssaleBack * 100
            End If

            Form111.MSHFlexGrid1.Row = 20
            Form111.MSHFlexGrid1.Col = TempCChk
            Form111.MSHFlexGrid1.CellFontBold = True
            Form111.MSHFlexGrid1.set_TextMatrix(20, TempCChk, Format(tempcollection, "########0.00"))

            'Net Sale Vs Credit Note
            tempcollection = 0
            If tempnetsaleCurrent > 0 And tempCreditNoteCurrent > 0 Then
                tempcollection = tempCreditNoteCurrent / tempnetsaleCurrent * 100
            End If

            Form111.MSHFlexGrid1.Row = 21
            Form111.MSHFlexGrid1.Col = TempCChk
            Form111.MSHFlexGrid1.CellFontBold = True
            Form111.MSHFlexGrid1.set_TextMatrix(21, TempCChk, Format(tempcollection, "########0.00"))

            'Net Sale Vs Sample/Gift
            tempcollection = 0
            If tempnetsaleCurrent > 0 And tempsample > 0 Then
                tempcollection = tempsample / tempnetsaleCurrent * 100
            End If

            Form111.MSHFlexGrid1.Row = 22
            Form111.MSHFlexGrid1.Col = TempCChk
            Form111.MSHFlexGrid1.CellFontBold = True
            Form111.MSHFlexGrid1.set_TextMatrix(22, TempCChk, Format(tempcollection, "########0.00"))

            'Net Sale Vs Sample+Expense
            tempcollection = 0
            ' The sample and expense are added together before the test, so a sample alone or an
            ' expense alone is enough to compute the ratio.
            If tempnetsaleCurrent > 0 And tempsample + TotalExpInHq > 0 Then
                tempcollection = (tempsample + TotalExpInHq) / tempnetsaleCurrent * 100
            End If

            Form111.MSHFlexGrid1.Row = 23
            Form111.MSHFlexGrid1.Col = TempCChk
            Form111.MSHFlexGrid1.CellFontBold = True
            Form111.MSHFlexGrid1.set_TextMatrix(23, TempCChk, Format(tempcollection, "########0.00"))

            'Collection Vs Sample+Expense
            tempcollection = 0
            If templifecollection > 0 And tempsample + TotalExpInHq > 0 Then
                tempcollection = (tempsample + TotalExpInHq) / templifecollection * 100
            End If

            Form111.MSHFlexGrid1.Row = 24
            Form111.MSHFlexGrid1.Col = TempCChk
            Form111.MSHFlexGrid1.CellFontBold = True
            Form111.MSHFlexGrid1.set_TextMatrix(24, TempCChk, Format(tempcollection, "########0.00"))
            TempCChk = TempCChk + 1
            Dim d1a As Date = Nothing
            Dim d2a As Date = Nothing
            ReturnDate(ReportFromDate, d1a, d2a)
            ' The step reuses d1 and d2 from the call at the top of this pass. It advances exactly
            ' as the header loops did, so the next column keeps its heading.
            ReportFromDate = ReportFromDate.AddDays(DateDiff("d", d1, d2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1)
        End While

        'Total column
        Form111.MSHFlexGrid1.set_TextMatrix(1, TempCChk, Format(tempGrosssaleLifeTime, "########0.00"))
        Form111.MSHFlexGrid1.set_TextMatrix(2, TempCChk, Format(tempnetsaleLifeTime, "########0.00"))
        Form111.MSHFlexGrid1.set_TextMatrix(3, TempCChk, Format(GrossSaleTotal, "########0.00"))
        Form111.MSHFlexGrid1.set_TextMatrix(5, TempCChk, Format(netsaleTotal, "########0.00"))
        Form111.MSHFlexGrid1.set_TextMatrix(6, TempCChk, Format(freeAmtTotal, "########0.00"))
        Form111.MSHFlexGrid1.set_TextMatrix(7, TempCChk, Format(netsaleTotal - freeAmtTotal, "########0.00"))
        Form111.MSHFlexGrid1.set_TextMatrix(8, TempCChk, Format(CreditNoteTotal, "########0.00"))

        Form111.MSHFlexGrid1.Row = 9
        Form111.MSHFlexGrid1.Col = TempCChk
        Form111.MSHFlexGrid1.CellFontBold = True
        Form111.MSHFlexGrid1.set_TextMatrix(9, TempCChk, Format(tempNetSaleCreditNoteTotal, "########0.00"))

        Form111.MSHFlexGrid1.set_TextMatrix(11, TempCChk, Format(tempCollectionTotal, "########0.00"))
        Form111.MSHFlexGrid1.set_TextMatrix(12, TempCChk, Format(tempCollectionBack, "########0.00"))
        Form111.MSHFlexGrid1.set_TextMatrix(13, TempCChk, Format(tempCollectionLifeTime, "########0.00"))
        Form111.MSHFlexGrid1.set_TextMatrix(14, TempCChk, Format(TotalCollection, "########0.00"))
        Form111.MSHFlexGrid1.set_TextMatrix(17, TempCChk, Format(templifesample, "########0.00"))
        Form111.MSHFlexGrid1.set_TextMatrix(18, TempCChk, Format(TotalExpBack, "########0.00"))

        'Gross Sale Vs Collection
        TotalRatio = 0
        ' The total ratio is computed from the summed amounts. For example, spans with 40% on
        ' 10000 and 80% on 5000 give (4000+4000)/15000, which is 53.33, not the average 60.
        If TotalCollection > 0 And GrossSaleTotal > 0 Then
            TotalRatio = TotalCollection / GrossSaleTotal * 100
        End If
        Form111.MSHFlexGrid1.set_TextMatrix(20, TempCChk, Format(TotalRatio, "########0.00"))

        'Net Sale Vs Credit Note
        TotalRatio = 0
        If netsaleTotal > 0 And CreditNoteTotal > 0 Then
            TotalRatio = CreditNoteTotal / netsaleTotal * 100
        End If
        Form111.MSHFlexGrid1.set_TextMatrix(21, TempCChk, Format(TotalRatio, "########0.00"))

        'Net Sale Vs Sample/Gift
        TotalRatio = 0
        If netsaleTotal > 0 And templifesample > 0 Then
            TotalRatio = templifesample / netsaleTotal * 100
        End If
        Form111.MSHFlexGrid1.set_TextMatrix(22, TempCChk, Format(TotalRatio, "########0.00"))

        'Net Sale Vs Sample+Expense
        TotalRatio = 0
        If netsaleTotal > 0 And templifesample + TotalExpBack > 0 Then
            TotalRatio = (templifesample + TotalExpBack) / netsaleTotal * 100
        End If
        Form111.MSHFlexGrid1.set_TextMatrix(23, TempCChk, Format(TotalRatio, "########0.00"))

        'Collection Vs Sample+Expense
        TotalRatio = 0
        If TotalCollection > 0 And templifesample + TotalExpBack > 0 Then
            TotalRatio = (templifesample + TotalExpBack) / TotalCollection * 100
        End If
        Form111.MSHFlexGrid1.set_TextMatrix(24, TempCChk, Format(TotalRatio, "########0.00"))

        Call pmsCloseProcess(iProcess)
        ' The log gets the form title and at most the first 200 characters of the caption label.
        Call WriteUserlog(Form111.Text, Mid(Form111.Label3.Text, 1, 200), constring, LoginOperator)

        cn.Close()
        ' The recordset references are dropped and a full garbage collection is requested before
        ' returning.
        rsmoney = Nothing
        rsvoucherdetail = Nothing
        GC.Collect()
Nextx:
    End Sub
End Class
