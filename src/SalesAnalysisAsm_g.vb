' Builds an on-screen sales analysis grid: for each RSM whose number is in the supplied list, it
' lists that RSM's ASMs, and under each ASM its MSRs with target, sales, percentages, collection,
' stock and outstanding figures. Each per-MSR figure sums one query's rows, each row weighted by
' the MSR's msrper share taken from partysharedetail, filtered to partyshare entries whose sdate
' falls in the report period. Per-ASM running totals feed a TOTAL row, which is then folded into
' grand totals shown on a final G TOTAL row. Two private helpers vet the ID list and date text
' before any database work starts.
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' myform is late-bound and must expose MSHFlexGrid1, Label3, Text, Show and Hide. asmn holds
    ''' comma-separated RSM numbers despite its name. P_RTYPE picks sale (1), transferout (2) or
    ''' both (3). pss picks the sales amount basis. ReportDis is a percentage cut from the sales
    ''' figure. letterformat 0 shows the form and a progress window.
    ''' </summary>
    Public Sub SalesAnalysisAsm_g(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal asmn As Object, ByVal pss As Object, ByVal ReportDis As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' With this in force, a statement that raises an error is skipped and execution carries on
        ' at the next line, so the report always runs to the end or to an explicit Return.
        On Error Resume Next
        Dim i As Object

        ' asmn is reduced to a list of plain integers before it is spliced into the RSM IN clause;
        ' a bad entry or a bad date text ends the method before the connection opens.
        Dim asmList As String = NumericIdListOrNothing(asmn)
        If asmList Is Nothing OrElse Not IsDateText(p_Dt1) OrElse Not IsDateText(p_Dt2) Then Exit Sub

        Dim mC As New ADODB.Connection
        ADOStrcnn = constring
        mC.Open(constring)
        Dim pcode As Integer
        Dim Td As Date = Now
        ' Midnight of today, so the 21-day due test below compares whole dates without the time of
        ' day.
        Dim TodDt As Date = Td.Date
        ' Each name gets its own Recordset. rs2 and rs9 are reopened many times, so every Open
        ' must be matched by a Close before the same object is opened again.
        Dim rs, rs1, rs2, rs3, rs4, rs5, rs6, rs7, rs8, rs9 As New ADODB.Recordset
        ' Per-ASM accumulators: a target, b sales, c and e percentages, d secondary, f collection,
        ' g stock, h due, j open outstanding. k is never assigned after its reset, so it supplies
        ' the 0.00 written to empty cells.
        Dim a, b, c, d, e, f, g, h, j, k As Double
        Dim srl As Integer
        ' Grand totals: each one gathers one of the per-ASM accumulators at every TOTAL row.
        Dim AllAsmtotall, AllAsmtotal, AllAsmtotalc, AllAsmtotald, AllAsmtotale, AllAsmtotalf, AllAsmtotalg, AllAsmtotalh, AllAsmtotalj As Double
        Dim RowBuf(12) As String
        ' Rows starts at MyRow + 3 (4 = 1 + 3). Every later MyRow step is paired with a Rows + 1,
        ' so the row being written always exists in the grid.
        srl = 4
        myform.MSHFlexGrid1.Rows = srl
        myform.MSHFlexGrid1.set_Cols(11)
        myform.MSHFlexGrid1.FixedCols = 2
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "MSR & ASM Wise Overall Analysis By RSM"
        myform.Label3.Text = "MSR && ASM Wise Overall Analysis By RSM From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")

        RowBuf(1) = "CODE"
        RowBuf(2) = "NAME"

        RowBuf(3) = "TARGET"
        RowBuf(4) = "PRIMARY SALE"
        RowBuf(5) = "T/P(%) PER"  'Target / Primary Percentage.
        RowBuf(6) = "SECO. SALE"
        RowBuf(7) = "T/S(%) PER"
        RowBuf(8) = "COLLECTION"
        RowBuf(9) = "Stock Holding"
        RowBuf(10) = "DUE OUTSTANDING"
        RowBuf(11) = "OPEN OUTSTANDING"

        ' RowBuf is filled from index 1, so column i takes RowBuf(i + 1): column 0 CODE through
        ' column 10 OPEN OUTSTANDING.
        For i = 0 To 10
            myform.MSHFlexGrid1.set_TextMatrix(0, i, RowBuf(i + 1))

        Next
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)


        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)

        myform.MSHFlexGrid1.set_ColWidth(4, 1200)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)

        myform.MSHFlexGrid1.set_ColWidth(6, 1200)
        myform.MSHFlexGrid1.set_ColWidth(7, 1200)

        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)

        myform.MSHFlexGrid1.set_ColWidth(10, 1500)
        ' In the flex grid alignment values, 1 is left-centre for the code and name columns and 7
        ' is right-centre for the nine numeric columns.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        a = 0
        b = 0
        c = 0
        d = 0
        e = 0
        f = 0
        g = 0
        h = 0
        j = 0


        ' A nonzero letterformat hides the form and also skips the progress window inside the RSM
        ' loop.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        Dim MyRow As Integer, cnt As Double
        MyRow = 1
        Dim Myx As String

        Dim StrRsm As String = "select rsm.rsmname,rsm.rsmno from rsm where rsmno IN (" & asmList & ") "
        ' Cursor type 3 is the ADO static cursor, which gives a real RecordCount; MoveFirst is
        ' only attempted when rows exist.
        rs.Open(StrRsm, mC, 3)
        If rs.RecordCount > 0 Then rs.MoveFirst()
        Dim RecCnt As Long = rs.RecordCount
        Dim t As String
        Dim regcurase As Double
        Dim msgtxt, TopPnl As String
        Dim pb As Integer
        Dim xb As Long
        ' Outer level of the three nested loops: RSM, then ASM (rs8), then MSR (rs4).
        While rs.EOF = False
            If letterformat = 0 Then
                ' AbsolutePosition is 1 only on the first RSM, which opens the progress window;
                ' each later RSM polls it instead.
                Myx = CStr(rs.AbsolutePosition)
                xb = CLng(Myx)
                TopPnl = "MSR & ASM Wise Overall Analysis By RSM" & cdt1 & " To " & cdt2
                If Val(xb) = 1 Then
                    pb = pmsSetProcess("Please Wait !!! Preparing Report.....", TopPnl)

                Else
                    ' A True status closes the RSM recordset and the connection, then leaves
                    ' without writing any grand total row.
                    If pmsProcessStatus(pb, "") = True Then
                        rs.Close()
                        mC.Close()
                        Return
                    End If

                End If
                msgtxt = "Gathering Information....."

            End If

            t = rs.Fields("rsmno").Value

            ' The RSM name goes on its own yellow bold row, and one blank row is left after it.
            MyRow = MyRow + 1

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            myform.MSHFlexGrid1.Row = MyRow
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(MyRow, 1, rs.Fields("rsmname").Value)
            MyRow = MyRow + 1

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            ' t comes from the rsmno column and is placed directly into the IN clause.
            Dim StrAsm = "select asm.* from asm where rsmno IN (" & t & ")"
            rs8.Open(StrAsm, mC, 3)
            If rs8.RecordCount > 0 Then rs8.MoveFirst()
            Dim asmcount As Double = 0
            While rs8.EOF = False
                ' The ASM name goes in bold on its own row, and its MSR rows follow right below
                ' with no gap.
                MyRow = MyRow + 1

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                Dim asmcode As Integer = rs8.Fields("asmno").Value

                myform.MSHFlexGrid1.Row = MyRow
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(MyRow, 1, rs8.Fields("asmname").Value)

                MyRow = MyRow + 1

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                Dim StrMsr = "select msr.* from msr where asmno in  (" & asmcode & ")"
                rs4.Open(StrMsr, mC, 3)
                If rs4.RecordCount > 0 Then rs4.MoveFirst()

                ' The accumulators restart for each ASM, so every TOTAL row covers only that ASM's
                ' MSRs.
                a = 0
                b = 0
                c = 0
                d = 0
                e = 0
                j = 0
                f = 0
                g = 0
                h = 0
                k = 0
                regcurase = 0

                Dim msrcode As String

                While rs4.EOF = False
                    msrcode = rs4.Fields("msrno").Value

                    ' Str puts a leading space before non-negative numbers, so codes show as "
                    ' 12".
                    myform.MSHFlexGrid1.set_TextMatrix(MyRow, 0, Str(rs4.Fields("msrno").Value))
                    cnt = cnt + 1

                    ' The column widths are set again on every MSR row, to the same values used
                    ' for the header.
                    myform.MSHFlexGrid1.set_ColWidth(0, 1000)
                    myform.MSHFlexGrid1.set_ColWidth(1, 3000)
                    myform.MSHFlexGrid1.set_ColWidth(2, 1500)
                    myform.MSHFlexGrid1.set_ColWidth(3, 1500)

                    myform.MSHFlexGrid1.set_ColWidth(4, 1200)
                    myform.MSHFlexGrid1.set_ColWidth(5, 1500)

                    myform.MSHFlexGrid1.set_ColWidth(6, 1200)
                    myform.MSHFlexGrid1.set_ColWidth(7, 1200)

                    myform.MSHFlexGrid1.set_ColWidth(8, 1500)
                    myform.MSHFlexGrid1.set_ColWidth(9, 1500)

                    myform.MSHFlexGrid1.set_ColWidth(10, 1500)
                    myform.MSHFlexGrid1.set_TextMatrix(MyRow, 1, rs4.Fields("msrname").Value)

                    ''''''''''''Target
                    Dim StrT = "select sum(amount) as [gr1] from target where targetmonth  between # " & p_Dt1 & "# and # " & p_Dt2 & "# and msrno in (" & msrcode & ")"
                    ' rs1 stays open until after the T/S percentage below, because the T/P and T/S
                    ' columns both read gr1 again.
                    rs1.Open(StrT, mC, 3)
                    ' A positive target is written and added to a; anything else shows 0.00 and
                    ' adds nothing.
                    If rs1.Fields("gr1").Value > 0 Then

                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 2, Format(rs1.Fields("gr1").Value, "########0.00"))
                        a = a + rs1.Fields("gr1").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 2, Format(k, "########0.00"))

                    End If

                    Dim totaldpvalue As Double = 0

                    ' The sales source for the PRIMARY SALE column depends on P_RTYPE. Transferout
                    ' rows count only when postinginreport is true, and parties must have an MSR
                    ' share dated inside the period.
                    If P_RTYPE = 1 Then  'Primary Sales

                        StrT = "select sale.pcode,sale.gross,sale.total,sale.prodwisediscount,sale.invdate from sale " & _
                                            "where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in " & _
                                            "(select partysharedetail.partycode from partysharedetail where msrno in (" & msrcode & ") and sno in " & _
                                            "(select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"

                    ElseIf P_RTYPE = 2 Then 'Secondary Sales

                        StrT = "select transferout.pcode,transferout.gross,transferout.total,transferout.prodwisediscount,transferout.invdate from transferout " & _
                                            "where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and postinginreport = true) and pcode in " & _
                                            "(select partysharedetail.partycode from partysharedetail where msrno in (" & msrcode & ") and sno in " & _
                                            "(select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"

                    ElseIf P_RTYPE = 3 Then
                        ' For type 3, the sale and transferout queries select the same five
                        ' columns in the same order, so their rows can be appended into one set.
                        Dim StrT1 = "select sale.pcode,sale.gross,sale.total,sale.prodwisediscount,sale.invdate from sale " & _
                        "where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in " & _
                        "(select partysharedetail.partycode from partysharedetail where msrno in (" & msrcode & ") and sno in " & _
                        "(select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"

                        Dim StrT2 = "select transferout.pcode,transferout.gross,transferout.total,transferout.prodwisediscount,transferout.invdate from transferout " & _
                        "where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  postinginreport = true) and pcode in " & _
                        "(select partysharedetail.partycode from partysharedetail where msrno in (" & msrcode & ") and sno in " & _
                        "(select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"

                        Dim strqr As String
                        ' UNION ALL keeps rows that are identical in every selected column, so
                        ' a sale and a transfer with the same party, amounts and dates are
                        ' both counted.
                        strqr = StrT1 & " union all " & StrT2

                        If strqr Is Nothing Then strqr = ""
                        StrT = strqr
                    End If
                    ' Each sales row is weighted by this MSR's share of that row's party.
                    rs9.Open(StrT, mC, 3)
                    If rs9.RecordCount > 0 Then rs9.MoveFirst()

                    While rs9.EOF = False

                        pcode = rs9.Fields("pcode").Value


                        ' The share lookup is run again for every sales row. Only the first
                        ' matching partysharedetail row is read, because Fields reads the current
                        ' record just after Open.
                        Dim StrS = "select partysharedetail.* from partysharedetail where msrno in (" & msrcode & ") and partycode in (" & pcode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                        rs2.Open(StrS, mC, 3)

                        ' Example: msrper 40 on a row with gross 1000 gives 400 for pss 1. For pss
                        ' 3 with total 1000 and prodwisediscount 100, it gives 0.4 × 900 = 360.
                        ' Any other pss adds nothing.
                        If pss = 1 Then
                            totaldpvalue = totaldpvalue + ((rs2.Fields("msrper").Value / 100) * rs9.Fields("gross").Value)
                        ElseIf pss = 2 Then
                            totaldpvalue = totaldpvalue + ((rs2.Fields("msrper").Value / 100) * rs9.Fields("total").Value)
                        ElseIf pss = 3 Then
                            totaldpvalue = totaldpvalue + ((rs2.Fields("msrper").Value / 100) * (rs9.Fields("total").Value - rs9.Fields("prodwisediscount").Value))
                        End If

                        rs2.Close()
                        rs9.MoveNext()
                    End While
                    rs9.Close()
                    ' The report discount is taken off the summed figure: 5000 with ReportDis 10
                    ' becomes 5000 − 500 = 4500.
                    If ReportDis > 0 Then totaldpvalue = totaldpvalue - ((totaldpvalue * ReportDis) / 100)


                    If totaldpvalue > 0 Then
                        ' Only a positive sales figure is added to b; otherwise the cell shows
                        ' 0.00.
                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 3, Format(totaldpvalue, "########0.00"))
                        b = b + totaldpvalue

                    Else

                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 3, Format(k, "########0.00"))

                    End If

                    ' The T/P percentage is sales over target: 4500 against a target of 6000 gives
                    ' 75.00. It is written only when the target, the sales and the ratio are all
                    ' positive.
                    If rs1.Fields("gr1").Value > 0 AndAlso (((totaldpvalue / rs1.Fields("gr1").Value) * 100) > 0 And (totaldpvalue > 0)) Then

                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 4, Format(((totaldpvalue / rs1.Fields("gr1").Value) * 100), "########0.00"))
                        ' c gathers each MSR's percentage here, but the TOTAL row replaces c with
                        ' a ratio worked out from a and b.
                        c = c + ((totaldpvalue / rs1.Fields("gr1").Value) * 100)
                    Else

                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 4, Format(k, "########0.00"))
                    End If

                    Dim StrpA As String

                    StrpA = "select inventory.* from inventory where (dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrcode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ))"


                    ' Inventory rows dated in the period for this MSR's parties; their weighted
                    ' amount is subtracted from sales to give the SECO. SALE column.
                    rs3.Open(StrpA, mC, 3)
                    If rs3.RecordCount > 0 Then rs3.MoveFirst()
                    Dim totalpdvalue As Double = 0
                    While rs3.EOF = False

                        pcode = rs3.Fields("pcode").Value


                        Dim StrS = "select partysharedetail.* from partysharedetail where msrno in (" & msrcode & ") and partycode in (" & pcode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                        rs2.Open(StrS, mC, 3)

                        ' Same weighting rule as sales: msrper percent of each inventory row's
                        ' amount.
                        totalpdvalue = totalpdvalue + ((rs2.Fields("msrper").Value / 100) * rs3.Fields("amount").Value)

                        rs2.Close()
                        rs3.MoveNext()
                    End While
                    rs3.Close()

                    ' SECO. SALE is sales minus weighted stock, e.g. 4500 − 1500 = 3000. It shows
                    ' 0.00 when there is no stock or the difference is not positive.
                    If totalpdvalue > 0 And ((totaldpvalue - totalpdvalue)) > 0 Then

                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 5, Format(((totaldpvalue - totalpdvalue)), "########0.00"))
                        d = d + (totaldpvalue - totalpdvalue)
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 5, Format(k, "########0.00"))

                    End If

                    ' The T/S percentage is secondary sales over target: 3000 / 6000 gives 50.00.
                    ' It needs a positive target, sales and stock, and a positive ratio.
                    If rs1.Fields("gr1").Value > 0 AndAlso (((totaldpvalue - totalpdvalue) / rs1.Fields("gr1").Value) * 100) > 0 And (totaldpvalue > 0) And (totalpdvalue > 0) Then

                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 6, Format(((totaldpvalue - totalpdvalue) / rs1.Fields("gr1").Value) * 100, "########0.00"))
                        e = e + (((totaldpvalue - totalpdvalue) / rs1.Fields("gr1").Value) * 100)
                    Else

                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 6, Format(k, "########0.00"))

                    End If
                    ' gr1 is no longer read for this MSR, so rs1 is closed here and can be
                    ' reopened on the next MSR.
                    rs1.Close()

                    Dim StrPC As String

                    StrPC = "select moneydetail.* from moneydetail where (mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrcode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ))"

                    ' Collection sums the MSR's share of cramount for moneydetail rows whose mdate
                    ' falls in the period.
                    rs9.Open(StrPC, mC, 3)
                    If rs9.RecordCount > 0 Then rs9.MoveFirst()
                    Dim totalcvalue As Double = 0
                    While rs9.EOF = False
                        pcode = rs9.Fields("pcode").Value


                        Dim StrS = "select partysharedetail.* from partysharedetail where msrno in (" & msrcode & ") and partycode in (" & pcode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                        rs2.Open(StrS, mC, 3)

                        ' Unlike the other loops, rs9 is advanced before rs2 is closed; the two
                        ' recordsets are independent, so the order does not change the result.
                        totalcvalue = totalcvalue + ((rs2.Fields("msrper").Value / 100) * rs9.Fields("cramount").Value)
                        rs9.MoveNext()
                        rs2.Close()
                    End While
                    rs9.Close()


                    If totalcvalue > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 7, Format(totalcvalue, "########0.00"))
                        f = f + (totalcvalue)

                    Else

                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 7, Format(k, "########0.00"))
                    End If
                    Dim StrpA1 As String

                    StrpA1 = "select inventory.* from inventory where (dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrcode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ))"


                    ' The Stock Holding column sums the MSR's share of inventory amounts over the
                    ' same date and party filters as the stock query above.
                    rs9.Open(StrpA1, mC, 3)
                    If rs9.RecordCount > 0 Then rs9.MoveFirst()
                    Dim stotalpdvalue As Double = 0
                    While rs9.EOF = False

                        pcode = rs9.Fields("pcode").Value


                        Dim StrS = "select partysharedetail.* from partysharedetail where msrno in (" & msrcode & ") and partycode in (" & pcode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                        rs2.Open(StrS, mC, 3)

                        stotalpdvalue = stotalpdvalue + ((rs2.Fields("msrper").Value / 100) * rs9.Fields("amount").Value)


                        rs2.Close()
                        rs9.MoveNext()
                    End While
                    rs9.Close()
                    If stotalpdvalue > 0 Then

                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 8, Format(stotalpdvalue, "########0.00"))
                        g = g + stotalpdvalue

                    Else

                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 8, Format(k, "########0.00"))

                    End If

                    'End Stock

                    Dim outms As Double = 0
                    ' stotalcvalue collects the due outstanding amount and outms the open
                    ' outstanding amount.
                    Dim stotalcvalue As Double = 0
                    Dim StrC As String

                    ' Outstanding rows have no invoice-date filter: any row still unpaid (paid <
                    ' gross) for a party with a share in the period counts, whatever its age.
                    If P_RTYPE = 1 Then  'Primary Sales

                        StrC = "select sale.pcode,sale.lrdate,sale.gross,sale.paid,sale.invdate from sale where paid < gross and pcode in " & _
                                            "(select partysharedetail.partycode from partysharedetail where msrno in (" & msrcode & ") and sno in " & _
                                            "(select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"


                    ElseIf P_RTYPE = 2 Then 'Secondary Sales

                        StrC = "select transferout.pcode,transferout.lrdate,transferout.gross,transferout.paid,transferout.invdate from transferout where paid < gross and postinginreport = true and pcode in " & _
                                            "(select partysharedetail.partycode from partysharedetail where msrno in (" & msrcode & ") and sno in " & _
                                            "(select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"

                    ElseIf P_RTYPE = 3 Then 'Both Sale

                        Dim StrK2 = "select sale.pcode,sale.lrdate,sale.gross,sale.paid,sale.invdate from sale where paid < gross and pcode in " & _
                        "(select partysharedetail.partycode from partysharedetail where msrno in (" & msrcode & ") and sno in " & _
                        "(select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"

                        Dim StrK1 = "select transferout.pcode,transferout.lrdate,transferout.gross,transferout.paid,transferout.invdate from transferout where paid < gross and postinginreport = true and pcode in " & _
                        "(select partysharedetail.partycode from partysharedetail where msrno in (" & msrcode & ") and sno in " & _
                        "(select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"

                        ' Same pairing as for sales: sale rows first, then transferout rows, with
                        ' matching column lists.
                        StrC = StrK2 & " union all " & StrK1 & " "

                    End If
                    rs9.Open(StrC, mC, 3)
                    If rs9.RecordCount > 0 Then rs9.MoveFirst()

                    While rs9.EOF = False

                        pcode = rs9.Fields("pcode").Value


                        Dim StrS = "select partysharedetail.* from partysharedetail where msrno in (" & msrcode & ") and partycode in (" & pcode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                        rs2.Open(StrS, mC, 3)

                        Dim lrdt As Date = rs9.Fields("lrdate").Value
                        ' A row becomes due 21 days after lrdate. For lrdate 1 March, the limit is
                        ' 22 March; on 25 March the weighted unpaid part (gross − paid) counts as
                        ' due, and on 20 March it counts as open.
                        lrdt = lrdt.AddDays(21)

                        ' Rows without an lrdate are always treated as open outstanding.
                        If IsDBNull(rs9.Fields("lrdate").Value) Then
                            outms = outms + ((rs2.Fields("msrper").Value / 100) * (rs9.Fields("gross").Value - rs9.Fields("paid").Value))

                        ElseIf lrdt <= TodDt Then

                            stotalcvalue = stotalcvalue + ((rs2.Fields("msrper").Value / 100) * (rs9.Fields("gross").Value - rs9.Fields("paid").Value))
                        Else
                            outms = outms + ((rs2.Fields("msrper").Value / 100) * (rs9.Fields("gross").Value - rs9.Fields("paid").Value))


                        End If

                        rs2.Close()
                        rs9.MoveNext()
                    End While
                    rs9.Close()
                    If stotalcvalue > 0 Then

                        ' Due amounts are added to h, and open amounts to j below; each cell shows
                        ' 0.00 when its figure is not positive.
                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 9, Format(stotalcvalue, "########0.00"))
                        h = h + (stotalcvalue)

                    Else

                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 9, Format(k, "########0.00"))

                    End If

                    If (outms > 0) Then

                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 10, Format(outms, "########0.00"))
                        j = j + outms
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 10, Format(k, "########0.00"))

                    End If

                    regcurase = regcurase + 1
                    ' After the last MSR, this step and the next leave one blank row before the
                    ' TOTAL row.
                    MyRow = MyRow + 1

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    rs4.MoveNext()
                End While

                rs4.Close()

                asmcount = asmcount + 1
                MyRow = MyRow + 1

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                myform.MSHFlexGrid1.set_TextMatrix(MyRow, 1, "TOTAL")


                ' Unlike the MSR cells, the TOTAL cells are written even when they are zero.
                myform.MSHFlexGrid1.set_TextMatrix(MyRow, 2, Format(a, "########0.00"))

                ' Grand totals add up each area's subtotal. The percentage columns c and e are
                ' taken from the summed target and sales instead.
                AllAsmtotall = AllAsmtotall + a
                myform.MSHFlexGrid1.set_TextMatrix(MyRow, 3, Format(b, "########0.00"))
                AllAsmtotal = AllAsmtotal + b
                ' Example: a target of 10000 and sales of 8000 give c = 80.00. A zero target gives
                ' 0 instead of a division by zero.
                If a > 0 Then c = (b / a) * 100 Else c = 0
                myform.MSHFlexGrid1.set_TextMatrix(MyRow, 4, Format(c, "########0.00"))
                ' This running sum is overwritten at the G TOTAL row, so only the summed sales and
                ' targets decide the final percentage.
                AllAsmtotalc = AllAsmtotalc + c
                myform.MSHFlexGrid1.set_TextMatrix(MyRow, 5, Format(d, "########0.00"))
                AllAsmtotald = AllAsmtotald + d
                If a > 0 Then e = (d / a) * 100 Else e = 0
                myform.MSHFlexGrid1.set_TextMatrix(MyRow, 6, Format(e, "########0.00"))
                AllAsmtotale = AllAsmtotale + e

                myform.MSHFlexGrid1.set_TextMatrix(MyRow, 7, Format(f, "########0.00"))
                AllAsmtotalf = AllAsmtotalf + f

                myform.MSHFlexGrid1.set_TextMatrix(MyRow, 8, Format(g, "########0.00"))

                AllAsmtotalg = AllAsmtotalg + g
                myform.MSHFlexGrid1.set_TextMatrix(MyRow, 9, Format(h, "########0.00"))

                AllAsmtotalh = AllAsmtotalh + h

                myform.MSHFlexGrid1.set_TextMatrix(MyRow, 10, Format(j, "########0.00"))

                AllAsmtotalj = AllAsmtotalj + j

                ' The cell-style properties act on the current Row and Col, so each TOTAL cell
                ' must be selected before it is made bold.
                myform.MSHFlexGrid1.Row = MyRow
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellFontBold = True


                myform.MSHFlexGrid1.Row = MyRow
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.Row = MyRow
                myform.MSHFlexGrid1.Col = 3
                myform.MSHFlexGrid1.CellFontBold = True


                myform.MSHFlexGrid1.Row = MyRow
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.Row = MyRow
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.Row = MyRow
                myform.MSHFlexGrid1.Col = 6
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.Row = MyRow
                myform.MSHFlexGrid1.Col = 7
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.Row = MyRow
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.Row = MyRow
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.Row = MyRow
                myform.MSHFlexGrid1.Col = 10
                myform.MSHFlexGrid1.CellFontBold = True

                rs8.MoveNext()
                ' This step and the next ASM's first step leave one blank row between one ASM's
                ' TOTAL row and the next ASM's name.
                MyRow = MyRow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End While

            rs8.Close()

            rs.MoveNext()
        End While

        rs.Close()
        ' The G TOTAL row sits one row below the last ASM's blank row. Rows is not extended here,
        ' because it is already at least MyRow + 2.
        MyRow = MyRow + 1

        ' cnt counts every MSR row in all RSMs and is appended straight after the label text.
        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 1, "G TOTAL" & cnt)
        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 2, Format(AllAsmtotall, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 3, Format(AllAsmtotal, "########0.00"))
        ' The grand percentages are recomputed from the grand target and sales, replacing the sums
        ' collected at each TOTAL row. For example, a grand target of 20000 and sales of 15000
        ' give 75.00.
        If AllAsmtotall > 0 Then AllAsmtotalc = (AllAsmtotal / AllAsmtotall) * 100 Else AllAsmtotalc = 0
        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 4, Format(AllAsmtotalc, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 5, Format(AllAsmtotald, "########0.00"))
        If AllAsmtotall > 0 Then AllAsmtotale = (AllAsmtotald / AllAsmtotall) * 100 Else AllAsmtotale = 0
        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 6, Format(AllAsmtotale, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 7, Format(AllAsmtotalf, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 8, Format(AllAsmtotalg, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 9, Format(AllAsmtotalh, "########0.00"))

        myform.MSHFlexGrid1.set_TextMatrix(MyRow, 10, Format(AllAsmtotalj, "########0.00"))

        ' Each G TOTAL cell is selected in turn so it can be made bold and yellow, matching the
        ' RSM name rows.
        myform.MSHFlexGrid1.Row = MyRow
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.Row = MyRow
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.Row = MyRow
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.Row = MyRow
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.Row = MyRow
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.Row = MyRow
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.Row = MyRow
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.Row = MyRow
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.Row = MyRow
        myform.MSHFlexGrid1.Col = 9
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.Row = MyRow
        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        ' pb is still 0 when letterformat is nonzero, because no progress window was opened in
        ' that case.
        pmsCloseProcess(pb)
        mC.Close()

    End Sub

    ''' <summary>
    ''' Splits the value on commas, trims and parses each piece as a Long in the invariant culture,
    ''' and rejoins the parsed numbers. " 12, 7" becomes "12,7"; "12,,7" or "12,x" gives Nothing;
    ''' Nothing or DBNull input gives Nothing.
    ''' </summary>
    Private Function NumericIdListOrNothing(ByVal ids As Object) As String
        If ids Is Nothing OrElse IsDBNull(ids) Then Return Nothing
        Dim parts As New System.Collections.Generic.List(Of String)
        For Each part As String In CStr(ids).Split(","c)
            Dim id As Long
            ' A single piece that fails to parse rejects the whole list, rather than being
            ' dropped.
            If Not Long.TryParse(part.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, id) Then Return Nothing
            parts.Add(id.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        ' The joined text holds only the canonical digits, with an optional minus sign, of each
        ' parsed ID, separated by commas.
        Return String.Join(",", parts.ToArray())
    End Function

    ''' <summary>
    ''' True when the text parses as a date in either the invariant or the current culture. Only the
    ''' check uses the parse; the caller still inserts the original text between # marks in the SQL.
    ''' </summary>
    Private Function IsDateText(ByVal s As String) As Boolean
        Dim parsed As Date
        If s Is Nothing Then Return False
        ' The invariant culture is tried first, and the current culture only if that attempt
        ' fails; surrounding whitespace is allowed in both.
        Return Date.TryParse(s, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AllowWhiteSpaces, parsed) OrElse
            Date.TryParse(s, System.Globalization.CultureInfo.CurrentCulture, System.Globalization.DateTimeStyles.AllowWhiteSpaces, parsed)
    End Function

End Class
