Imports ADODB
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Area-wise stock holding, the area level of SK_HeadQtrStockHolding: per area in P_TAREA the
    ''' average primary sale (quantity / months) in the period, the stock counted in the months of
    ''' P_TPROD1 and the number of days that stock lasts. P_RTYPE 1 takes sales, 2 transfers out,
    ''' 3 both.
    ''' </summary>
    Public Sub SK_AreaWiseStockHolding(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal P_TAREA As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Every failing statement is skipped and the next one runs, so a failed query or grid call
        ' leaves the grid partly filled without any message.
        On Error Resume Next
        Dim I As Object
        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim vstr As String, vsub1 As String, vstr1 As String, vheadmonth As String, pmsW1 As String, vArea As String
        Dim Cnt As Int32, vrate As String, vQty As Double, totalnorm As String, nodrate As Double
        Dim pMess As String
        Dim cntmain As Long
        Dim values As New List(Of Object)
        Dim rs As ADODB.Recordset
        ' letterformat 0 shows the form and also turns on the progress messages inside the row
        ' loop. Any other value hides the form and skips them.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Area Wise Stock Holding"
        myform.Label3.Text = "Area Wise Stock Holding from : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & ""
        With myform
            Dim lquery As String = ""
            ' DateDiff with "m" counts month boundaries crossed, so the month count is inclusive.
            ' A period from the first of one month to the end of the second month after it gives 2
            ' + 1 = 3, and each quantity is divided by 3.
            Dim vMonths As Double = DateDiff("m", cdt1, cdt2) + 1
            ' The parameters are collected in the order their ? marks appear in the SQL text: the
            ' month divisor, then whatever AsmInListPlaceholders adds for the areas, then the two
            ' dates. Changing the order of these Add calls or of the SQL text would bind values to
            ' the wrong marks.
            If P_RTYPE = 1 Or P_RTYPE = 3 Then
                values.Add(vMonths)
                vstr = "Select '1' As Type,area.areaname as area,Sum(Saledetail.Quantity/?) As Qty From (((Sale INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno) INNER JOIN Party On Sale.Pcode = Party.Pcode) INNER JOIN district On Party.Partydistrict = district.districtno) INNER JOIN area On district.areano = area.areano Where area.areano In (" & AsmInListPlaceholders(P_TAREA, values) & ") And Sale.Invdate Between ? And ? And Saledetail.Quantity > (0) Group By area.areaname"
                values.Add(AsmParseQueryDate(p_Dt1))
                values.Add(AsmParseQueryDate(p_Dt2))
                ' Each sale or transfer part ends in UNION ALL, because the stock query is always
                ' appended last. A P_RTYPE other than 1, 2 or 3 leaves only stock rows.
                lquery = vstr & " UNION ALL "
            End If
            If P_RTYPE = 2 Or P_RTYPE = 3 Then
                values.Add(vMonths)
                ' With P_RTYPE 3, an area can get a Type 1 row from sales and another from
                ' transfers. Both are added into the same average column.
                vsub1 = "Select '1' As Type,area.areaname as area,Sum(Transferoutdetail.Quantity/?) As Qty From (((Transferout INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) INNER JOIN Party On Transferout.Pcode = Party.Pcode) INNER JOIN district On Party.Partydistrict = district.districtno) INNER JOIN area On district.areano = area.areano Where area.areano In (" & AsmInListPlaceholders(P_TAREA, values) & ") And Transferout.Invdate Between ? And ? And Transferoutdetail.Quantity > (0) Group By area.areaname"
                values.Add(AsmParseQueryDate(p_Dt1))
                values.Add(AsmParseQueryDate(p_Dt2))
                lquery = lquery & vsub1 & " UNION ALL "
            End If
            ' Stock rows are Type 2. An inventory counts only when its date, formatted as short
            ' month name and two-digit year, matches one of the P_TPROD1 entries, so those entries
            ' must be text in that form.
            vstr1 = "Select '2' As Type,area.areaname as area,Sum(inventorydetail.Quantity) As Qty From (((inventory INNER JOIN inventorydetail On inventory.inventoryno = inventorydetail.inventoryno) INNER JOIN Party On inventory.Pcode = Party.Pcode) INNER JOIN district On Party.Partydistrict = district.districtno) INNER JOIN area On district.areano = area.areano Where area.areano In (" & AsmInListPlaceholders(P_TAREA, values) & ") And Format(inventory.dateofinventory,'MMM yy') In (" & AsmInListPlaceholders(P_TPROD1, values) & ") Group By area.areaname"
            ' Ordering by area keeps each area's rows together. The change test on harea below
            ' depends on this, and without it one area could get two grid rows.
            lquery = lquery & vstr1 & " Order By area"

            .MSHFlexGrid1.Clear()

            ' Only the header row is kept, and the four columns are area, average sale, stock and
            ' days.
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(4)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "AREA NAME")
            .MSHFlexGrid1.set_ColWidth(0, 2000)
            .MSHFlexGrid1.set_ColAlignment(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "AVG PRY(Q)")
            .MSHFlexGrid1.set_ColWidth(1, 1500)
            .MSHFlexGrid1.set_ColAlignment(1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "CURR INV(Q)")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "NOD(Q)")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)

            rs = AsmOpenStaticRecordset(cn, lquery, values)

            Dim m As Double, k As Double, rcnt As String, harea As String
            If rs.RecordCount > 0 Then
                Do While Not rs.EOF
                    If letterformat = 0 Then
                        ' AbsolutePosition 1 opens the progress display. On later rows,
                        ' pmsProcessStatus returning True closes the connection and leaves the sub
                        ' early, skipping the grand total and the user log.
                        pmsW1 = rs.AbsolutePosition
                        cntmain = pmsW1
                        pMess = "Area Wise Stock Holding from : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & ""
                        If Val(cntmain) = 1 Then
                            vheadmonth = pmsSetProcess("Please Wait !!! Preparing Report.....", pMess)
                        Else
                            If pmsProcessStatus(vheadmonth, "") = True Then cn.Close() : Exit Sub
                        End If
                    End If

                    vArea = rs.Fields("area").Value
                    ' A new grid row starts when the area name changes. Its numeric cells are
                    ' preset to "0" so that the Val-based additions below start from zero. Cnt
                    ' counts the areas added.
                    If vArea <> harea Then
                        rcnt = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rcnt + 1
                        .MSHFlexGrid1.set_TextMatrix(rcnt, 0, vArea)
                        Cnt = Cnt + 1
                        For I = 1 To .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.set_TextMatrix(rcnt, I, "0")
                        Next
                    End If
                    harea = vArea

                    If Not IsDBNull(rs.Fields("Qty").Value) Then
                        ' The quantity is rounded to two decimals through Format, and a Null sum
                        ' counts as 0.
                        vQty = Format(rs.Fields("Qty").Value, "########0.00")
                    Else
                        vQty = 0
                    End If

                    If rs.Fields("Type").Value = 1 Then
                        ' totalnorm and nodrate keep running grand totals of the average sale and
                        ' the stock across all areas, for the total row.
                        .MSHFlexGrid1.set_TextMatrix(rcnt, 1, Val(.MSHFlexGrid1.get_TextMatrix(rcnt, 1)) + Val(vQty))
                        totalnorm = Val(totalnorm) + Val(vQty)
                    ElseIf rs.Fields("Type").Value = 2 Then
                        .MSHFlexGrid1.set_TextMatrix(rcnt, 2, Val(.MSHFlexGrid1.get_TextMatrix(rcnt, 2)) + Val(vQty))
                        nodrate = Val(nodrate) + Val(vQty)
                    End If
                    ' Days of stock: 30 days' worth of average sale per unit of stock.
                    vrate = 0
                    ' This is recomputed after every record, so the last pass for an area uses
                    ' both of its columns. For example, an average of 60 and a stock of 90 give 30
                    ' / 60 = 0.5 and 0.5 × 90 = 45.0 days. If either column is 0, the result stays
                    ' 0.
                    If Val(.MSHFlexGrid1.get_TextMatrix(rcnt, 1)) > 0 And Val(.MSHFlexGrid1.get_TextMatrix(rcnt, 2)) > 0 Then
                        k = 30
                        m = k / Val(.MSHFlexGrid1.get_TextMatrix(rcnt, 1))
                        vrate = (m * Val(.MSHFlexGrid1.get_TextMatrix(rcnt, 2)))
                    End If
                    vrate = Format(Val(vrate), "########0.0")
                    .MSHFlexGrid1.set_TextMatrix(rcnt, 3, Val(vrate))
                    rs.MoveNext()
                Loop
                ' The grand total appears only when there is more than one area row. Rows grows by
                ' 2 so that a blank row separates it from the areas.
                If Cnt > 1 Then
                    rcnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rcnt + 2
                    rcnt = rcnt + 1
                    .MSHFlexGrid1.set_TextMatrix(rcnt, 0, "GRAND TOTAL")
                    .MSHFlexGrid1.set_TextMatrix(rcnt, 1, Val(totalnorm))
                    .MSHFlexGrid1.set_TextMatrix(rcnt, 2, Val(nodrate))
                    vrate = 0
                    If Val(totalnorm) > 0 And Val(nodrate) > 0 Then
                        ' This uses the same formula on the totals. For example, totals of 200 and
                        ' 500 give 30 / 200 × 500 = 75.0 days.
                        vrate = 30 / Val(totalnorm) * Val(nodrate)
                    End If
                    .MSHFlexGrid1.set_TextMatrix(rcnt, 3, Val(Format(Val(vrate), "########0.0")))
                    ' CellBackColor applies to the current cell, so each of the four total cells
                    ' is selected in turn and coloured.
                    For I = 0 To 3
                        .MSHFlexGrid1.Row = rcnt
                        .MSHFlexGrid1.Col = I
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                    Next
                End If
            End If
            If IsNothing(rs) = False Then
                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                rs = Nothing
            End If
            ' This moves the selection to the first data row, adds one empty trailing row and
            ' keeps the header row fixed.
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
        End With
        pmsCloseProcess(vheadmonth)
        ' The user log records the form title and at most the first 200 characters of the heading
        ' label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()
        GC.Collect()
    End Sub
End Class
