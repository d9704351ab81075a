Imports ADODB
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Fills MSHFlexGrid1 on myform with a product-by-month analysis for each chosen district. Each
    ''' district gets a yellow header row, one row per saleable product with twelve figures per
    ''' month, and a bold total row, and a grand total row closes the grid. qtype picks the
    ''' primary-sale source, P_TPROD1 is the district list, and p_Dt1 and p_Dt2 bound the queried
    ''' dates. h_cdt1 opens the first month's opening-inventory window, and letterformat decides
    ''' whether the form and a progress dialog are shown.
    ''' </summary>
    Public Sub TerritoryPerHeadQtr(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal h_cdt1 As DateTime, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next line runs, so a failed query or grid write
        ' does not stop the report.
        On Error Resume Next
        Dim PmsErrorLog As New clsPmsErrorLog
        Dim v_connect As Connection
        ' v_rs is recreated for each per-month query, v_rs2 holds the saleable products and v_rs3
        ' the chosen districts.
        Dim v_rs As Recordset
        Dim v_rs2 As Recordset
        Dim v_rs3 As Recordset
        Dim rptstring1 As String
        v_connect = New Connection
        ' This one connection serves every query below and is closed either at the end or on the
        ' early exit from the progress check.
        v_connect.Open(constring)
        Dim dt11 As String
        Dim dt311 As String
        Dim cdt As Date
        Dim i As Integer
        Dim j As Integer
        Dim ts As Integer
        Dim m As Integer
        Dim mtarget As Long, mactual As Long, mopstr As Double, mopact As Double, mclstr As Double, mclact As Double
        Dim mbudgetq As String, mprev1q As String
        Dim mbudgeta As String, mprev1a As String
        Dim mbudgetq1 As Double, mprev1q1 As Double, mbudgeta1 As Double, mprev1a1 As Double
        Dim sqlqst As String, sqlqst1 As String, sqlrt As String, sqlrt1 As String
        ' b_arr collects each district's column totals and c_arr the grand totals. Both are
        ' indexed by grid column number, so slot j always belongs to grid column j.
        Dim gridarr(500) As Double, b_arr(1500) As Double, c_arr(1500) As Double
        Dim mopqty1 As Double, mopamt1 As Double, mqty1 As Double, mamt1 As Double, mclqty1 As Double, mclamt1 As Double
        Dim mopqty As Double, mopamt As Double, mqty As Double, mamt As Double, mclqty As Double, mclamt As Double
        Dim mopqty__1 As Double, mopamt__1 As Double, mqty__1 As Double, mamt__1 As Double, mclqty__1 As Double, mclamt__1 As Double
        Dim sqlq As Double, sqla As Double, dt111 As String, dt3111 As String
        Dim Bgrid As String
        Dim proccnt As Long
        Dim totcnt As Long
        Dim mdistrict As String
        v_rs = New Recordset
        v_rs3 = New Recordset
        v_rs2 = New Recordset
        ' A letterformat of 0 shows the form. Any other value hides it, and the progress-dialog
        ' block in the district loop is skipped as well.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Rebuilds Label3's font as a bold copy with the same name and size.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
        myform.Text = "||Monthly Territory Performance Analysis Of HQtr||"
        myform.Label3.Text = "Monthly Territory Performance Analysis Of HQtr From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' While the header is built, i is the running column index. Columns 0 and 1 are fixed, so
        ' month blocks start at column 2.
        i = 0
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "P NO")
        myform.MSHFlexGrid1.set_ColWidth(i, 800)
        myform.MSHFlexGrid1.set_ColAlignment(i, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "HQtr / PRODUCT")
        myform.MSHFlexGrid1.set_ColWidth(i, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1

        ' Adds one block of twelve columns per month. cdt steps by whole months from cdt1 while it
        ' stays on or before cdt2, so a range from the 15th of one month to the 10th of the month
        ' two later gives only two blocks, because the third step lands on the 15th, past cdt2.
        ' The data, district-total and grand-total loops repeat the same stepping, which keeps
        ' their column counts matched to these headers.
        cdt = cdt1
        Do While cdt <= cdt2
            ' The grid grows by exactly twelve columns per month, one for each header set below,
            ' added to whatever column count it already has.
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 12)
            ' Only the first column of each block carries the month, as the upper-case month
            ' abbreviation and two-digit year joined to the label with no space.
            myform.MSHFlexGrid1.set_TextMatrix(0, i, UCase(Format(cdt, "MMM yy")) & "OP QTY(Q)")
            myform.MSHFlexGrid1.set_ColWidth(i, 1700)
            myform.MSHFlexGrid1.set_ColAlignment(i, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "OP INV(A)")
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(i, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "TARGET(Q)")
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(i, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "TARGET(A)")
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(i, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "PRY SALE(Q)")
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(i, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "PRY SALE(A)")
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(i, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "CREDIT(Q)")
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(i, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "CREDIT(A)")
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(i, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "CUR INV(Q)")
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(i, 7)
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "CUR INV(A)")
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(i, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "SEC SALE(Q)")
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(i, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "SEC SALE(A)")
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(i, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
            i = i + 1
            ' DateAdd moves to the same day of the next month, or to that month's last day when
            ' the day does not exist. A start on the 31st therefore drifts to the 28th or 29th
            ' after February and stays there for later steps.
            cdt = DateAdd("M", 1, cdt)
            j = j + 1
        Loop
        ' From here on, i is the row index. Every added row grows Rows by one and advances i in
        ' the same step, so i always names the newest row, and the first district header lands in
        ' row 2.
        i = 1
        ' Products are read once, in name order, and rewound with MoveFirst for each district, so
        ' every district lists the same products in the same order.
        sqlqst = "SELECT product.pname,PRODUCT.PNO1 FROM product where saleable=true ORDER BY product.pname"
        ' A static cursor is used so RecordCount gives the real count relied on by the checks
        ' below.
        v_rs2.Open(sqlqst, v_connect, ADODB.CursorTypeEnum.adOpenStatic)
        ' P_TPROD1 is spliced directly into an IN list, so it must be text of comma-separated
        ' district numbers such as 4,9.
        sqlqst = "select district.districtname,district.districtno from district WHERE DISTRICT.DISTRICTNO IN(" & P_TPROD1 & ") order by district.districtname"
        v_rs3.Open(sqlqst, v_connect, ADODB.CursorTypeEnum.adOpenStatic)
        ' With no matching district, the district loop is skipped and only a grand total row of
        ' zeros is written.
        If v_rs3.RecordCount > 0 Then
            v_rs3.MoveFirst()
            totcnt = v_rs3.RecordCount
            Do While Not v_rs3.EOF
                If letterformat = 0 Then
                    Bgrid = v_rs3.AbsolutePosition
                    proccnt = CLng(Bgrid)
                    rptstring1 = "Monthly Past Budget Analysis Of HQtr From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    ' AbsolutePosition is 1 on the first district, which opens the progress dialog
                    ' and keeps its handle in ts. For each later district pmsProcessStatus is
                    ' checked, and a True result closes both recordsets and the connection and
                    ' leaves before any total row or user-log entry is written.
                    If Val(proccnt) = 1 Then
                        ts = pmsSetProcess("Please Wait !!! Preparing Report.....", rptstring1)
                    Else
                        If pmsProcessStatus(ts, "") Then
                            v_rs2.Close()
                            v_rs3.Close()
                            v_connect.Close()
                            Exit Sub
                        End If
                    End If

                    Bgrid = "Gathering Information....."
                End If
                ' District header row: Row and Col select only the name cell before CellBackColor
                ' is set, so just column 1 turns yellow.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                i = i + 1
                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 1, v_rs3.Fields("DISTRICTNAME").Value)
                ' mdistrict holds this district's number as text and is spliced into every product
                ' query for the district.
                mdistrict = v_rs3.Fields("DISTRICTNO").Value
                If v_rs2.RecordCount > 0 Then
                    v_rs2.MoveFirst()
                    Do While Not v_rs2.EOF
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        i = i + 1
                        ' Product rows carry PNO1 in column 0 and the name in column 1. PNO1 is
                        ' also spliced unquoted into each query, so it is compared as a number.
                        myform.MSHFlexGrid1.set_TextMatrix(i, 0, v_rs2.Fields("PNO1").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(i, 1, v_rs2.Fields("pname").Value)
                        ' Each product row restarts at column 2 and the first month. dt11 starts
                        ' at h_cdt1 and dt111 at cdt1, so the first opening-inventory window runs
                        ' from h_cdt1 through cdt1.
                        j = 2
                        cdt = cdt1
                        dt11 = Format(h_cdt1, "MM/dd/yyyy")
                        dt111 = Format(cdt, "MM/dd/yyyy")
                        Do While cdt <= cdt2
                            ' Opening inventory sums quantity and quantity × rate for this product
                            ' and district, with dateofinventory inside the sliding window dt11 to
                            ' dt111 rather than inside p_Dt1 to p_Dt2. The results are also kept
                            ' in mopqty and mopamt for the secondary-sale figure.
                            sqlrt = "select sum(inventorydetail.quantity) as QTY, sum(inventorydetail.quantity*inventorydetail.rate) as AMT from (inventory LEFT JOIN inventorydetail ON inventory.inventoryno=inventorydetail.inventoryno)LEFT JOIN party ON party.pcode=inventory.pcode WHERE inventory.dateofinventory between # " & dt11 & "# and # " & dt111 & "# AND inventorydetail.PNO IN(" & v_rs2.Fields("PNO1").Value & ") AND party.partydistrict IN(" & mdistrict & ") "
                            ' Each query gets a fresh Recordset, because the previous one was
                            ' closed and released after its figures were written.
                            v_rs = Nothing
                            v_rs = New ADODB.Recordset
                            v_rs.Open(sqlrt, v_connect, ADODB.CursorTypeEnum.adOpenStatic)
                            sqlq = 0
                            sqla = 0
                            ' A SUM over no rows gives Null, and then both cells show zero. AMT is
                            ' read only when QTY is not Null.
                            If Not IsDBNull(v_rs.Fields("QTY").Value) Then
                                sqlq = v_rs.Fields("QTY").Value
                                sqla = v_rs.Fields("AMT").Value
                                mopqty = v_rs.Fields("QTY").Value
                                mopamt = v_rs.Fields("AMT").Value
                            Else
                                sqlq = 0
                                sqla = 0
                            End If
                            ' The figure is added to this district's running total for the same
                            ' grid column. With indexes up to 1500 and twelve columns per month
                            ' starting at column 2, the last month's block ends at 12 × months +
                            ' 1, so at most 124 months fit.
                            b_arr(j) = b_arr(j) + sqlq
                            ' Quantities are written with one decimal and amounts with two, for
                            ' example 12.5 and 340.00.
                            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(sqlq, "#######0.0"))
                            j = j + 1
                            b_arr(j) = b_arr(j) + sqla
                            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(sqla, "#######0.00"))
                            j = j + 1
                            ' Close is called only on an open recordset, because ADO raises an
                            ' error when closing one that is already closed. The reference is then
                            ' dropped.
                            If Not IsNothing(v_rs) Then
                                If v_rs.State = ADODB.ObjectStateEnum.adStateOpen Then v_rs.Close()
                                v_rs = Nothing
                            End If

                            ' Target sums target quantity and quantity × rate for the district and
                            ' product where targetmonth lies between p_Dt1 and p_Dt2 and its yyMM
                            ' matches cdt's. cdt is concatenated as text and reformatted by the
                            ' database's own Format, so the database must read that text as the
                            ' same date.
                            sqlrt = "select sum(targetdetail.quantity) as QTY,sum(targetdetail.quantity*targetdetail.rate) as AMT from (targetdetail LEFT JOIN [target] ON [target].targetno=targetdetail.targetno) WHERE [target].districtno IN(" & mdistrict & ") AND [target].targetmonth between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND targetdetail.pno IN(" & v_rs2.Fields("PNO1").Value & ") AND Val(Format([target].targetmonth, 'yyMM'))=Val(Format('" & cdt & "', 'yyMM'))"
                            v_rs = Nothing
                            v_rs = New ADODB.Recordset
                            v_rs.Open(sqlrt, v_connect, ADODB.CursorTypeEnum.adOpenStatic)
                            sqlq = 0
                            sqla = 0
                            If Not IsDBNull(v_rs.Fields("QTY").Value) Then
                                sqlq = v_rs.Fields("QTY").Value
                                sqla = v_rs.Fields("AMT").Value
                            Else
                                sqlq = 0
                                sqla = 0
                            End If
                            b_arr(j) = b_arr(j) + sqlq
                            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(sqlq, "#######0.0"))
                            j = j + 1
                            b_arr(j) = b_arr(j) + sqla
                            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(sqla, "#######0.00"))
                            j = j + 1
                            If Not IsNothing(v_rs) Then
                                If v_rs.State = ADODB.ObjectStateEnum.adStateOpen Then v_rs.Close()
                                v_rs = Nothing
                            End If
                            ' qtype selects the primary-sale source: 1 reads sale lines, 2 reads
                            ' transfer-out lines, and any other value adds both. Amount is
                            ' quantity × rate minus the line discount, and a line counts only when
                            ' it falls in cdt's month and between p_Dt1 and p_Dt2.
                            If qtype = 1 Then
                                sqlrt = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE party.partydistrict in(" & mdistrict & ") AND Format(SALE.INVDATE, 'yyMM')=Format('" & cdt & "', 'yyMM') AND SALEDETAIL.PNO1=" & v_rs2.Fields("PNO1").Value & " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                            ElseIf qtype = 2 Then
                                sqlrt = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE party.partydistrict in(" & mdistrict & ") AND Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & cdt & "', 'yyMM') AND TRANSFEROUTDETAIL.PNO1=" & v_rs2.Fields("PNO1").Value & " AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                            Else
                                sqlrt1 = "SELECT  SUM(saledetail.quantity) AS QTY1, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE party.partydistrict in(" & mdistrict & ") AND Format(SALE.INVDATE, 'yyMM')=Format('" & cdt & "', 'yyMM') AND SALEDETAIL.PNO1=" & v_rs2.Fields("PNO1").Value & " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                                sqlrt = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY1, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE party.partydistrict in(" & mdistrict & ") AND Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & cdt & "', 'yyMM') AND TRANSFEROUTDETAIL.PNO1=" & v_rs2.Fields("PNO1").Value & " AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                                ' Both inner queries alias their sums as QTY1 and AMT1 so the
                                ' UNION ALL can be summed again into QTY and AMT. UNION ALL keeps
                                ' both rows even when they are equal, and the outer SUM ignores a
                                ' Null from a side with no lines.
                                sqlrt = "SELECT SUM(QTY1) AS QTY, SUM(AMT1) AS AMT FROM(" & sqlrt1 & " UNION ALL " & sqlrt & ")"
                            End If
                            v_rs = Nothing
                            v_rs = New ADODB.Recordset
                            v_rs.Open(sqlrt, v_connect, ADODB.CursorTypeEnum.adOpenStatic)
                            sqlq = 0
                            sqla = 0
                            ' The primary-sale figures are kept in mopstr and mopact for the
                            ' secondary-sale calculation.
                            If Not IsDBNull(v_rs.Fields("QTY").Value) Then
                                sqlq = v_rs.Fields("QTY").Value
                                sqla = v_rs.Fields("AMT").Value
                                mopstr = v_rs.Fields("QTY").Value
                                mopact = v_rs.Fields("AMT").Value
                            Else
                                sqlq = 0
                                sqla = 0
                            End If
                            b_arr(j) = b_arr(j) + sqlq
                            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(sqlq, "#######0.0"))
                            j = j + 1
                            b_arr(j) = b_arr(j) + sqla
                            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(sqla, "#######0.00"))
                            j = j + 1
                            If Not IsNothing(v_rs) Then
                                If v_rs.State = ADODB.ObjectStateEnum.adStateOpen Then v_rs.Close()
                                v_rs = Nothing
                            End If
                            ' Credit uses the stored line amount, not quantity × rate, for credits
                            ' in cdt's month that also fall between p_Dt1 and p_Dt2.
                            sqlrt = "select sum(quantity) as QTY, sum(CREDITDETAIL.amount) as AMT from ((creditdetail LEFT JOIN credit ON credit.creditno=creditDETAIL.creditno) LEFT JOIN party ON party.pcode=credit.pcode) WHERE party.partydistrict IN(" & mdistrict & ") AND creditdetail.pno1 IN(" & v_rs2.Fields("PNO1").Value & ") AND credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND Val(Format(credit.creditdate, 'yyMM'))=Val(Format('" & cdt & "', 'yyMM'))"
                            v_rs = Nothing
                            v_rs = New ADODB.Recordset
                            v_rs.Open(sqlrt, v_connect, ADODB.CursorTypeEnum.adOpenStatic)
                            sqlq = 0
                            sqla = 0
                            ' The reset leaves mclstr and mclact at zero when the month has no
                            ' credit.
                            mclstr = 0
                            mclact = 0
                            If Not IsDBNull(v_rs.Fields("QTY").Value) Then
                                sqlq = v_rs.Fields("QTY").Value
                                sqla = v_rs.Fields("AMT").Value
                                mclstr = v_rs.Fields("QTY").Value
                                mclact = v_rs.Fields("AMT").Value
                            Else
                                sqlq = 0
                                sqla = 0
                            End If
                            b_arr(j) = b_arr(j) + sqlq
                            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(sqlq, "#######0.0"))
                            j = j + 1
                            b_arr(j) = b_arr(j) + sqla
                            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(sqla, "#######0.00"))
                            j = j + 1
                            If Not IsNothing(v_rs) Then
                                If v_rs.State = ADODB.ObjectStateEnum.adStateOpen Then v_rs.Close()
                                v_rs = Nothing
                            End If
                            ' Current inventory uses the same sums as the opening query, but
                            ' limits them to cdt's month within p_Dt1 to p_Dt2 instead of the
                            ' sliding window. mclqty and mclamt keep the results.
                            sqlrt = "select sum(inventorydetail.quantity) as QTY, sum(inventorydetail.quantity*inventorydetail.rate) as AMT from (inventory LEFT JOIN inventorydetail ON inventory.inventoryno=inventorydetail.inventoryno)LEFT JOIN party ON party.pcode=inventory.pcode WHERE inventory.dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND inventorydetail.PNO IN(" & v_rs2.Fields("PNO1").Value & ") AND party.partydistrict IN(" & mdistrict & ") AND Val(Format(inventory.dateofinventory, 'yyMM'))=Val(Format('" & cdt & "', 'yyMM'))"
                            v_rs = Nothing
                            v_rs = New ADODB.Recordset
                            v_rs.Open(sqlrt, v_connect, ADODB.CursorTypeEnum.adOpenStatic)
                            sqlq = 0
                            sqla = 0
                            If Not IsDBNull(v_rs.Fields("QTY").Value) Then
                                sqlq = v_rs.Fields("QTY").Value
                                sqla = v_rs.Fields("AMT").Value
                                mclqty = v_rs.Fields("QTY").Value
                                mclamt = v_rs.Fields("AMT").Value
                            Else
                                sqlq = 0
                                sqla = 0
                            End If
                            b_arr(j) = b_arr(j) + sqlq
                            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(sqlq, "#######0.0"))
                            j = j + 1
                            b_arr(j) = b_arr(j) + sqla
                            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(sqla, "#######0.00"))
                            j = j + 1
                            If Not IsNothing(v_rs) Then
                                If v_rs.State = ADODB.ObjectStateEnum.adStateOpen Then v_rs.Close()
                                v_rs = Nothing
                            End If
                            ' Secondary sale is computed, not queried: opening + primary sale −
                            ' current inventory − credit. For example, 10 opening, 50 sold, 15 on
                            ' hand and 5 credited give 40.
                            b_arr(j) = b_arr(j) + Val(mopqty + mopstr - mclqty - mclstr)
                            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format((mopqty + mopstr - mclqty - mclstr), "#######0.0"))
                            j = j + 1
                            b_arr(j) = b_arr(j) + Val(mopamt + mopact - mclamt - mclact)
                            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(Val(mopamt + mopact - mclamt - mclact), "#######0.00"))
                            j = j + 1
                            ' Clearing the eight carried values stops one month's figures from
                            ' leaking into the next month's secondary sale when a later query
                            ' returns Null.
                            mopqty = 0
                            mopamt = 0
                            mopstr = 0
                            mopact = 0
                            mclqty = 0
                            mclamt = 0
                            mclstr = 0
                            mclact = 0
                            ' The next opening window starts the day after the current cdt and
                            ' ends at the next month's cdt, so consecutive windows do not overlap.
                            ' For example, if cdt is the 1st, the next window runs from the 2nd of
                            ' that month to the 1st of the next.
                            dt11 = Format(DateAdd("d", 1, cdt), "MM/dd/yyyy")
                            cdt = DateAdd("M", 1, cdt)
                            dt111 = Format(cdt, "MM/dd/yyyy")
                        Loop
                        v_rs2.MoveNext()
                    Loop
                End If
                ' District total row: one new row is added with its label bold, and then the same
                ' month stepping walks all twelve columns of each month.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                i = i + 1
                ' j returns to column 2 and cdt to cdt1, so the total row covers exactly the
                ' columns the product rows filled.
                j = 2
                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 1, "HQtr TOTAL : ")
                cdt = cdt1
                Do While cdt <= cdt2
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = j
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(b_arr(j), "#######0.00"))
                    ' Each district total is added into c_arr for the grand total and then
                    ' cleared, so the next district's b_arr starts from zero.
                    c_arr(j) = c_arr(j) + b_arr(j)
                    b_arr(j) = 0
                    j = j + 1
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = j
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(b_arr(j), "#######0.00"))
                    c_arr(j) = c_arr(j) + b_arr(j)
                    b_arr(j) = 0
                    j = j + 1
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = j
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(b_arr(j), "#######0.00"))
                    c_arr(j) = c_arr(j) + b_arr(j)
                    b_arr(j) = 0
                    j = j + 1
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = j
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(b_arr(j), "#######0.00"))
                    c_arr(j) = c_arr(j) + b_arr(j)
                    b_arr(j) = 0
                    j = j + 1
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = j
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(b_arr(j), "#######0.00"))
                    c_arr(j) = c_arr(j) + b_arr(j)
                    b_arr(j) = 0
                    j = j + 1
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = j
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(b_arr(j), "#######0.00"))
                    c_arr(j) = c_arr(j) + b_arr(j)
                    b_arr(j) = 0
                    j = j + 1
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = j
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(b_arr(j), "#######0.00"))
                    c_arr(j) = c_arr(j) + b_arr(j)
                    b_arr(j) = 0
                    j = j + 1
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = j
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(b_arr(j), "#######0.00"))
                    c_arr(j) = c_arr(j) + b_arr(j)
                    b_arr(j) = 0
                    j = j + 1
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = j
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(b_arr(j), "#######0.00"))
                    c_arr(j) = c_arr(j) + b_arr(j)
                    b_arr(j) = 0
                    j = j + 1
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = j
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(b_arr(j), "#######0.00"))
                    c_arr(j) = c_arr(j) + b_arr(j)
                    b_arr(j) = 0
                    j = j + 1
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = j
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(b_arr(j), "#######0.00"))
                    c_arr(j) = c_arr(j) + b_arr(j)
                    b_arr(j) = 0
                    j = j + 1
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = j
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(b_arr(j), "#######0.00"))
                    c_arr(j) = c_arr(j) + b_arr(j)
                    b_arr(j) = 0
                    j = j + 1
                    cdt = DateAdd("M", 1, cdt)
                Loop
                ' Leaves an empty row after each district's total before the next district header.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                i = i + 1
                v_rs3.MoveNext()
            Loop
        End If
        ' Grand total row: each cell shows the sum of all district totals for its column and is
        ' cleared after it is written.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        i = i + 1
        j = 2
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 1, "GRAND TOTAL : ")
        cdt = cdt1
        Do While cdt <= cdt2
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            ' Only the first column of each month block is shown with one decimal here; the other
            ' eleven use two.
            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(c_arr(j), "#######0.0"))
            c_arr(j) = 0
            j = j + 1
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(c_arr(j), "#######0.00"))
            c_arr(j) = 0
            j = j + 1
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(c_arr(j), "#######0.00"))
            c_arr(j) = 0
            j = j + 1
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(c_arr(j), "#######0.00"))
            c_arr(j) = 0
            j = j + 1
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(c_arr(j), "#######0.00"))
            c_arr(j) = 0
            j = j + 1
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(c_arr(j), "#######0.00"))
            c_arr(j) = 0
            j = j + 1
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(c_arr(j), "#######0.00"))
            c_arr(j) = 0
            j = j + 1
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(c_arr(j), "#######0.00"))
            c_arr(j) = 0
            j = j + 1
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(c_arr(j), "#######0.00"))
            c_arr(j) = 0
            j = j + 1
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(c_arr(j), "#######0.00"))
            c_arr(j) = 0
            j = j + 1
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(c_arr(j), "#######0.00"))
            c_arr(j) = 0
            j = j + 1
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, j, Format(c_arr(j), "#######0.00"))
            c_arr(j) = 0
            j = j + 1
            cdt = DateAdd("M", 1, cdt)
        Loop
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        i = i + 1
        ' Closes the progress dialog opened for the first district. When letterformat is not 0, ts
        ' was never assigned and keeps its default of 0.
        pmsCloseProcess(ts)
        ' Records the form caption and at most the first 200 characters of the heading against
        ' LoginOperator.
        WriteUserlog(myform.Text, (Mid(myform.Label3.Text, 1, 200)), constring, LoginOperator)
        ' The connection is closed and the recordset references are released before a garbage
        ' collection is requested.
        v_connect.Close()
        v_rs = Nothing
        v_rs3 = Nothing
        v_rs2 = Nothing
        GC.Collect()
    End Sub
End Class
