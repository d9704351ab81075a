Imports System.Data.SqlClient
Imports ADODB
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Builds a month-by-month sales grid on myform.MSHFlexGrid1 for each selected product, then
    ''' adds a grand total row across all products. p_Dt1 and p_Dt2 are pasted into the SQL date
    ''' literals, while cdt1 and cdt2 drive the month columns. If the two pairs differ, months
    ''' outside p_Dt1..p_Dt2 show zeros.
    ''' </summary>
    Sub PastBudgetingProduct(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs, so the report keeps going and no
        ' exception reaches the caller.
        On Error Resume Next
        Dim clsErrorlog As New clsPmsErrorLog
        ' This one connection serves every recordset below. It is closed at the end of the sub, or
        ' by CloseReportObjects when the run is cancelled.
        Dim pmsconstr As New ADODB.Connection  'defining the sql connection
        pmsconstr.Open(constring)
        Dim TFTMON, strsql, pno As String
        Dim xm As Date
        Dim column, disycol As Integer
        Dim amt, sub_tot As Double
        Dim FETQTY, FETAMT As Double
        Dim pmsqry As New ADODB.Recordset
        Dim pmsdis As New ADODB.Recordset
        Dim pmssub As New ADODB.Recordset
        ' A letterformat of 0 shows the form on screen; any other value builds the grid on a
        ' hidden form.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Font objects cannot be changed in place, so a new bold font is built from the label's
        ' current name and size.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CType(myform.Label3.Font.size, Single), FontStyle.Bold)
        myform.Text = "||Monthly Product Promotional Analysis||"
        myform.Label3.Text = "Monthly Product Promotional Analysis From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        Dim FETPARTY As Long
        ' The three arrays are indexed by grid column, so columns 0 to 500 can be tracked, which
        ' is 166 months. subtotal holds each month's product amount at that month's % SHARE
        ' column. monsubtotal sums the district QTY and AMT values for the current product.
        ' grand_tot carries those sums across all products.
        Dim subtotal(500) As Double
        Dim monsubtotal(500) As Double
        Dim grand_tot(500) As Double
        ' column is still 0 here, so the two text headers go in columns 0 and 1 and the month
        ' columns start at 2.
        myform.MSHFlexGrid1.set_TextMatrix(0, column, "HQtr NAME")
        myform.MSHFlexGrid1.set_ColWidth(column, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(column, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(column, 1)
        column = column + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, column, "PRODUCT / AREA")
        myform.MSHFlexGrid1.set_ColWidth(column, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(column, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(column, 1)
        column = column + 1
        xm = cdt1
        ' Months are compared as yyMM numbers, so days are ignored. For example, cdt1 15 Nov 2023
        ' and cdt2 10 Feb 2024 give 2311, 2312, 2401 and 2402: four months, which is twelve
        ' columns numbered 2 to 13.
        Do While Val(Format(xm, "yyMM")) <= Val(Format(cdt2, "yyMM"))
            ' Each month adds three columns in the fixed order QTY, AMT, % SHARE. Month m,
            ' counting from 0, therefore sits at columns 2+3m, 3+3m and 4+3m, and every later loop
            ' relies on this layout.
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 3)
            myform.MSHFlexGrid1.set_TextMatrix(0, column, Format(xm, "MMM yy") & "(QTY)")
            myform.MSHFlexGrid1.set_ColWidth(column, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(column, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(column, 7)
            column = column + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, column, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(column, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(column, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(column, 7)
            column = column + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, column, "% SHARE")
            myform.MSHFlexGrid1.set_ColWidth(column, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(column, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(column, 7)
            column = column + 1
            xm = DateAdd("M", 1, xm)
        Loop
        ' The JK_ReSetProgressbar checks below poll this progress bar. When a check returns True,
        ' everything is closed and the sub is left.
        JK_ShowProgressbar("Monthly Product Promotional Analysis", "Preparing...", myform)

        Dim i As Long
        ' From here on, column is the current grid row, not a column. It starts at 1 and is
        ' incremented before each write, so the first product lands on row 2 and row 1 stays
        ' empty.
        column = 1
        ' Selects the distinct products sold between p_Dt1 and p_Dt2 whose number is in P_TPROD1.
        ' P_TPROD1 is concatenated into IN(...), so it must already be a comma-separated list in
        ' SQL form. The # delimiters are Access/Jet date literal syntax.
        strsql = "SELECT DISTINCT product.pname,product.pno1 " _
            & "FROM (product RIGHT JOIN saledetail ON saledetail.pno1=product.pno1)RIGHT JOIN sale ON SALE.invno=saledetail.invno " _
            & "WHERE SALE.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND SALEDETAIL.PNO1 IN(" & P_TPROD1 _
            & ") ORDER BY product.pname"

        pmsqry = Nothing
        pmsqry = New Recordset
        ' A static cursor is used so that RecordCount returns a real count rather than -1.
        pmsqry.Open(strsql, pmsconstr, CursorTypeEnum.adOpenStatic)
        If pmsqry.RecordCount > 0 Then
            pmsqry.MoveFirst()
        End If
        FETPARTY = pmsqry.RecordCount
        ' Each product writes these rows in order: a yellow name row, a TOTAL SALE OF PRODUCT row,
        ' a TOTAL SALE IN row with monthly amounts and shares, a blank row, one row per district,
        ' a PRODUCT TOTAL row, and a closing blank row.
        While Not pmsqry.EOF
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            column = column + 1
            myform.MSHFlexGrid1.Row = column
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(column, 1, pmsqry.Fields("PNAME").Value)
            ' pno holds the current product's number and is pasted into IN(...) in every query for
            ' this product.
            pno = pmsqry.Fields("PNO1").Value

            ' Amount is quantity times rate minus discount, summed over the product's lines across
            ' the whole range. This total becomes the denominator for the monthly shares.
            strsql = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT" _
               & " FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)" _
               & " WHERE SALEDETAIL.PNO1 in(" & pno & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "

            pmssub = Nothing
            pmssub = New Recordset
            pmssub.Open(strsql, pmsconstr, CursorTypeEnum.adOpenStatic)
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            column = column + 1
            myform.MSHFlexGrid1.Row = column
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(column, 1, "TOTAL SALE OF PRODUCT : ")
            myform.MSHFlexGrid1.Row = column
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            ' The product's range total is written in column 2, which is the first month's QTY
            ' column.
            myform.MSHFlexGrid1.set_TextMatrix(column, 2, Format(pmssub.Fields("AMT").Value, "#########0.00"))
            If IsDBNull(pmssub.Fields("AMT").Value) = False Then
                sub_tot = CDbl(pmssub.Fields("AMT").Value)
            End If
            If IsNothing(pmssub) = False Then
                If pmssub.State = ADODB.ObjectStateEnum.adStateOpen Then
                    pmssub.Close()
                End If
                pmssub = Nothing
            End If
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            column = column + 1
            myform.MSHFlexGrid1.Row = column
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(column, 1, "TOTAL SALE IN : ")
            ' disycol is increased before the first write, so this row leaves every QTY column
            ' blank and fills only AMT and % SHARE.
            disycol = 2
            xm = cdt1
            Do While Val(Format(xm, "yyMM")) <= Val(Format(cdt2, "yyMM"))


                If JK_ReSetProgressbar("Monthly Product Promotional Analysis", "Preparing...") = True Then CloseReportObjects(pmsconstr, pmsqry, pmsdis, pmssub) : Exit Sub
                ' The month filter compares the yyMM of INVDATE with the yyMM of xm, which is
                ' passed as quoted text. The between clause still applies, so a partial first or
                ' last month counts only the days inside p_Dt1..p_Dt2.
                strsql = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT" _
                    & " FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)" _
                    & " WHERE SALEDETAIL.PNO1 in(" & pno & ") AND Val(Format(SALE.INVDATE, 'yyMM'))=Val(Format('" & xm & "', 'yyMM'))AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "

                pmssub = Nothing
                pmssub = New Recordset
                pmssub.Open(strsql, pmsconstr, CursorTypeEnum.adOpenStatic)
                If IsDBNull(pmssub.Fields("AMT").Value) = False Then
                    amt = CDbl(pmssub.Fields("AMT").Value)
                Else
                    amt = 0
                End If
                disycol = disycol + 1
                myform.MSHFlexGrid1.Row = column
                myform.MSHFlexGrid1.Col = disycol
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(column, disycol, Format(amt, "########0.00"))
                disycol = disycol + 1

                ' Share is the month's amount over the product total; for example, 2000 out of
                ' 8000 gives 25.00. The month amount is also kept in subtotal at the share column
                ' index, where the district rows read it as their denominator.
                If Not sub_tot = 0 Then
                    myform.MSHFlexGrid1.Row = column
                    myform.MSHFlexGrid1.Col = disycol

                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(column, disycol, Format((amt / sub_tot) * 100, "########0.00"))
                    subtotal(disycol) = amt
                    disycol = disycol + 1
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(column, disycol, 0.0)
                    disycol = disycol + 1
                End If
                If IsNothing(pmssub) = False Then
                    If pmssub.State = ADODB.ObjectStateEnum.adStateOpen Then
                        pmssub.Close()
                    End If
                    pmssub = Nothing
                End If
                xm = DateAdd("M", 1, xm)
            Loop


            If JK_ReSetProgressbar("Monthly Product Promotional Analysis", "Preparing...") = True Then CloseReportObjects(pmsconstr, pmsqry, pmsdis, pmssub) : Exit Sub

            ''STATE WISE' SS
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            column = column + 1
            ' Selects the districts, with their area names, that bought this product in the range,
            ' in district-name order. Each becomes one row, with the district name in column 0 and
            ' the area name in column 1.
            strsql = "select DISTINCT district.districtname,district.districtno,AREA.AREANAME" _
            & " from (((SALEDETAIL LEFT JOIN SALE ON SALE.invno=saledetail.invno)" _
            & "LEFT JOIN party ON party.pcode =SALE.pcode)" _
            & "LEFT JOIN district ON district.districtno=party.partydistrict)" _
            & "LEFT JOIN AREA ON AREA.AREANO=DISTRICT.AREANO" _
            & " WHERE SALE.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " _
            & "AND SALEDETAIL.pno1 IN(" & pno & ")" _
            & " order by district.districtname"
            pmsdis = Nothing
            pmsdis = New Recordset
            pmsdis.Open(strsql, pmsconstr, CursorTypeEnum.adOpenStatic)
            If pmsdis.RecordCount > 0 Then
                pmsdis.MoveFirst()
            End If
            Do While Not pmsdis.EOF
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                column = column + 1
                myform.MSHFlexGrid1.set_TextMatrix(column, 0, pmsdis.Fields("DISTRICTNAME").Value)
                myform.MSHFlexGrid1.set_TextMatrix(column, 1, pmsdis.Fields("AREANAME").Value)
                disycol = 2
                xm = cdt1
                Do While Val(Format(xm, "yyMM")) <= Val(Format(cdt2, "yyMM"))
                    ' Gets quantity and amount for this product, month and district; the extra
                    ' party join supplies the district of each invoice's party.
                    strsql = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT" _
                           & " FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)" _
                           & " LEFT JOIN party ON party.pcode=sale.pcode)" _
                           & " WHERE SALEDETAIL.PNO1 in(" & pno & ") AND Val(Format(SALE.INVDATE, 'yyMM'))=Val(Format('" & xm & "', 'yyMM')) AND PARTY.PARTYDISTRICT=" & pmsdis.Fields("DISTRICTNO").Value _
                           & " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                    pmssub = Nothing
                    pmssub = New Recordset
                    pmssub.Open(strsql, pmsconstr, CursorTypeEnum.adOpenStatic)
                    FETQTY = 0
                    FETAMT = 0
                    ' Both sums are null when no line matches, so only QTY is tested and zeros
                    ' stand in for the empty case.
                    If IsDBNull(pmssub.Fields("QTY").Value) = False Then
                        FETQTY = CDbl(pmssub.Fields("QTY").Value)
                        FETAMT = CDbl(pmssub.Fields("AMT").Value)
                    Else
                        FETQTY = 0
                        FETAMT = 0
                    End If
                    ' District figures are added into monsubtotal at the same QTY and AMT column
                    ' indexes, building the product totals that are written later.
                    monsubtotal(disycol) = monsubtotal(disycol) + FETQTY
                    myform.MSHFlexGrid1.set_TextMatrix(column, disycol, Format(FETQTY, "#######0.0"))
                    disycol = disycol + 1
                    monsubtotal(disycol) = monsubtotal(disycol) + FETAMT
                    myform.MSHFlexGrid1.set_TextMatrix(column, disycol, Format(FETAMT, "#######0.00"))
                    disycol = disycol + 1
                    ' The denominator is the product's amount for this month, stored by the TOTAL
                    ' SALE IN loop. For example, a district amount of 500 against a month amount
                    ' of 2000 gives 25.00. A month whose stored amount is zero, or was never
                    ' stored, writes 0.
                    If Not subtotal(disycol) = 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(column, disycol, Format((FETAMT / subtotal(disycol)) * 100, "#######0.00"))
                        disycol = disycol + 1
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(column, disycol, 0.0)
                        disycol = disycol + 1

                    End If
                    If IsNothing(pmssub) = False Then
                        If pmssub.State = ADODB.ObjectStateEnum.adStateOpen Then
                            pmssub.Close()
                        End If
                        pmssub = Nothing

                    End If
                    xm = DateAdd("M", 1, xm)
                Loop
                pmsdis.MoveNext()

            Loop
            If JK_ReSetProgressbar("Monthly Product Promotional Analysis", "Preparing...") = True Then CloseReportObjects(pmsconstr, pmsqry, pmsdis, pmssub) : Exit Sub
            If IsNothing(pmsdis) = False Then
                If pmsdis.State = ADODB.ObjectStateEnum.adStateOpen Then
                    pmsdis.Close()
                End If
                pmsdis = Nothing

            End If

            ' Starts the PRODUCT TOTAL row, which sums the district rows above it for each month.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            column = column + 1
            disycol = 2

            myform.MSHFlexGrid1.Row = column
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(column, 1, "PRODUCT TOTAL : ")
            xm = cdt1
            ' For each month, this writes the QTY and AMT sums, adds them into grand_tot, and
            ' clears monsubtotal so the next product starts from zero. disycol then jumps by 2
            ' past the % SHARE column, which the total rows leave empty.
            Do While Val(Format(xm, "yyMM")) <= Val(Format(cdt2, "yyMM"))
                If JK_ReSetProgressbar("Monthly Product Promotional Analysis", "Preparing...") = True Then CloseReportObjects(pmsconstr, pmsqry, pmsdis, pmssub) : Exit Sub
                myform.MSHFlexGrid1.Row = column
                myform.MSHFlexGrid1.Col = disycol
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(column, disycol, Format(monsubtotal(disycol), "#######0.00"))
                grand_tot(disycol) = CDbl(grand_tot(disycol) + monsubtotal(disycol))
                monsubtotal(disycol) = 0

                disycol = disycol + 1
                myform.MSHFlexGrid1.Row = column
                myform.MSHFlexGrid1.Col = disycol
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(column, disycol, Format(monsubtotal(disycol), "#######0.00"))
                grand_tot(disycol) = CDbl(grand_tot(disycol) + monsubtotal(disycol))
                monsubtotal(disycol) = 0
                disycol = disycol + 2
                xm = DateAdd("M", 1, xm)

            Loop
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            column = column + 1
            ' Resets the column counter; each section of the next product sets disycol back to 2
            ' before using it.
            disycol = 0
            pmsqry.MoveNext()

        End While

        ' The product recordset stays open through the whole loop because its cursor drives the
        ' product rows; it is closed only once every product has been written.
        If IsNothing(pmsqry) = False Then
            If pmsqry.State = ADODB.ObjectStateEnum.adStateOpen Then
                pmsqry.Close()
            End If
            pmsqry = Nothing

        End If
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        column = column + 1
        ' The G TOTAL row repeats the QTY/AMT pattern using grand_tot and zeroes each entry after
        ' writing it.
        disycol = 2
        myform.MSHFlexGrid1.Row = column
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(column, 1, "G TOTAL : ")
        xm = cdt1
        Do While Val(Format(xm, "yyMM")) <= Val(Format(cdt2, "yyMM"))
            myform.MSHFlexGrid1.Row = column
            myform.MSHFlexGrid1.Col = disycol
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(column, disycol, Format(grand_tot(disycol), "#######0.0"))
            grand_tot(disycol) = 0
            disycol = disycol + 1
            myform.MSHFlexGrid1.Row = column
            myform.MSHFlexGrid1.Col = disycol
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(column, disycol, Format(grand_tot(disycol), "#######0.00"))
            grand_tot(disycol) = 0

            disycol = disycol + 2
            xm = DateAdd("M", 1, xm)

        Loop


        'name of the user has logged in 
        column = column + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        JK_CloseProgressbar()
        ' Logs the report caption and the first 200 characters of the period label against the
        ' logged-in operator.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsconstr.Close()

        ' Dropping the references and then calling GC.Collect runs a collection straight away, so
        ' the released ADO objects are collected now rather than later.
        pmsqry = Nothing
        pmsdis = Nothing
        pmssub = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Cleanup for the cancel path: closes each passed recordset that is open, then the connection
    ''' if it is open, then the progress bar. Entries that are Nothing or already closed are passed
    ''' over, so it can be called at any stage of the report.
    ''' </summary>
    Private Sub CloseReportObjects(ByVal con As ADODB.Connection, ByVal ParamArray rsList() As ADODB.Recordset)
        For Each rs As ADODB.Recordset In rsList
            If rs IsNot Nothing AndAlso rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        Next
        If con IsNot Nothing AndAlso con.State = ADODB.ObjectStateEnum.adStateOpen Then con.Close()
        JK_CloseProgressbar()
    End Sub
End Class
