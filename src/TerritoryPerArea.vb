Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports PmsMGTReportNet4.SK_ModGlobal
Imports PmsMGTReportNet4.JK_Modprogress
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Builds a month-by-month performance grid on myform.MSHFlexGrid1 for the areas listed in
    ''' P_TPROD1, with one row per saleable product in each area. For each month it fills target,
    ''' sale or transfer, credit and inventory figures, each as a quantity and an amount. The month
    ''' list in rsTAG2 is read first and fixes the column layout. Each area then walks every product
    ''' from rsTag, and each product walks every month in rsTAG2, running four aggregate queries
    ''' through rs3 for every cell block. Running column totals in att1 produce an AREA TOTAL row
    ''' and then feed att2 for the final GRAND TOTAL row. A True result from JK_ReSetProgressbar at
    ''' any checkpoint closes the connection and ends the sub, leaving the grid partly filled.
    ''' </summary>
    Public Sub TerritoryPerArea(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' A failing statement is skipped and the next one runs, so a bad query leaves that cell's
        ' figures at zero rather than stopping the report.
        On Error Resume Next
        Dim clsErr As New clsPmsErrorLog

        ' One connection serves every query below and is closed on each exit path, including the
        ' progress-bar exits.
        Dim tcon As New ADODB.Connection
        tcon.Open(constring)

        Dim curdate As Date
        Dim rowno, month1 As Integer
        Dim strsql, invdate, area As String
        Dim qty1 As Integer
        Dim amt1 As Double
        Dim strsql1, strsql2 As String
        Dim qty2Dr As Double
        Dim amt2Dr As Double
        Dim qty2 As Double
        Dim amt2 As Double
        Dim itmno As Long
        ' These arrays are indexed by grid column. att1 keeps running totals for the current area,
        ' and att2 keeps them across all areas. With indexes 0 to 200, totals are fully covered
        ' for 24 months, since the 24th month ends at column 193.
        Dim attamt1(200) As Double
        Dim att1(200) As Double
        Dim att2(200) As Double

        Dim rsTAG2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim rsArea As New ADODB.Recordset
        Dim rsTag As New ADODB.Recordset

        ' A letterformat of 0 shows the form, and any other value fills the grid on a hidden form.
        If letterformat = 0 Then myform.Show() Else myform.Hide()

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "Monthly Territory Performance Analysis Of Area"
        ' The caption uses day-first dates. The queries instead use p_Dt1 and p_Dt2 unchanged
        ' inside # literals, so callers must pass those strings month first, as MM/dd/yyyy.
        myform.Label3.Text = "Monthly Territory Performance Analysis Of Area From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' While the header is built, rowno counts columns, not rows. It is reset to 1 before data
        ' rows start.
        rowno = 0
        month1 = 0

        ' Collects every month that has a sale, transfer, credit or inventory entry for the chosen
        ' areas. UNION removes months that appear in more than one source. P_TPROD1 goes straight
        ' into IN(...), so it must be a comma-separated list of area numbers.
        strsql = "SELECT DISTINCT format(sale.invdate,'MMM-yy') AS INVDATE, format(sale.invdate,'yy') AS ye, format(sale.invdate,'MM') AS mo FROM (SALE LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT where DISTRICT.AREANO in(" & P_TPROD1 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  UNION " & _
                "select FORMAT(transferout.invdate,'MMM-yy') AS INVDATE,format(transferout.invdate,'yy') as ye, format(transferout.invdate,'MM') as mo from (transferout LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT where DISTRICT.AREANO in(" & P_TPROD1 & ") and transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#   UNION  "

        ' ORDER BY ye, mo sorts by two-digit year and then month, so columns run in date order.
        ' Sorting on the MMM-yy text would put Apr before Jan.
        strsql = strsql & _
        "SELECT DISTINCT format(CREDIT.CREDITDATE,'MMM-yy') AS INVDATE, format(CREDIT.CREDITDATE,'yy') AS ye, format(CREDIT.CREDITDATE,'MM') AS mo FROM (CREDIT LEFT JOIN PARTY ON PARTY.PCODE=CREDIT.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT where DISTRICT.AREANO in(" & P_TPROD1 & ") and CREDIT.CREDITDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  UNION " & _
        "SELECT DISTINCT format(inventory.dateofinventory,'MMM-yy') AS INVDATE, format(inventory.dateofinventory,'yy') AS ye, format(inventory.dateofinventory,'MM') AS mo FROM (inventory LEFT JOIN PARTY ON PARTY.PCODE=inventory.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT where DISTRICT.AREANO in(" & P_TPROD1 & ") and INVENTORY.dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# ORDER BY ye, mo"

        rsTAG2 = Nothing
        rsTAG2 = New ADODB.Recordset
        rsTAG2.Open(strsql, tcon, CursorTypeEnum.adOpenStatic)
        ' With no month in range there are no columns to build, so the sub ends after setting only
        ' the captions.
        If rsTAG2.RecordCount > 0 Then rsTAG2.MoveFirst() Else tcon.Close() : Exit Sub

        ' Row 0 is the header and row 1 stays blank. Each later row is added one at a time, so
        ' Rows stays two more than the last filled rowno.
        myform.MSHFlexGrid1.Rows = 3
        ' Columns 0 and 1 hold the product number and the area or product name. Month blocks
        ' therefore start at column 2.
        myform.MSHFlexGrid1.set_TextMatrix(0, rowno, "P NO")
        myform.MSHFlexGrid1.set_ColWidth(rowno, 800)
        myform.MSHFlexGrid1.set_ColAlignment(rowno, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(rowno, 1)
        rowno = rowno + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, rowno, "AREA / PRODUCT")
        myform.MSHFlexGrid1.set_ColWidth(rowno, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(rowno, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(rowno, 1)
        rowno = rowno + 1

        Do While Not rsTAG2.EOF

            ' Each month adds eight columns, in the order target, sale, credit and inventory, each
            ' as a quantity and then an amount. Month m, counted from 0, spans columns 2+8m to
            ' 9+8m, so the second month starts at column 10.
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 8)

            ' Only the first column of each block carries the month name, for example an INVDATE
            ' of Jan-24 gives JAN-24 T QTY. The other seven headers repeat for every month.
            myform.MSHFlexGrid1.set_TextMatrix(0, rowno, UCase(rsTAG2.Fields("INVDATE").Value) & " T QTY")
            myform.MSHFlexGrid1.set_ColWidth(rowno, 1700)
            myform.MSHFlexGrid1.set_ColAlignment(rowno, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(rowno, 7)
            rowno = rowno + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rowno, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(rowno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rowno, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(rowno, 7)
            rowno = rowno + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rowno, "S QTY")
            myform.MSHFlexGrid1.set_ColWidth(rowno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rowno, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(rowno, 7)
            rowno = rowno + 1

            myform.MSHFlexGrid1.set_TextMatrix(0, rowno, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(rowno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rowno, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(rowno, 7)
            rowno = rowno + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rowno, "C QTY")
            myform.MSHFlexGrid1.set_ColWidth(rowno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rowno, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(rowno, 7)
            rowno = rowno + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rowno, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(rowno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rowno, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(rowno, 7)
            rowno = rowno + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rowno, "I QTY")
            myform.MSHFlexGrid1.set_ColWidth(rowno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rowno, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(rowno, 7)
            rowno = rowno + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rowno, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(rowno, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(rowno, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(rowno, 7)
            rowno = rowno + 1

            rsTAG2.MoveNext()
            ' month1 counts months here and is reused below as a running column index.
            month1 = month1 + 1
        Loop


        ' The progress bar opens only after the header is built. Every JK_ReSetProgressbar call
        ' below is a point where the sub can end early.
        JK_Modprogress.JK_ShowProgressbar(" Performance Analysis Of Area Report", "Preparing...", myform)
        rowno = 1
        ' Every area lists every saleable product, even one with no figures, because rows come
        ' from the product table and not from the transactions.
        strsql = "SELECT product.pname,PRODUCT.PNO1 FROM product where saleable=true ORDER BY product.pname"

        rsTag = Nothing
        rsTag = New ADODB.Recordset
        rsTag.Open(strsql, tcon, CursorTypeEnum.adOpenStatic)

        ' The area list uses the same P_TPROD1 filter as the month query and is ordered by name.
        strsql = "select area.areaname,area.areano from area WHERE AREA.AREANO IN(" & P_TPROD1 & ") order by area.areaname"
        rsArea = Nothing
        rsArea = New ADODB.Recordset
        rsArea.Open(strsql, tcon, CursorTypeEnum.adOpenStatic)

        If JK_ReSetProgressbar(" Performance Analysis Of Area Report", "Preparing...") Then tcon.Close() : Exit Sub

        If rsArea.RecordCount > 0 Then
            rsArea.MoveFirst()

            itmno = rsArea.RecordCount
            Do While Not rsArea.EOF
            If JK_ReSetProgressbar(" Performance Analysis Of Area Report", "Preparing...") Then tcon.Close() : Exit Sub
            ' Each area starts with a heading row whose name cell is yellow. Its figure columns
            ' are left empty.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rowno = rowno + 1
            myform.MSHFlexGrid1.Row = rowno
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowno, 1, rsArea.Fields("AREANAME").Value)
            ' Holds one area number. The cell queries below use it in IN(...) in place of the full
            ' P_TPROD1 list.
            area = rsArea.Fields("AREANO").Value
            If rsTag.RecordCount > 0 Then
                rsTag.MoveFirst()
                Do While Not rsTag.EOF
                    If JK_ReSetProgressbar(" Performance Analysis Of Area Report", "Preparing...") Then tcon.Close() : Exit Sub
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    rowno = rowno + 1
                    myform.MSHFlexGrid1.set_TextMatrix(rowno, 0, rsTag.Fields("PNO1").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(rowno, 1, rsTag.Fields("pname").Value)

                    ' Each product row starts again at column 2, the first target quantity column.
                    month1 = 2

                    ' rsTAG2 is rewound for every product so cells are filled in the same month
                    ' order as the header columns.
                    rsTAG2.MoveFirst()
                    Do While Not rsTAG2.EOF
                        If JK_ReSetProgressbar(" Performance Analysis Of Area Report", "Preparing...") Then tcon.Close() : Exit Sub

                        invdate = rsTAG2.Fields("invdate").Value
                        ' Target for this area, product and month: quantity, and quantity times
                        ' rate. The month is matched by its MMM-yy text against the month list,
                        ' and the date range limits which target months can match.
                        strsql = "select sum(targetdetail.quantity) as QTY,sum(targetdetail.quantity*targetdetail.rate) as AMT from (targetdetail LEFT JOIN [target] ON [target].targetno=targetdetail.targetno) LEFT JOIN district ON district.districtno=[target].districtno WHERE district.areano IN(" & area & ") AND [target].targetmonth between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND targetdetail.pno IN(" & rsTag.Fields("PNO1").Value & ") AND FORMAT([target].targetmonth,'MMM-yy')='" & invdate & "' "

                        rs3 = Nothing
                        rs3 = New ADODB.Recordset
                        rs3.Open(strsql, tcon, CursorTypeEnum.adOpenStatic)

                        qty1 = 0
                        amt1 = 0
                        ' SUM over no rows returns Null, so a Null QTY means no target and both
                        ' cells show zero. Only QTY is tested, so AMT is taken as present whenever
                        ' QTY is.
                        If Not IsDBNull(rs3.Fields("QTY").Value) Then
                            qty1 = rs3.Fields("QTY").Value
                            amt1 = rs3.Fields("AMT").Value
                        Else
                            qty1 = 0
                            amt1 = 0
                        End If


                        ' Each figure is added to att1 at its own column before month1 moves on,
                        ' so att1(c) ends up as the area total of column c.
                        att1(month1) = att1(month1) + qty1
                        myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((qty1), "#######0.0"))
                        month1 = month1 + 1
                        att1(month1) = att1(month1) + amt1
                        myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((amt1), "#######0.00"))
                        month1 = month1 + 1

                        ' rs3 is closed and released before the next query reopens it in the same
                        ' variable.
                        If Not IsNothing(rs3) Then
                            If rs3.State = 1 Then rs3.Close()
                            rs3 = Nothing
                        End If
                        If JK_ReSetProgressbar(" Performance Analysis Of Area Report", "Preparing...") Then tcon.Close() : Exit Sub

                        ' qtype chooses the source for the S columns. A value of 1 uses sales
                        ' only, 2 uses transfers out only, and any other value adds the two.
                        ' Amount is quantity times rate minus the line discount.
                        If qtype = 1 Then
                            strsql = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode)LEFT JOIN district ON district.districtno=party.partydistrict WHERE district.areano in(" & area & ") AND FORMAT(SALE.INVDATE,'MMM-yy')='" & invdate & "' AND SALEDETAIL.PNO1=" & rsTag.Fields("PNO1").Value & " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                        ElseIf qtype = 2 Then
                            strsql = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode)LEFT JOIN district ON district.districtno=party.partydistrict WHERE district.areano in(" & area & ") AND FORMAT(transferout.INVDATE,'MMM-yy')='" & invdate & "' AND TRANSFEROUTDETAIL.PNO1=" & rsTag.Fields("PNO1").Value & " AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                        Else
                            strsql1 = "SELECT  SUM(saledetail.quantity) AS QTY1, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode)LEFT JOIN district ON district.districtno=party.partydistrict WHERE district.areano in(" & area & ") AND FORMAT(SALE.INVDATE,'MMM-yy')='" & invdate & "' AND SALEDETAIL.PNO1=" & rsTag.Fields("PNO1").Value & " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                            strsql2 = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY1, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode)LEFT JOIN district ON district.districtno=party.partydistrict WHERE district.areano in(" & area & ") AND FORMAT(transferout.INVDATE,'MMM-yy')='" & invdate & "' AND TRANSFEROUTDETAIL.PNO1=" & rsTag.Fields("PNO1").Value & " AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                            ' UNION ALL keeps both rows even when they match. With UNION, a sale
                            ' and a transfer that were each 10 units and 500 would merge into one
                            ' row and be counted once. SUM skips a Null side, so a month with only
                            ' sales still gives the sales figure.
                            strsql = "SELECT SUM(QTY1) AS QTY, SUM(AMT1) AS AMT FROM(" & strsql1 & " UNION ALL " & strsql2 & ")"
                        End If

                        rs3 = Nothing
                        rs3 = New ADODB.Recordset
                        rs3.Open(strsql, tcon, CursorTypeEnum.adOpenStatic)

                        qty1 = 0
                        amt1 = 0
                        ' This reads the same Null test and the QTY and AMT names as the target
                        ' step, which is why all three S-query forms alias their sums as QTY and
                        ' AMT.
                        If Not IsDBNull(rs3.Fields("QTY").Value) Then
                            qty1 = rs3.Fields("QTY").Value
                            amt1 = rs3.Fields("AMT").Value

                            qty2Dr = rs3.Fields("QTY").Value
                            amt2Dr = rs3.Fields("AMT").Value

                        Else
                            qty1 = 0
                            amt1 = 0
                        End If

                        att1(month1) = att1(month1) + qty1
                        myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((qty1), "#######0.0"))
                        month1 = month1 + 1
                        att1(month1) = att1(month1) + amt1
                        myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((amt1), "#######0.00"))
                        month1 = month1 + 1

                        If Not IsNothing(rs3) Then
                            If rs3.State = 1 Then rs3.Close()
                            rs3 = Nothing
                        End If
                        If JK_ReSetProgressbar(" Performance Analysis Of Area Report", "Preparing...") Then tcon.Close() : Exit Sub

                        ' Credit amount is the stored line amount, not quantity times rate as in
                        ' the other steps.
                        strsql = "select sum(quantity) as QTY, sum(CREDITDETAIL.amount) as AMT from ((creditdetail LEFT JOIN credit ON credit.creditno=creditDETAIL.creditno) LEFT JOIN party ON party.pcode=credit.pcode)LEFT JOIN district ON district.districtno=party.partydistrict WHERE DISTRICT.AREANO IN(" & area & ") AND creditdetail.pno1 IN(" & rsTag.Fields("PNO1").Value & ") AND credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND FORMAT(credit.creditdate,'MMM-yy')='" & invdate & "'"


                        rs3 = Nothing
                        rs3 = New ADODB.Recordset
                        rs3.Open(strsql, tcon, CursorTypeEnum.adOpenStatic)

                        qty1 = 0
                        amt1 = 0
                        If Not IsDBNull(rs3.Fields("QTY").Value) Then
                            qty1 = rs3.Fields("QTY").Value
                            amt1 = rs3.Fields("AMT").Value
                        Else
                            qty1 = 0
                            amt1 = 0
                        End If


                        att1(month1) = att1(month1) + qty1
                        myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((qty1), "#######0.0"))
                        month1 = month1 + 1
                        att1(month1) = att1(month1) + amt1
                        myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((amt1), "#######0.00"))
                        month1 = month1 + 1

                        If Not IsNothing(rs3) Then
                            If rs3.State = 1 Then rs3.Close()
                            rs3 = Nothing
                        End If
                        If JK_ReSetProgressbar(" Performance Analysis Of Area Report", "Preparing...") Then tcon.Close() : Exit Sub

                        ' Inventory starts from the inventory header and left-joins its detail
                        ' lines. It filters on inventorydetail.PNO, where sale, transfer and
                        ' credit use PNO1.
                        strsql = "select sum(inventorydetail.quantity) as QTY, sum(inventorydetail.quantity*inventorydetail.rate) as AMT from ((inventory LEFT JOIN inventorydetail ON inventory.inventoryno=inventorydetail.inventoryno)LEFT JOIN party ON party.pcode=inventory.pcode)LEFT JOIN district ON district.districtno=party.partydistrict WHERE inventory.dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND inventorydetail.PNO IN(" & rsTag.Fields("PNO1").Value & ") AND DISTRICT.AREANO IN(" & area & ") AND FORMAT(inventory.DATEofinventory,'MMM-yy')='" & invdate & "'"


                        rs3 = Nothing
                        rs3 = New ADODB.Recordset
                        rs3.Open(strsql, tcon, CursorTypeEnum.adOpenStatic)

                        qty1 = 0
                        amt1 = 0
                        If Not IsDBNull(rs3.Fields("QTY").Value) Then
                            qty1 = rs3.Fields("QTY").Value
                            amt1 = rs3.Fields("AMT").Value
                            qty2 = rs3.Fields("QTY").Value
                            amt2 = rs3.Fields("AMT").Value
                        Else
                            qty1 = 0
                            amt1 = 0
                        End If

                        ' After the inventory pair month1 has moved eight columns, so the next
                        ' month writes straight after this block.
                        att1(month1) = att1(month1) + qty1
                        myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((qty1), "#######0.0"))
                        month1 = month1 + 1
                        att1(month1) = att1(month1) + amt1
                        myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((amt1), "#######0.00"))
                        month1 = month1 + 1


                        If Not IsNothing(rs3) Then
                            If rs3.State = 1 Then rs3.Close()
                            rs3 = Nothing
                        End If


                        ' Moves to the next month column block. The outer MoveNext below moves to
                        ' the next product row.
                        rsTAG2.MoveNext()
                    Loop
                    rsTag.MoveNext()
                Loop
            End If

            If JK_ReSetProgressbar(" Performance Analysis Of Area Report", "Preparing...") Then tcon.Close() : Exit Sub

            ' The area total row follows the area's last product row.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rowno = rowno + 1

            ' The totals loop walks the same month list from column 2, so each total lands under
            ' the column it sums.
            month1 = 2
            myform.MSHFlexGrid1.Row = rowno
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(rowno, 1, "AREA TOTAL : ")

            curdate = cdt1
            rsTAG2.MoveFirst()
            Do While Not rsTAG2.EOF
                If JK_ReSetProgressbar(" Performance Analysis Of Area Report", "Preparing...") Then tcon.Close() : Exit Sub
                myform.MSHFlexGrid1.Row = rowno
                myform.MSHFlexGrid1.Col = month1
                myform.MSHFlexGrid1.CellFontBold = True

                invdate = rsTAG2.Fields("invdate").Value
                ' Every column in the total row, including quantity columns, is shown with two
                ' decimals.
                myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((att1(month1)), "#######0.00"))
                ' Each area total is added into att2 and then att1 is cleared, so the next area
                ' starts its totals from zero.
                att2(month1) = att2(month1) + att1(month1)
                att1(month1) = 0
                month1 = month1 + 1

                myform.MSHFlexGrid1.Row = rowno
                myform.MSHFlexGrid1.Col = month1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((att1(month1)), "#######0.00"))
                att2(month1) = att2(month1) + att1(month1)
                att1(month1) = 0
                month1 = month1 + 1

                myform.MSHFlexGrid1.Row = rowno
                myform.MSHFlexGrid1.Col = month1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((att1(month1)), "#######0.00"))
                att2(month1) = att2(month1) + att1(month1)
                att1(month1) = 0
                month1 = month1 + 1

                myform.MSHFlexGrid1.Row = rowno
                myform.MSHFlexGrid1.Col = month1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((att1(month1)), "#######0.00"))
                att2(month1) = att2(month1) + att1(month1)
                att1(month1) = 0
                month1 = month1 + 1

                myform.MSHFlexGrid1.Row = rowno
                myform.MSHFlexGrid1.Col = month1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((att1(month1)), "#######0.00"))
                att2(month1) = att2(month1) + att1(month1)
                att1(month1) = 0
                month1 = month1 + 1

                myform.MSHFlexGrid1.Row = rowno
                myform.MSHFlexGrid1.Col = month1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((att1(month1)), "#######0.00"))
                att2(month1) = att2(month1) + att1(month1)
                att1(month1) = 0
                month1 = month1 + 1

                myform.MSHFlexGrid1.Row = rowno
                myform.MSHFlexGrid1.Col = month1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((att1(month1)), "#######0.00"))
                att2(month1) = att2(month1) + att1(month1)
                att1(month1) = 0
                month1 = month1 + 1

                myform.MSHFlexGrid1.Row = rowno
                myform.MSHFlexGrid1.Col = month1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((att1(month1)), "#######0.00"))
                att2(month1) = att2(month1) + att1(month1)
                att1(month1) = 0
                month1 = month1 + 1

                rsTAG2.MoveNext()
            Loop

            If JK_ReSetProgressbar(" Performance Analysis Of Area Report", "Preparing...") Then tcon.Close() : Exit Sub

            ' Adds a blank spacer row after each area total.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rowno = rowno + 1
            rsArea.MoveNext()
            Loop
            If Not IsNothing(rsArea) Then
                If rsArea.State = 1 Then rsArea.Close()
                rsArea = Nothing
            End If
        End If

        If JK_ReSetProgressbar(" Performance Analysis Of Area Report", "Preparing...") Then tcon.Close() : Exit Sub

        ' The grand total row follows the spacer of the last area and has a yellow name cell.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        rowno = rowno + 1
        month1 = 2
        myform.MSHFlexGrid1.Row = rowno
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(rowno, 1, "GRAND TOTAL : ")
        rsTAG2.MoveFirst()
        Do While Not rsTAG2.EOF
            If JK_ReSetProgressbar(" Performance Analysis Of Area Report", "Preparing...") Then tcon.Close() : Exit Sub

            invdate = rsTAG2.Fields("invdate").Value
            myform.MSHFlexGrid1.Row = rowno
            myform.MSHFlexGrid1.Col = month1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            ' Only the target quantity column here uses one decimal. The other seven columns use
            ' two.
            myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((att2(month1)), "#######0.0"))
            att2(month1) = 0
            month1 = month1 + 1

            myform.MSHFlexGrid1.Row = rowno
            myform.MSHFlexGrid1.Col = month1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((att2(month1)), "#######0.00"))
            att2(month1) = 0
            month1 = month1 + 1

            myform.MSHFlexGrid1.Row = rowno
            myform.MSHFlexGrid1.Col = month1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((att2(month1)), "#######0.00"))
            month1 = month1 + 1

            myform.MSHFlexGrid1.Row = rowno
            myform.MSHFlexGrid1.Col = month1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((att2(month1)), "#######0.00"))
            att2(month1) = 0
            month1 = month1 + 1

            myform.MSHFlexGrid1.Row = rowno
            myform.MSHFlexGrid1.Col = month1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((att2(month1)), "#######0.00"))
            att2(month1) = 0
            month1 = month1 + 1

            myform.MSHFlexGrid1.Row = rowno
            myform.MSHFlexGrid1.Col = month1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((att2(month1)), "#######0.00"))
            att2(month1) = 0
            month1 = month1 + 1

            myform.MSHFlexGrid1.Row = rowno
            myform.MSHFlexGrid1.Col = month1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((att2(month1)), "#######0.00"))
            att2(month1) = 0
            month1 = month1 + 1

            myform.MSHFlexGrid1.Row = rowno
            myform.MSHFlexGrid1.Col = month1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowno, month1, Format((att2(month1)), "#######0.00"))
            att2(month1) = 0
            month1 = month1 + 1

            rsTAG2.MoveNext()
        Loop

        If JK_ReSetProgressbar(" Performance Analysis Of Area Report", "Preparing...") Then tcon.Close() : Exit Sub

        ' rsTAG2 is closed only here, because every area and the grand total loop rewind it.
        If Not IsNothing(rsTAG2) Then
            If rsTAG2.State = 1 Then rsTAG2.Close()
            rsTAG2 = Nothing
        End If
        ' The progress bar is closed only on this full run. The early exits above leave it to
        ' JK_ReSetProgressbar.
        JK_CloseProgressbar()
        ' The log entry uses the form caption and at most the first 200 characters of the label
        ' text.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        tcon.Close()

        rsTAG2 = Nothing
        rs3 = Nothing
        rsArea = Nothing
        rsTag = Nothing
        ' Forces a garbage collection once the recordset references have been dropped, so their
        ' wrappers can be reclaimed promptly.
        GC.Collect()

    End Sub

End Class
