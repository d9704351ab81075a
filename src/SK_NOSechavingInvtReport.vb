Imports System.Drawing
Imports MSHierarchicalFlexGridLib
Imports ADODB
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Fills myform's grid with one block of four columns per period between cdt1 and cdt2. It adds
    ''' a row for each product in P_TPROD2 that gets flagged, and under it a row for each flagged
    ''' district in P_GHqr. A district is flagged in a period when opening inventory plus receipts,
    ''' minus closing inventory and credits, is at or below P_InvtPer percent of the closing
    ''' inventory quantity. Periods come from fyeardetail where a row exists, otherwise from
    ''' calendar months.
    ''' </summary>
    Sub SK_NOSechavingInvtReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, _
                               ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal P_THQR As Object, ByVal P_TPROD2 As Object, ByVal P_GHqr As Object, ByVal P_InvtPer As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any statement that fails is skipped and the method runs on. No error reaches the caller.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim C_Month As String
        Dim p_Month As String
        Dim strmsg As String
        Dim sql As String
        Dim p_month1 As String
        Dim p_Month2 As String
        Dim P_month3 As String
        Dim Dt1 As Date
        Dim dt2 As Date
        Dim pr_fdt As Date
        Dim cnt As Integer
        Dim i As Integer
        Dim J As Integer
        Dim Total_row As Long
        Dim cn1 As Long
        Dim l_Cnt As Integer
        Dim C_cnt As Integer
        Dim PRINT_QTY As Integer
        Dim rcnt As Integer
        Dim count As Integer
        Dim Cr As Integer
        Dim CROW As Integer
        Dim trow As Integer
        Dim process As Integer
        Dim Pno1 As String
        Dim msg As String
        Dim rs1 As ADODB.Recordset
        Dim rs2 As ADODB.Recordset
        Dim rs12 As ADODB.Recordset
        Dim rs14 As ADODB.Recordset
        Dim cr_sdt As ADODB.Recordset
        Dim K1 As Integer
        Dim L As Integer
        Dim Cols As Integer
        Dim Chek As Boolean
        Dim secqty1 As Double
        Dim secamt1 As Double
        Dim InvQty As Double
        Dim InvAMT As Double
        Dim InvQty1 As Double
        Dim Invqty2 As Double
        Dim InvAmt2 As Double
        Dim crqty As Double
        Dim crAmt As Double
        Dim Rqty1 As Double
        Dim Ramt1 As Double
        Dim nosecqty As Double
        Dim nosecamt As Double
        Dim Qty As Object
        Dim Chena As String
        Dim dt As Date
        rs1 = New ADODB.Recordset
        rs2 = New ADODB.Recordset
        rs14 = New ADODB.Recordset


        ' The form is shown before any data is built. The label shows cdt1 and cdt2 as passed in,
        ' before they are widened to period boundaries at 569 and 571.
        myform.Show()
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Label3.Text = "Having Inventory but No Secondary Sales from : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        dt = cdt1
        ' The first pass only counts the periods in the range, into cnt, so that the period arrays
        ' can be sized. The second pass at 522 walks the same way and fills them.
        While dt <= cdt2
            p_Month = Format(dt, "MMM yy")
            cr_sdt = Nothing
            cr_sdt = New ADODB.Recordset
            ' fyeardetail maps a month to a period with its own fdate and todate. When the day's
            ' "MMM yy" label has a row, the walk can jump ahead to that row's todate.
            cr_sdt.Open("Select * From fyeardetail Where Format(month,'MMM yy') = '" & p_Month & "'", cn, 3, -1)
            Cr = cr_sdt.RecordCount
            If Cr > 0 Then
                p_month1 = Format(cr_sdt.Fields("month").Value, "MMM yy")
                ' This moves dt only forward. For example, if the period for "Mar 19" ends on 5
                ' Apr 19 and dt is 1 Mar 19, dt becomes 5 Apr 19. The DateAdd at 501 then starts
                ' the next period on 6 Apr 19.
                If cr_sdt.Fields("todate").Value > dt Then dt = cr_sdt.Fields("todate").Value
            Else
                p_month1 = Format(dt, "MMM yy")
            End If
            If IsNothing(cr_sdt) = False Then
                If cr_sdt.State = 1 Then cr_sdt.Close()
                cr_sdt = Nothing
            End If
            ' A new label means a new period. p_Month2 holds the previous label, so consecutive
            ' days of one period are counted once.
            If UCase(p_month1) <> UCase(p_Month2) Then
                p_Month2 = p_month1
                cr_sdt = Nothing
                cr_sdt = New ADODB.Recordset
                cr_sdt.Open("Select * From fyeardetail Where Format(month,'MMM yy') = '" & p_Month2 & "'", cn, 3, -1)
                CROW = cr_sdt.RecordCount
                If CROW > 0 Then
                    dt = Format(cr_sdt.Fields("todate").Value, "dd/MM/yyyy")
                End If
                cnt = Val(cnt) + 1
                If IsNothing(cr_sdt) = False Then
                    If cr_sdt.State = 1 Then cr_sdt.Close()
                    cr_sdt = Nothing
                End If
            End If
            dt = DateAdd("d", 1, dt)
        End While
        p_month1 = ""
        p_Month2 = ""
        p_Month = ""
        ' Moves dt back to the first day of cdt1's calendar month. It steps back until the label
        ' changes, then forward one day. For example, 15 Mar 19 steps to 28 Feb 19 and then to 1
        ' Mar 19.
        dt = cdt1
        Dim cmon As String
        Dim cmon2 As String
        cmon = Format(dt, "MMM yy")
        cmon2 = cmon
        While cmon = cmon2
            dt = DateAdd("d", -1, dt)
            cmon = Format(dt, "MMM yy")
        End While
        dt = DateAdd("d", 1, dt)
        ' The three arrays are parallel, one slot per period. frmt_dt holds the label, FDT1 the
        ' first date and Tdt1 the last date. They are sized from the count made by the first pass.
        Dim FDT1(cnt - 1) As Object
        Dim Tdt1(cnt - 1) As Object
        Dim frmt_dt(cnt - 1) As Object
        Dim fd As Integer
        i = 0
        Dim td2 As Integer
        While dt <= cdt2
            p_Month = Format(dt, "MMM yy")
            cr_sdt = Nothing
            cr_sdt = New ADODB.Recordset
            cr_sdt.Open("Select * From fyeardetail Where Format(month,'MMM yy') = '" & p_Month & "'", cn, 3, -1)
            Cr = cr_sdt.RecordCount
            If Cr > 0 Then
                p_month1 = Format(cr_sdt.Fields("month").Value, "MMM yy")
                If cr_sdt.Fields("todate").Value > dt Then dt = cr_sdt.Fields("todate").Value
            Else
                p_month1 = Format(dt, "MMM yy")
            End If
            If IsNothing(cr_sdt) = False Then
                If cr_sdt.State = 1 Then cr_sdt.Close()
                cr_sdt = Nothing
            End If
            If UCase(p_month1) <> UCase(p_Month2) Then
                p_Month2 = p_month1
                ' i indexes the period being recorded. It is advanced only when a new label is
                ' met, so it matches the order in which the periods are counted.
                frmt_dt(i) = p_month1
                cr_sdt = Nothing
                cr_sdt = New ADODB.Recordset
                cr_sdt.Open("Select * From fyeardetail Where Format(month,'MMM yy') = '" & p_Month2 & "'", cn, 3, -1)
                CROW = cr_sdt.RecordCount
                If CROW > 0 Then
                    FDT1(i) = cr_sdt.Fields("fdate").Value
                    Tdt1(i) = cr_sdt.Fields("todate").Value
                    dt = cr_sdt.Fields("todate").Value
                Else
                    ' Without a fyeardetail row, the period is the rest of the calendar month. The
                    ' walk runs forward until the label changes, then back one day. For example, 1
                    ' Feb 19 ends on 28 Feb 19.
                    FDT1(i) = dt
                    cmon = Format(dt, "MMM yy")
                    cmon2 = cmon
                    While cmon = cmon2
                        dt = DateAdd("d", 1, dt)
                        cmon = Format(dt, "MMM yy")
                    End While
                    dt = DateAdd("d", -1, dt)
                    Tdt1(i) = dt
                End If
                If IsNothing(cr_sdt) = False Then
                    If cr_sdt.State = 1 Then cr_sdt.Close()
                    cr_sdt = Nothing
                End If
                i = i + 1
            End If
            dt = DateAdd("d", 1, dt)
        End While
        fd = LBound(FDT1)
        ' cdt1 and cdt2 are ByVal, so widening them to the first period's start and the last
        ' period's end affects only this method's own text, such as strmsg.
        cdt1 = FDT1(fd)
        td2 = UBound(Tdt1)
        cdt2 = Tdt1(td2)
        myform.MSHFlexGrid1.Clear()
        ' Two rows are the header plus one blank row. Report rows are appended after them.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT / HQtr")
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 2)
        Dim LoadQty() As Object
        Dim LoadAMT() As Object
        Dim HoldQty() As Object
        Dim HoldAMT() As Object
        Dim SecQty() As Object
        Dim SecAmt() As Object
        Dim CRSQTY() As Object
        Dim CRSAMT() As Object
        ' Each period takes columns 4J+1 to 4J+4: quantity, amount, inventory quantity, amount.
        ' For J = 0 the grid grows to 5 columns with base 0. For J = 1 the base is the old Cols -
        ' 1 = 4, and the grid grows to 9 columns, giving columns 5 to 8.
        For J = LBound(frmt_dt) To UBound(frmt_dt)
            If J = 0 Then
                myform.MSHFlexGrid1.set_Cols(5)
                Cols = 0
            Else
                Cols = myform.MSHFlexGrid1.get_Cols() - 1
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 4)
            End If
            myform.MSHFlexGrid1.set_TextMatrix(0, Cols + 2, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(Cols + 2, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Cols + 2, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cols + 2, 7)
            myform.MSHFlexGrid1.set_TextMatrix(0, Cols + 1, frmt_dt(J) & "(SEC)")
            myform.MSHFlexGrid1.set_ColWidth(Cols + 1, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Cols + 1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cols + 1, 7)
            myform.MSHFlexGrid1.set_TextMatrix(0, Cols + 3, frmt_dt(J) & "(INVT)")
            myform.MSHFlexGrid1.set_ColWidth(Cols + 3, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Cols + 3, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cols + 3, 7)
            myform.MSHFlexGrid1.set_TextMatrix(0, Cols + 4, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(Cols + 4, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Cols + 4, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cols + 4, 7)
        Next J
        ' There is one accumulator slot per period. LoadQty, LoadAMT, HoldQty and HoldAMT are
        ' reset for each product at 661 and feed the product TOTAL row. SecQty, SecAmt, CRSQTY and
        ' CRSAMT are never reset, so they gather the GRAND TOTAL over all products.
        i = UBound(frmt_dt)
        ReDim LoadQty(i)
        ReDim LoadAMT(i)
        ReDim HoldQty(i)
        ReDim HoldAMT(i)
        ReDim SecQty(i)
        ReDim SecAmt(i)
        ReDim CRSQTY(i)
        ReDim CRSAMT(i)

        J = 0
        ' P_TPROD2 is pasted into the IN list as is, so it must already be a comma-separated list
        ' of product numbers.
        sql = "select product.* from product where product.pno1 in (" & P_TPROD2 & ") order by pname"
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sql, cn, 3, -1)
        If rs1.RecordCount > 0 Then
            rs1.MoveFirst()
        End If
        Total_row = rs1.RecordCount
        While Not rs1.EOF


            ' Only when letterformat is 0 is a progress window used. The first product creates it,
            ' and for each later product pmsProcessStatus is polled. A True result closes the
            ' connection and exits, leaving the rows already added on the shown form.
            If letterformat = 0 Then
                l_Cnt = rs1.AbsolutePosition
                cn1 = l_Cnt
                strmsg = "INVENTORY HAVING NO SEC FROM : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(cn1) = 1 Then
                    process = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", strmsg)
                Else
                    If pmsProcessStatus(process, "") = True Then
                        cn.Close()
                        Exit Sub
                    End If
                End If
                msg = "Gathering Information....."
            End If

            ' C_cnt counts every product walked, whether or not it produced a row. More than one
            ' product brings the GRAND TOTAL at 908.
            C_cnt = Val(C_cnt) + 1

            ' PRINT_QTY is set to 5 once the product's name row has been written. rcnt counts the
            ' district rows written under that product.
            PRINT_QTY = 0
            rcnt = 0
            rs12 = Nothing
            rs12 = New ADODB.Recordset
            ' This reads Pno1 again by product name, with quotes doubled for the SQL literal. If
            ' several products share a name, the first row returned supplies the number.
            rs12.Open("Select * From Product Where Pname = '" & Replace(rs1.Fields("pname").Value.ToString(), "'", "''") & "'", cn, 3, -1)
            Pno1 = rs12.Fields("Pno1").Value
            If IsNothing(rs12) = False Then
                If rs12.State = 1 Then rs12.Close()
                rs12 = Nothing
            End If
            For K1 = LBound(LoadQty) To UBound(LoadQty)
                LoadQty(K1) = 0
                LoadAMT(K1) = 0
                HoldQty(K1) = 0
                HoldAMT(K1) = 0
            Next K1

            ' The loop stops one short of UBound, so the last element of P_GHqr is not visited.
            ' Entries that are DBNull or Nothing are skipped. Each other entry is a district
            ' number used in the SQL.
            For L = LBound(P_GHqr) To UBound(P_GHqr) - 1
                If IsDBNull(P_GHqr(L)) = False AndAlso P_GHqr(L) IsNot Nothing Then
                    Chek = False
                    ' count is set once this district's row exists. i is the column base for the
                    ' current period and rises by 4 at 860, so period J writes columns 4J+1 to
                    ' 4J+4 to match the headers.
                    count = 0
                    i = 0
                    For J = LBound(frmt_dt) To UBound(frmt_dt)
                        Chek = False
                        Dt1 = FDT1(J)
                        dt2 = Tdt1(J)
                        ' Opening inventory is the inventory recorded in the month before the
                        ' period starts. For example, Dt1 = 1 Apr 19 gives the label "Mar 19".
                        pr_fdt = DateAdd("m", -1, Dt1)
                        P_month3 = Format(pr_fdt, "MMM yy")
                        rs14 = Nothing
                        rs14 = New ADODB.Recordset
                        rs14.Open("Select Sum(inventorydetail.quantity) As Qty , Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From inventorydetail INNER JOIN (inventory INNER JOIN Party On inventory.Pcode = Party.Pcode) On inventory.inventoryno = inventorydetail.inventoryno Where Val(Party.Partydistrict) = '" & P_GHqr(L) & "' And Val(inventorydetail.pno) = '" & Pno1 & "' And Format(inventory.dateofinventory,'MMM YY') = '" & P_month3 & "'", cn, 3, -1)

                        ' A Sum over no rows returns Null, and DBNull's ToString is empty, so no
                        ' matching rows reads as 0.
                        If rs14.Fields("Qty").Value.ToString <> "" Then
                            Invqty2 = rs14.Fields("Qty").Value
                        Else
                            Invqty2 = 0
                        End If
                        If rs14.Fields("Amount").Value.ToString <> "" Then
                            InvAmt2 = rs14.Fields("Amount").Value
                        Else
                            InvAmt2 = 0
                        End If
                        If IsNothing(rs14) = False Then
                            If rs14.State = 1 Then rs14.Close()
                            rs14 = Nothing
                        End If
                        ' Receipts come from sales (P_RTYPE 1), transfers out (2) or both added
                        ' together (3). The dates lie between the period's first and last day
                        ' inclusive. For any other value, Rqty1 and Ramt1 keep whatever they held
                        ' before.
                        If P_RTYPE = 1 Then
                            rs14 = Nothing
                            rs14 = New ADODB.Recordset
                            rs14.Open("Select Sum(Saledetail.quantity) As Qty , Sum(Saledetail.quantity * Saledetail.rate) As Amount From Saledetail INNER JOIN (sale INNER JOIN Party On Sale.Pcode = Party.Pcode) On sale.invno = Saledetail.invno Where Val(Party.Partydistrict) = '" & P_GHqr(L) & "' And Val(Saledetail.pno1) = '" & Pno1 & "' And sale.invdate Between #" & Format(Dt1, "MM/dd/yyyy") & "# And #" & Format(dt2, "MM/dd/yyyy") & "#", cn, 3, -1)
                            If rs14.Fields("Qty").Value.ToString <> "" Then
                                Rqty1 = rs14.Fields("Qty").Value
                            Else
                                Rqty1 = 0
                            End If
                            If rs14.Fields("Amount").Value.ToString <> "" Then
                                Ramt1 = rs14.Fields("Amount").Value
                            Else
                                Ramt1 = 0
                            End If
                            If IsNothing(rs14) = False Then
                                If rs14.State = 1 Then rs14.Close()
                                rs14 = Nothing
                            End If
                        ElseIf P_RTYPE = 2 Then
                            rs14 = Nothing
                            rs14 = New ADODB.Recordset
                            rs14.Open("Select Sum(transferoutdetail.quantity) As Qty , Sum(transferoutdetail.quantity * transferoutdetail.rate) As Amount From transferoutdetail INNER JOIN (transferout INNER JOIN Party On transferout.Pcode = Party.Pcode) On transferout.invno = transferoutdetail.invno Where Val(Party.Partydistrict) = '" & P_GHqr(L) & "' And Val(transferoutdetail.pno1) = '" & Pno1 & "' And transferout.invdate Between #" & Format(Dt1, "MM/dd/yyyy") & "# And #" & Format(dt2, "MM/dd/yyyy") & "#", cn, 3, -1)
                            If rs14.Fields("Qty").Value.ToString <> "" Then
                                Rqty1 = rs14.Fields("Qty").Value
                            Else
                                Rqty1 = 0
                            End If
                            If rs14.Fields("Amount").Value.ToString <> "" Then
                                Ramt1 = rs14.Fields("Amount").Value
                            Else
                                Ramt1 = 0
                            End If
                            If IsNothing(rs14) = False Then
                                If rs14.State = 1 Then rs14.Close()
                                rs14 = Nothing
                            End If
                        ElseIf P_RTYPE = 3 Then
                            Dim PRQty As Double
                            Dim PRamt As Double
                            Dim HRQty As Double
                            Dim HRamt As Double
                            rs14 = Nothing
                            rs14 = New ADODB.Recordset
                            rs14.Open("Select Sum(Saledetail.quantity) As Qty , Sum(Saledetail.quantity * Saledetail.rate) As Amount From Saledetail INNER JOIN (sale INNER JOIN Party On Sale.Pcode = Party.Pcode) On sale.invno = Saledetail.invno Where Val(Party.Partydistrict) = '" & P_GHqr(L) & "' And Val(Saledetail.pno1) = '" & Pno1 & "' And sale.invdate Between #" & Format(Dt1, "MM/dd/yyyy") & "# And #" & Format(dt2, "MM/dd/yyyy") & "#", cn, 3, -1)
                            If rs14.Fields("Qty").Value.ToString <> "" Then
                                PRQty = rs14.Fields("Qty").Value
                            Else
                                PRQty = 0
                            End If
                            If rs14.Fields("Amount").Value.ToString <> "" Then
                                PRamt = rs14.Fields("Amount").Value
                            Else
                                PRamt = 0
                            End If
                            If IsNothing(rs14) = False Then
                                If rs14.State = 1 Then rs14.Close()
                                rs14 = Nothing
                            End If
                            rs14 = Nothing
                            rs14 = New ADODB.Recordset
                            rs14.Open("Select Sum(transferoutdetail.quantity) As Qty , Sum(transferoutdetail.quantity * transferoutdetail.rate) As Amount From transferoutdetail INNER JOIN (transferout INNER JOIN Party On transferout.Pcode = Party.Pcode) On transferout.invno = transferoutdetail.invno Where Val(Party.Partydistrict) = '" & P_GHqr(L) & "' And Val(transferoutdetail.pno1) = '" & Pno1 & "' And transferout.invdate Between #" & Format(Dt1, "MM/dd/yyyy") & "# And #" & Format(dt2, "MM/dd/yyyy") & "#", cn, 3, -1)
                            If rs14.Fields("Qty").Value.ToString <> "" Then
                                HRQty = rs14.Fields("Qty").Value
                            Else
                                HRQty = 0
                            End If
                            If rs14.Fields("Amount").Value.ToString <> "" Then
                                HRamt = rs14.Fields("Amount").Value
                            Else
                                HRamt = 0
                            End If
                            If IsNothing(rs14) = False Then
                                If rs14.State = 1 Then rs14.Close()
                                rs14 = Nothing
                            End If

                            Rqty1 = Val(PRQty) + Val(HRQty)
                            Ramt1 = Val(PRamt) + Val(HRamt)
                        End If

                        C_Month = Format(Dt1, "MMM yy")
                        rs14 = Nothing
                        rs14 = New ADODB.Recordset
                        ' Closing inventory is matched by the calendar month label of the period's
                        ' first date, not by the period's date range.
                        rs14.Open("Select Sum(inventorydetail.quantity) As Qty , Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From inventorydetail INNER JOIN (inventory INNER JOIN Party On inventory.Pcode = Party.Pcode) On inventory.inventoryno = inventorydetail.inventoryno Where Val(Party.Partydistrict) = '" & P_GHqr(L) & "' And Val(inventorydetail.pno) = '" & Pno1 & "' And Format(inventory.dateofinventory,'MMM YY') = '" & C_Month & "'", cn, 3, -1)
                        If rs14.Fields("Qty").Value.ToString <> "" Then
                            InvQty = rs14.Fields("Qty").Value
                        Else
                            InvQty = 0
                        End If
                        If rs14.Fields("Amount").Value.ToString <> "" Then
                            InvAMT = rs14.Fields("Amount").Value
                        Else
                            InvAMT = 0
                        End If
                        If IsNothing(rs14) = False Then
                            If rs14.State = 1 Then rs14.Close()
                            rs14 = Nothing
                        End If

                        secqty1 = Val(Invqty2) + Val(Rqty1) - Val(InvQty)
                        secamt1 = Val(InvAmt2) + Val(Ramt1) - Val(InvAMT)

                        rs14 = Nothing
                        rs14 = New ADODB.Recordset
                        ' Credit amounts use rate1, not rate.
                        rs14.Open("Select Sum(creditdetail.quantity) As Qty , Sum(creditdetail.quantity * creditdetail.rate1) As Amount From creditdetail INNER JOIN (credit INNER JOIN Party On Credit.Pcode = Party.Pcode) On credit.creditno = creditdetail.creditno Where Val(Party.Partydistrict) = '" & P_GHqr(L) & "' And Val(creditdetail.pno1) = '" & Pno1 & "' And credit.creditdate Between #" & Format(Dt1, "MM/dd/yyyy") & "# And #" & Format(dt2, "MM/dd/yyyy") & "#", cn, 3, -1)
                        If rs14.Fields("Qty").Value.ToString <> "" Then
                            crqty = rs14.Fields("Qty").Value
                        Else
                            crqty = 0
                        End If
                        If rs14.Fields("Amount").Value.ToString <> "" Then
                            crAmt = rs14.Fields("Amount").Value
                        Else
                            crAmt = 0
                        End If
                        If IsNothing(rs14) = False Then
                            If rs14.State = 1 Then rs14.Close()
                            rs14 = Nothing
                        End If
                        ' The figure shown for the period is opening plus receipts minus closing
                        ' minus credits. For example, 100 + 50 - 120 - 10 gives 20.
                        nosecqty = Val(Invqty2) + Val(Rqty1) - Val(InvQty) - Val(crqty)
                        nosecamt = Val(InvAmt2) + Val(Ramt1) - Val(InvAMT) - Val(crAmt)
                        ' The threshold is a percentage of closing quantity. With closing 120 and
                        ' P_InvtPer 20 the threshold is 24, and 20 <= 24 flags the period. With
                        ' P_InvtPer 0, only results at or below zero are flagged.
                        InvQty1 = Val(InvQty) * Val(P_InvtPer) / 100
                        If Val(nosecqty) <= Val(InvQty1) Then Chek = True
                        If Chek = True Then
                            ' The product name row, with its yellow first cell, is written only
                            ' when the first period of any district is flagged. Products with no
                            ' flagged period get no row at all.
                            If PRINT_QTY = 0 Then
                                PRINT_QTY = 5
                                trow = myform.MSHFlexGrid1.Rows
                                myform.MSHFlexGrid1.Rows = trow + 1
                                myform.MSHFlexGrid1.set_TextMatrix(trow, 0, rs1.Fields("pname").Value)
                                myform.MSHFlexGrid1.Row = trow
                                myform.MSHFlexGrid1.Col = 0
                                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                            End If
                            Chena = "select district.* from district where districtno in (" & P_GHqr(L) & ")"
                            rs2 = Nothing
                            rs2 = New ADODB.Recordset
                            rs2.Open(Chena, cn, 3, -1)

                            ' The district row is added once, on its first flagged period. trow
                            ' then stays on it, so later flagged periods write into the same row.
                            If count = 0 Then
                                trow = myform.MSHFlexGrid1.Rows
                                myform.MSHFlexGrid1.Rows = trow + 1
                                myform.MSHFlexGrid1.set_TextMatrix(trow, 0, rs2.Fields("districtname").Value)
                                count = 5
                                rcnt = Val(rcnt) + 1
                            End If

                            If IsNothing(rs2) = False Then
                                If rs2.State = 1 Then rs2.Close()
                                rs2 = Nothing
                            End If
                            ' The accumulators add the values read back from the grid, so totals
                            ' add the shown figures, with amounts at two decimals. Periods that
                            ' are not flagged leave their four cells blank.
                            myform.MSHFlexGrid1.set_TextMatrix(trow, i + 1, Val(nosecqty))
                            LoadQty(J) = Val(LoadQty(J)) + Val(myform.MSHFlexGrid1.get_TextMatrix(trow, i + 1))
                            SecQty(J) = Val(SecQty(J)) + Val(myform.MSHFlexGrid1.get_TextMatrix(trow, i + 1))
                            myform.MSHFlexGrid1.set_TextMatrix(trow, i + 2, Format(Val(nosecamt), "########0.00"))
                            LoadAMT(J) = Val(LoadAMT(J)) + Val(myform.MSHFlexGrid1.get_TextMatrix(trow, i + 2))
                            SecAmt(J) = Val(SecAmt(J)) + Val(myform.MSHFlexGrid1.get_TextMatrix(trow, i + 2))
                            myform.MSHFlexGrid1.set_TextMatrix(trow, i + 3, Val(InvQty))
                            HoldQty(J) = Val(HoldQty(J)) + Val(myform.MSHFlexGrid1.get_TextMatrix(trow, i + 3))
                            CRSQTY(J) = Val(CRSQTY(J)) + Val(myform.MSHFlexGrid1.get_TextMatrix(trow, i + 3))
                            myform.MSHFlexGrid1.set_TextMatrix(trow, i + 4, Format(Val(InvAMT), "########0.00"))
                            HoldAMT(J) = Val(HoldAMT(J)) + Val(myform.MSHFlexGrid1.get_TextMatrix(trow, i + 4))
                            CRSAMT(J) = Val(CRSAMT(J)) + Val(myform.MSHFlexGrid1.get_TextMatrix(trow, i + 4))
                        End If
                        i = i + 4
                    Next J
                    ' This fills the blank or zero cells of the district row. Even columns are
                    ' amounts and get "0.00"; odd columns are quantities and get "0", matching the
                    ' 4J+1 to 4J+4 layout.
                    If count > 0 Then
                        For J = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                            If Val(J) Mod 2 = 0 Then
                                Qty = myform.MSHFlexGrid1.get_TextMatrix(trow, J)
                                If Val(Qty) = 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(trow, J, "0.00")
                                End If
                            Else
                                Qty = myform.MSHFlexGrid1.get_TextMatrix(trow, J)
                                If Val(Qty) = 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(trow, J, "0")
                                End If
                            End If
                        Next J
                    End If
                End If


            Next L
            ' A product TOTAL row appears only when more than one district row was written. It
            ' fills just the two amount columns of each period, in bold.
            If Val(rcnt) > 1 Then
                Cols = 0
                trow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = trow + 1
                myform.MSHFlexGrid1.Row = trow
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(trow, 0, "TOTAL")
                For i = LBound(frmt_dt) To UBound(frmt_dt)
                    myform.MSHFlexGrid1.Row = trow
                    myform.MSHFlexGrid1.Col = Cols + 2
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(trow, Cols + 2, Format(Val(LoadAMT(i)), "########0.00"))
                    myform.MSHFlexGrid1.Row = trow
                    myform.MSHFlexGrid1.Col = Cols + 4
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(trow, Cols + 4, Format(Val(HoldAMT(i)), "########0.00"))
                    Cols = Cols + 4
                Next i
            End If
            rs1.MoveNext()
            J = J + 1
        End While
        If IsNothing(rs1) = False Then
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
        End If
        ' The grand total follows a blank spacer row and uses SecAmt and CRSAMT. These hold amount
        ' sums across all products; quantity totals are not shown.
        If Val(C_cnt) > 1 Then
            Cols = 0
            trow = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = trow + 1
            trow = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = trow + 1
            myform.MSHFlexGrid1.Row = trow
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(trow, 0, "GRAND TOTAL")
            For i = LBound(frmt_dt) To UBound(frmt_dt)
                myform.MSHFlexGrid1.Row = trow
                myform.MSHFlexGrid1.Col = Cols + 2
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(trow, Cols + 2, Format(Val(SecAmt(i)), "########0.00"))
                myform.MSHFlexGrid1.Row = trow
                myform.MSHFlexGrid1.Col = Cols + 4
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(trow, Cols + 4, Format(Val(CRSAMT(i)), "########0.00"))
                Cols = Cols + 4
            Next i
        End If
        ' A trailing blank row keeps a non-fixed row below the header, so FixedRows = 1 can be
        ' set.
        trow = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = trow + 1
        If myform.MSHFlexGrid1.Rows > 1 Then
            myform.MSHFlexGrid1.FixedRows = 1
        Else
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.FixedRows = 1
        End If
        If myform.MSHFlexGrid1.get_Cols() > 1 Then
        Else
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
        End If
        pmsCloseProcess(process)

        ' The user log gets the form title and at most the first 200 characters of the label text.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()
        rs14 = Nothing
        rs1 = Nothing
        rs2 = Nothing
        GC.Collect()
    End Sub

End Class
