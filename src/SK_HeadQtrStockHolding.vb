Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports ADODB
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Fills myform's grid with one row per district: average monthly primary quantity, inventory
    ''' quantity for one month, and days of stock (NOD). A grand total row follows when more than
    ''' one district appears. P_RTYPE picks the sale/transfer source, P_TPROD1 is the inventory
    ''' month label, and P_THQR is the comma list of district numbers placed inside IN (...).
    ''' </summary>
    Public Sub SK_HeadQtrStockHolding(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal P_THQR As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error moves on to the next statement, so a failing step does not end the
        ' sub.
        On Error Resume Next
        Dim I As Object
        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim vInvMonth As String, vstr As String, vsub1 As String, vstr1 As String, vheadmonth As String, pmsW1 As String, vDistrict As String, hDistrict As String
        Dim Cnt As Int32, vrate As String, vQty As Double, totalnorm As String, nodrate As Double
        Dim pMess As String
        Dim v_CNt As Long, cntmain As Long
        Dim rs As New ADODB.Recordset
        ' letterformat 0 shows the form and, below, the progress box; any other value hides the
        ' form and skips the progress handling.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "HQtr Wise Stock Holding"
        myform.Label3.Text = "HQtr Wise Stock Holding from : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & ""
        With myform
            vInvMonth = P_TPROD1
            Dim mstartpos As String, mDateTo As String, mDIFFS As String
            mstartpos = cdt1 : mDateTo = cdt2
            ' DateDiff counts month boundaries crossed, so 1 Apr 24 to 31 Mar 25 gives 11 and
            ' mMonths becomes 12.
            mDIFFS = DateDiff("m", CDate(mstartpos), CDate(mDateTo))
            Dim monthname(mDIFFS), montvalues(mDIFFS)
            Dim mMonths As Long = Val(mDIFFS) + 1
            mDIFFS = 0

            ' Each sale quantity is divided by mMonths before summing, giving a per-month average
            ' tagged Type '1'; e.g. 2400 sold over 12 months yields 200.
            vstr = "Select '1' As Type,district.districtname as district,Sum(Saledetail.Quantity/" & mMonths & ") As Qty From ((Sale INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno) INNER JOIN Party On Sale.Pcode = Party.Pcode) INNER JOIN district On Party.Partydistrict = district.districtno Where district.districtno In (" & P_THQR & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Saledetail.Quantity > (0) Group By district.districtname"

            ' Same averaging as the sales query but over transfer-outs, also tagged Type '1' so it
            ' lands in the same grid column.
            vsub1 = "Select '1' As Type,district.districtname as district,Sum(Transferoutdetail.Quantity/" & mMonths & ") As Qty From ((Transferout INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) INNER JOIN Party On Transferout.Pcode = Party.Pcode) INNER JOIN district On Party.Partydistrict = district.districtno Where district.districtno In (" & P_THQR & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferoutdetail.Quantity > (0) Group By district.districtname"

            ' Type '2' rows sum inventory quantity for records whose date, formatted as "MMM YY",
            ' equals the vInvMonth text exactly.
            vstr1 = "Select '2' As Type,district.districtname as district,Sum(inventorydetail.Quantity) As Qty From ((inventory INNER JOIN inventorydetail On inventory.inventoryno = inventorydetail.inventoryno) INNER JOIN Party On inventory.Pcode = Party.Pcode) INNER JOIN district On Party.Partydistrict = district.districtno Where district.districtno In (" & P_THQR & ") And Format(inventory.dateofinventory,'MMM YY') = '" & vInvMonth & "' Group By district.districtname"

            Dim lquery As String
            ' 1 is sales, 2 transfers, 3 both; each adds the inventory rows. Case 3 uses UNION
            ' ALL, so a sale row and a transfer row with the same district and quantity are both
            ' kept and summed rather than merged. Ordering by district keeps one district's rows
            ' together, which the row-grouping loop below relies on. Any other P_RTYPE leaves
            ' lquery empty.
            If P_RTYPE = 1 Then
                lquery = vstr & " UNION " & vstr1 & " Order By district"
            ElseIf P_RTYPE = 2 Then
                lquery = vsub1 & " UNION " & vstr1 & " Order By district"
            ElseIf P_RTYPE = 3 Then
                lquery = vstr & " UNION ALL " & vsub1 & " UNION ALL " & vstr1 & " Order By district"
            End If

            ' Row 0 becomes the header; data rows are appended after it.
            .MSHFlexGrid1.Clear()

            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(4)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr NAME")
            .MSHFlexGrid1.set_ColWidth(0, 2000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "AVG PRY(Q)")
            .MSHFlexGrid1.set_ColWidth(1, 1500)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "CURR INV(Q)")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "NOD(Q)")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

            rs = Nothing
            rs = New ADODB.Recordset
            rs.Open(lquery, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified, CommandTypeEnum.adCmdUnspecified)

            Dim m As Double, k As Double, m1 As String, rcnt As String, hdistct As String
            m1 = rs.RecordCount
            ' With no rows, only the header row remains for the cleanup below.
            If m1 <= 0 Then
            Else
                v_CNt = rs.RecordCount
                Do While Not rs.EOF
                    ' On the first record the progress box opens and its handle is kept in
                    ' vheadmonth. On later records a true status ends the sub after closing the
                    ' recordset and connection, skipping the total row and the user log.
                    If letterformat = 0 Then
                        pmsW1 = rs.AbsolutePosition
                        cntmain = pmsW1
                        pMess = "HQtr Wise Stock Holding from : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & ""
                        If Val(cntmain) = 1 Then
                            vheadmonth = pmsSetProcess("Please Wait !!! Preparing Report.....", pMess)
                        Else
                            If pmsProcessStatus(vheadmonth, "") = True Then rs.Close() : cn.Close() : Exit Sub
                        End If
                        pMess = "Gathering Information....."
                    End If

                    vDistrict = rs.Fields("district").Value
                    ' A district name that differs from the previous record's starts a new grid
                    ' row with "0" in columns 1 to 3; otherwise rcnt still points at the current
                    ' district's row.
                    If vDistrict <> hdistct Then
                        rcnt = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rcnt + 1
                        .MSHFlexGrid1.set_TextMatrix(rcnt, 0, rs.Fields("district").Value)
                        Cnt = Cnt + 1
                        For I = 1 To .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.set_TextMatrix(rcnt, I, "0")
                        Next
                    End If

                    hdistct = rs.Fields("district").Value

                    If Not IsDBNull(rs.Fields("Qty").Value) Then
                        ' The quantity is rounded to two decimals through Format before use; a
                        ' null Qty counts as 0.
                        vQty = Format(rs.Fields("Qty").Value, "########0.00")
                    Else
                        vQty = 0
                    End If

                    ' The Type tag decides the target. Type '1' adds to the average column and
                    ' totalnorm, and Type '2' adds to the inventory column and nodrate; both
                    ' running totals feed the grand total row.
                    If rs.Fields("Type").Value = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(rcnt, 1, Val(.MSHFlexGrid1.get_TextMatrix(rcnt, 1)) + Val(vQty))
                        totalnorm = Val(totalnorm) + Val(vQty)
                    ElseIf rs.Fields("Type").Value = 2 Then
                        .MSHFlexGrid1.set_TextMatrix(rcnt, 2, Val(.MSHFlexGrid1.get_TextMatrix(rcnt, 2)) + Val(vQty))
                        nodrate = Val(nodrate) + Val(vQty)
                    End If
                    ' NOD is 30 / average * inventory, the inventory expressed in days of average
                    ' sales. With average 200 and inventory 100, 30/200*100 gives 15.0. It is
                    ' recomputed after every record, so the district's last record sets the final
                    ' figure, and a zero average or inventory gives 0.
                    vrate = 0
                    If Val(.MSHFlexGrid1.get_TextMatrix(rcnt, 1)) > 0 Then
                        If Val(.MSHFlexGrid1.get_TextMatrix(rcnt, 2)) > 0 Then
                            k = 30
                            m = k / Val(.MSHFlexGrid1.get_TextMatrix(rcnt, 1))
                            vrate = (m * Val(.MSHFlexGrid1.get_TextMatrix(rcnt, 2)))
                        End If
                    End If
                    vrate = Format(Val(vrate), "########0.0")
                    .MSHFlexGrid1.set_TextMatrix(rcnt, 3, Val(vrate))
                    hDistrict = vDistrict
                    rs.MoveNext()
                Loop
                ' The total row appears only for two or more districts. One blank row separates it
                ' from the data, and its cells 0 to 3 are tinted yellow.
                If Cnt > 1 Then
                    rcnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rcnt + 1
                    rcnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rcnt + 1
                    .MSHFlexGrid1.Row = rcnt
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(rcnt, 0, "GRAND TOTAL")

                    myform.MSHFlexGrid1.Row = rcnt
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(rcnt, 1, Val(totalnorm))

                    myform.MSHFlexGrid1.Row = rcnt
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(rcnt, 2, Val(nodrate))
                    ' The total NOD uses the same formula on the column sums; totals of 500 and
                    ' 250 give 30/500*250 = 15.0.
                    vrate = 0
                    If Val(.MSHFlexGrid1.get_TextMatrix(rcnt, 1)) > 0 Then
                        If Val(.MSHFlexGrid1.get_TextMatrix(rcnt, 2)) > 0 Then
                            k = 30
                            m = k / Val(.MSHFlexGrid1.get_TextMatrix(rcnt, 1))
                            vrate = (m * Val(.MSHFlexGrid1.get_TextMatrix(rcnt, 2)))
                        End If
                    End If
                    myform.MSHFlexGrid1.Row = rcnt
                    myform.MSHFlexGrid1.Col = 3
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                    vrate = Format(Val(vrate), "########0.0")
                    .MSHFlexGrid1.set_TextMatrix(rcnt, 3, Val(vrate))
                End If
            End If
            If IsNothing(rs) = False Then
                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                rs = Nothing
            End If
            ' An extra empty row is appended and row 0 is fixed as the header.
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
        End With
        ' Closes the progress box opened with the first record, then logs the form title and up to
        ' 200 characters of the label for LoginOperator.
        pmsCloseProcess(vheadmonth)
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()
        rs = Nothing
        GC.Collect()
    End Sub
End Class
