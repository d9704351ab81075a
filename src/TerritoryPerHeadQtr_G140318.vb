Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds a monthly territory performance grid on the passed form. For each selected district
    ''' and each saleable product, it queries the database over an ADODB connection and fills twelve
    ''' columns per month: opening stock, target, primary sale, credit, current inventory, and a
    ''' derived figure computed from those values. The header pass lays out one block of twelve
    ''' columns for each month from cdt1 to cdt2. Qty_Idx later walks the same blocks in the same
    ''' order, so values line up under their headers. Every cell value is also added to
    ''' arr_grandtotal; that array is written to an HQTR TOTAL row after each district and rolled
    ''' into allperson_grandtotal for the final GRAND TOTAL row. Because of On Error Resume Next, a
    ''' failing statement is skipped rather than ending the run; the connection is closed at the
    ''' end, or earlier if pmsProcessStatus returns True.
    ''' </summary>
    Public Sub TerritoryPerHeadQtr_G140318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) '  TerritoryPerHeadQtr_G140318  
        'this function shows monthly data of budget and past transaction values of selected products wise district wise
        On Error Resume Next
        Dim ErrStr As Object
        Dim rsRptProcess As Object
        Dim monrow As Object
        Dim rsMsg As Object
        Dim StrSQLQ As Object
        ' Qty_Idx is the running grid column index for data cells. The header loop increments it,
        ' but it is reset to 2 before each product row and each total row, so its header-time
        ' value is never used.
        Dim Qty_Idx As Integer
        Dim queryStr1 As Object
        Dim queryStr2 As Object
        ' These hold the current month's opening, primary sale and inventory figures as Doubles so
        ' the derived twelfth-pair column can be computed after all queries for that month have
        ' run.
        Dim OpQty As Double, PryQty As Double, InvQty As Double
        Dim OpAmt As Double, PryAmt As Double, InvAmt As Double
        Dim sdt As Date
        Dim ObjClsCalStock As New clsPmsErrorLog
        Dim DbConnection As New ADODB.Connection
        ' Copies the connection string into ADOStrcnn, a class member, before this method opens
        ' its own connection with the same string.
        ADOStrcnn = constring
        DbConnection.Open(constring)
        Dim F_India As String, t_India As String
        ' rno serves first as the column counter while headers are written, and later as the row
        ' counter while data rows are added.
        Dim rno As Integer = 0
        myform.Text = "Monthly Territory Performance Analysis Of Head Qtr"
        ' The caption shows only month and year for both ends of the range, matching the monthly
        ' granularity of the column blocks.
        myform.Label3.Text = "Monthly Territory Performance Analysis Of Head Qtr" & " From " & Format(cdt1, "MMM. yyyy") & " To " & Format(cdt2, "MMM. yyyy")
        myform.MSHFlexGrid1.set_TextMatrix(0, rno, "PRODUCT")
        myform.MSHFlexGrid1.set_ColWidth(rno, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(rno, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(rno, 1)
        ' Columns 0 and 1 hold the product code and product name; all monthly blocks start at
        ' column 2, which is why Qty_Idx is reset to 2 later.
        rno += 1
        myform.MSHFlexGrid1.set_TextMatrix(0, rno, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(rno, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(rno, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(rno, 1)  'ALIGNMENT
        rno += 1
        sdt = cdt1
        ' One iteration per month. The data and total loops use the same cdt1/cdt2 bounds and the
        ' same one-month step, so they visit exactly as many blocks as are created here.
        Do While sdt <= cdt2
            ' The grid is widened by twelve columns before this month's twelve headers are
            ' written, so each set_TextMatrix below addresses a column that already exists.
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 12)
            ' Only the first column of each block carries the month label, for example "APR 24"
            ' followed by the column title, so each block can be identified by its first column.
            myform.MSHFlexGrid1.set_TextMatrix(0, rno, UCase(Format(sdt, "MMM yy")) & "OP QTY(Q)")
            myform.MSHFlexGrid1.set_ColWidth(rno, 1700)
            myform.MSHFlexGrid1.set_ColAlignment(rno, 7)
            rno += 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rno, "OP INV(A)")
            myform.MSHFlexGrid1.set_ColWidth(rno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rno, 7)
            rno += 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rno, "TARGET(Q)")
            myform.MSHFlexGrid1.set_ColWidth(rno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rno, 7)
            rno += 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rno, "TARGET(A)")
            myform.MSHFlexGrid1.set_ColWidth(rno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rno, 7)
            rno += 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rno, "PRY SALE(Q)")
            myform.MSHFlexGrid1.set_ColWidth(rno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rno, 7)
            rno += 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rno, "PRY SALE(A)")
            myform.MSHFlexGrid1.set_ColWidth(rno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rno, 7)
            rno += 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rno, "CREDIT(Q)")
            myform.MSHFlexGrid1.set_ColWidth(rno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rno, 7)
            rno += 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rno, "CREDIT(A)")
            myform.MSHFlexGrid1.set_ColWidth(rno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rno, 7)
            rno += 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rno, "CUR INV(Q)")
            myform.MSHFlexGrid1.set_ColWidth(rno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rno, 7)
            rno += 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rno, "CUR INV(A)")
            myform.MSHFlexGrid1.set_ColWidth(rno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rno, 7)
            rno += 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rno, "SEC SALE(Q)")
            myform.MSHFlexGrid1.set_ColWidth(rno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rno, 7)
            rno += 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rno, "SEC SALE(A)")
            myform.MSHFlexGrid1.set_ColWidth(rno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rno, 7)
            rno += 1
            ' Adding one month to the start date keeps the day of month, so the loop ends once sdt
            ' passes cdt2. For example, with cdt1 in January and cdt2 in March of the same year,
            ' three blocks (36 columns) are added.
            sdt = VB.DateAdd("M", 1, sdt)
            Qty_Idx = Qty_Idx + 1
        Loop
        ' letterformat 0 shows the form and also enables the progress messages further down; any
        ' other value keeps the form hidden.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        Dim arr() As Double
        ReDim arr(500)
        Dim arr_grandtotal() As Double
        ' arr_grandtotal is indexed by grid column and collects one district's totals. With
        ' columns starting at 2 and twelve per month, the highest index for n months is 12n+1, so
        ' 800 covers up to 66 months.
        ReDim arr_grandtotal(800)
        Dim allperson_grandtotal() As Double
        ' allperson_grandtotal is indexed the same way but accumulates across all districts for
        ' the GRAND TOTAL row.
        ReDim allperson_grandtotal(800)
        ' Row numbering restarts here. Every new row increments rno first, so the first district
        ' heading lands on row 2.
        rno = 1
        Dim rssale As New ADODB.Recordset
        Dim rsprod_district As New ADODB.Recordset
        Dim rsprod As New ADODB.Recordset
        ' Every saleable product is listed under every district, ordered by name. A product with
        ' no activity still gets a row of zeros.
        monrow = "SELECT product.pname,PRODUCT.PNO1 FROM product where saleable=true ORDER BY product.pname"
        rsprod.Open(monrow, DbConnection, ADODB.CursorTypeEnum.adOpenStatic)
        ' P_TPROD1 is inserted directly into the IN list, so it must be a comma-separated list of
        ' district numbers. Only districts in that list are reported, sorted by name.
        monrow = "select district.districtname,district.districtno from district WHERE DISTRICT.DISTRICTNO IN(" & P_TPROD1 & ") order by district.districtname"
        rsprod_district.Open(monrow, DbConnection, ADODB.CursorTypeEnum.adOpenStatic)
        ' With no matching districts, the district loop is skipped entirely and only the GRAND
        ' TOTAL row, all zeros, is produced.
        If rsprod_district.RecordCount > 0 Then
            rsprod_district.MoveFirst()
            Dim zzz999 As String
            Dim prodrecordcount As Long
            prodrecordcount = rsprod_district.RecordCount
            Do While rsprod_district.EOF = False
                Dim Rcount As Long
                If letterformat = 0 Then
                    ' AbsolutePosition is 1 for the first district. That case opens the progress
                    ' message; every later district instead asks pmsProcessStatus whether to stop.
                    ErrStr = rsprod_district.AbsolutePosition
                    Rcount = CLng(ErrStr)
                    rsRptProcess = "Monthly Past Budget Analysis Of Head Qtr " & cdt1 & " To " & cdt2
                    If Val(Rcount) = 1 Then
                        rsMsg = pmsSetProcess("Please Wait !!! Preparing Report.....", rsRptProcess)
                    Else
                        ' When pmsProcessStatus returns True, all recordsets and the connection
                        ' are closed before leaving, so the partly filled grid is left as is.
                        If pmsProcessStatus(rsMsg, "") = True Then rsprod.Close() : rsprod_district.Close() : DbConnection.Close() : Exit Sub
                    End If
                    zzz999 = "Gathering Information....."
                End If
                ' The district heading row is added and its name cell, column 1, is coloured
                ' yellow through the Row/Col/CellBackColor selection, setting it apart from
                ' product rows.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rno = rno + 1
                myform.MSHFlexGrid1.Row = rno
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(rno, 1, rsprod_district.Fields("DISTRICTNAME").Value)

                ' StrSQLQ holds the current district number and is reused in every per-month query
                ' below, restricting them to this district.
                StrSQLQ = rsprod_district.Fields("DISTRICTNO").Value
                If rsprod.RecordCount > 0 Then
                    rsprod.MoveFirst()
                    Do While rsprod.EOF = False
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        rno = rno + 1
                        myform.MSHFlexGrid1.set_TextMatrix(rno, 0, rsprod.Fields("PNO1").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(rno, 1, rsprod.Fields("pname").Value)

                        ' Each product row restarts at the first data column, so its months fill
                        ' columns 2 onward in the same order as the headers.
                        Qty_Idx = 2
                        sdt = cdt1
                        ' The first opening-stock window runs from h_cdt1 up to the first report
                        ' month's start date. Both are formatted month/day/year for the #...# date
                        ' literals in the SQL.
                        F_India = Format(h_cdt1, "MM/dd/yyyy")
                        t_India = Format(sdt, "MM/dd/yyyy")
                        Do While sdt <= cdt2
                            '"OPENING  QTY "
                            monrow = "select sum(inventorydetail.quantity) as QTY, sum(inventorydetail.quantity*inventorydetail.rate) as AMT from (inventory LEFT JOIN inventorydetail ON inventory.inventoryno=inventorydetail.inventoryno)LEFT JOIN party ON party.pcode=inventory.pcode WHERE inventory.dateofinventory between # " & F_India & "# and # " & t_India & "# AND inventorydetail.PNO IN(" & rsprod.Fields("PNO1").Value & ") AND party.partydistrict IN(" & StrSQLQ & ") "
                            ' Opening stock sums inventory quantity, and quantity times rate, for
                            ' this product and district between F_India and t_India. Those bounds
                            ' move forward month by month at the end of the loop.
                            rssale.Open(monrow, DbConnection, ADODB.CursorTypeEnum.adOpenStatic)
                            Dim g_qty As Object
                            Dim G_AMT As Object
                            g_qty = 0
                            G_AMT = 0
                            ' SUM over no matching rows yields Null, so a Null quantity writes
                            ' zeros. The Doubles used by the derived column are then left at the
                            ' zero they were reset to at the end of the previous month.
                            If IsDBNull(rssale.Fields("QTY").Value) = False Then
                                g_qty = rssale.Fields("QTY").Value
                                G_AMT = rssale.Fields("AMT").Value
                                OpQty = CDbl(rssale.Fields("QTY").Value) : OpAmt = CDbl(rssale.Fields("AMT").Value)
                            Else
                                g_qty = 0 : G_AMT = 0
                            End If
                            ' Each value is added to the district total at its own column index
                            ' before Qty_Idx moves on, so the HQTR TOTAL row can read totals back
                            ' by the same index.
                            arr_grandtotal(Qty_Idx) += g_qty
                            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(g_qty, "#######0.0"))
                            Qty_Idx = Qty_Idx + 1
                            arr_grandtotal(Qty_Idx) += G_AMT
                            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(G_AMT, "#######0.00"))
                            Qty_Idx = Qty_Idx + 1
                            rssale.Close()
                            'OPENING STOCK VALUE

                            'TARGET QTY AND VALUE
                            monrow = "select sum(targetdetail.quantity) as QTY,sum(targetdetail.quantity*targetdetail.rate) as AMT from (targetdetail LEFT JOIN [target] ON [target].targetno=targetdetail.targetno) WHERE [target].districtno IN(" & StrSQLQ & ") AND [target].targetmonth between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND targetdetail.pno IN(" & rsprod.Fields("PNO1").Value & ") AND Val(Format([target].targetmonth, 'yyMM'))=Val(Format('" & sdt & "', 'yyMM'))"
                            ' Target figures are matched by district and by the year-month of
                            ' targetmonth equal to sdt's. The p_Dt1 to p_Dt2 filter also applies,
                            ' so a month outside that range shows zero even if it has a header.
                            rssale.Open(monrow, DbConnection, ADODB.CursorTypeEnum.adOpenStatic)
                            g_qty = 0
                            G_AMT = 0
                            If IsDBNull(rssale.Fields("QTY").Value) = False Then
                                g_qty = rssale.Fields("QTY").Value
                                G_AMT = rssale.Fields("AMT").Value
                            Else
                                g_qty = 0 : G_AMT = 0
                            End If
                            arr_grandtotal(Qty_Idx) += g_qty
                            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(g_qty, "#######0.0"))
                            Qty_Idx = Qty_Idx + 1
                            arr_grandtotal(Qty_Idx) += G_AMT
                            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(G_AMT, "#######0.00"))
                            Qty_Idx = Qty_Idx + 1
                            rssale.Close()
                            'TARGET QTY AND VALUE
                            'PRY SALE Q,A
                            If qtype = 1 Then
                                ' qtype 1 takes primary sales from the sale tables. Amount is
                                ' quantity times rate minus the line discount, limited to this
                                ' district, product and month.
                                monrow = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE party.partydistrict in(" & StrSQLQ & ") AND Format(SALE.INVDATE, 'yyMM')=Format('" & sdt & "', 'yyMM') AND SALEDETAIL.PNO1=" & rsprod.Fields("PNO1").Value & " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                            ElseIf qtype = 2 Then
                                ' qtype 2 uses the same calculation on the transfer-out tables
                                ' instead of sales.
                                monrow = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE party.partydistrict in(" & StrSQLQ & ") AND Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & sdt & "', 'yyMM') AND TRANSFEROUTDETAIL.PNO1=" & rsprod.Fields("PNO1").Value & " AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                            Else
                                queryStr1 = "SELECT  SUM(saledetail.quantity) AS QTY1, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE party.partydistrict in(" & StrSQLQ & ") AND Format(SALE.INVDATE, 'yyMM')=Format('" & sdt & "', 'yyMM') AND SALEDETAIL.PNO1=" & rsprod.Fields("PNO1").Value & " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                                queryStr2 = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY1, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE party.partydistrict in(" & StrSQLQ & ") AND Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & sdt & "', 'yyMM') AND TRANSFEROUTDETAIL.PNO1=" & rsprod.Fields("PNO1").Value & " AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                                ' For any other qtype, sales and transfer-outs are combined with
                                ' UNION ALL, so both sources count, and the outer query re-sums
                                ' them into the QTY and AMT names read below.
                                monrow = "SELECT SUM(QTY1) AS QTY, SUM(AMT1) AS AMT FROM(" & queryStr1 & " UNION ALL " & queryStr2 & ")"
                            End If
                            ' Whichever query was chosen, it returns the same QTY and AMT columns,
                            ' so the reading code below is shared by all three cases.
                            rssale.Open(monrow, DbConnection, ADODB.CursorTypeEnum.adOpenStatic)
                            g_qty = 0
                            G_AMT = 0
                            If IsDBNull(rssale.Fields("QTY").Value) = False Then
                                g_qty = rssale.Fields("QTY").Value
                                G_AMT = rssale.Fields("AMT").Value
                                'PRYME QTY
                                PryQty = CDbl(rssale.Fields("QTY").Value) : PryAmt = CDbl(rssale.Fields("AMT").Value)
                            Else
                                g_qty = 0 : G_AMT = 0
                            End If
                            arr_grandtotal(Qty_Idx) += g_qty
                            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(g_qty, "#######0.0"))
                            Qty_Idx = Qty_Idx + 1
                            arr_grandtotal(Qty_Idx) += G_AMT
                            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(G_AMT, "#######0.00"))
                            Qty_Idx = Qty_Idx + 1
                            rssale.Close()
                            'PRY SALE Q,A

                            'CREDIT Q,A
                            monrow = "select sum(quantity) as QTY, sum(CREDITDETAIL.amount) as AMT from ((creditdetail LEFT JOIN credit ON credit.creditno=creditDETAIL.creditno) LEFT JOIN party ON party.pcode=credit.pcode) WHERE party.partydistrict IN(" & StrSQLQ & ") AND creditdetail.pno1 IN(" & rsprod.Fields("PNO1").Value & ") AND credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND Val(Format(credit.creditdate, 'yyMM'))=Val(Format('" & sdt & "', 'yyMM'))"
                            ' Credit quantity and the stored credit amount are summed for the
                            ' month. Amount is taken as recorded, not recomputed from rate.
                            rssale.Open(monrow, DbConnection, ADODB.CursorTypeEnum.adOpenStatic)
                            g_qty = 0
                            G_AMT = 0
                            ' monqty and monamt start at zero each month and are set only when
                            ' credit rows exist, so a month without credits subtracts nothing.
                            Dim monqty As Object, monamt As Object
                            monqty = 0
                            monamt = 0
                            If IsDBNull(rssale.Fields("QTY").Value) = False Then
                                g_qty = rssale.Fields("QTY").Value
                                G_AMT = rssale.Fields("AMT").Value
                                monqty = rssale.Fields("QTY").Value
                                monamt = rssale.Fields("AMT").Value
                            Else
                                g_qty = 0 : G_AMT = 0
                            End If
                            arr_grandtotal(Qty_Idx) += g_qty
                            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(g_qty, "#######0.0"))
                            Qty_Idx = Qty_Idx + 1
                            arr_grandtotal(Qty_Idx) += G_AMT
                            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(G_AMT, "#######0.00"))
                            Qty_Idx = Qty_Idx + 1
                            rssale.Close()
                            'CREDIT Q,A
                            'INVENTORY 
                            monrow = "select sum(inventorydetail.quantity) as QTY, sum(inventorydetail.quantity*inventorydetail.rate) as AMT from (inventory LEFT JOIN inventorydetail ON inventory.inventoryno=inventorydetail.inventoryno)LEFT JOIN party ON party.pcode=inventory.pcode WHERE inventory.dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND inventorydetail.PNO IN(" & rsprod.Fields("PNO1").Value & ") AND party.partydistrict IN(" & StrSQLQ & ") AND Val(Format(inventory.dateofinventory, 'yyMM'))=Val(Format('" & sdt & "', 'yyMM'))"
                            ' Unlike the opening query, this inventory sum is limited to the
                            ' year-month of sdt, within the p_Dt1 to p_Dt2 range.
                            rssale.Open(monrow, DbConnection, ADODB.CursorTypeEnum.adOpenStatic)
                            g_qty = 0
                            G_AMT = 0
                            If IsDBNull(rssale.Fields("QTY").Value) = False Then
                                g_qty = rssale.Fields("QTY").Value
                                G_AMT = rssale.Fields("AMT").Value
                                InvQty = CDbl(rssale.Fields("QTY").Value) : InvAmt = CDbl(rssale.Fields("AMT").Value)
                            Else
                                g_qty = 0 : G_AMT = 0
                            End If
                            arr_grandtotal(Qty_Idx) += g_qty
                            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(g_qty, "#######0.0"))
                            Qty_Idx = Qty_Idx + 1
                            arr_grandtotal(Qty_Idx) += G_AMT
                            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(G_AMT, "#######0.00"))
                            Qty_Idx = Qty_Idx + 1
                            rssale.Close()
                            'INVENTORY
                            arr_grandtotal(Qty_Idx) = arr_grandtotal(Qty_Idx) + Val(OpQty + PryQty - InvQty - monqty)
                            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(OpQty + PryQty - InvQty - monqty, "#######0.0"))
                            Qty_Idx = Qty_Idx + 1
                            arr_grandtotal(Qty_Idx) = arr_grandtotal(Qty_Idx) + Val(OpAmt + PryAmt - InvAmt - monamt)
                            ' The amount follows the same formula as the quantity, using the
                            ' amount values. It is accumulated into the district total like every
                            ' other cell.
                            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(Val(OpAmt + PryAmt - InvAmt - monamt), "#######0.00"))
                            Qty_Idx = Qty_Idx + 1
                            ' Resetting here stops one month's figures from leaking into the next
                            ' month's formula when a later query returns Null.
                            OpQty = 0 : OpAmt = 0
                            PryQty = 0 : PryAmt = 0
                            InvQty = 0 : InvAmt = 0
                            monqty = 0 : monamt = 0
                            ' The next opening window starts one day after this month's start date
                            ' and ends at the next month's start. For example, after 01/04 the
                            ' window becomes 02/04 to 01/05, in month/day order.
                            F_India = Format(DateAdd("d", 1, sdt), "MM/dd/yyyy")
                            sdt = DateAdd("M", 1, sdt)
                            t_India = Format(sdt, "MM/dd/yyyy")
                        Loop
                        ' After all months for one product, the next product is read. rsprod is
                        ' rewound by MoveFirst for each district, so every district lists the full
                        ' product set.
                        rsprod.MoveNext()
                    Loop
                End If
                ' After the last product, an HQTR TOTAL row is added. Qty_Idx restarts at column 2
                ' to read the district totals back in header order.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rno = rno + 1
                Qty_Idx = 2
                myform.MSHFlexGrid1.set_TextMatrix(rno, 1, "HQTR TOTAL :")
                sdt = cdt1
                Do While sdt <= cdt2
                    ' All twelve district-total cells are written with two decimals, including
                    ' quantity columns that show one decimal in product rows.
                    myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(arr_grandtotal(Qty_Idx), "#######0.00")) '"OP QTY"
                    allperson_grandtotal(Qty_Idx) += arr_grandtotal(Qty_Idx)
                    ' Each total is moved into the all-district array and then cleared, so the
                    ' next district starts its totals from zero.
                    arr_grandtotal(Qty_Idx) = 0
                    Qty_Idx = Qty_Idx + 1
                    myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(arr_grandtotal(Qty_Idx), "#######0.00"))
                    allperson_grandtotal(Qty_Idx) += arr_grandtotal(Qty_Idx)
                    arr_grandtotal(Qty_Idx) = 0
                    Qty_Idx = Qty_Idx + 1
                    'TARGET QTY
                    myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(arr_grandtotal(Qty_Idx), "#######0.00"))
                    allperson_grandtotal(Qty_Idx) += arr_grandtotal(Qty_Idx)
                    arr_grandtotal(Qty_Idx) = 0
                    Qty_Idx = Qty_Idx + 1
                    'TARGET VALUE
                    myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(arr_grandtotal(Qty_Idx), "#######0.00"))
                    allperson_grandtotal(Qty_Idx) += arr_grandtotal(Qty_Idx)
                    arr_grandtotal(Qty_Idx) = 0
                    Qty_Idx = Qty_Idx + 1
                    'P.SALE QTY
                    myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(arr_grandtotal(Qty_Idx), "#######0.00"))
                    allperson_grandtotal(Qty_Idx) += arr_grandtotal(Qty_Idx)
                    arr_grandtotal(Qty_Idx) = 0
                    Qty_Idx = Qty_Idx + 1
                    'P.SALE VALUE
                    myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(arr_grandtotal(Qty_Idx), "#######0.00"))
                    allperson_grandtotal(Qty_Idx) += arr_grandtotal(Qty_Idx)
                    arr_grandtotal(Qty_Idx) = 0
                    Qty_Idx = Qty_Idx + 1
                    'credit QTY
                    myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(arr_grandtotal(Qty_Idx), "#######0.00"))
                    allperson_grandtotal(Qty_Idx) += arr_grandtotal(Qty_Idx)
                    arr_grandtotal(Qty_Idx) = 0
                    Qty_Idx = Qty_Idx + 1
                    'credit VALUE
                    myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(arr_grandtotal(Qty_Idx), "#######0.00"))
                    allperson_grandtotal(Qty_Idx) += arr_grandtotal(Qty_Idx)
                    arr_grandtotal(Qty_Idx) = 0
                    Qty_Idx = Qty_Idx + 1
                    'CUR INV QTY
                    myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(arr_grandtotal(Qty_Idx), "#######0.00"))
                    allperson_grandtotal(Qty_Idx) += arr_grandtotal(Qty_Idx)
                    arr_grandtotal(Qty_Idx) = 0
                    Qty_Idx = Qty_Idx + 1
                    'CUR INV VALUE
                    myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(arr_grandtotal(Qty_Idx), "#######0.00"))
                    allperson_grandtotal(Qty_Idx) += arr_grandtotal(Qty_Idx)
                    arr_grandtotal(Qty_Idx) = 0
                    Qty_Idx = Qty_Idx + 1
                    'sec sale QTY
                    myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(arr_grandtotal(Qty_Idx), "#######0.00"))
                    allperson_grandtotal(Qty_Idx) += arr_grandtotal(Qty_Idx)
                    arr_grandtotal(Qty_Idx) = 0
                    Qty_Idx = Qty_Idx + 1
                    'sec sale VALUE
                    myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(arr_grandtotal(Qty_Idx), "#######0.00"))
                    allperson_grandtotal(Qty_Idx) += arr_grandtotal(Qty_Idx)
                    arr_grandtotal(Qty_Idx) = 0
                    Qty_Idx = Qty_Idx + 1
                    ' The month step matches the header and data loops, so exactly the same
                    ' columns are written and cleared.
                    sdt = VB.DateAdd("M", 1, sdt)
                Loop
                ' An empty spacer row separates this district's total from the next district's
                ' heading.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rno = rno + 1
                rsprod_district.MoveNext()
            Loop
        End If
        ' The GRAND TOTAL row is added after all districts and starts at the first data column.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        rno = rno + 1
        Qty_Idx = 2
        myform.MSHFlexGrid1.Row = rno
        myform.MSHFlexGrid1.Col = Qty_Idx
        ' This first colouring applies to column 2. The loop below colours every data cell of this
        ' row yellow, one by one, by selecting each cell before setting CellBackColor.
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(rno, 1, "GRAND TOTAL")
        sdt = cdt1
        Do While sdt <= cdt2
            myform.MSHFlexGrid1.Row = rno
            myform.MSHFlexGrid1.Col = Qty_Idx
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            ' Only the first column of each month's block is formatted with one decimal here; the
            ' other eleven use two decimals.
            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(allperson_grandtotal(Qty_Idx), "#######0.0"))
            ' Clearing each grand total after writing it leaves the array at zero once the last
            ' month is done.
            allperson_grandtotal(Qty_Idx) = 0
            Qty_Idx = Qty_Idx + 1
            ' OPENING STOCK VALUE
            myform.MSHFlexGrid1.Row = rno
            myform.MSHFlexGrid1.Col = Qty_Idx
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(allperson_grandtotal(Qty_Idx), "#######0.00"))
            allperson_grandtotal(Qty_Idx) = 0
            Qty_Idx = Qty_Idx + 1
            'TARGET QTY
            myform.MSHFlexGrid1.Row = rno
            myform.MSHFlexGrid1.Col = Qty_Idx
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(allperson_grandtotal(Qty_Idx), "#######0.00"))
            allperson_grandtotal(Qty_Idx) = 0
            Qty_Idx = Qty_Idx + 1
            'TARGET VALUE
            myform.MSHFlexGrid1.Row = rno
            myform.MSHFlexGrid1.Col = Qty_Idx
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(allperson_grandtotal(Qty_Idx), "#######0.00"))
            allperson_grandtotal(Qty_Idx) = 0
            Qty_Idx = Qty_Idx + 1
            'P.SALE QTY
            myform.MSHFlexGrid1.Row = rno
            myform.MSHFlexGrid1.Col = Qty_Idx
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(allperson_grandtotal(Qty_Idx), "#######0.00"))
            allperson_grandtotal(Qty_Idx) = 0
            Qty_Idx = Qty_Idx + 1
            'P.SALE VALUE
            myform.MSHFlexGrid1.Row = rno
            myform.MSHFlexGrid1.Col = Qty_Idx
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(allperson_grandtotal(Qty_Idx), "#######0.00"))
            allperson_grandtotal(Qty_Idx) = 0
            Qty_Idx = Qty_Idx + 1
            'credit QTY
            myform.MSHFlexGrid1.Row = rno
            myform.MSHFlexGrid1.Col = Qty_Idx
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(allperson_grandtotal(Qty_Idx), "#######0.00"))
            allperson_grandtotal(Qty_Idx) = 0
            Qty_Idx = Qty_Idx + 1
            'credit VALUE
            myform.MSHFlexGrid1.Row = rno
            myform.MSHFlexGrid1.Col = Qty_Idx
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(allperson_grandtotal(Qty_Idx), "#######0.00"))
            allperson_grandtotal(Qty_Idx) = 0
            Qty_Idx = Qty_Idx + 1
            'CUR INV QTY
            myform.MSHFlexGrid1.Row = rno
            myform.MSHFlexGrid1.Col = Qty_Idx
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(allperson_grandtotal(Qty_Idx), "#######0.00"))
            allperson_grandtotal(Qty_Idx) = 0
            Qty_Idx = Qty_Idx + 1
            'CUR INV VALUE
            myform.MSHFlexGrid1.Row = rno
            myform.MSHFlexGrid1.Col = Qty_Idx
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(allperson_grandtotal(Qty_Idx), "#######0.00"))
            allperson_grandtotal(Qty_Idx) = 0
            Qty_Idx = Qty_Idx + 1
            'sec sale QTY
            myform.MSHFlexGrid1.Row = rno
            myform.MSHFlexGrid1.Col = Qty_Idx
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(allperson_grandtotal(Qty_Idx), "#######0.00"))
            allperson_grandtotal(Qty_Idx) = 0
            Qty_Idx = Qty_Idx + 1
            'sec sale VALUE
            myform.MSHFlexGrid1.Row = rno
            myform.MSHFlexGrid1.Col = Qty_Idx
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rno, Qty_Idx, Format(allperson_grandtotal(Qty_Idx), "#######0.00"))
            allperson_grandtotal(Qty_Idx) = 0
            Qty_Idx = Qty_Idx + 1
            sdt = VB.DateAdd("M", 1, sdt)
        Loop
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        rno = rno + 1
        ' The first two columns, product code and name, are fixed so they stay in view while the
        ' monthly columns scroll.
        myform.MSHFlexGrid1.FixedCols = 2
        ' The recordsets and the connection are closed only after all grid writing is finished,
        ' because the district and product recordsets are read until the last row.
        rsprod.Close()
        rsprod_district.Close()
        DbConnection.Close()
        Exit Sub
errHandle:
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next
    End Sub
    
End Class
