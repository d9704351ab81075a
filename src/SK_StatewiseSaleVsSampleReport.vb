Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Builds a state-wise sale versus sample grid on the passed form by walking state, area,
    ''' district (headquarters) and product records from an ADO connection, one level inside the
    ''' next. For each district with matching products it adds STATE, ARE and HQ heading rows, then
    ''' one row per product with a sale and a sample cell for every month in P_GMonth. Rows are
    ''' grouped by sample product. The code keeps separate running arrays per sample group,
    ''' district, area, state and whole report, and from them writes TOTAL, HQR TOTAL, AREA TOTAL,
    ''' STATE TOTAL and GRAND TOTAL rows. It finishes by showing the form and writing a user log
    ''' entry.
    ''' </summary>
    Public Sub SK_StatewiseSaleVsSampleReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal P_Mnth As Object, ByVal ch_k As Object, ByVal P_GMonth As Object, ByVal p_m As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any run-time error sends execution to the next statement, so a failed query or a missing
        ' field does not stop the report; later lines run with whatever the variables already
        ' held.
        On Error Resume Next
        Dim g As New clsPmsErrorLog
        Dim s As Integer
        Dim strsql As String
        Dim rc As ADODB.Connection
        Dim rt0, rt1, rt2, rt3, rt4 As ADODB.Recordset
        Dim dt1, dt2 As Date
        Dim reccount As Long
        Dim msg As String
        rc = New ADODB.Connection
        ' The shared module-level connection string is set to the one this report opens, for other
        ' code that reads Module1.ADOStrcnn.
        Module1.ADOStrcnn = constring
        rc.Open(constring)
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
        myform.Label3.Text = "SALE VS SAMPLE REPORT STATE WISE"
        rt1 = New ADODB.Recordset
        rt2 = New ADODB.Recordset
        rt3 = New ADODB.Recordset
        rt4 = New ADODB.Recordset
        dt1 = cdt1
        dt2 = cdt2
        Dim j As Integer
        Dim w, z, det, recs As String
        Dim j1, j2, k1, k2, k3, k4, sampno, convfac, prodno1, qty, l1, m1, stno, DM, stcount As Double
        ' Each running array has p_m elements, indexed 0 to p_m - 1, and is indexed by the
        ' positions of P_GMonth. So p_m is expected to equal the number of months in P_GMonth,
        ' with P_GMonth starting at 0. After this point p_m is reused only as a loop counter.
        Dim totqty(p_m - 1)
        Dim totamt(p_m - 1)
        Dim grtot1(p_m - 1)
        Dim grtot2(p_m - 1)
        Dim Hqtot1(p_m - 1)
        Dim Hqtot2(p_m - 1)
        Dim Stottot1(p_m - 1)
        Dim Stottot2(p_m - 1)
        Dim Atottot1(p_m - 1)
        Dim Atottot2(p_m - 1)
        ' The grid is rebuilt from scratch: column 0 holds headings and product names, and column
        ' 1 holds the sample product name on the first row of each group.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.Cols = 2
        myform.MSHFlexGrid1.TextMatrix(0, 0) = "Product Name"
        myform.MSHFlexGrid1.ColWidth(0) = 3000
        myform.MSHFlexGrid1.ColAlignment(0) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(0) = 1
        myform.MSHFlexGrid1.TextMatrix(0, 1) = "Sample Product"
        myform.MSHFlexGrid1.ColWidth(1) = 3000
        myform.MSHFlexGrid1.ColAlignment(1) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(1) = 1
        ' Each month adds a pair of columns, sale then sample, starting at column 2. With three
        ' months the pairs are 2-3, 4-5 and 6-7.
        For p_m = LBound(P_GMonth) To UBound(P_GMonth)
            s = myform.MSHFlexGrid1.Cols
            myform.MSHFlexGrid1.Cols = s + 2
            myform.MSHFlexGrid1.TextMatrix(0, s) = UCase(P_GMonth(p_m)) & "(Sale)"
            myform.MSHFlexGrid1.ColWidth(s) = 1600
            myform.MSHFlexGrid1.ColAlignment(s) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(s) = 1
            myform.MSHFlexGrid1.TextMatrix(0, s + 1) = "Sample"
            myform.MSHFlexGrid1.ColWidth(s + 1) = 1600
            myform.MSHFlexGrid1.ColAlignment(s + 1) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(s + 1) = 1
        Next
        ' The three grand columns follow the month pairs. With three months, s is 8, so
        ' TOTAL(Sale) is column 8, TOTAL(Sample) is 9 and Sale/Sample % is 10. This is the same
        ' column k1 reaches after every month loop below.
        s = myform.MSHFlexGrid1.Cols
        myform.MSHFlexGrid1.Cols = s + 3
        myform.MSHFlexGrid1.TextMatrix(0, s) = "TOTAL(Sale)"
        myform.MSHFlexGrid1.ColAlignment(s) = 7
        myform.MSHFlexGrid1.ColWidth(s) = 1800
        myform.MSHFlexGrid1.ColAlignmentFixed(s) = 1
        myform.MSHFlexGrid1.TextMatrix(0, s + 1) = "TOTAL(Sample)"
        myform.MSHFlexGrid1.ColAlignment(s + 1) = 7
        myform.MSHFlexGrid1.ColWidth(s + 1) = 1800
        myform.MSHFlexGrid1.ColAlignmentFixed(s + 1) = 1
        myform.MSHFlexGrid1.TextMatrix(0, s + 2) = "Sale/Sample %"
        myform.MSHFlexGrid1.ColAlignment(s + 2) = 7
        myform.MSHFlexGrid1.ColWidth(s + 2) = 1800
        myform.MSHFlexGrid1.ColAlignmentFixed(s + 2) = 1
        rt0 = New ADODB.Recordset
        ' P_TPROD1 is placed as is inside IN(...), so it must already be a comma-separated list of
        ' quoted state names. States are handled in name order.
        strsql = "SELECT STATE.* FROM STATE WHERE STATE.STATENAME IN(" & P_TPROD1 & ") ORDER BY STATENAME"
        rt0.Open(strsql, rc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' The static cursor makes RecordCount available before the loop.
        If rt0.RecordCount > 0 Then rt0.MoveFirst()
        reccount = rt0.RecordCount
        Do While Not rt0.EOF
            Dim SM, AM, HM, SM2, AM2, cout2 As Double
            If letterformat = 0 Then
                msg = "Gathering Information....."
            End If
            ' The state-level counters and every running array except the grand totals start from
            ' zero for each state.
            SM = 5
            AM = 0
            HM = 0
            SM2 = 0
            cout2 = 0
            For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                Stottot1(p_m) = 0
                Stottot2(p_m) = 0
                Atottot1(p_m) = 0
                Atottot2(p_m) = 0
                Hqtot1(p_m) = 0
                Hqtot2(p_m) = 0
                totqty(p_m) = 0
                totamt(p_m) = 0
            Next
            ' The state name is looked up again to get its Stateno; single quotes in the name are
            ' doubled so the literal stays intact.
            rt1.Open("Select * From State Where Statename = '" & Replace(rt0.Fields("STATENAME").Value & "", "'", "''") & "'", rc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            stno = rt1.Fields("Stateno").Value
            rt1.Close()
            ' Areas are matched on Val(Stateno) against the state number, so text and numeric keys
            ' compare as numbers.
            rt4.Open("Select * From Area Where Val(Stateno) = '" & stno & "'", rc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Do While Not rt4.EOF
                ' Area, district and group accumulators restart for each area, while state and
                ' grand totals keep adding up.
                For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                    Atottot1(p_m) = 0
                    Atottot2(p_m) = 0
                    Hqtot1(p_m) = 0
                    Hqtot2(p_m) = 0
                    totqty(p_m) = 0
                    totamt(p_m) = 0
                Next
                AM2 = 5
                HM = 0
                SM2 = 0
                cout2 = 0
                k2 = rt4.Fields("Areano").Value
                ' Each district of the area is handled in turn; district rows are also what the
                ' sample table calls headqtr.
                rt3.Open("Select * From District Where Val(Areano) = '" & k2 & "'", rc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                Do While Not rt3.EOF
                    ' DM, SM2 and cout2 restart for each district. SM2 counts sample groups in the
                    ' district, and cout2 counts product rows in the current group.
                    DM = 0
                    SM2 = 0
                    cout2 = 0
                    k3 = rt3.Fields("Districtno").Value
                    k4 = 0
                    ' The first half of the union finds products sold to parties in this district
                    ' in any month of P_Mnth. P_Mnth must be a quoted comma list in the Access
                    ' Format 'MMMyy' form. The product must be flagged saleable and have a sample
                    ' product number above k4 (0).
                    w = "Select Distinct Product.Pname As Product , Product.Pno1 As Prdno , Product.saleableno As Sampno,Product.sampleconvfactor As Conv From Product ,Saledetail , Sale , Party Where Sale.Invno = Saledetail.Invno And Saledetail.Pno1 = Product.Pno1 And Sale.Pcode = Party.Pcode And Format(Sale.Invdate,'MMMyy') In (" & P_Mnth & ") And VAl(Party.Partydistrict) = '" & k3 & "' And Val(Product.saleableno) > '" & k4 & "' And Product.saleable = true"
                    ' The second half finds saleable products whose linked sample product
                    ' (saleableno) had sample issues at this headquarters in the same months. A
                    ' product therefore appears even with no sales.
                    z = "Select Distinct Product.Pname As Product , Product.Pno1 As Prdno,Product.saleableno As Sampno,Product.sampleconvfactor As Conv From Product ,Sampledetail , Sample Where Sample.Invno = Sampledetail.Invno And Sampledetail.Pno1 = Product.saleableno And Format(Sample.Invdate,'MMMyy') In (" & P_Mnth & ") And VAl(Sample.headqtr) = '" & k3 & "' And Product.saleable = true"
                    ' UNION drops duplicate products found by both halves. Ordering by Sampno
                    ' keeps all products that share a sample product next to each other, which the
                    ' group break logic below relies on.
                    strsql = w & " Union " & z & " Order By Sampno,Product"
                    rt2.Open(strsql, rc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    recs = rt2.RecordCount
                    ' A district adds rows only when the union returned products. stcount and AM
                    ' count such districts across the whole report and within the state.
                    If recs > 0 Then
                        det = 0
                        If SM > 0 Then SM = 0
                        stcount = stcount + 1
                        ' Three heading rows are added for each district with data: the state
                        ' (yellow), the area (bold) and the headquarters (bold). Their text is the
                        ' prefix run straight into the name.
                        j = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = j + 1
                        myform.MSHFlexGrid1.TextMatrix(j, 0) = "STATE" & rt0.Fields("STATENAME").Value
                        myform.MSHFlexGrid1.Row = j
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
                        If AM2 > 0 Then AM2 = 0
                        AM = AM + 1
                        j = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = j + 1
                        myform.MSHFlexGrid1.TextMatrix(j, 0) = "ARE" & rt4.Fields("Areaname").Value
                        myform.MSHFlexGrid1.Row = j
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellFontBold = True
                        DM = DM + 1
                        j = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = j + 1
                        myform.MSHFlexGrid1.TextMatrix(j, 0) = "HQ" & rt3.Fields("Districtname").Value
                        myform.MSHFlexGrid1.Row = j
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellFontBold = True
                        ' District (HQ) and group accumulators are cleared before the district's
                        ' product rows are added.
                        For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                            Hqtot1(p_m) = 0
                            Hqtot2(p_m) = 0
                            totqty(p_m) = 0
                            totamt(p_m) = 0
                        Next
                        cout2 = 0
                        ' Every product first takes a new row at the bottom of the grid; j is that
                        ' row for the rest of the iteration.
                        Do While Not rt2.EOF
                            j = myform.MSHFlexGrid1.Rows
                            myform.MSHFlexGrid1.Rows = j + 1
                            sampno = rt2.Fields("Sampno").Value
                            ' A change of sample number starts a new group. det starts at 0, so
                            ' the first product of a district always opens one.
                            If Val(sampno) <> Val(det) Then
                                ' When the previous group had two or more products, the new row j
                                ' becomes its TOTAL row from totqty/totamt, and a further row is
                                ' added for the current product.
                                If Val(cout2) > 1 Then
                                    j1 = 0
                                    j2 = 0
                                    myform.MSHFlexGrid1.TextMatrix(j, 0) = "TOTAL"
                                    k1 = 2
                                    For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                                        myform.MSHFlexGrid1.TextMatrix(j, k1) = totqty(p_m)
                                        j1 = Val(j1) + myform.MSHFlexGrid1.TextMatrix(j, k1)
                                        myform.MSHFlexGrid1.TextMatrix(j, k1 + 1) = totamt(p_m)
                                        j2 = Val(j2) + myform.MSHFlexGrid1.TextMatrix(j, k1 + 1)
                                        k1 = k1 + 2
                                    Next
                                    myform.MSHFlexGrid1.TextMatrix(j, k1) = Val(j1)
                                    myform.MSHFlexGrid1.TextMatrix(j, k1 + 1) = Val(j2)
                                    If Val(j1) > 0 Then l1 = Val(j2) / Val(j1) * 100
                                    myform.MSHFlexGrid1.TextMatrix(j, k1 + 2) = Format(Val(l1), "########0.00")
                                    j1 = 0
                                    j2 = 0
                                    l1 = 0
                                    j = myform.MSHFlexGrid1.Rows
                                    myform.MSHFlexGrid1.Rows = j + 1
                                Else
                                    ' When the previous group had one product, its row (j - 1)
                                    ' gets its total columns rewritten from the group
                                    ' accumulators. This also brings in the sample figures, which
                                    ' were read only on the group's first row.
                                    If j > 3 Then
                                        j1 = 0
                                        j2 = 0
                                        l1 = 0
                                        k1 = 2
                                        For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                                            j1 = Val(j1) + Val(totqty(p_m))
                                            j2 = Val(j2) + Val(totamt(p_m))
                                            k1 = k1 + 2
                                        Next
                                        myform.MSHFlexGrid1.TextMatrix(j - 1, k1) = Val(j1)
                                        myform.MSHFlexGrid1.TextMatrix(j - 1, k1 + 1) = Val(j2)
                                        If Val(j1) > 0 Then l1 = Val(j2) / Val(j1) * 100
                                        myform.MSHFlexGrid1.TextMatrix(j - 1, k1 + 2) = Format(Val(l1), "########0.00")
                                    End If
                                End If
                                ' The sample product's name is written into column 1 of the
                                ' group's first row.
                                rt1.Open("Select * From Product Where val(Pno1) = '" & sampno & "'")
                                myform.MSHFlexGrid1.TextMatrix(j, 1) = rt1.Fields("Pname").Value
                                rt1.Close()
                                ' Group accumulators restart. m1 = 5 marks that the sample
                                ' quantities are still to be read for this group.
                                For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                                    totqty(p_m) = 0
                                    totamt(p_m) = 0
                                Next
                                m1 = 5
                                cout2 = 0
                                SM2 = SM2 + 1
                            End If
                            ' det keeps the sample number of the row just added, for the
                            ' comparison on the next product.
                            det = rt2.Fields("Sampno").Value
                            myform.MSHFlexGrid1.TextMatrix(j, 0) = rt2.Fields("Product").Value
                            prodno1 = rt2.Fields("Prdno").Value
                            ' An empty conversion factor counts as 0.
                            If rt2.Fields("Conv").Value.ToString() <> "" Then
                                convfac = rt2.Fields("Conv").Value
                            Else
                                convfac = 0
                            End If
                            k1 = 2
                            ' k1 walks the month pairs from column 2 in steps of 2, in step with
                            ' p_m.
                            For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                                ' The month's sale quantity is summed for this product and
                                ' district. The month text is matched against Format(Invdate,'MMM
                                ' yy'), so P_GMonth entries must use that form.
                                rt1.Open("Select Sum(Saledetail.Quantity) As Qty From Saledetail , Sale , Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Format(Sale.Invdate,'MMM yy') = '" & Replace(P_GMonth(p_m) & "", "'", "''") & "' And Val(Saledetail.Pno1) = '" & prodno1 & "' And VAl(Party.Partydistrict) = '" & k3 & "'", rc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                If rt1.Fields("Qty").Value.ToString() <> "" Then
                                    qty = rt1.Fields("Qty").Value
                                Else
                                    qty = 0
                                End If
                                ' With ch_k = 1 a positive sale is scaled by the conversion factor
                                ' as a percentage. For example, 200 units at factor 25 gives 200 *
                                ' 25 / 100 = 50.
                                If qty > 0 Then
                                    If ch_k = 1 Then
                                        qty = Val(qty) * Val(convfac) / 100
                                    End If
                                End If
                                myform.MSHFlexGrid1.TextMatrix(j, k1) = Val(qty)
                                ' The cell value is added to the row total (j1) and to the HQ,
                                ' grand, state, area and group running totals for this month.
                                j1 = Val(j1) + myform.MSHFlexGrid1.TextMatrix(j, k1)
                                Hqtot1(p_m) = Val(Hqtot1(p_m)) + myform.MSHFlexGrid1.TextMatrix(j, k1)
                                grtot1(p_m) = Val(grtot1(p_m)) + myform.MSHFlexGrid1.TextMatrix(j, k1)
                                Stottot1(p_m) = Val(Stottot1(p_m)) + myform.MSHFlexGrid1.TextMatrix(j, k1)
                                Atottot1(p_m) = Val(Atottot1(p_m)) + myform.MSHFlexGrid1.TextMatrix(j, k1)
                                totqty(p_m) = Val(totqty(p_m)) + myform.MSHFlexGrid1.TextMatrix(j, k1)
                                rt1.Close()
                                ' Sample quantities are read only while m1 is set, which is the
                                ' first product row of a sample group. Later rows in the group
                                ' leave their sample cells blank, so each sample issue is counted
                                ' once per group.
                                If Val(m1) > 0 Then
                                    rt1.Open("Select Sum(Sampledetail.Quantity) As Qty From Sampledetail , Sample Where Sample.Invno = Sampledetail.Invno And Format(Sample.Invdate,'MMM yy') = '" & Replace(P_GMonth(p_m) & "", "'", "''") & "' And Val(Sampledetail.Pno1) = '" & sampno & "' And VAl(Sample.headqtr) = '" & k3 & "'", rc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                    If rt1.Fields("Qty").Value.ToString() <> "" Then
                                        myform.MSHFlexGrid1.TextMatrix(j, k1 + 1) = rt1.Fields("Qty").Value
                                    Else
                                        myform.MSHFlexGrid1.TextMatrix(j, k1 + 1) = 0
                                    End If
                                    j2 = Val(j2) + myform.MSHFlexGrid1.TextMatrix(j, k1 + 1)
                                    Hqtot2(p_m) = Val(Hqtot2(p_m)) + myform.MSHFlexGrid1.TextMatrix(j, k1 + 1)
                                    grtot2(p_m) = Val(grtot2(p_m)) + myform.MSHFlexGrid1.TextMatrix(j, k1 + 1)
                                    Stottot2(p_m) = Val(Stottot2(p_m)) + myform.MSHFlexGrid1.TextMatrix(j, k1 + 1)
                                    Atottot2(p_m) = Val(Atottot2(p_m)) + myform.MSHFlexGrid1.TextMatrix(j, k1 + 1)
                                    totamt(p_m) = Val(totamt(p_m)) + myform.MSHFlexGrid1.TextMatrix(j, k1 + 1)
                                    rt1.Close()
                                End If
                                k1 = k1 + 2
                            Next
                            ' Clearing m1 after the first row stops further sample reads until the
                            ' next group starts.
                            If m1 > 0 Then m1 = 0
                            ' Row totals go into the three grand columns. The percentage is sample
                            ' over sale: sale 200 and sample 50 give 25.00. With a zero sale
                            ' total, l1 stays at 0 from the last reset and shows 0.00.
                            myform.MSHFlexGrid1.TextMatrix(j, k1) = Val(j1)
                            myform.MSHFlexGrid1.TextMatrix(j, k1 + 1) = Val(j2)
                            If Val(j1) > 0 Then l1 = Val(j2) / Val(j1) * 100
                            myform.MSHFlexGrid1.TextMatrix(j, k1 + 2) = Format(Val(l1), "########0.00")
                            j1 = 0
                            j2 = 0
                            l1 = 0
                            ' cout2 counts the rows in the current group, which decides below
                            ' between a TOTAL row and rewriting a single row.
                            cout2 = cout2 + 1
                            rt2.MoveNext()
                        Loop
                        ' The last group of the district is closed the same way as a group break:
                        ' a TOTAL row if it had two or more products, otherwise its own row's
                        ' totals are rewritten.
                        If Val(cout2) > 1 Then
                            j = myform.MSHFlexGrid1.Rows
                            myform.MSHFlexGrid1.Rows = j + 1
                            myform.MSHFlexGrid1.TextMatrix(j, 0) = "TOTAL"
                            k1 = 2
                            For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                                myform.MSHFlexGrid1.TextMatrix(j, k1) = totqty(p_m)
                                j1 = Val(j1) + myform.MSHFlexGrid1.TextMatrix(j, k1)
                                myform.MSHFlexGrid1.TextMatrix(j, k1 + 1) = totamt(p_m)
                                j2 = Val(j2) + myform.MSHFlexGrid1.TextMatrix(j, k1 + 1)
                                k1 = k1 + 2
                            Next
                            myform.MSHFlexGrid1.TextMatrix(j, k1) = Val(j1)
                            myform.MSHFlexGrid1.TextMatrix(j, k1 + 1) = Val(j2)
                            If Val(j1) > 0 Then l1 = Val(j2) / Val(j1) * 100
                            myform.MSHFlexGrid1.TextMatrix(j, k1 + 2) = Format(Val(l1), "########0.00")
                            j1 = 0
                            j2 = 0
                            l1 = 0
                            cout2 = 0
                        Else
                            j1 = 0
                            j2 = 0
                            l1 = 0
                            k1 = 2
                            For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                                j1 = Val(j1) + Val(totqty(p_m))
                                j2 = Val(j2) + Val(totamt(p_m))
                                k1 = k1 + 2
                            Next
                            ' Here j is still the last product row, so the single product's totals
                            ' are replaced by the group figures, sample included.
                            myform.MSHFlexGrid1.TextMatrix(j, k1) = Val(j1)
                            myform.MSHFlexGrid1.TextMatrix(j, k1 + 1) = Val(j2)
                            If Val(j1) > 0 Then l1 = Val(j2) / Val(j1) * 100
                            myform.MSHFlexGrid1.TextMatrix(j, k1 + 2) = Format(Val(l1), "########0.00")
                            j1 = 0
                            j2 = 0
                            l1 = 0
                            cout2 = 0
                        End If
                        ' An HQR TOTAL row from Hqtot1/Hqtot2 is added only when the district had
                        ' more than one sample group.
                        If Val(SM2) > 1 Then
                            j = myform.MSHFlexGrid1.Rows
                            myform.MSHFlexGrid1.Rows = j + 1
                            myform.MSHFlexGrid1.TextMatrix(j, 0) = "HQR TOTAL"
                            k1 = 2
                            For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                                myform.MSHFlexGrid1.TextMatrix(j, k1) = Hqtot1(p_m)
                                j1 = Val(j1) + myform.MSHFlexGrid1.TextMatrix(j, k1)
                                myform.MSHFlexGrid1.TextMatrix(j, k1 + 1) = Hqtot2(p_m)
                                j2 = Val(j2) + myform.MSHFlexGrid1.TextMatrix(j, k1 + 1)
                                k1 = k1 + 2
                            Next
                            myform.MSHFlexGrid1.TextMatrix(j, k1) = Val(j1)
                            myform.MSHFlexGrid1.TextMatrix(j, k1 + 1) = Val(j2)
                            If Val(j1) > 0 Then l1 = Val(j2) / Val(j1) * 100
                            myform.MSHFlexGrid1.TextMatrix(j, k1 + 2) = Format(Val(l1), "########0.00")
                            j1 = 0
                            j2 = 0
                            l1 = 0
                        End If
                    End If
                    ' rt2 is closed on every district, with or without rows, so it can be opened
                    ' again for the next district.
                    rt2.Close()
                    rt3.MoveNext()
                Loop
                rt3.Close()
                ' An AREA TOTAL row from Atottot1/Atottot2 is written only when DM is above 1.
                If Val(DM) > 1 Then
                    j1 = 0
                    j2 = 0
                    l1 = 0
                    j = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = j + 1
                    myform.MSHFlexGrid1.TextMatrix(j, 0) = "AREA TOTAL"
                    k1 = 2
                    For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                        myform.MSHFlexGrid1.TextMatrix(j, k1) = Atottot1(p_m)
                        j1 = Val(j1) + myform.MSHFlexGrid1.TextMatrix(j, k1)
                        myform.MSHFlexGrid1.TextMatrix(j, k1 + 1) = Atottot2(p_m)
                        j2 = Val(j2) + myform.MSHFlexGrid1.TextMatrix(j, k1 + 1)
                        k1 = k1 + 2
                    Next
                    myform.MSHFlexGrid1.TextMatrix(j, k1) = Val(j1)
                    myform.MSHFlexGrid1.TextMatrix(j, k1 + 1) = Val(j2)
                    If Val(j1) > 0 Then l1 = Val(j2) / Val(j1) * 100
                    myform.MSHFlexGrid1.TextMatrix(j, k1 + 2) = Format(Val(l1), "########0.00")
                    j1 = 0
                    j2 = 0
                    l1 = 0
                End If
                rt4.MoveNext()
            Loop
            rt4.Close()
            ' A bold STATE TOTAL row from Stottot1/Stottot2 is added when more than one district
            ' in the state produced rows, followed by an empty spacer row.
            If Val(AM) > 1 Then
                j1 = 0
                j2 = 0
                l1 = 0
                j = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = j + 1
                myform.MSHFlexGrid1.TextMatrix(j, 0) = "STATE TOTAL"
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellFontBold = True
                k1 = 2
                For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                    myform.MSHFlexGrid1.TextMatrix(j, k1) = Stottot1(p_m)
                    j1 = Val(j1) + myform.MSHFlexGrid1.TextMatrix(j, k1)
                    myform.MSHFlexGrid1.TextMatrix(j, k1 + 1) = Stottot2(p_m)
                    j2 = Val(j2) + myform.MSHFlexGrid1.TextMatrix(j, k1 + 1)
                    k1 = k1 + 2
                Next
                myform.MSHFlexGrid1.TextMatrix(j, k1) = Val(j1)
                myform.MSHFlexGrid1.TextMatrix(j, k1 + 1) = Val(j2)
                If Val(j1) > 0 Then l1 = Val(j2) / Val(j1) * 100
                myform.MSHFlexGrid1.TextMatrix(j, k1 + 2) = Format(Val(l1), "########0.00")
                j1 = 0
                j2 = 0
                l1 = 0
                j = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = j + 1
            End If
            rt0.MoveNext()
        Loop
        ' GRAND TOTAL uses grtot1/grtot2, which are never reset. It appears only when more than
        ' one district across all states produced rows.
        If Val(stcount) > 1 Then
            k1 = 2
            j = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = j + 1
            myform.MSHFlexGrid1.TextMatrix(j, 0) = "GRAND TOTAL"
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                myform.MSHFlexGrid1.TextMatrix(j, k1) = grtot1(p_m)
                j1 = Val(j1) + myform.MSHFlexGrid1.TextMatrix(j, k1)
                myform.MSHFlexGrid1.TextMatrix(j, k1 + 1) = Val(grtot2(p_m))
                j2 = Val(j2) + Val(myform.MSHFlexGrid1.TextMatrix(j, k1 + 1))
                k1 = k1 + 2
            Next
            myform.MSHFlexGrid1.TextMatrix(j, k1) = Val(j1)
            myform.MSHFlexGrid1.TextMatrix(j, k1 + 1) = Val(j2)
            If Val(j1) > 0 Then l1 = Val(j2) / Val(j1) * 100
            myform.MSHFlexGrid1.TextMatrix(j, k1 + 2) = Format(Val(l1), "########0.00")
            j1 = 0
            j2 = 0
            l1 = 0
        End If
        ' A trailing empty row is added. The header row and column 0 are fixed so they stay
        ' visible while scrolling.
        j = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = j + 1
        If myform.MSHFlexGrid1.Rows > 1 Then
            myform.MSHFlexGrid1.FixedRows = 1
        Else
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If
        myform.MSHFlexGrid1.FixedRows = 1
        If myform.MSHFlexGrid1.Cols > 1 Then
            myform.MSHFlexGrid1.FixedCols = 1
        Else
            myform.MSHFlexGrid1.Cols = myform.MSHFlexGrid1.Cols + 1
        End If
        myform.MSHFlexGrid1.FixedCols = 1
        ' The form is shown only after the grid is fully built.
        myform.Show()
        ' The log entry uses the form caption and at most the first 200 characters of the report
        ' title.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        rc.Close()
    End Sub
End Class
