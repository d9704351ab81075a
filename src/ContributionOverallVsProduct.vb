' Builds a contribution report in a grid on the passed form. For each calendar month between two
' dates, it shows each product's quantity, amount, and that amount as a percentage of the month's
' total, beneath an overall total row and a monthly total row. All figures come from ADO queries
' against sale tables, transfer-out tables or both, chosen by qtype. The month loop runs three
' times with the same bounds, so the header columns, the monthly totals and each product's cells
' line up on the same column counter. Monthly totals must be computed before the product rows,
' because the percentages read them back from an array.
Imports System.Drawing
Imports System.Math
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4


    ''' <summary>
    ''' Expects myform to expose Label3 and MSHFlexGrid1. qtype 1 reads sale and saledetail, 2 reads
    ''' TRANSFEROUT and TRANSFEROUTdetail, and any other value combines both with UNION ALL. p_Dt1
    ''' and p_Dt2 bound the SQL date range, while cdt1 and cdt2 drive the month columns and
    ''' captions, so both pairs should describe the same period. With letterformat 0 the form is
    ''' shown and a progress display runs; otherwise the form stays hidden.
    ''' </summary>
    Public Sub ContributionOverallVsProduct(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal ALL_PROD As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A statement that raises an error is skipped and the next one runs, so a failed query or
        ' grid call leaves the report partly filled rather than stopping the method.
        On Error Resume Next
        ' The dates are later wrapped in # delimiters inside the SQL, so any # already present is
        ' stripped to avoid doubling them.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")
        Dim adLock As New clsPmsErrorLog
        Dim adcn As New ADODB.Connection
        adcn.Open(constring)

        Dim query As String
        Dim tmp1_query As String
        Dim tmp2_query As String
        Dim MR As New ADODB.Recordset
        Dim sal As New ADODB.Recordset
        Dim PNO As Integer
        Dim Cl_No As Integer
        Dim sale_qty, sale_amount As Double
        Dim sr_no As String
        Dim prevmsg As String
        Dim tstr As String
        ' Indexed by the grid column of each month's % SHARE cell (4, 7, 10, ...) and holding that
        ' month's total amount; with index 3k+1 for month k, indices up to 500 reach month 166.
        Dim monsale_value(500) As Double
        Dim dt As Date
        Dim tcount As Integer
        Dim tmp As String
        Dim sale_value As Double
        Dim tot_salevalue As Double
        Dim msg As String
        Dim ProgCurrent As Integer

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Contribution Analysis Overall Vs Product"
        myform.Label3.Text = "Contribution Analysis Overall Vs Product From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' Two fixed columns hold product number and name, and each month adds three more, so Jan
        ' to Mar gives 2 + 9 = 11 columns, numbered 0 to 10.
        myform.MSHFlexGrid1.set_Cols(2)
        ' Cl_No starts at 0 and serves as the column counter while the header is built.
        myform.MSHFlexGrid1.set_TextMatrix(0, Cl_No, "P NO")
        myform.MSHFlexGrid1.set_ColWidth(Cl_No, 800)
        myform.MSHFlexGrid1.set_ColAlignment(Cl_No, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(Cl_No, 1)
        Cl_No = Cl_No + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, Cl_No, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(Cl_No, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(Cl_No, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(Cl_No, 1)
        Cl_No = Cl_No + 1
        dt = cdt1
        ' A month is added while its year and month are not past cdt2's. From 15 Jan to 10 Mar,
        ' this gives Jan, Feb and Mar.
        Do While Val(Format(dt, "yyMM")) <= Val(Format(cdt2, "yyMM"))
            ' Each month takes QTY, AMT and % SHARE columns in that order; both later loops rely
            ' on this order when they step PNO by one per cell.
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 3)
            myform.MSHFlexGrid1.set_TextMatrix(0, Cl_No, Format(dt, "MMM yy") & "(QTY)")
            myform.MSHFlexGrid1.set_ColWidth(Cl_No, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Cl_No, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cl_No, 7)
            Cl_No = Cl_No + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, Cl_No, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(Cl_No, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Cl_No, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cl_No, 7)
            Cl_No = Cl_No + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, Cl_No, "% SHARE")
            myform.MSHFlexGrid1.set_ColWidth(Cl_No, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(Cl_No, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cl_No, 7)
            Cl_No = Cl_No + 1
            ' Adding a month to 31 Jan gives the last day of February and the day then stays
            ' lower, but only year and month are compared, so the drift does not change the
            ' columns.
            dt = DateAdd("M", 1, dt)
            tcount = tcount + 1
        Loop

        ' From here Cl_No is reused as the grid row index, starting at 1 so that the first added
        ' row is row 2.
        Cl_No = 1

        ' Amount is quantity times rate minus the line's discount, summed over the whole period;
        ' for a qtype other than 1 or 2 the sale and transfer-out sums are stacked with UNION ALL
        ' and summed again into one total.
        If qtype = 1 Then
            query = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
        ElseIf qtype = 2 Then
            query = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
        Else
            tmp1_query = "SELECT  SUM(saledetail.quantity) AS QTY1, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            tmp2_query = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY1, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
            query = "SELECT SUM(QTY1) AS QTY, SUM(AMT1) AS AMT FROM(" & tmp1_query & " UNION ALL " & tmp2_query & ")"
        End If
        sal = Nothing
        sal = New ADODB.Recordset
        sal.Open(query, adcn, ADODB.CursorTypeEnum.adOpenStatic)

        ' With no matching rows SUM returns Null, so the total row is not added, Cl_No stays 1 and
        ' tot_salevalue stays 0, which later makes every month's share 0.
        If Not IsDBNull(sal.Fields("AMT").Value) Then

            tot_salevalue = sal.Fields("AMT").Value
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            Cl_No = Cl_No + 1
            myform.MSHFlexGrid1.row = Cl_No
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            ' The label goes in column 1 and the total in column 2, which is the first month's QTY
            ' column; both cells get a yellow background.
            myform.MSHFlexGrid1.set_TextMatrix(Cl_No, 1, "TOTAL SALE VALUE : ")

            myform.MSHFlexGrid1.row = Cl_No
            myform.MSHFlexGrid1.col = 2
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(Cl_No, 2, Format(tot_salevalue, "######0.00"))

        End If

        ' State 1 means the recordset is open, so it is closed and released before sal is reused.
        If Not IsNothing(sal) Then
            If sal.State = 1 Then
                sal.Close()
            End If
            sal = Nothing
        End If

        ' The monthly total row follows the overall total; its QTY cells stay blank and only AMT
        ' and % SHARE are filled.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        Cl_No = Cl_No + 1
        myform.MSHFlexGrid1.set_TextMatrix(Cl_No, 1, "Total Sale In Month :")

        ' PNO is the column cursor; starting at 2 and adding one before writing puts the first
        ' month's amount in column 3, its AMT column.
        PNO = 2
        dt = cdt1
        Do While Val(Format(dt, "yyMM")) <= Val(Format(cdt2, "yyMM"))
            If qtype = 1 Then
                ' Each month's query matches rows whose invoice year and month equal dt's, while
                ' BETWEEN keeps partial first and last months inside the report period; from 15
                ' Jan to 10 Mar, the January figure covers only 15 to 31 Jan.
                query = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) WHERE Format(SALE.INVDATE, 'yyMM')=Format('" & dt & "', 'yyMM')AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
            ElseIf qtype = 2 Then
                query = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & dt & "', 'yyMM')AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            Else
                tmp1_query = "SELECT  SUM(saledetail.quantity) AS QTY1, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) WHERE Format(SALE.INVDATE, 'yyMM')=Format('" & dt & "', 'yyMM') AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                tmp2_query = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY1, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE  Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & dt & "', 'yyMM') AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                query = "SELECT SUM(QTY1) AS QTY, SUM(AMT1) AS AMT FROM(" & tmp1_query & " UNION ALL " & tmp2_query & ")"
            End If

            sal = Nothing
            sal = New ADODB.Recordset
            sal.Open(query, adcn, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDBNull(sal.Fields("AMT").Value) Then
                sale_value = sal.Fields("AMT").Value
            Else
                sale_value = 0
            End If
            PNO = PNO + 1

            myform.MSHFlexGrid1.set_TextMatrix(Cl_No, PNO, Format(sale_value, "########0.00"))
            PNO = PNO + 1


            ' This is the month's share of the period total, so 2,500 of 10,000 shows 25.00. The
            ' amount is stored under the % SHARE column index so that product rows can find it
            ' with the same PNO value.
            If tot_salevalue <> 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(Cl_No, PNO, Format(sale_value / tot_salevalue * 100, "########0.00"))
                monsale_value(PNO) = sale_value
                PNO = PNO + 1
            Else
                ' With no period total the share shows 0 and monsale_value is left at 0, so every
                ' product in this month also shows 0.
                myform.MSHFlexGrid1.set_TextMatrix(Cl_No, PNO, 0.0)
                PNO = PNO + 1
            End If
            If Not IsNothing(sal) Then
                If sal.State = 1 Then
                    sal.Close()
                End If
                sal = Nothing
            End If
            dt = DateAdd("M", 1, dt)
        Loop


        ' ALL_PROD 1 lists every saleable product by name, including those with no movement.
        ' Otherwise only products with a line in the period are listed, and the combined case
        ' relies on UNION to drop products found in both sources, with no ORDER BY.
        If ALL_PROD = 1 Then
            query = "select distinct product.pname,product.pno1 from PRODUCT where saleable=true ORDER BY PNAME"
        Else
            If qtype = 1 Then
                query = "select distinct product.pname,product.pno1 from ((product left join saledetail on saledetail.pno1=product.pno1)left join sale on sale.invno=saledetail.invno)WHERE  sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# order by product.pname"
            ElseIf qtype = 2 Then
                query = "select distinct product.pname,product.pno1 from ((product left join TRANSFEROUTdetail on TRANSFEROUTdetail.pno1=product.pno1)left join TRANSFEROUT on TRANSFEROUT.invno=TRANSFEROUTdetail.invno)WHERE  TRANSFEROUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# order by product.pname"
            Else
                query = "select distinct product.pname,product.pno1 from ((product left join saledetail on saledetail.pno1=product.pno1)left join sale on sale.invno=saledetail.invno)WHERE sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                query = query & " union select distinct product.pname,product.pno1 from ((product left join TRANSFEROUTdetail on TRANSFEROUTdetail.pno1=product.pno1)left join TRANSFEROUT on TRANSFEROUT.invno=TRANSFEROUTdetail.invno)WHERE TRANSFEROUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            End If
        End If
        MR = Nothing
        MR = New ADODB.Recordset
        MR.Open(query, adcn, ADODB.CursorTypeEnum.adOpenStatic)
        ' RecordCount is available here because the recordset is opened with a static cursor.
        If MR.RecordCount > 0 Then
            msg = MR.RecordCount
            Do While MR.EOF = False
                If letterformat = 0 Then
                    ' The first record opens a progress display titled with tmp. On later records
                    ' pmsProcessStatus is polled, and when it returns True the recordset and
                    ' connection are closed and the method returns without writing the user log.
                    sr_no = MR.AbsolutePosition
                    tstr = sr_no
                    tmp = "Monthly Past Budget Analysis Of Area From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                    If Val(tstr) = 1 Then
                        ProgCurrent = pmsSetProcess("Please Wait !!! Preparing Report.....", tmp)
                    Else
                        If pmsProcessStatus(ProgCurrent, "") = True Then
                            MR.Close()
                            adcn.Close()
                            Exit Sub
                        End If
                    End If

                    prevmsg = "Gathering Information....."

                End If
                ' Each product gets one row: column 0 holds PNO1 and column 1 the name, then the
                ' month loop fills three cells per month starting at column 2.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                Cl_No = Cl_No + 1

                myform.MSHFlexGrid1.set_TextMatrix(Cl_No, 0, MR.Fields("PNO1").Value)
                myform.MSHFlexGrid1.set_TextMatrix(Cl_No, 1, MR.Fields("pname").Value)

                PNO = 2
                dt = cdt1

                Do While Val(Format(dt, "yyMM")) <= Val(Format(cdt2, "yyMM"))

                    If qtype = 1 Then
                        ' Uses the same month matching as the totals, further filtered to this
                        ' product's PNO1, which is inserted into the SQL without quotes.
                        query = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) WHERE  Val(Format(SALE.INVDATE, 'yyMM'))=Val(Format('" & dt & "', 'yyMM')) AND SALEDETAIL.PNO1=" & MR.Fields("PNO1").Value & " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                    ElseIf qtype = 2 Then
                        query = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE Val(Format(TRANSFEROUT.INVDATE, 'yyMM'))=Val(Format('" & dt & "', 'yyMM')) AND TRANSFEROUTDETAIL.PNO1=" & MR.Fields("PNO1").Value & " AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                    Else
                        tmp1_query = "SELECT  SUM(saledetail.quantity) AS QTY1, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)WHERE Val(Format(SALE.INVDATE, 'yyMM'))=Val(Format('" & dt & "', 'yyMM')) AND SALEDETAIL.PNO1=" & MR.Fields("PNO1").Value & " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                        tmp2_query = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY1, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE Val(Format(TRANSFEROUT.INVDATE, 'yyMM'))=Val(Format('" & dt & "', 'yyMM')) AND TRANSFEROUTDETAIL.PNO1=" & MR.Fields("PNO1").Value & " AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                        query = "SELECT SUM(QTY1) AS QTY, SUM(AMT1) AS AMT FROM(" & tmp1_query & " UNION ALL " & tmp2_query & ")"
                    End If

                    sal = Nothing
                    sal = New ADODB.Recordset
                    sal.Open(query, adcn, ADODB.CursorTypeEnum.adOpenStatic)
                    sale_qty = 0
                    sale_amount = 0
                    ' Only QTY is tested for Null; when no line matches, both sums are Null, so
                    ' quantity and amount both show 0.
                    If Not IsDBNull(sal.Fields("QTY").Value) Then
                        sale_qty = sal.Fields("QTY").Value
                        sale_amount = sal.Fields("AMT").Value
                    Else
                        sale_qty = 0
                        sale_amount = 0
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(Cl_No, PNO, Format(sale_qty, "#######0.0"))
                    PNO = PNO + 1

                    myform.MSHFlexGrid1.set_TextMatrix(Cl_No, PNO, Format(sale_amount, "#######0.00"))

                    PNO = PNO + 1
                    ' After two steps PNO points at this month's % SHARE column, the same index
                    ' under which the month total was stored; a product amount of 500 in a month
                    ' totalling 2,500 shows 20.00.
                    If monsale_value(PNO) <> 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(Cl_No, PNO, Format(sale_amount / monsale_value(PNO) * 100, "#######0.00"))
                        PNO = PNO + 1
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(Cl_No, PNO, 0.0)
                        PNO = PNO + 1
                    End If

                    If Not IsNothing(sal) Then
                        If sal.State = 1 Then
                            sal.Close()
                        End If
                        sal = Nothing
                    End If
                    dt = DateAdd("M", 1, dt)

                Loop
                ' MoveNext is the only advance through the products, so it must stay after the
                ' month loop.
                MR.MoveNext()
            Loop
        End If
        ' The product recordset is closed only if still open, then released.
        If Not IsNothing(MR) Then
            If MR.State = 1 Then
                MR.Close()
            End If
            MR = Nothing
        End If

        ' The progress display is closed even when letterformat is not 0; in that case ProgCurrent
        ' was never set and is still 0.
        pmsCloseProcess(ProgCurrent)
        ' Logs the report title and the first 200 characters of the caption, which holds the date
        ' range, under the operator's name.
        WriteUserlog(myform.Text, Mid((myform.Label3.Text), 1, 200), constring, LoginOperator)
        adcn.Close()
        MR = Nothing
        sal = Nothing
        ' Forces a collection after the connection is closed and the ADO references are released.
        System.GC.Collect()
    End Sub
End Class
