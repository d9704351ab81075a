' Builds a month-by-head-quarter comparison grid on the passed form, with districts as grid rows
' and five columns per month for sale, two kinds of credit, collection and outstanding. It first
' counts the districts to size the grid, then writes one header block per month from the first day
' of cdt1's month up to cdt2. The main loop walks the months and, inside each month, every
' district, querying the shared ADODB connection for each figure. It writes each value into the
' grid and adds it to month totals, which go on a yellow totals row. It then closes the progress
' display, writes a user log entry and releases the connection and recordsets.
Imports ADODB
Imports System.Drawing

Partial Public Class PmsMGTReportNet4
    Public Sub CompProductWiseSaleReportHead_All(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement, such as a query that cannot open, is skipped and execution goes
        ' on with the next line, so the report still finishes with whatever values the variables
        ' hold at that point.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        ' This one connection serves every query below and stays open until the end of the method.
        cn.Open(constring)
        Dim dt1, dt2 As Date
        Dim sn, reccc, pcode As Integer
        Dim tq, ss, compname As String
        Dim row, col As Double
        Dim rate, sss1, m7BE, m7CLT, m8 As Double
        Dim m7, crd, ctot As Double
        Dim m5, qm1 As Double
        Dim sq As Double
        Dim totBE, totOut As Double
        Dim totColl As Integer
        Dim rs1, rs, rs2, rs3, rs5, rm As New Recordset
        tq = "select count(*) as aa from district"
        rs3 = Nothing
        rs3 = New ADODB.Recordset
        rs3.Open(tq, cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' The district count is kept as text here, then reused to size qcnt and, plus four, as the
        ' grid row count.
        compname = rs3.Fields("aa").Value
        Dim qcnt(compname) As Double
        myform.Show()

        ' Rows hold the header at 0, districts from 1 to N, a blank row at N+1 and totals at N+2,
        ' so N+4 rows are needed; with 3 districts the grid gets 7 rows.
        compname = compname + 4
        If Not IsNothing(rs3) Then
            If rs3.State = 1 Then rs3.Close()
            rs3 = Nothing
        End If
        ss = "select district.*,AREA.AREANAME from (district LEFT JOIN AREA ON AREA.AREANO=DISTRICT.AREANO) ORDER BY DISTRICTNAME"
        rs3 = Nothing
        rs3 = New ADODB.Recordset
        rs3.Open(ss, cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' Rounding the start back to the first of the month makes the loop test count whole
        ' months; the queries below likewise match a whole calendar month, so days before cdt1 in
        ' the first month are included.
        dt1 = New Date(cdt1.Year, cdt1.Month, 1)
        dt2 = cdt2
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Monthly Comparison For All Head Quarter"
        myform.Label3.Text = "Monthly Comparison For All Head Quarter From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Dim dar1, dar2 As Date
        dar1 = dt1
        dar2 = dt2
        ' The variable named row is used as the grid column index and col as the grid row index,
        ' because every set_TextMatrix call below passes (col, row).
        sn = 2
        myform.MSHFlexGrid1.set_Cols(2)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr")
        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "AREA NAME")
        myform.MSHFlexGrid1.set_ColWidth(0, 2000)
        myform.MSHFlexGrid1.set_ColWidth(1, 2000)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        ' Each month appends exactly five columns after the two fixed name columns; for two months
        ' the grid ends with 2 + 5 × 2 = 12 columns, month one in 2 to 6 and month two in 7 to 11.
        sq = 2
        Do While dar1 <= dar2
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, sq, "SALE-" & Format(dar1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(sq, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(sq, 7)
            sq = sq + 1

            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, sq, "CREDIT(S/P)")
            myform.MSHFlexGrid1.set_ColWidth(sq, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(sq, 7)
            sq = sq + 1

            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)

            myform.MSHFlexGrid1.set_TextMatrix(0, sq, "CREDIT(B/E)")
            myform.MSHFlexGrid1.set_ColWidth(sq, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(sq, 7)
            sq = sq + 1
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)

            myform.MSHFlexGrid1.set_TextMatrix(0, sq, "COLLECTION")
            myform.MSHFlexGrid1.set_ColWidth(sq, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(sq, 7)

            ' The month advances before the fifth column is added, but that column still belongs
            ' to the month just labelled.
            dar1 = dar1.AddMonths(1)
            sq = sq + 1

            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)

            myform.MSHFlexGrid1.set_TextMatrix(0, sq, "OUTSTANDING")
            myform.MSHFlexGrid1.set_ColAlignmentFixed(sq, 7)
            myform.MSHFlexGrid1.set_ColWidth(sq, 1500)

            sq = sq + 1
        Loop
        myform.MSHFlexGrid1.Rows = compname
        row = 2
        Dim runningval1 As Integer
        ' The progress display is opened only when letterformat is 0; otherwise runningval1 stays
        ' 0 and that 0 is what gets passed to pmsCloseProcess.
        If letterformat = 0 Then

            Dim runningstr1 As String
            runningstr1 = "Monthly Comparison For All Head Quarter From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            runningval1 = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", runningstr1)
        End If

        ' A month is included while its first day is not after cdt2. For example, 15 Mar to 10 May
        ' gives Mar, Apr and May.
        Do While Not dt1 > dt2

            ' These five month totals are reset for each month and later printed on the totals row
            ' in the order sale, credit S/P, credit B/E, collection, outstanding.
            sss1 = 0
            m5 = 0
            qm1 = 0
            crd = 0
            ctot = 0


            If rs3.RecordCount > 0 Then
                rs3.MoveFirst()
            Else
                ' With no districts, the month loop ends on the first month and the closing
                ' steps below still run.
                Exit Do
            End If

            m7 = 0
            m8 = 0
            ' Grid row 1 is the first district, and the district order follows the ORDER BY
            ' DISTRICTNAME query, so each month's figures line up with the names written in the
            ' first month.
            col = 1
            Do While Not rs3.EOF

                pcode = rs3.Fields("districtno").Value
                ' Row is 2 only during the first month's pass, so district and area names are
                ' written once; a null area name leaves that cell unset.
                If row = 2 Then
                    Dim tmpstatename As String
                    tmpstatename = ""
                    tmpstatename = tmpstatename + rs3.Fields("districtname").Value
                    myform.MSHFlexGrid1.set_TextMatrix(col, row - 2, tmpstatename)
                    myform.MSHFlexGrid1.set_TextMatrix(col, row - 1, rs3.Fields("areaname").Value)
                End If

                rate = 0
                ' A qtype of 1 counts sales only, 2 counts transfer-outs only and 3 adds both into
                ' rate; any other value leaves the sale cell at 0.00.
                If qtype = 1 Or qtype = 3 Then
                    ' The month is matched by comparing formatted "MMM yy" text on both sides, and
                    ' the district number is inserted straight into the SQL text.
                    ss = "Select sum((quantity*rate)-discount) As sss from (saledetail LEFT JOIN SALE On SALE.INVNO=SALEDETAIL.INVNO) LEFT JOIN PARTY On PARTY.PCODE=SALE.PCODE where format(SALE.invdate,'MMM yy')='" & Format(dt1, "MMM yy") & "' and PARTY.PARTYDISTRICT =" & pcode & "" & ""


                    rs1 = Nothing
                    rs1 = New ADODB.Recordset
                    rs1.Open(ss, cn, ADODB.CursorTypeEnum.adOpenStatic)

                    ' A district with no matching rows returns a null sum, which is skipped so
                    ' rate stays 0.
                    If Not IsDBNull(rs1.Fields("SSS").Value) Then
                        rate = rs1.Fields("SSS").Value
                        m8 = m8 + rs1.Fields("SSS").Value
                        qcnt(col) = qcnt(col) + rs1.Fields("SSS").Value
                    End If

                    If Not IsNothing(rs1) Then
                        If rs1.State = 1 Then rs1.Close()
                        rs1 = Nothing
                    End If
                End If

                If qtype = 2 Or qtype = 3 Then

                    ss = "select sum((quantity*rate)-discount) as Tsss from (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO) LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE where format(TRANSFEROUT.invdate,'MMM yy')='" & Format(dt1, "MMM yy") & "' and PARTY.PARTYDISTRICT =" & pcode & "" & ""

                    rs2 = Nothing
                    rs2 = New Recordset
                    rs2.Open(ss, cn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs2.Fields("tsss").Value) Then
                        rate = rate + rs2.Fields("tsss").Value
                        m8 = m8 + rs2.Fields("tsss").Value
                        qcnt(col) = qcnt(col) + rs2.Fields("tsss").Value
                    End If

                    If Not IsNothing(rs2) Then
                        If rs2.State = 1 Then rs2.Close()
                        rs2 = Nothing
                    End If
                End If

                myform.MSHFlexGrid1.set_TextMatrix(col, row, Format(rate, "########0.00"))
                sss1 = sss1 + rate
                row = row + 1

                m7 = 0
                ' Credit lines with status F or P feed the CREDIT(S/P) column; the next query
                ' takes status B or E for CREDIT(B/E).
                ss = "select sum(creditdetail.amount-discount) as m7 from (creditdetail LEFT JOIN CREDIT ON CREDITDETAIL.CREDITNO=CREDIT.CREDITNO) LEFT JOIN PARTY ON PARTY.PCODE=CREDIT.PCODE WHERE format(CREDIT.CREDITdate,'MMM yy')='" & Format(dt1, "MMM yy") & "' and PARTY.PARTYDISTRICT =" & pcode & " and (creditdetail.status ='F' or creditdetail.status ='P')"

                rs = Nothing
                rs = New Recordset
                rs.Open(ss, cn, ADODB.CursorTypeEnum.adOpenStatic)

                m7CLT = 0
                If Not IsDBNull(rs.Fields("m7").Value) Then
                    m7CLT = rs.Fields("m7").Value
                End If
                ' A sum of exactly zero is written as the literal 0.00, and the value is added to
                ' the month total either way.
                If m7CLT <> 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(col, row, Format(m7CLT, "########0.00"))
                    m7BE = m7BE + m7CLT
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(col, row, "0.00")
                End If

                m5 = m5 + m7CLT
                If Not IsNothing(rs) Then
                    If rs.State = 1 Then rs.Close()
                    rs = Nothing
                End If
                row = row + 1


                m7 = 0
                ss = "select sum(creditdetail.amount-discount) as m7BE from (creditdetail LEFT JOIN CREDIT ON CREDITDETAIL.CREDITNO=CREDIT.CREDITNO) LEFT JOIN PARTY ON PARTY.PCODE=CREDIT.PCODE WHERE format(CREDIT.CREDITdate,'MMM yy')='" & Format(dt1, "MMM yy") & "' and PARTY.PARTYDISTRICT =" & pcode & " and (creditdetail.status ='B' or creditdetail.status ='E')"
                rs5 = Nothing
                rs5 = New Recordset
                rs5.Open(ss, cn, ADODB.CursorTypeEnum.adOpenStatic)

                m7CLT = 0
                If Not IsDBNull(rs5.Fields("m7BE").Value) Then
                    m7CLT = rs5.Fields("m7BE").Value
                End If
                If m7CLT <> 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(col, row, Format(m7CLT, "########0.00"))
                    totBE = totBE + m7CLT
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(col, row, "0.00")
                End If

                qm1 = qm1 + m7CLT
                If Not IsNothing(rs5) Then
                    If rs5.State = 1 Then rs5.Close()
                    rs5 = Nothing
                End If
                row = row + 1
                'payment
                m7 = 0
                ' Collection sums cramount from money details of the district's parties in the
                ' month.
                ss = "select sum(cramount) as m7 from (moneydetail LEFT JOIN PARTY ON PARTY.PCODE=MONEYDETAIL.PCODE) where format(MONEYDETAIL.MDATE,'MMM yy')='" & Format(dt1, "MMM yy") & "' and PARTY.PARTYDISTRICT =" & pcode & "" & ""

                rs = Nothing
                rs = New Recordset
                rs.Open(ss, cn, ADODB.CursorTypeEnum.adOpenStatic)
                m7CLT = 0
                If Not IsDBNull(rs.Fields("m7").Value) Then
                    m7CLT = rs.Fields("m7").Value
                End If
                crd = crd + m7CLT
                ' Only a positive collection is formatted into the cell; a zero or negative sum
                ' shows 0.00 but is still added to crd.
                If m7CLT > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(col, row, Format(m7CLT, "########0.00"))
                    totColl = totColl + m7CLT
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(col, row, "0.00")
                End If

                If Not IsNothing(rs) Then
                    If rs.State = 1 Then rs.Close()
                    rs = Nothing
                End If
                row = row + 1
                'outstanding
                ss = "select party.* from party where partydistrict=" & pcode

                rm = Nothing
                rm = New Recordset
                rm.Open(ss, cn, ADODB.CursorTypeEnum.adOpenStatic)

                m7CLT = 0
                If rm.RecordCount > 0 Then
                    rm.MoveFirst()
                    Do While Not rm.EOF
                        reccc = rm.Fields("pcode").Value
                        m7CLT = m7CLT + ReturnBalance(reccc, cdt2, cn, "")
                        rm.MoveNext()
                    Loop
                End If
                If Not IsNothing(rm) Then
                    If rm.State = 1 Then rm.Close()
                    rm = Nothing
                End If
                myform.MSHFlexGrid1.set_TextMatrix(col, row, Format(m7CLT, "########0.00"))
                totOut = totOut + m7CLT
                ctot = ctot + m7CLT
                row = row + 1

                ' Stepping back five columns returns to the start of this month's block, and the
                ' next district goes one grid row down.
                row = row - 5
                col = col + 1

                rs3.MoveNext()
            Loop

            ' When the district loop ends, col is N+1, so totals go to grid row N+2; with 3
            ' districts col is 4 and totals land on row 5, leaving row 4 blank.
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.row = col + 1
            myform.MSHFlexGrid1.col = 0
            ' Each total cell is first selected through the row and col properties so that
            ' cellbackcolor colors that cell yellow.
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(col + 1, 0, "TOTAL : ")

            myform.MSHFlexGrid1.row = col + 1
            ' Row still points at the first column of this month's block, so the five totals fill
            ' the same columns as the district figures above them.
            myform.MSHFlexGrid1.col = row
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(col + 1, row, Format(sss1, "########0.00"))

            myform.MSHFlexGrid1.row = col + 1
            myform.MSHFlexGrid1.col = row + 1
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(col + 1, row + 1, Format(m5, "########0.00"))

            myform.MSHFlexGrid1.row = col + 1
            myform.MSHFlexGrid1.col = row + 2
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(col + 1, row + 2, Format(qm1, "########0.00"))

            myform.MSHFlexGrid1.row = col + 1
            myform.MSHFlexGrid1.col = row + 3
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(col + 1, row + 3, Format(crd, "########0.00"))

            myform.MSHFlexGrid1.row = col + 1
            myform.MSHFlexGrid1.col = row + 4
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(col + 1, row + 4, Format(ctot, "########0.00"))
            ' Moving five columns on puts the next month's figures into the next header block.
            row = row + 5

            dt1 = dt1.AddMonths(1)
        Loop
        If Not IsNothing(rs3) Then
            If rs3.State = 1 Then rs3.Close()
            rs3 = Nothing
        End If

        ' The progress display is closed even when it was never opened, using the value of
        ' runningval1 set above.
        SK_ModGlobal.pmsCloseProcess(runningval1)
        ' The log entry takes the window title and the first 200 characters of the label text,
        ' which hold the date range.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        cn.Close()
        rs = Nothing
        rs1 = Nothing
        rs3 = Nothing
        rs2 = Nothing
        rs5 = Nothing
        rm = Nothing
        ' A full garbage collection is forced after the connection is closed and the recordset
        ' references are dropped.
        GC.Collect()
    End Sub
End Class
