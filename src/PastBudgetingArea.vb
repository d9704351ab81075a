Imports System
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports SK_ModGlobal
Imports System.Data.OleDb
Imports DBase
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Builds a month-by-month grid for each area listed in P_TPROD1: an area heading, the area's
    ''' total over the whole range, a row of monthly amounts with each month's share of that total,
    ''' one row per product with quantity, amount and share of the area's monthly amount, an area
    ''' total row and finally a grand total row. cdt1 and cdt2 pick the months shown as columns,
    ''' while p_Dt1 and p_Dt2 are pasted as text into every query's date filter, so they must be
    ''' text Jet can read inside # #.
    ''' </summary>
    Public Sub PastBudgetingArea(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With errors resumed, a failing query or grid call is skipped and the next statement
        ' runs, so this routine never raises to its caller.
        On Error Resume Next
        Dim MyErrorClass As New clsPmsErrorLog
        Dim UtilityCn As New ADODB.Connection
        UtilityCn.Open(constring)
        Dim iCol, iRow, i, MRPAMT As Integer
        Dim amt As Double
        Dim sSQL As String
        Dim n, MCost As Double
        Dim Q1, Q2 As Double
        ' TQtyaRR, MNN and GTQtyaRR are indexed by grid column, not by month, so every column the
        ' month loops reach must stay within each array's declared bound.
        Dim TQtyaRR(500) As Double
        Dim MNN(1000) As Double
        Dim GTQtyaRR(350) As Double
        Dim G1NRS, QQ1, QQ2, MJQ1, MJQ2 As String
        Dim MDLtr, GDate As Date
        Dim NN1, Nfields As String
        Dim GNET As Double
        Dim m_areano As Integer
        Dim ProcessNo As Integer
        Dim Mrecord, Mrrecord As Long
        Dim MRNo As String
        Dim MRecordstatus, RptW, RptStat As String
        Dim C_Rs, M_Rs, B_Rs As New ADODB.Recordset
        Dim MJ, GT1, GB1, fld, F_BRANCH As String
        Dim GMJ, GGT1, GGB1, GFLD, F_BRANCHF As String
        ' letterformat 0 shows the form and, further down, drives a progress window; any other
        ' value hides the form and the whole report runs without progress or cancel checks.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "||" & "Monthly Past Budget Analysis Of Area" & "||"
        myform.Label3.Text = "Monthly Past Budget Analysis Of Area" & " From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
        ' Columns 0 and 1 hold the product number and the area or product name; every month then
        ' adds three columns after them.
        myform.MSHFlexGrid1.set_Cols(2)
        ' While the header is built, iRow serves as the column counter, starting from its default
        ' of 0; it is set back to 1 before it is used as a row index.
        myform.MSHFlexGrid1.set_TextMatrix(0, iRow, "P NO")
        myform.MSHFlexGrid1.set_ColWidth(iRow, 800)
        myform.MSHFlexGrid1.set_ColAlignment(iRow, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(iRow, 1)
        iRow = iRow + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, iRow, " AREA / PRODUCT")
        myform.MSHFlexGrid1.set_ColWidth(iRow, 4000)
        myform.MSHFlexGrid1.set_ColAlignment(iRow, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(iRow, 1)
        iRow = iRow + 1
        GDate = cdt1
        ' Months are compared as numbers built from yyMM, so the day parts of cdt1 and cdt2 do not
        ' matter. From a November to the following February the loop runs four times, giving 2 + 4
        ' × 3 = 14 columns. Month k, counting from 0, owns columns 2+3k (quantity), 3+3k (amount)
        ' and 4+3k (share), and every later month loop relies on this layout.
        While Val(VB.Format(GDate, "yyMM")) <= Val(VB.Format(cdt2, "yyMM"))
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 3)
            myform.MSHFlexGrid1.set_TextMatrix(0, iRow, VB.Format(GDate, "MMM yy") & "(QTY)")
            myform.MSHFlexGrid1.set_ColWidth(iRow, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(iRow, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(iRow, 7)
            iRow = iRow + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, iRow, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(iRow, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(iRow, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(iRow, 7)
            iRow = iRow + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, iRow, "% SHARE")
            myform.MSHFlexGrid1.set_ColWidth(iRow, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(iRow, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(iRow, 7)
            iRow = iRow + 1
            GDate = VB.DateAdd("M", 1, GDate)
            ' Here iCol only counts months; it is set to 2 before any data cell is written.
            iCol = iCol + 1
        End While
        iRow = 1
        ' P_TPROD1 is pasted straight into IN ( ), so it must be a comma-separated list of numeric
        ' area numbers; areas come out in name order.
        sSQL = "select area.areaname,area.areano from area WHERE area.areano IN(" & P_TPROD1 & ") order by area.areaname"
        B_Rs = Nothing
        B_Rs = New ADODB.Recordset
        ' A static cursor is used so RecordCount and AbsolutePosition give real values, which the
        ' empty check and the progress logic depend on.
        B_Rs.Open(sSQL, UtilityCn, ADODB.CursorTypeEnum.adOpenStatic)
        ' When no listed area exists, the grid keeps only its header and no grand total row is
        ' written.
        If B_Rs.RecordCount > 0 Then
            B_Rs.MoveFirst()
            Mrecord = B_Rs.RecordCount
            While Not B_Rs.EOF
                If letterformat = 0 Then
                    ' AbsolutePosition is 1 for the first area, which opens the progress window.
                    ' For each later area pmsProcessStatus is asked first, and when it returns
                    ' True the recordset and connection are closed and the routine leaves without
                    ' writing the user log or closing the process.
                    MRNo = B_Rs.AbsolutePosition
                    Mrrecord = MRNo
                    QQ2 = "Monthly Past Budget Analysis Of Area" & " From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
                    If Val(Mrrecord) = 1 Then
                        ProcessNo = pmsSetProcess("Please Wait !!! Preparing Report.....", QQ2)
                    Else
                        If pmsProcessStatus(ProcessNo, "") Then
                            If B_Rs.State = 1 Then B_Rs.Close()
                            UtilityCn.Close()
                            Exit Sub
                        End If
                    End If
                    MRecordstatus = "Gathering Information....."
                End If
                ' One fixed row keeps the header in place as rows are added below it.
                myform.MSHFlexGrid1.fixedrows = 1
                ' Rows and iRow are raised together each time, so each new line of the report
                ' lands in the row just added.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                iRow = iRow + 1
                myform.MSHFlexGrid1.Row = iRow
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(iRow, 1, B_Rs.Fields("AREANAME").Value)
                ' m_areano drives every query for this area through district.areano, so sales and
                ' transfer-outs belong to an area by way of the party's district.
                m_areano = B_Rs.Fields("AREANO").Value
                ' qtype 1 reads sales, 2 reads transfer-outs, and any other value adds both. Each
                ' detail line counts as quantity × rate minus discount, so 10 units at 25 with a
                ' discount of 15 count as 235.
                If qtype = 1 Then
                    sSQL = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM (((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) LEFT JOIN district ON district.districtno=party.partydistrict)WHERE district.areano in(" & m_areano & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
                ElseIf qtype = 2 Then
                    sSQL = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM (((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode)LEFT JOIN district ON district.districtno=party.partydistrict)WHERE district.areano in(" & m_areano & ") AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                Else
                    G1NRS = "SELECT  SUM(saledetail.quantity) AS QTY1, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM (((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) LEFT JOIN district ON district.districtno=party.partydistrict)WHERE district.areano in(" & m_areano & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    QQ1 = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY1, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM (((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) LEFT JOIN district ON district.districtno=party.partydistrict)WHERE district.areano in(" & m_areano & ") AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
                    ' UNION ALL keeps both inner rows even when the sale and transfer-out totals
                    ' are equal; a plain UNION would merge two equal rows into one and the outer
                    ' sum would lose one of them.
                    sSQL = "SELECT SUM(QTY1) AS QTY, SUM(AMT1) AS AMT FROM(" & G1NRS & " UNION ALL " & QQ1 & ")"
                End If
                C_Rs = Nothing
                C_Rs = New ADODB.Recordset
                C_Rs.Open(sSQL, UtilityCn, ADODB.CursorTypeEnum.adOpenStatic)
                ' A SUM over no matching rows gives Null, so an area with no business in the range
                ' gets no total line here. When the sum is present, n holds the area's whole-range
                ' amount and becomes the divisor for the monthly shares that follow.
                If Not IsDBNull(C_Rs.Fields("AMT").Value) Then
                    n = C_Rs.Fields("AMT").Value
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    iRow = iRow + 1
                    myform.MSHFlexGrid1.row = iRow
                    myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(iRow, 1, "TOTAL SALE OF HQtr : ")
                    myform.MSHFlexGrid1.row = iRow
                    myform.MSHFlexGrid1.col = 2
                    myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(iRow, 2, Format(n, "######0.00"))
                End If
                If Not IsNothing(C_Rs) Then
                    If C_Rs.State = 1 Then C_Rs.Close()
                    C_Rs = Nothing
                End If
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                iRow = iRow + 1
                myform.MSHFlexGrid1.row = iRow
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(iRow, 1, "TOTAL SALE IN MONTH: ")
                ' The month row starts from column 2 and iCol is raised before writing, so each
                ' month's amount lands in its amount column, 3+3k.
                iCol = 2
                GDate = cdt1
                While Val(VB.Format(GDate, "yyMM")) <= Val(VB.Format(cdt2, "yyMM"))
                    If qtype = 1 Then
                        ' Each monthly query keeps both filters: the yyMM match picks one calendar
                        ' month, and the between clause clips the first and last months to p_Dt1
                        ' and p_Dt2, so a range starting mid-month counts only the days from p_Dt1
                        ' onward in that month.
                        sSQL = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM (((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode)LEFT JOIN district ON district.districtno=party.partydistrict)WHERE district.areano in(" & m_areano & ") AND Val(Format(SALE.INVDATE, 'yyMM'))=Val(Format('" & GDate & "', 'yyMM'))AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
                    ElseIf qtype = 2 Then
                        sSQL = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM (((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode)LEFT JOIN district ON district.districtno=party.partydistrict)WHERE district.areano in(" & m_areano & ") AND Val(Format(TRANSFEROUT.INVDATE, 'yyMM'))=Val(Format('" & GDate & "', 'yyMM'))AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    Else
                        G1NRS = "SELECT  SUM(saledetail.quantity) AS QTY1, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM (((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode)LEFT JOIN district ON district.districtno=party.partydistrict)WHERE district.areano in(" & m_areano & ") AND Val(Format(SALE.INVDATE, 'yyMM'))=Val(Format('" & GDate & "', 'yyMM')) AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                        QQ1 = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY1, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM (((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) LEFT JOIN district ON district.districtno=party.partydistrict)WHERE district.areano in(" & m_areano & ") AND Val(Format(TRANSFEROUT.INVDATE, 'yyMM'))=Val(Format('" & GDate & "', 'yyMM')) AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                        sSQL = "SELECT SUM(QTY1) AS QTY, SUM(AMT1) AS AMT FROM(" & G1NRS & " UNION ALL " & QQ1 & ")"
                    End If
                    C_Rs = Nothing
                    C_Rs = New ADODB.Recordset
                    C_Rs.Open(sSQL, UtilityCn, ADODB.CursorTypeEnum.adOpenStatic)
                    ' A month with no matching lines shows 0.00 rather than a blank cell.
                    If Not IsDBNull(C_Rs.Fields("AMT").Value) Then
                        amt = C_Rs.Fields("AMT").Value
                    Else
                        amt = 0
                    End If
                    iCol = iCol + 1
                    myform.MSHFlexGrid1.row = iRow
                    myform.MSHFlexGrid1.col = iCol
                    myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(iRow, iCol, VB.Format(amt, "########0.00"))
                    iCol = iCol + 1
                    If Not n = 0 Then
                        myform.MSHFlexGrid1.row = iRow
                        myform.MSHFlexGrid1.col = iCol
                        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                        ' The share is the month's amount over the area's whole-range total. With
                        ' n of 20000 and a month of 5000, the cell shows 25.00.
                        myform.MSHFlexGrid1.set_TextMatrix(iRow, iCol, VB.Format((amt / n) * 100, "########0.00"))
                        ' The month's amount is kept under the share column's index, 4+3k, which
                        ' is exactly where the product rows look up their divisor.
                        TQtyaRR(iCol) = amt
                        iCol = iCol + 1
                    Else
                        ' With a zero area total the share cell gets 0 and iCol still moves on, so
                        ' later months stay in their own columns.
                        myform.MSHFlexGrid1.set_TextMatrix(iRow, iCol, 0.0)
                        iCol = iCol + 1
                    End If
                    If Not IsNothing(C_Rs) Then
                        If C_Rs.State = 1 Then C_Rs.Close()
                        C_Rs = Nothing
                    End If
                    GDate = VB.DateAdd("M", 1, GDate)
                End While
                If qtype = 1 Then
                    ' The WHERE on district and invoice date keeps only products with a sale or
                    ' transfer-out for this area inside the range, so products with no business
                    ' here get no row.
                    sSQL = "select distinct product.pname,product.pno1 from ((((product left join saledetail on saledetail.pno1=product.pno1)left join sale on sale.invno=saledetail.invno)left join party on party.pcode=sale.pcode)LEFT JOIN district ON district.districtno=party.partydistrict)WHERE district.areano in(" & m_areano & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# order by product.pname"
                ElseIf qtype = 2 Then
                    sSQL = "select distinct product.pname,product.pno1 from ((((product left join TRANSFEROUTdetail on TRANSFEROUTdetail.pno1=product.pno1)left join TRANSFEROUT on TRANSFEROUT.invno=TRANSFEROUTdetail.invno)left join party on party.pcode=TRANSFEROUT.pcode) LEFT JOIN district ON district.districtno=party.partydistrict)WHERE district.areano in(" & m_areano & ") and TRANSFEROUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# order by product.pname"
                Else
                    ' In the combined case UNION removes duplicate rows, so a product that was
                    ' both sold and transferred out appears once.
                    sSQL = "select distinct product.pname,product.pno1 from ((((product left join saledetail on saledetail.pno1=product.pno1)left join sale on sale.invno=saledetail.invno)left join party on party.pcode=sale.pcode) LEFT JOIN district ON district.districtno=party.partydistrict)WHERE district.areano in(" & m_areano & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    sSQL = sSQL & " union select distinct product.pname,product.pno1 from ((((product left join TRANSFEROUTdetail on TRANSFEROUTdetail.pno1=product.pno1)left join TRANSFEROUT on TRANSFEROUT.invno=TRANSFEROUTdetail.invno)left join party on party.pcode=TRANSFEROUT.pcode)LEFT JOIN district ON district.districtno=party.partydistrict)WHERE district.areano in(" & m_areano & ") and TRANSFEROUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                End If
                M_Rs = Nothing
                M_Rs = New ADODB.Recordset
                M_Rs.Open(sSQL, UtilityCn, ADODB.CursorTypeEnum.adOpenStatic)
                If M_Rs.RecordCount > 0 Then
                    Do While Not M_Rs.EOF
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        iRow = iRow + 1
                        myform.MSHFlexGrid1.set_TextMatrix(iRow, 0, M_Rs.Fields("PNO1").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(iRow, 1, M_Rs.Fields("pname").Value)
                        ' Each product row restarts at column 2 and the first month, so its cells
                        ' line up under the header months.
                        iCol = 2
                        GDate = cdt1
                        While Val(VB.Format(GDate, "yyMM")) <= Val(VB.Format(cdt2, "yyMM"))
                            If qtype = 1 Then
                                sSQL = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM (((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode)LEFT JOIN district ON district.districtno=party.partydistrict)WHERE district.areano in(" & m_areano & ") AND Val(Format(SALE.INVDATE, 'yyMM'))=Val(Format('" & GDate & "', 'yyMM'))" & " AND SALEDETAIL.PNO1=" & M_Rs.Fields("PNO1").Value & " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                            ElseIf qtype = 2 Then
                                sSQL = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM (((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode)LEFT JOIN district ON district.districtno=party.partydistrict)WHERE district.areano in(" & m_areano & ") AND Val(Format(TRANSFEROUT.INVDATE, 'yyMM'))=Val(Format('" & GDate & "', 'yyMM'))" & " AND TRANSFEROUTDETAIL.PNO1=" & M_Rs.Fields("PNO1").Value & " AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                            Else
                                G1NRS = "SELECT  SUM(saledetail.quantity) AS QTY1, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM (((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) LEFT JOIN district ON district.districtno=party.partydistrict)WHERE district.areano in(" & m_areano & ") AND Val(Format(SALE.INVDATE, 'yyMM'))=Val(Format('" & GDate & "', 'yyMM'))" & " AND SALEDETAIL.PNO1=" & M_Rs.Fields("PNO1").Value & " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                                QQ1 = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY1, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM (((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) LEFT JOIN district ON district.districtno=party.partydistrict)WHERE district.areano in(" & m_areano & ") AND Val(Format(TRANSFEROUT.INVDATE, 'yyMM'))=Val(Format('" & GDate & "', 'yyMM'))" & " AND TRANSFEROUTDETAIL.PNO1=" & M_Rs.Fields("PNO1").Value & " AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                                sSQL = "SELECT SUM(QTY1) AS QTY, SUM(AMT1) AS AMT FROM(" & G1NRS & " UNION ALL " & QQ1 & ")"
                            End If
                            C_Rs = Nothing
                            C_Rs = New ADODB.Recordset
                            C_Rs.Open(sSQL, UtilityCn, ADODB.CursorTypeEnum.adOpenStatic)
                            ' Q1 and Q2 start at zero for every month; a Null quantity sum means
                            ' no lines matched, and both cells then show zero.
                            Q1 = 0
                            Q2 = 0
                            If Not IsDBNull(C_Rs.Fields("QTY").Value) Then
                                Q1 = C_Rs.Fields("QTY").Value
                                Q2 = C_Rs.Fields("AMT").Value
                            Else
                                Q1 = 0
                                Q2 = 0
                            End If
                            ' MNN adds up the product quantities and amounts per column for this
                            ' area's total row.
                            MNN(iCol) = MNN(iCol) + Q1
                            myform.MSHFlexGrid1.set_TextMatrix(iRow, iCol, VB.Format(Q1, "#######0.0"))
                            iCol = iCol + 1
                            MNN(iCol) = MNN(iCol) + Q2
                            myform.MSHFlexGrid1.set_TextMatrix(iRow, iCol, VB.Format(Q2, "#######0.00"))
                            iCol = iCol + 1
                            If Not TQtyaRR(iCol) = 0 Then
                                ' The product's share is its amount over the area's amount for the
                                ' same month taken from TQtyaRR. If the area sold 5000 in a month
                                ' and this product 1250, the cell shows 25.00.
                                myform.MSHFlexGrid1.set_TextMatrix(iRow, iCol, VB.Format((Q2 / TQtyaRR(iCol)) * 100, "#######0.00"))
                                iCol = iCol + 1
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(iRow, iCol, 0.0)
                                iCol = iCol + 1
                            End If
                            If Not IsNothing(C_Rs) Then
                                If C_Rs.State = 1 Then C_Rs.Close()
                                C_Rs = Nothing
                            End If
                            GDate = VB.DateAdd("M", 1, GDate)
                        End While
                        M_Rs.MoveNext()
                    Loop
                End If
                If Not IsNothing(M_Rs) Then
                    If M_Rs.State = 1 Then M_Rs.Close()
                    M_Rs = Nothing
                End If
                ' The area total row sums only the product rows' quantity and amount; stepping
                ' iCol by 2 leaves each share column empty.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                iRow = iRow + 1
                iCol = 2
                myform.MSHFlexGrid1.Row = iRow
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(iRow, 1, "AREA TOTAL :")
                GDate = cdt1
                While Val(VB.Format(GDate, "yyMM")) <= Val(VB.Format(cdt2, "yyMM"))
                    myform.MSHFlexGrid1.Row = iRow
                    myform.MSHFlexGrid1.Col = iCol
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(iRow, iCol, VB.Format(MNN(iCol), "#######0.00"))
                    ' Each column's area sum is added into GTQtyaRR and the MNN entry is zeroed,
                    ' so the next area's totals start from nothing.
                    GTQtyaRR(iCol) = GTQtyaRR(iCol) + MNN(iCol)
                    MNN(iCol) = 0
                    iCol = iCol + 1
                    myform.MSHFlexGrid1.Row = iRow
                    myform.MSHFlexGrid1.Col = iCol
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(iRow, iCol, VB.Format(MNN(iCol), "#######0.00"))
                    GTQtyaRR(iCol) = GTQtyaRR(iCol) + MNN(iCol)
                    MNN(iCol) = 0
                    iCol = iCol + 2
                    GDate = VB.DateAdd("M", 1, GDate)
                End While
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                iRow = iRow + 1
                iCol = 0
                B_Rs.MoveNext()
            End While
            If Not IsNothing(B_Rs) Then
                If B_Rs.State = 1 Then B_Rs.Close()
                B_Rs = Nothing
            End If
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            iRow = iRow + 1
            iCol = 2
            myform.MSHFlexGrid1.Row = iRow
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(iRow, 1, "GRAND TOTAL : ")
            ' The grand total row prints GTQtyaRR per column, quantity with one decimal and amount
            ' with two, again skipping the share columns.
            GDate = cdt1
            While Val(VB.Format(GDate, "yyMM")) <= Val(VB.Format(cdt2, "yyMM"))
                myform.MSHFlexGrid1.Row = iRow
                myform.MSHFlexGrid1.Col = iCol
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(iRow, iCol, VB.Format(GTQtyaRR(iCol), "#######0.0"))
                ' Zeroing each entry once printed leaves GTQtyaRR empty for the next report row
                ' built from it.
                GTQtyaRR(iCol) = 0
                iCol = iCol + 1
                myform.MSHFlexGrid1.Row = iRow
                myform.MSHFlexGrid1.Col = iCol
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(iRow, iCol, VB.Format(GTQtyaRR(iCol), "#######0.00"))
                GTQtyaRR(iCol) = 0
                iCol = iCol + 2
                GDate = VB.DateAdd("M", 1, GDate)
            End While
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            iRow = iRow + 1
        End If
        ' The log gets the window title and at most the first 200 characters of the caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' When letterformat is nonzero no process was started, and ProcessNo still holds its
        ' default of 0.
        pmsCloseProcess(ProcessNo)
        UtilityCn.Close()
        B_Rs = Nothing
        C_Rs = Nothing
        M_Rs = Nothing
        ' The recordset references are released above, then a garbage collection is forced.
        GC.Collect()
    End Sub

End Class
