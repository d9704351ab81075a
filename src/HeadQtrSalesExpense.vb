Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Imports System.Drawing.Printing
Partial Public Class PmsMGTReportNet4
#Region "CYMENEX Monthwise Sales+Expense vs Profit details"


    ''' <summary>
    ''' Builds a month-by-month profit grid for the districts in P_TPROD1, a comma list of district
    ''' numbers placed straight into the SQL IN lists. p_Dt1 and p_Dt2 go into Jet # date literals
    ''' and arrive in MM/dd/yyyy form from HeadQtrSalesExpense_mAIN. cdt1 and cdt2 set the month
    ''' columns and the label text.
    ''' </summary>
    Public Sub HeadQtrSalesExpense(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' A failing statement is skipped. A query that fails to open leaves its cell at 0.00,
        ' because the value read back is reset to 0 before each read.
        On Error Resume Next
        Dim errLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim sqlstr As String, sqlstr1 As String, sqlstr2 As String
        Dim minv As Long
        Dim ThisMonth As String
        Dim hd, emp As String
        Dim RecordView As Integer
        Dim p_TPROD1N As String, p_TPROD1L As String, V_Date As String
        'Code inserted for Progress'
        Dim myMsgboxProgress As Integer
        Dim progcnt As Integer
        Dim x As Long, x1 As Integer, k As Integer, mm As Long
        Dim d0, di, d1 As Date
        Dim x4specdeductin As Double, x4free As Double
        Dim pcode As Integer
        Dim amt1, amt2, amt3, amt4, amt5, amt6, amt7, amt8, amt9, amt10, amt11, amt12, amt13, amt14, amt15, amt16, amt17, amt18 As Double
        Dim amtR9, amtR11 As Double
        Dim mcount As Double, colno As Double

        Dim rs01 As New ADODB.Recordset
        Dim rs02 As New ADODB.Recordset
        Dim rs03 As New ADODB.Recordset
        Dim rs8 As New ADODB.Recordset, rs10 As New ADODB.Recordset

        ' RecordView is a new Integer that nothing here sets, so it is 0: the form is shown and
        ' the progress display is used.
        If RecordView = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| HQtr Wise Sales Vs Expense (Profit Report) ||"
        myform.Label3.Text = "HQtr Wise Sales Vs Expense Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        p_TPROD1N = P_TPROD1
        ' Val reads only the leading number, so P_TPROD1 "3,7" gives p_TPROD1L "3". The
        ' outstanding and expense rows use only this first district, while the other rows use the
        ' whole list.
        p_TPROD1L = Val(P_TPROD1)

        V_Date = Format(Val(Date.Now), "dd/MM/yyyy")

        myMsgboxProgress = 2
        x1 = 1

        amt1 = 0 : amt2 = 0 : amt5 = 0 : amt6 = 0 : amt9 = 0
        amtR9 = 0 : amt3 = 0 : amt10 = 0 : amt13 = 0 : amt14 = 0
        amt15 = 0 : amt11 = 0 : amt12 = 0 : amtR11 = 0 : amt8 = 0
        amt7 = 0 : amt16 = 0
        d0 = cdt1
        di = cdt2
        mcount = 1
        ' Row 0 holds headings, rows 1 to 10 amounts, row 11 stays blank, rows 12 to 16
        ' percentages, and row 17 is unused.
        myform.MSHFlexGrid1.Rows = 18
        myform.MSHFlexGrid1.set_Cols(1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "DESCRIPTION")
        myform.MSHFlexGrid1.set_ColWidth(0, 3500)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        ' Here myMsgboxProgress serves as the column index, starting at 1 after the description
        ' column.
        myMsgboxProgress = 1
        d1 = cdt1
        ' Adds one column for each one-month step of d1 while it is not past cdt2. From the first
        ' of one month to the end of the second month after it, this gives month columns 1 to 3
        ' and TOTAL in column 4. DateAdd keeps the day of month, so a start on the 15th steps to
        ' later 15ths, and a last month whose 15th falls after cdt2 gets no column.
        Do While d1 <= cdt2
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, myMsgboxProgress, Format(d1, "MMM yyyy"))
            myform.MSHFlexGrid1.set_ColWidth(myMsgboxProgress, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(myMsgboxProgress, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(myMsgboxProgress, 7)
            d1 = DateAdd("M", 1, d1)
            myMsgboxProgress = myMsgboxProgress + 1
        Loop
        ' The TOTAL column's index is the value colno reaches after the data loop below, because
        ' both loops step d1 the same way.
        myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, myMsgboxProgress, "TOTAL")
        myform.MSHFlexGrid1.set_ColWidth(myMsgboxProgress, 1600)
        myform.MSHFlexGrid1.set_ColAlignment(myMsgboxProgress, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(myMsgboxProgress, 7)

        myform.MSHFlexGrid1.set_TextMatrix(1, 0, "Gross Sale")
        myform.MSHFlexGrid1.set_TextMatrix(2, 0, "Net Sale")
        myform.MSHFlexGrid1.set_TextMatrix(3, 0, "Free Amt")
        myform.MSHFlexGrid1.set_TextMatrix(4, 0, "Net-Free Amt")
        myform.MSHFlexGrid1.set_TextMatrix(5, 0, "Credit Note")
        myform.MSHFlexGrid1.set_TextMatrix(6, 0, "Net Sale-Credit Note")

        myform.MSHFlexGrid1.set_TextMatrix(7, 0, "Collection")
        myform.MSHFlexGrid1.set_TextMatrix(8, 0, "Outstanding As On")

        myform.MSHFlexGrid1.set_TextMatrix(9, 0, "Sample/Gift Evaluation")
        myform.MSHFlexGrid1.set_TextMatrix(10, 0, "Total Exp. In HQtr")

        myform.MSHFlexGrid1.set_TextMatrix(12, 0, "Gross Sale Vs. Collection")
        myform.MSHFlexGrid1.set_TextMatrix(13, 0, "Net Sale Vs. Credit Note")
        myform.MSHFlexGrid1.set_TextMatrix(14, 0, "Net Sale Vs. Sample/Gift")
        myform.MSHFlexGrid1.set_TextMatrix(15, 0, "Net Sale Vs. Sample+Expense")
        myform.MSHFlexGrid1.set_TextMatrix(16, 0, "Collection Vs. Sample+Expense")

        ' This loop must step d1 exactly like the heading loop so that each colno lands under its
        ' own month heading.
        colno = 1
        d1 = cdt1
        x = myform.MSHFlexGrid1.get_Cols
        Do While d1 <= cdt2
            If RecordView = 0 Then
                k = CInt(colno)
                mm = k
                hd = "Profit Analysis By Sales/Expense From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' The first month opens the progress display and keeps its handle in progcnt.
                ' Later months poll it, and a True result closes the connection and ends the sub,
                ' leaving earlier months filled and no TOTAL column.
                If Val(mm) = 1 Then
                    progcnt = pmsSetProcess("Please Wait !!! Preparing Report.....", hd)
                Else
                    If pmsProcessStatus(progcnt, "") = True Then
                        cn.Close()
                        Exit Sub
                    End If
                End If
                emp = "Gathering Information....."

            End If

            ' These per-month values are cleared for each column. amt17 is cleared too, so amt16
            ' receives only this month's free value.
            amt1 = 0 : amt2 = 0 : amt17 = 0
            amt5 = 0 : amt6 = 0
            amt9 = 0 : amtR9 = 0 : amt3 = 0 : amt10 = 0
            x4free = 0

            ' Every query keeps both the overall period range and a text match of Jet's Format of
            ' the date against ThisMonth. The first and last columns therefore count only the days
            ' inside the period.
            ThisMonth = Format(d1, "MMM yy")

            'amt1 Sales by Sale Plus transfer all amount of Lessdiscount,ECESS,Dprate
            'amt2 Sales by Quantity with free sales ,and free
            'amt17 free Sales

            'amt5 Credit Note
            'amt6 Net Sales Less Credit Note

            ' SALES PLUS TRANSFER-OUT
            sqlstr1 = "select sum(gross) as mgross1 from (sale left join party on sale.pcode=party.pcode)" &
                " where party.partydistrict in (" & P_TPROD1 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND Format(SALE.INVDATE, 'MMM yy')='" & ThisMonth & "'"
            ' Transfer-outs count only when postinginreport is true. UNION ALL keeps both partial
            ' sums even when they are equal, and the outer SUM adds them. If both parts are NULL,
            ' the outer sum is NULL and the cell shows 0.00.
            sqlstr2 = "select sum(gross) as mgross1 from (transferout left join party on transferout.pcode=party.pcode)" &
            " where party.partydistrict in (" & P_TPROD1 & ") and transferout.invdate between # " & p_Dt1 & "# and # " &
            p_Dt2 & "# and postinginreport=true AND Format(TRANSFEROUT.INVDATE, 'MMM yy')='" & ThisMonth & "'"
            sqlstr = "select sum(mgross1) as mgross from (" & sqlstr1 & " union all " & sqlstr2 & ") "

            rs01 = Nothing
            rs01 = New ADODB.Recordset
            ' x4specdeductin is a scratch value shared by every row. It is reset to 0 before each
            ' read so that a NULL sum writes 0.00 rather than the previous row's figure.
            rs01.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
            x4specdeductin = 0
            If IsDBNull(rs01.Fields("mgross").Value) = False Then
                x4specdeductin = rs01.Fields("mgross").Value
                amt1 = x4specdeductin
            End If
            amt13 = amt13 + amt1
            ' The format gives two decimals and no grouping separators, so 1234.5 shows as
            ' "1234.50".
            myform.MSHFlexGrid1.set_TextMatrix(1, colno, Format(x4specdeductin, "########0.00"))
            If IsNothing(rs01) = False Then
                If rs01.State = 1 Then rs01.Close()
                rs01 = Nothing
            End If

            ' SALES BY QUANTITY WITH FREE SALE
            sqlstr1 = "select sum((quantity*rate)-discount) as m711a,sum((freequantity*rate)) as m711b from ((saledetail left join sale on sale.invno=saledetail.invno) left join party on party.pcode=sale.pcode) " &
            "where party.partydistrict in (" & P_TPROD1 & ") and " &
            "sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND Format(SALE.INVDATE, 'MMM yy')='" & ThisMonth & "'"
            sqlstr2 = "select sum((quantity*rate)-discount) as m711a,sum((freequantity*rate)) as m711b from ((transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno) left join party on party.pcode=transferout.pcode)" &
           "where party.partydistrict in (" & P_TPROD1 & ") and " &
           "transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and postinginreport=true AND Format(TRANSFEROUT.INVDATE, 'MMM yy')='" & ThisMonth & "'"
            ' m711 is line value minus discount and m712 is the value of free quantity. For
            ' quantity 10, rate 5, discount 2 and free quantity 2, row 2 gets 48.00, row 3 gets
            ' 10.00 and row 4 gets 38.00.
            sqlstr = "select sum(m711a) as m711,sum(m711b) as m712 from (" & sqlstr1 & " union all " & sqlstr2 & ") "
            rs01 = Nothing
            rs01 = New ADODB.Recordset
            rs01.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
            x4specdeductin = 0
            If IsDBNull(rs01.Fields("m711").Value) = False Then
                x4specdeductin = rs01.Fields("m711").Value
                amt2 = x4specdeductin
            End If
            amt14 = amt14 + amt2
            myform.MSHFlexGrid1.set_TextMatrix(2, colno, Format(x4specdeductin, "########0.00"))
            x4free = 0
            If IsDBNull(rs01.Fields("m712").Value) = False Then
                x4free = rs01.Fields("m712").Value
                amt17 = amt17 + x4free
            End If
            amt16 = amt16 + amt17
            myform.MSHFlexGrid1.set_TextMatrix(3, colno, Format(x4free, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(4, colno, Format(x4specdeductin - x4free, "########0.00"))

            If IsNothing(rs01) = False Then
                If rs01.State = 1 Then rs01.Close()
                rs01 = Nothing
            End If


            ' The credit note amount is the amount less lessdiscount, taken for parties in any
            ' listed district.
            sqlstr = "select sum(amount-lessdiscount) as m7 from (credit left join party on party.pcode=credit.pcode)" &
            " where credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and party.partydistrict in(" & P_TPROD1 & ") AND Format(credit.creditdate, 'MMM yy')='" & ThisMonth & "'"
            rs01 = Nothing
            rs01 = New ADODB.Recordset
            rs01.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
            x4specdeductin = 0
            If IsDBNull(rs01.Fields("m7").Value) = False Then
                x4specdeductin = rs01.Fields("m7").Value
                amt5 = x4specdeductin
                amt15 = amt15 + amt5
            End If
            If IsNothing(rs01) = False Then
                If rs01.State = 1 Then rs01.Close()
                rs01 = Nothing
            End If
            myform.MSHFlexGrid1.set_TextMatrix(5, colno, Format(x4specdeductin, "########0.00"))

            ' Net sale less credit note uses amt2 and amt5, each left at 0 when its query returned
            ' NULL. amt11 carries the running sum for the TOTAL column.
            myform.MSHFlexGrid1.set_TextMatrix(6, colno, Format(amt2 - amt5, "########0.00"))
            amt6 = amt2 - amt5
            amt11 = amt11 + (amt2 - amt5)

            ' Collection is the sum of cramount on money details of parties in the listed
            ' districts.
            sqlstr = "select sum(cramount) as m7 from (moneydetail left join party on party.pcode=moneydetail.pcode)" &
            " where party.partydistrict in (" & P_TPROD1 & ") and moneydetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND Format(moneyDETAIL.mdate, 'MMM yy')='" & ThisMonth & "'"
            rs01 = Nothing
            rs01 = New ADODB.Recordset
            rs01.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
            x4specdeductin = 0
            If IsDBNull(rs01.Fields("m7").Value) = False Then
                x4specdeductin = rs01.Fields("m7").Value
                amt9 = x4specdeductin
                amt12 = amt12 + amt9
            End If
            myform.MSHFlexGrid1.set_TextMatrix(7, colno, Format(x4specdeductin, "########0.00"))
            If IsNothing(rs01) = False Then
                If rs01.State = 1 Then rs01.Close()
                rs01 = Nothing
            End If

            ' Outstanding adds ReturnBalance for each party of the first district only, taken at
            ' d1, the stepped date of this column. Val turns each returned value into a number.
            ' Row 8 gets no TOTAL cell later.
            sqlstr = "select party.* from party where partydistrict=" & LTrim(RTrim(Str(p_TPROD1L)))
            rs10 = Nothing
            rs10 = New ADODB.Recordset
            rs10.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
            x4specdeductin = 0
            If rs10.RecordCount > 0 Then
                rs10.MoveFirst()
                Do While rs10.EOF = False
                    pcode = rs10.Fields("pcode").Value
                    x4specdeductin = x4specdeductin + Val(ReturnBalance(pcode, d1, cn, ""))
                    rs10.MoveNext()
                Loop
            End If
            If IsNothing(rs10) = False Then
                If rs10.State = 1 Then rs10.Close()
                rs10 = Nothing
            End If
            myform.MSHFlexGrid1.set_TextMatrix(8, colno, Format(x4specdeductin, "########0.00"))

            ' Sample + Gift + Other
            sqlstr = "select sum(total-prodwisediscount) as m7111 from [sample]  where headqtr in (" & P_TPROD1 & ")" &
            " and [sample].invdate  between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND Format([sample].invdate, 'MMM yy')='" & ThisMonth & "'"
            ' Samples and gifts are matched on the sample's headqtr, not on a party's district,
            ' and valued as total less prodwisediscount.
            rs01 = Nothing
            rs01 = New ADODB.Recordset
            rs01.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
            x4specdeductin = 0
            If IsDBNull(rs01.Fields("m7111").Value) = False Then
                x4specdeductin = rs01.Fields("m7111").Value
                amt10 = x4specdeductin
                amt7 = amt7 + amt10
            End If
            myform.MSHFlexGrid1.set_TextMatrix(9, colno, Format(x4specdeductin, "########0.00"))

            If IsNothing(rs01) = False Then
                If rs01.State = 1 Then rs01.Close()
                rs01 = Nothing
            End If

            ' Expense
            sqlstr = "select voucherdetail.*, VoucherHeadAdj.headper,VoucherHeadAdj.districtno " &
            " from (voucherdetail left join VoucherHeadAdj on voucherdetail.mno=VoucherHeadAdj.mno)" &
            " where voucherdetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and " &
            "VoucherHeadAdj.districtno in(" & P_TPROD1 & ") AND Format(voucherdetail.mdate, 'MMM yy')='" & ThisMonth & "'"
            rs8 = Nothing
            rs8 = New ADODB.Recordset
            ' The SQL takes the whole district list, but the loop adds only rows whose districtno
            ' equals the first district. Each row contributes dramount times headper percent, so
            ' 1000 at 25 adds 250.
            rs8.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
            x4specdeductin = 0
            If rs8.RecordCount > 0 Then
                rs8.MoveFirst()
                Do While rs8.EOF = False
                    minv = 0
                    minv = rs8.Fields("mno").Value
                    If rs8.RecordCount > 0 Then
                        If rs8.Fields("districtno").Value = p_TPROD1L Then
                            x4specdeductin = x4specdeductin + (rs8.Fields("dramount").Value * rs8.Fields("headper").Value / 100)
                        End If
                    End If
                    rs8.MoveNext()
                Loop
            End If
            If IsNothing(rs8) = False Then
                If rs8.State = 1 Then rs8.Close()
                rs8 = Nothing
            End If

            myform.MSHFlexGrid1.set_TextMatrix(10, colno, Format(x4specdeductin, "########0.00"))
            amt3 = x4specdeductin
            amt8 = amt8 + amt3

            ' Each percentage is computed only when both of its amounts are positive, otherwise it
            ' shows 0.00. For example, collection 450 on gross 1500 gives 30.00 in row 12. Rows 13
            ' to 16 relate credit, sample, and sample plus expense to net sale or collection.
            amt4 = 0
            If amt9 > 0 And amt1 > 0 Then amt4 = (amt9 / amt1) * 100
            myform.MSHFlexGrid1.set_TextMatrix(12, colno, Format(amt4, "########0.00"))
            amt4 = 0
            If amt2 > 0 And amt5 > 0 Then amt4 = (amt5 / amt2) * 100
            myform.MSHFlexGrid1.set_TextMatrix(13, colno, Format(amt4, "########0.00"))
            amt4 = 0
            If amt2 > 0 And amt10 > 0 Then amt4 = (amt10 / amt2) * 100
            myform.MSHFlexGrid1.set_TextMatrix(14, colno, Format(amt4, "########0.00"))
            amt4 = 0
            If amt2 > 0 And amt10 + amt3 > 0 Then amt4 = (amt10 + amt3) / amt2 * 100
            myform.MSHFlexGrid1.set_TextMatrix(15, colno, Format(amt4, "########0.00"))
            amt4 = 0
            If amt9 > 0 And amt10 + amt3 > 0 Then amt4 = (amt10 + amt3) / amt9 * 100
            myform.MSHFlexGrid1.set_TextMatrix(16, colno, Format(amt4, "########0.00"))

            colno = colno + 1
            ' This month step must mirror the heading loop to keep columns aligned.
            d1 = DateAdd("M", 1, d1)
        Loop


        ' After the loop colno indexes the TOTAL column. Row 4's total is derived as amt14 less
        ' amt16, and rows 8 and 11 get no total.
        myform.MSHFlexGrid1.set_TextMatrix(1, colno, Format(amt13, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(2, colno, Format(amt14, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(3, colno, Format(amt16, "########0.00"))

        myform.MSHFlexGrid1.set_TextMatrix(4, colno, Format(amt14 - amt16, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(5, colno, Format(amt15, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(6, colno, Format(amt11, "########0.00"))

        myform.MSHFlexGrid1.set_TextMatrix(7, colno, Format(amt12, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(9, colno, Format(amt7, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(10, colno, Format(amt8, "########0.00"))

        amt18 = 0
        ' Total percentages come from the summed amounts, not from an average of monthly
        ' percentages. Months of 100 on 200 and 100 on 800 give 20.00, not 31.25.
        If amt12 > 0 And amt13 > 0 Then amt18 = (amt12 / amt13) * 100
        myform.MSHFlexGrid1.set_TextMatrix(12, colno, Format(amt18, "########0.00"))

        amt18 = 0
        If amt14 > 0 And amt15 > 0 Then amt18 = (amt15 / amt14) * 100
        myform.MSHFlexGrid1.set_TextMatrix(13, colno, Format(amt18, "########0.00"))

        amt18 = 0
        If amt14 > 0 And amt7 > 0 Then amt18 = (amt7 / amt14) * 100
        myform.MSHFlexGrid1.set_TextMatrix(14, colno, Format(amt18, "########0.00"))

        amt18 = 0
        If amt14 > 0 And amt7 + amt8 > 0 Then amt18 = (amt7 + amt8) / amt14 * 100
        myform.MSHFlexGrid1.set_TextMatrix(15, colno, Format(amt18, "########0.00"))
        amt18 = 0
        If amt12 > 0 And amt7 + amt8 > 0 Then amt18 = (amt7 + amt8) / amt12 * 100
        myform.MSHFlexGrid1.set_TextMatrix(16, colno, Format(amt18, "########0.00"))

        ' This closes the progress display, then logs the form title and the first 200 characters
        ' of the label text for LoginOperator.
        pmsCloseProcess(progcnt)
        WriteUserlog(myform.Text(), Mid(myform.Label3.Text(), 1, 200), constring, LoginOperator)


        ' Closes the connection and drops the recordset references before forcing a garbage
        ' collection.
        cn.Close()
        rs01 = Nothing
        rs02 = Nothing
        rs03 = Nothing
        rs8 = Nothing
        rs10 = Nothing
        GC.Collect()

    End Sub
 
#End Region

End Class
