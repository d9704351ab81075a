Imports PmsMGTReportNet4.SK_ModGlobal
Imports System.Data.OleDb

Partial Public Class PmsMGTReportNet4


    ''' <summary>
    ''' Builds a headquarters monthly sales grid on the passed form. Each district in P_TPROD1 gets
    ''' a title row. Each party of that district gets a name row, one row per calendar month from
    ''' cdt1 to cdt2 and a "Total" row. Each district then gets an "H Total" row, and a grand total
    ''' row ends the grid. p_Dt1 and p_Dt2 hold the same range as text and are placed between # date
    ''' delimiters in every query, so they must be text the database reads as dates.
    ''' </summary>
    Public Sub SalesAnalysisHead(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Errors do not stop the report: a failing statement is skipped and the next one runs, so
        ' a value that could not be read keeps the zero it was reset to.
        On Error Resume Next
        Dim PmsErr As New clsPmsErrorLog
        Dim cmd As ADODB.Command
        Dim PmsCon As New ADODB.Connection
        ' One connection serves every query below; it is closed on cancel and at the end.
        PmsCon.Open(constring)
        ' Grand totals by grid column: index 1 counts parties, and indexes 2 to 7 sum the district
        ' totals of the same columns.
        Dim extstk(10) As Double
        Dim i As Integer, SNo As Integer, EndJ As Integer, StrJ As Integer, CnLe As Integer, StrJ1 As Integer, fillam As Integer
        Dim pwttri As String, TotalRecord1 As String, TotalRecord2 As String, TotalRecord3 As String, TotalRecord4 As String
        Dim fillamount As Double, W_STR As String, W_RCNT As Long, VarTtlRec As Long, W_BATCHNO As String, W_TITLE As String
        Dim PQty As Double, PValue As Double, CQty As Double, CValue As Double, SelDist As Integer
        Dim filltype As String
        Dim tot_pty_sale As Double, tot_pty_sec_sale As Double, tot_pty_crnote As Double, tot_pty_stk_hold As Double
        Dim tot_pty_sec_vat As Double, tot_pty_pry_vat As Double, tot_pty_tot_stock As Double, tot_pty_pry_stk As Double
        Dim tot_pty_coll As Double, tot_pty_outstanding As Double, I_PCODE As Double
        Dim MA As Double, MB As Double, MC As Double, MD As Double, tmp As Double, Local_str_data As String, MF As Double, MG As Double
        Dim MH As Double, MI As Double, MJ As Double, MK As Double
        Dim dtm As Date
        Dim Local_pk_rs As ADODB.Recordset
        Dim Local_pty_rs As New ADODB.Recordset
        Dim Local_sales_rs As New ADODB.Recordset
        Dim Local_sec_rs As New ADODB.Recordset
        Dim Local_cn_rs As New ADODB.Recordset
        Dim Local_dist_rs As New ADODB.Recordset
        ' letterformat 0 shows the form and turns on the progress and cancel checks in the
        ' district loop; any other value hides the form and skips them.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Makes the caption bold while keeping its font name and size.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
        myform.Text = "Sales Analysis Monthly For HQtr"
        myform.Label3.Text = "Sales Analysis Monthly For HQtr From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' The grid starts with a header row and three more; rows are added as the loops write, so
        ' Rows has to stay above the highest index SNo reaches.
        myform.MSHFlexGrid1.Rows = 4
        myform.MSHFlexGrid1.set_Cols(8)
        myform.MSHFlexGrid1.fixedrows = 1
        Dim fill(12) As String
        ' fill is filled from index 1 while grid columns start at 0, so column i takes fill(i +
        ' 1).
        fill(1) = " P CODE" : fill(2) = "HQtr / PARTY" : fill(3) = "PRY SALE" : fill(4) = "STOCK HLD" : fill(5) = "SEC SALE" : fill(6) = "CREDIT NOTE" : fill(7) = "COLLECTION" : fill(8) = "OUTSTANDING"
        For i = 0 To 7
            Call myform.MSHFlexGrid1.set_TextMatrix(0, i, fill(i + 1))
        Next
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 2500)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        ' The code and name columns share one alignment value and the six amount columns another,
        ' for both fixed and normal cells.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
        ' SNo is the grid row being written; row 0 holds the headers and row 1 stays blank, so the
        ' first district title lands on row 2.
        SNo = 2
        Local_str_data = ""
        ' P_TPROD1 goes into the IN list as it is, so it must already be a comma-separated list of
        ' district numbers.
        Local_str_data = "select district.districtname,district.districtno from district WHERE DISTRICT.DISTRICTNO IN(" & P_TPROD1 & ") order by district.districtname"
        Local_dist_rs = Nothing
        Local_dist_rs = New ADODB.Recordset
        Local_dist_rs.Open(Local_str_data, PmsCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
        ' A static cursor supplies RecordCount and AbsolutePosition, both of which are used below.
        If Local_dist_rs.RecordCount > 0 Then Local_dist_rs.MoveFirst()
        W_RCNT = Local_dist_rs.RecordCount
        While Not Local_dist_rs.EOF
            If letterformat = 0 Then
                ' AbsolutePosition is 1 for the first district, which starts the progress process;
                ' later districts only poll its status.
                W_STR = CStr(Local_dist_rs.AbsolutePosition)
                W_RCNT = CLng(W_STR)
                W_TITLE = "Sales Analysis For HQtr From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(W_RCNT) = 1 Then
                    W_BATCHNO = pmsSetProcess("Please Wait !!! Preparing Report.....", W_TITLE)
                Else
                    ' When the status call returns True, the recordsets and the connection are
                    ' closed and the method returns before the remaining districts and the grand
                    ' total are written.
                    If pmsProcessStatus(W_BATCHNO, "") = True Then
                        If Not IsNothing(Local_pty_rs) Then If Local_pty_rs.State = 1 Then Local_pty_rs.Close()
                        If Local_dist_rs.State = 1 Then Local_dist_rs.Close()
                        PmsCon.Close()
                        Exit Sub
                    End If
                End If
                W_STR = "Gathering Information....."
            End If
            SelDist = Local_dist_rs.Fields("districtno").Value
            Local_str_data = "select party.* from party where partydistrict = " & LTrim(RTrim(Str(SelDist))) & " order by pname"
            Local_pty_rs = Nothing
            Local_pty_rs = New ADODB.Recordset
            ' The party recordset is rebuilt for each district, with parties in name order.
            Local_pty_rs.Open(Local_str_data, PmsCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            If Local_pty_rs.RecordCount > 0 Then Local_pty_rs.MoveFirst()
            ' Party and district accumulators start at zero for each district; the party totals
            ' are reset again after each party.
            tot_pty_sale = 0 : tot_pty_sec_sale = 0 : tot_pty_crnote = 0 : tot_pty_stk_hold = 0 : tot_pty_sec_vat = 0 : tot_pty_pry_vat = 0 : tot_pty_tot_stock = 0 : tot_pty_pry_stk = 0 : tot_pty_coll = 0 : tot_pty_outstanding = 0
            MA = 0 : MB = 0 : MC = 0 : MD = 0 : tmp = 0 : MF = 0 : MG = 0 : MH = 0 : MI = 0 : MJ = 0 : MK = 0
            ' The district title is written on SNo with a yellow name cell, followed by one blank
            ' row before the first party.
            myform.MSHFlexGrid1.Row = SNo
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 1, Local_dist_rs.Fields("districtname").Value & "    " & LTrim(RTrim(Str(Local_dist_rs.Fields("districtno").Value))))
            SNo = SNo + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            ' Each party writes a name row, one row per month, a "Total" row and then two blank
            ' rows. Example with three months and the title on row 2: party on 4, months on 5 to
            ' 7, total on 8, next party on 10.
            While Not Local_pty_rs.EOF
                I_PCODE = Local_pty_rs.Fields("pcode").Value
                Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 0, Str(Local_pty_rs.Fields("pcode").Value))
                Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 1, (Local_pty_rs.Fields("pname").Value))
                ' Months start at the first day of cdt1's month, so each DateAdd step lands on a
                ' month start. With cdt1 = 15 Jan and cdt2 = 10 Mar the loop runs for 1 Jan, 1 Feb
                ' and 1 Mar, giving three rows. If cdt2 lies before that first day, no month row
                ' is written.
                dtm = DateSerial(Year(cdt1), Month(cdt1), 1)
                While dtm <= cdt2
                    SNo = SNo + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 1, Format(dtm, "MMM. yyyy"))
                    tmp = 0
                    ' Each monthly query filters on the whole p_Dt1..p_Dt2 range and on the
                    ' year-month of dtm, so the first and last months only count days inside the
                    ' range. dtm is passed as text and the database formats both sides to yyMM.
                    Local_str_data = "select sum(gross) as m7 from sale where ((invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode =" & LTrim(RTrim(Str(I_PCODE))) & ")AND Format(sale.invdate, 'yyMM')=Format('" & Trim(dtm) & "', 'yyMM')"
                    Local_sales_rs = Nothing
                    Local_sales_rs = New ADODB.Recordset
                    Local_sales_rs.Open(Local_str_data, PmsCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                    ' MD never changes and supplies the 0.00 written into empty cells.
                    MA = 0 : MD = 0
                    If Not IsDBNull(Local_sales_rs.Fields("m7").Value) Then MA = Local_sales_rs.Fields("m7").Value
                    ' Only a positive sum is shown and added; zero, NULL or negative shows 0.00
                    ' and stays out of the party total.
                    If MA > 0 Then
                        Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 2, Format(MA, "########0.00"))
                        tot_pty_sale = tot_pty_sale + MA
                    Else
                        Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 2, Format(MD, "########0.00"))
                    End If
                    MB = 0
                    ' The inventory sum for the same party and month feeds column 3.
                    Local_str_data = "select sum(amount) as m3 from inventory where ((dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode =" & LTrim(RTrim(Str(I_PCODE))) & ")AND Val(Format(dateofinventory, 'yyMM'))=Val(Format('" & Trim(dtm) & "', 'yyMM'))"
                    Local_sec_rs = Nothing
                    Local_sec_rs = New ADODB.Recordset
                    Local_sec_rs.Open(Local_str_data, PmsCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                    MB = 0
                    If Not IsDBNull(Local_sec_rs.Fields("m3").Value) Then MB = Local_sec_rs.Fields("m3").Value
                    If Not IsNothing(Local_sec_rs) Then
                        If Local_sec_rs.State = 1 Then Local_sec_rs.Close()
                        Local_sec_rs = Nothing
                    End If
                    MC = 0
                    ' The month sale is read again from the sale recordset that is still open,
                    ' which is why it is closed only after this read; unlike MA, a negative sum is
                    ' kept here.
                    If Not IsDBNull(Local_sales_rs.Fields("m7").Value) Then MC = Local_sales_rs.Fields("m7").Value
                    If Not IsNothing(Local_sales_rs) Then
                        If Local_sales_rs.State = 1 Then Local_sales_rs.Close()
                        Local_sales_rs = Nothing
                    End If
                    ' Column 3 takes the inventory amount and column 4 the sale less inventory.
                    ' Example: sale 1000 and inventory 300 give 300.00 and 700.00. Column 3 is
                    ' totalled in tot_pty_pry_stk and column 4 in tot_pty_stk_hold.
                    If MB > 0 Or MC > 0 Then
                        Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 3, Format(MB, "########0.00"))
                        Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 4, Format(MC - MB, "########0.00"))
                        tot_pty_stk_hold = tot_pty_stk_hold + (MC - MB)
                        tot_pty_pry_stk = tot_pty_pry_stk + MB
                    Else
                        Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 3, Format(MD, "########0.00"))
                        Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 4, Format(MD, "########0.00"))
                    End If
                    MA = 0
                    ' The credit sum for the month fills column 5.
                    Local_str_data = "select sum(gross) as m7 from credit where ((creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode =" & LTrim(RTrim(Str(I_PCODE))) & ")AND Val(Format(credit.creditdate, 'yyMM'))=Val(Format('" & Trim(dtm) & "', 'yyMM'))"
                    Local_sales_rs = Nothing
                    Local_sales_rs = New ADODB.Recordset
                    Local_sales_rs.Open(Local_str_data, PmsCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                    MB = 0
                    If Not IsDBNull(Local_sales_rs.Fields("m7").Value) Then MB = Local_sales_rs.Fields("m7").Value
                    If Not IsNothing(Local_sales_rs) Then
                        If Local_sales_rs.State = 1 Then Local_sales_rs.Close()
                        Local_sales_rs = Nothing
                    End If
                    ' The test is non-zero, so a negative credit sum is still shown and added to
                    ' the column 5 total, which is kept in tot_pty_sec_sale.
                    If MB <> 0 Then
                        Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 5, Format(MB, "########0.00"))
                        tot_pty_sec_sale = tot_pty_sec_sale + MB
                    Else
                        Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 5, Format(MD, "########0.00"))
                    End If
                    MA = 0
                    ' The collection for the month is the sum of cramount in moneydetail for the
                    ' party, shown in column 6.
                    Local_str_data = "select sum(cramount) as m7 from moneydetail where ((mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode=" & LTrim(RTrim(Str(I_PCODE))) & ") AND Format(mdate, 'yyMM')=Format('" & Trim(dtm) & "', 'yyMM')"
                    Local_sales_rs = Nothing
                    Local_sales_rs = New ADODB.Recordset
                    Local_sales_rs.Open(Local_str_data, PmsCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                    MB = 0
                    If Not IsDBNull(Local_sales_rs.Fields("m7").Value) Then MB = Local_sales_rs.Fields("m7").Value
                    If MB > 0 Then
                        Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 6, Format(MB, "########0.00"))
                        tot_pty_coll = tot_pty_coll + MB
                    Else
                        Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 6, Format(MD, "########0.00"))
                    End If
                    If Not IsNothing(Local_sales_rs) Then
                        If Local_sales_rs.State = 1 Then Local_sales_rs.Close()
                        Local_sales_rs = Nothing
                    End If
                    ' Steps to the first day of the next month; the comparison with cdt2 ends the
                    ' loop.
                    dtm = DateAdd("M", 1, dtm)
                End While
                ' Outstanding is not split by month. It is the unpaid sale amount of all invoices
                ' up to p_Dt2 plus the unpaid opening balance of type 'Distribution'. It goes into
                ' column 7 of the last month row, or of the party row when no month row was
                ' written.
                Local_str_data = "select sum(gross-paid) as m7 from sale where pcode =" & LTrim(RTrim(Str(I_PCODE))) & " and invdate <=  # " & p_Dt2 & "#"
                Local_sales_rs = Nothing
                Local_sales_rs = New ADODB.Recordset
                Local_sales_rs.Open(Local_str_data, PmsCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                Local_str_data = "select sum(dramount-paid) as m70 from openingbalance where pcode =" & LTrim(RTrim(Str(I_PCODE))) & " and type='Distribution'"
                Local_cn_rs = Nothing
                Local_cn_rs = New ADODB.Recordset
                Local_cn_rs.Open(Local_str_data, PmsCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                MB = 0
                If Not IsDBNull(Local_sales_rs.Fields("m7").Value) Then MB = Local_sales_rs.Fields("m7").Value
                ' The opening balance is added only when it is not NULL. Example: 5000 unpaid
                ' sales and 1200 opening give 6200.00.
                If Not IsDBNull(Local_cn_rs.Fields("M70").Value) Then MB = Val(MB) + Local_cn_rs.Fields("M70").Value
                ' A zero or negative balance shows 0.00 and is left out of the total.
                If Val(MB) > 0 Then
                    Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 7, Format(Val(MB), "########0.00"))
                    tot_pty_outstanding = Val(tot_pty_outstanding) + Val(MB)
                Else
                    Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 7, Format(Val(MD), "########0.00"))
                End If
                If Not IsNothing(Local_sales_rs) Then
                    If Local_sales_rs.State = 1 Then Local_sales_rs.Close()
                    Local_sales_rs = Nothing
                End If
                If Not IsNothing(Local_cn_rs) Then
                    If Local_cn_rs.State = 1 Then Local_cn_rs.Close()
                    Local_cn_rs = Nothing
                End If
                ' The party total row sits directly below the last month row; each cell is made
                ' bold by first moving Row and Col to it, because CellFontBold acts on the current
                ' cell.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                SNo = SNo + 1
                myform.MSHFlexGrid1.Row = SNo
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 1, "Total : ")
                myform.MSHFlexGrid1.Row = SNo
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.CellFontBold = True
                Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 2, Format(tot_pty_sale, "########0.00"))
                myform.MSHFlexGrid1.Row = SNo
                myform.MSHFlexGrid1.Col = 3
                myform.MSHFlexGrid1.CellFontBold = True
                Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 3, Format(tot_pty_pry_stk, "########0.00"))
                myform.MSHFlexGrid1.Row = SNo
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 4, Format(tot_pty_stk_hold, "########0.00"))
                myform.MSHFlexGrid1.Row = SNo
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 5, Format(tot_pty_sec_sale, "########0.00"))
                myform.MSHFlexGrid1.Row = SNo
                myform.MSHFlexGrid1.Col = 6
                myform.MSHFlexGrid1.CellFontBold = True
                Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 6, Format(tot_pty_coll, "########0.00"))
                myform.MSHFlexGrid1.Row = SNo
                myform.MSHFlexGrid1.Col = 7
                myform.MSHFlexGrid1.CellFontBold = True
                Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 7, Format(tot_pty_outstanding, "########0.00"))
                ' Party totals roll up into MF to MK, one per column from 2 to 7, for the district
                ' total.
                MF = MF + tot_pty_sale
                MG = MG + tot_pty_pry_stk
                MH = MH + tot_pty_stk_hold
                MI = MI + tot_pty_sec_sale
                MJ = MJ + tot_pty_coll
                MK = MK + tot_pty_outstanding
                tot_pty_sale = 0 : tot_pty_sec_sale = 0 : tot_pty_crnote = 0 : tot_pty_stk_hold = 0 : tot_pty_sec_vat = 0 : tot_pty_pry_vat = 0 : tot_pty_tot_stock = 0 : tot_pty_pry_stk = 0 : tot_pty_coll = 0 : tot_pty_outstanding = 0
                ' These two rows form the gap before the next party. After the last party the
                ' first of them becomes the "H Total" row, since SNo is stepped back by one below.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                SNo = SNo + 2
                Local_pty_rs.MoveNext()
                ' Counts parties in the district; the count feeds column 1 of the grand total.
                VarTtlRec = VarTtlRec + 1
            End While
            If Not IsNothing(Local_pty_rs) Then
                If Local_pty_rs.State = 1 Then Local_pty_rs.Close()
                Local_pty_rs = Nothing
            End If
            ' Example: a last party total on row 8 leaves SNo at 10, so "H Total" goes on row 9. A
            ' district with no parties writes it on the row right after its title.
            SNo = SNo - 1
            myform.MSHFlexGrid1.Row = SNo
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 1, "H Total : ")
            ' Each district total is added into extstk and then reset, so the next district starts
            ' from zero.
            extstk(1) = extstk(1) + VarTtlRec
            VarTtlRec = 0
            myform.MSHFlexGrid1.Row = SNo
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 2, Format(MF, "########0.00"))
            extstk(2) = extstk(2) + MF
            MF = 0
            myform.MSHFlexGrid1.Row = SNo
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellFontBold = True
            Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 3, Format(MG, "########0.00"))
            extstk(3) = extstk(3) + MG
            MG = 0
            myform.MSHFlexGrid1.Row = SNo
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.CellFontBold = True
            Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 4, Format(MH, "########0.00"))
            extstk(4) = extstk(4) + MH
            MH = 0
            myform.MSHFlexGrid1.Row = SNo
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellFontBold = True
            Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 5, Format(MI, "########0.00"))
            extstk(5) = extstk(5) + MI
            MI = 0
            myform.MSHFlexGrid1.Row = SNo
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellFontBold = True
            Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 6, Format(MJ, "########0.00"))
            extstk(6) = extstk(6) + MJ
            MJ = 0
            myform.MSHFlexGrid1.Row = SNo
            myform.MSHFlexGrid1.Col = 7
            myform.MSHFlexGrid1.CellFontBold = True
            Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 7, Format(MK, "########0.00"))
            extstk(7) = extstk(7) + MK
            MK = 0
            ' One more row is added and SNo moves on to the next district's title row.
            Local_dist_rs.MoveNext()
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            SNo = SNo + 1
            myform.MSHFlexGrid1.Row = SNo
            myform.MSHFlexGrid1.Col = 1
        End While
        If Not IsNothing(Local_dist_rs) Then
            If Local_dist_rs.State = 1 Then Local_dist_rs.Close()
            Local_dist_rs = Nothing
        End If
        ' The grand total row is placed two rows below the position after the last district.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        SNo = SNo + 2
        myform.MSHFlexGrid1.Row = SNo
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        Call myform.MSHFlexGrid1.set_TextMatrix(SNo, 0, "G Total : ")
        i = 0
        ' Column 1 of the grand total shows the party count from extstk(1); columns 2 to 7 show
        ' the sums of the district totals.
        For i = 1 To 7
            myform.MSHFlexGrid1.Row = SNo
            myform.MSHFlexGrid1.Col = i
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            Call myform.MSHFlexGrid1.set_TextMatrix(SNo, i, Format(extstk(i), "##########0.00"))
        Next i
        ' Receives the handle returned by pmsSetProcess; when letterformat is not 0, that handle
        ' was never set.
        pmsCloseProcess(W_BATCHNO)
        ' Logs the form title and at most the first 200 characters of the caption for the
        ' operator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        PmsCon.Close()
        Local_sales_rs = Nothing
        Local_pty_rs = Nothing
        Local_sec_rs = Nothing
        Local_cn_rs = Nothing
        Local_dist_rs = Nothing
        GC.Collect()
    End Sub


End Class
