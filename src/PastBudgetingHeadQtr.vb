Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds the monthly HQtr grid on myform. For each district number in P_TPROD1 it writes a
    ''' yellow name row, the district total, a month-by-month total row with each month's share, one
    ''' row per product with quantity, amount and share, and an HQtr total row. A grand total row
    ''' comes last. qtype 1 reads sale, 2 reads TRANSFEROUT, and any other value adds both. p_Dt1
    ''' and p_Dt2 bound every query, while cdt1 and cdt2 decide which month columns exist.
    ''' </summary>
    Sub PastBudgetingHeadQtr(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any failing step, including a failed connection or query, continues with the next line
        ' instead of stopping the report.
        On Error Resume Next
        Dim erlog As New clsPmsErrorLog
        Dim Cn As New ADODB.Connection
        Cn.Open(constring)
        Dim AMT1 As Double
        Dim AMT2 As Double
        Dim isvfId As String
        Dim sqlstring1 As String
        Dim sqlstring2 As String
        Dim sqlstring As String
        Dim cdt As Date
        Dim amt As Double
        Dim cc1 As Integer
        Dim dc As Integer
        Dim totrow As Integer
        Dim Desc As String
        Dim ctitle As Integer
        Dim cc2 As Integer
        Dim PNOX As String
        Dim qty As Double
        Dim Report_Name As String
        Dim MAXPB As Integer
        Dim SLPER As Double
        Dim PBWISE() As Double
        Dim pb As Integer
        Dim rPNO1() As Double
        Dim cPNO1() As Double
        Dim sno As Long
        Dim PNO1 As String
        Dim istp As Integer
        Dim tprod As String
        Dim ttprod As String
        Dim mindate As Date
        Dim MAXDATE As Date
        Dim distcode As String
        Dim partycode As String
        Dim tprod1 As String
        Dim srno As Long
        Dim rs1 As New ADODB.Recordset
        Dim rs As New ADODB.Recordset
        Dim st As Integer
        Dim PercentTage As Double
        Dim rp As New ADODB.Recordset
        ' letterformat 0 shows the form and also turns on the progress window in the district
        ' loop. Any other value builds the grid on a hidden form with no progress window.
        If letterformat = 0 Then myform.Show() Else myform.Hide()

        ' Keeps the label's font name and size and only switches it to bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Monthly Past Budget Analysis Of HQtr"
        myform.Label3.Text = "Monthly Past Budget Analysis Of HQtr From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
        amt = 0
        ' The grid starts with two fixed text columns, product number and product name. Each month
        ' then adds three more.
        myform.MSHFlexGrid1.set_Cols(2)
        ' cc1 is still 0 here because an Integer starts at 0, so this header goes in column 0.
        myform.MSHFlexGrid1.set_TextMatrix(0, cc1, "P NO")
        cc1 = cc1
        myform.MSHFlexGrid1.set_ColWidth(cc1, 800)
        myform.MSHFlexGrid1.set_ColAlignment(cc1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(cc1, 1)
        cc1 = cc1 + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, cc1, "PRODUCT / HQtr")
        cc1 = cc1
        myform.MSHFlexGrid1.set_ColWidth(cc1, 2700)
        myform.MSHFlexGrid1.set_ColAlignment(cc1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(cc1, 1)
        cc1 = cc1 + 1
        ' The month walk starts on the first day of cdt1's month, so a range that begins mid-month
        ' still gets that month's columns. For example, 15 Mar to 10 May visits 1 Mar, 1 Apr and 1
        ' May, stops at 1 Jun, and adds 9 columns. Month m (counting from 0) uses column 2+3m for
        ' QTY, 3+3m for AMT and 4+3m for % SHARE. All later loops rely on this layout.
        cdt = DateSerial(Year(cdt1), Month(cdt1), 1)
        Do Until cdt > cdt2
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 3)
            myform.MSHFlexGrid1.set_TextMatrix(0, cc1, Format(cdt, "MMM yy") & "(QTY)")
            cc1 = cc1
            myform.MSHFlexGrid1.set_ColWidth(cc1, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(cc1, 7)
            myform.MSHFlexGrid1.set_ColAlignment(cc1, 7)
            cc1 = cc1 + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, cc1, "AMT")
            cc1 = cc1
            myform.MSHFlexGrid1.set_ColWidth(cc1, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(cc1, 7)
            myform.MSHFlexGrid1.set_ColAlignment(cc1, 7)
            cc1 = cc1 + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, cc1, "% SHARE")
            cc1 = cc1
            myform.MSHFlexGrid1.set_ColWidth(cc1, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(cc1, 7)
            myform.MSHFlexGrid1.set_ColAlignment(cc1, 7)
            cc1 = cc1 + 1
            cdt = DateAdd("M", 1, cdt)
            cc2 = cc2 + 1
        Loop
        ' PBWISE, rPNO1 and cPNO1 are indexed by grid column number, not by month. Index 500 is
        ' the highest column they can hold, which is about 166 months.
        ReDim PBWISE(500)
        ReDim rPNO1(500)
        ReDim cPNO1(500)
        ' cc1 now tracks the last grid row written. Each new row raises Rows and cc1 together, so
        ' the first district row lands on row 2.
        cc1 = 1
        ' P_TPROD1 is pasted straight into the IN list, so it must be a comma list of district
        ' numbers such as "4,7". Districts come out in name order.
        sqlstring = "select district.districtname,district.districtno from district WHERE DISTRICT.DISTRICTNO IN(" & P_TPROD1 & ") order by district.districtname"
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sqlstring, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' With no matching district the whole grid body is skipped. The code goes straight to
        ' closing the progress window and writing the user log.
        If rs1.RecordCount > 0 Then
            rs1.MoveFirst()
            totrow = rs1.RecordCount
            Do While (rs1.EOF = False)
                If letterformat = 0 Then
                    ' The first record opens the progress window and keeps its handle in st. Every
                    ' later record asks pmsProcessStatus, and a True answer closes the recordset
                    ' and connection and leaves without writing the user log.
                    istp = CInt(rs1.AbsolutePosition)
                    tprod = "Monthly Past Budget Analysis Of HQtr From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")

                    If Val(istp) = 1 Then
                        st = pmsSetProcess("Please Wait !!! Preparing Report.....", tprod)
                    Else
                        If pmsProcessStatus(st, "") = True Then
                            rs1.Close()
                            Cn.Close()
                            Exit Sub
                        End If
                    End If
                    ttprod = "Gathering Information....."
                End If
                ' District header row: its name goes in column 1 with a yellow background, and the
                ' number is kept in distcode for all of this district's queries.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                cc1 = cc1 + 1
                myform.MSHFlexGrid1.Row = cc1
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(cc1, 1, rs1.Fields("DISTRICTNAME").Value)
                distcode = rs1("DISTRICTNO").Value
                ' The three branches differ only in their source tables. An amount is the sum of
                ' quantity times rate minus discount over the detail lines. The # delimiters make
                ' p_Dt1 and p_Dt2 date literals.
                If qtype = 1 Then
                    sqlstring = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE party.partydistrict in(" & distcode & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
                ElseIf qtype = 2 Then
                    sqlstring = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE party.partydistrict in(" & distcode & ") AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                Else
                    sqlstring1 = "SELECT  SUM(saledetail.quantity) AS QTY1, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE party.partydistrict in(" & distcode & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    sqlstring2 = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY1, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE party.partydistrict in(" & distcode & ") AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
                    ' UNION ALL keeps both rows even when they are equal, so the sale and transfer
                    ' totals are always added together. For example, sale 1000 and transfer 1000
                    ' give 2000, while a plain UNION would fold them into one row of 1000.
                    sqlstring = "SELECT SUM(QTY1) AS QTY, SUM(AMT1) AS AMT FROM(" & sqlstring1 & " UNION ALL " & sqlstring2 & ")"
                End If
                rs = Nothing
                rs = New ADODB.Recordset
                rs.Open(sqlstring, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                ' A null AMT means the district had no lines in the range, so no total row is
                ' added. When it is not null, amt holds the district total, which is the divisor
                ' for the month shares below.
                If Not IsDBNull(rs.Fields("AMT").Value) Then
                    amt = rs.Fields("AMT").Value
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    cc1 = cc1 + 1
                    myform.MSHFlexGrid1.Row = cc1
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(cc1, 1, "TOTAL SALE OF HQtr : ")
                    myform.MSHFlexGrid1.Row = cc1
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(cc1, 2, VB.Format(amt, "######0.00"))
                End If
                If Not IsNothing(rs) Then
                    If rs.State = 1 Then
                        rs.Close()
                    End If
                    rs = Nothing
                End If

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                cc1 = cc1 + 1
                myform.MSHFlexGrid1.Row = cc1
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(cc1, 1, "TOTAL SALE IN MONTH : ")
                ' Starting cc2 at 2 makes the first increment land on column 3, the first month's
                ' AMT column. The share then goes in the % SHARE column just after it.
                cc2 = 2

                cdt = DateSerial(Year(cdt1), Month(cdt1), 1)
                Do Until cdt > cdt2
                    If qtype = 1 Then
                        ' Matching on the year-month of the invoice date picks this month. The
                        ' extra BETWEEN keeps partial edge months to the days inside the range.
                        ' With 15 Mar to 10 May, March counts only 15 to 31 Mar.
                        sqlstring = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE party.partydistrict in(" & distcode & ") AND Format(SALE.INVDATE, 'YYMM')=Format('" & cdt & "', 'YYMM')AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
                    ElseIf qtype = 2 Then
                        sqlstring = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE party.partydistrict in(" & distcode & ") AND Format(TRANSFEROUT.INVDATE, 'YYMM')=Format('" & cdt & "', 'YYMM') AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    Else
                        sqlstring1 = "SELECT  SUM(saledetail.quantity) AS QTY1, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE party.partydistrict in(" & distcode & ") AND Format(SALE.INVDATE, 'YYMM')=Format('" & cdt & "', 'YYMM') AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                        sqlstring2 = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY1, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE party.partydistrict in(" & distcode & ") AND Format(TRANSFEROUT.INVDATE, 'YYMM')=Format('" & cdt & "', 'YYMM') AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                        sqlstring = "SELECT SUM(QTY1) AS QTY, SUM(AMT1) AS AMT FROM(" & sqlstring1 & " UNION ALL " & sqlstring2 & ")"
                    End If
                    rs = Nothing
                    rs = New ADODB.Recordset
                    rs.Open(sqlstring, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    ' A month with no lines sums to null, which is shown as 0.00.
                    If Not IsDBNull(rs.Fields("AMT").Value) Then
                        AMT1 = rs.Fields("AMT").Value

                    Else
                        AMT1 = 0
                    End If

                    cc2 = cc2 + 1
                    myform.MSHFlexGrid1.Row = cc1
                    myform.MSHFlexGrid1.Col = cc2
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(cc1, cc2, VB.Format(AMT1, "########0.00"))
                    cc2 = cc2 + 1
                    ' The share is the month amount over the district total, times 100. For
                    ' example, 2500 of 10000 gives 25.00. PBWISE keeps the month amount under the
                    ' index of this % SHARE column, and each product row reads the same index as
                    ' its divisor for that month. When amt is 0, the cell shows 0 and PBWISE is
                    ' not written.
                    If amt <> 0 Then
                        myform.MSHFlexGrid1.Row = cc1
                        myform.MSHFlexGrid1.Col = cc2
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(cc1, cc2, VB.Format((AMT1 / amt) * 100, "########0.00"))
                        PBWISE(cc2) = AMT1
                        cc2 = cc2 + 1
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(cc1, cc2, 0.0)
                        cc2 = cc2 + 1
                    End If
                    If Not IsNothing(rs) Then
                        If rs.State = 1 Then
                            rs.Close()
                        End If
                        rs = Nothing
                    End If
                    cdt = DateAdd("M", 1, cdt)

                Loop

                rp = Nothing
                rp = New ADODB.Recordset

                If qtype = 1 Then
                    ' Lists every product with at least one line for this district in the range.
                    ' In the combined case, UNION removes a product that appears in both sources,
                    ' so it gets one row. That branch has no ORDER BY, so its row order is
                    ' whatever the database returns.
                    sqlstring = "select distinct product.pname,product.pno1 from (((product left join saledetail on saledetail.pno1=product.pno1)left join sale on sale.invno=saledetail.invno)left join party on party.pcode=sale.pcode) where party.partydistrict in(" & distcode & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# order by product.pname"
                ElseIf qtype = 2 Then
                    sqlstring = "select distinct product.pname,product.pno1 from (((product left join TRANSFEROUTdetail on TRANSFEROUTdetail.pno1=product.pno1)left join TRANSFEROUT on TRANSFEROUT.invno=TRANSFEROUTdetail.invno)left join party on party.pcode=TRANSFEROUT.pcode) where party.partydistrict in(" & distcode & ") and TRANSFEROUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# order by product.pname"
                Else
                    sqlstring = "select distinct product.pname,product.pno1 from (((product left join saledetail on saledetail.pno1=product.pno1)left join sale on sale.invno=saledetail.invno)left join party on party.pcode=sale.pcode) where party.partydistrict in(" & distcode & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    sqlstring = sqlstring & " union select distinct product.pname,product.pno1 from (((product left join TRANSFEROUTdetail on TRANSFEROUTdetail.pno1=product.pno1)left join TRANSFEROUT on TRANSFEROUT.invno=TRANSFEROUTdetail.invno)left join party on party.pcode=TRANSFEROUT.pcode) where party.partydistrict in(" & distcode & ") and TRANSFEROUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                End If

                rp.Open(sqlstring, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If rp.RecordCount > 0 Then
                    Do While rp.EOF = False
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        cc1 = cc1 + 1
                        ' Column 0 holds the product number and column 1 its name. The month cells
                        ' follow from column 2.
                        myform.MSHFlexGrid1.set_TextMatrix(cc1, 0, rp("PNO1").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(cc1, 1, rp("pname").Value)
                        cc2 = 2
                        cdt = DateSerial(Year(cdt1), Month(cdt1), 1)
                        Do Until cdt > cdt2
                            If qtype = 1 Then
                                ' These queries repeat the month queries above but are limited to
                                ' one product number, which is pasted into the SQL without quotes.
                                sqlstring = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE party.partydistrict in(" & distcode & ") AND Format(SALE.INVDATE, 'yyMM')=Format('" & cdt & "', 'yyMM') AND SALEDETAIL.PNO1=" & rp.Fields("PNO1").Value & " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                            ElseIf qtype = 2 Then
                                sqlstring = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE party.partydistrict in(" & distcode & ") AND Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & cdt & "', 'yyMM') AND TRANSFEROUTDETAIL.PNO1=" & rp.Fields("PNO1").Value & " AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                            Else
                                sqlstring1 = "SELECT  SUM(saledetail.quantity) AS QTY1, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE party.partydistrict in(" & distcode & ") AND Format(SALE.INVDATE, 'yyMM')=Format('" & cdt & "', 'yyMM') AND SALEDETAIL.PNO1=" & rp.Fields("PNO1").Value & " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                                sqlstring2 = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY1, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE party.partydistrict in(" & distcode & ") AND Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & cdt & "', 'yyMM') AND TRANSFEROUTDETAIL.PNO1=" & rp.Fields("PNO1").Value & " AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                                sqlstring = "SELECT SUM(QTY1) AS QTY, SUM(AMT1) AS AMT FROM(" & sqlstring1 & " UNION ALL " & sqlstring2 & ")"
                            End If
                            rs = Nothing
                            rs = New ADODB.Recordset
                            rs.Open(sqlstring, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            ' These are declared inside the loop with an initial value, so each
                            ' month starts again from 0.
                            Dim MAXROW As Double = 0
                            Dim MAXAMT1 As Double = 0
                            ' Only QTY is tested for null. A non-null QTY comes from the same
                            ' matching rows, so AMT is read without its own check.
                            If Not IsDBNull(rs.Fields("QTY").Value) Then
                                MAXROW = rs.Fields("QTY").Value
                                MAXAMT1 = rs.Fields("AMT").Value
                            Else
                                MAXROW = 0
                                MAXAMT1 = 0
                            End If

                            ' cPNO1 adds up each product's quantity and amount under the same
                            ' column index. This builds the HQtr total row for the current
                            ' district.
                            cPNO1(cc2) = cPNO1(cc2) + MAXROW
                            myform.MSHFlexGrid1.set_TextMatrix(cc1, cc2, VB.Format(MAXROW, "#######0.0"))

                            cc2 = cc2 + 1
                            cPNO1(cc2) = cPNO1(cc2) + MAXAMT1
                            myform.MSHFlexGrid1.set_TextMatrix(cc1, cc2, VB.Format(MAXAMT1, "#######0.00"))

                            cc2 = cc2 + 1
                            ' PBWISE at this index holds the district's amount for the same month.
                            ' The share is the product amount over it, times 100, so 500 of 2500
                            ' gives 20.00. A zero or missing month amount shows 0.
                            If PBWISE(cc2) <> 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(cc1, cc2, VB.Format((MAXAMT1 / PBWISE(cc2)) * 100, "#######0.00"))
                                cc2 = cc2 + 1
                            Else

                                myform.MSHFlexGrid1.set_TextMatrix(cc1, cc2, 0.0)
                                cc2 = cc2 + 1
                            End If
                            If Not IsNothing(rs) Then
                                If rs.State = 1 Then
                                    rs.Close()
                                End If
                                rs = Nothing
                            End If
                            cdt = DateAdd("M", 1, cdt)
                        Loop

                        rp.MoveNext()
                    Loop
                End If

                If Not IsNothing(rp) Then
                    If rp.State = 1 Then
                        rp.Close()
                    End If
                    rp = Nothing
                End If

                ' HQtr total row: for each month it writes the summed quantity and amount and adds
                ' them into rPNO1 for the grand total. It then zeroes cPNO1 so the next district
                ' starts from 0. Stepping cc2 by 2 skips the % SHARE column, which stays blank on
                ' this row.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                cc1 = cc1 + 1
                cc2 = 2
                myform.MSHFlexGrid1.Row = cc1
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(cc1, 1, "HQtr TOTAL :")
                cdt = DateSerial(Year(cdt1), Month(cdt1), 1)
                Do Until cdt > cdt2
                    myform.MSHFlexGrid1.Row = cc1
                    myform.MSHFlexGrid1.Col = cc2
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(cc1, cc2, VB.Format(cPNO1(cc2), "#######0.00"))
                    rPNO1(cc2) = rPNO1(cc2) + cPNO1(cc2)
                    cPNO1(cc2) = 0

                    cc2 = cc2 + 1
                    myform.MSHFlexGrid1.Row = cc1
                    myform.MSHFlexGrid1.Col = cc2
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(cc1, cc2, VB.Format(cPNO1(cc2), "#######0.00"))

                    rPNO1(cc2) = rPNO1(cc2) + cPNO1(cc2)
                    cPNO1(cc2) = 0
                    cc2 = cc2 + 2
                    cdt = DateAdd("M", 1, cdt)
                Loop

                ' Leaves an empty spacer row after each district. cc2 is reset because every loop
                ' above sets its own starting column.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                cc1 = cc1 + 1
                cc2 = 0

                rs1.MoveNext()
            Loop
            If Not IsNothing(rs1) Then
                If rs1.State = 1 Then
                    rs1.Close()
                End If
                rs1 = Nothing
            End If

            ' Grand total row in yellow: each month's quantity and amount come from rPNO1, the sum
            ' of all HQtr totals. Each entry is cleared once it is written.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            cc1 = cc1 + 1
            cc2 = 2
            myform.MSHFlexGrid1.Row = cc1
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(cc1, 1, "G TOTAL : ")
            cdt = DateSerial(Year(cdt1), Month(cdt1), 1)
            Do Until cdt > cdt2
                myform.MSHFlexGrid1.Row = cc1
                myform.MSHFlexGrid1.Col = cc2
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(cc1, cc2, VB.Format(rPNO1(cc2), "#######0.0"))

                rPNO1(cc2) = 0
                cc2 = cc2 + 1
                myform.MSHFlexGrid1.Row = cc1
                myform.MSHFlexGrid1.Col = cc2
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(cc1, cc2, VB.Format(rPNO1(cc2), "#######0.00"))
                rPNO1(cc2) = 0
                cc2 = cc2 + 2
                cdt = DateAdd("M", 1, cdt)
            Loop

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            cc1 = cc1 + 1
        End If

        ' st is still 0 when no progress window was opened, either because letterformat was not 0
        ' or because no district matched.
        pmsCloseProcess(st)
        ' The user log records the form title and the first 200 characters of the heading label,
        ' which carries the date range.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        Cn.Close()
        rs = Nothing
        rs1 = Nothing
        rp = Nothing
        GC.Collect()


    End Sub

End Class
