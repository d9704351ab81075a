Imports ADODB

Imports PmsMGTReportNet4.SK_ModGlobal

Partial Public Class PmsMGTReportNet4

    Public Sub SK_AreawiseSaleVsSampleReport_g160318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal P_Mnth As Object, ByVal ch_k As Object, ByVal P_GMonth As Object, ByVal p_m As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Int32 = 0)
        ' Any runtime error is passed over and execution goes on with the next statement. A failed
        ' query or a missing field therefore leaves its grid cell unset instead of stopping the
        ' report.
        On Error Resume Next

        Dim ProcHnd As Object
        Dim Ctr As Object
        Dim ctr4 As Object
        Dim ctr5 As Object
        Dim MyString As String
        Dim chk As Object
        Dim area1 As Object
        Dim district1 As Object
        Dim Districtno As Object
        Dim sq As Object
        Dim Prdno As Object
        Dim Sampno As Object
        Dim Conv As Object
        Dim TRec As Object
        Dim p As Object
        Dim Saleble_Sampno As Object
        Dim Qty As Object
        Dim ctr6 As Object
        Dim ctr7 As Object
        Dim ctr8 As Object
        Dim ctr9 As Object
        Dim ctr10 As Object
        Dim ctr12 As Object
        Dim ctr14 As Long
        Dim sS As Object
        Dim sS1 As Object
        Dim SqlStr As Object
        Dim RepTitle1 As Object
        Dim SqlStr4 As Object
        Dim TArea As Object
        Dim n1 As Object

        ' The connection string is also stored in ADOStrcnn. This method then opens its own
        ' connection CN, which every recordset below uses and which is closed on both exit paths.
        ADOStrcnn = constring
        Dim CN As New ADODB.Connection
        CN.Open(constring)
        Dim myFrm As Object = myform

        '==========================================================
        Dim SK_GetSale(p_m - 1) As Object
        ' Per-month accumulators, all sized by p_m, the month count. The loops below reuse p_m as
        ' the index over P_GMonth, so P_GMonth must be zero-based with exactly p_m entries.
        ' SK_GetSale and SK_GetSample are never reset and feed GRAND TOTAL. TSal and TSam reset
        ' per area for AREA TOTAL, Gt_SalQty and Gt_SamQty reset per district for HQR TOTAL, and
        ' Gt_SalVal and Gt_SamVal reset per sample group for TOTAL.
        Dim Gt_SalQty(p_m - 1) As Object
        Dim Gt_SalVal(p_m - 1) As Object
        Dim TNSal(p_m - 1) As Object
        Dim TSal(p_m - 1) As Object
        Dim SK_GetSample(p_m - 1) As Object
        Dim Gt_SamQty(p_m - 1) As Object
        Dim Gt_SamVal(p_m - 1) As Object
        Dim NetSalVal(p_m - 1) As Object
        Dim TSam(p_m - 1) As Object
        '=========================================================

        myFrm.Label3.Text = "SALE VS SAMPLE REPORT AREA WISE"

        Dim N As New ADODB.Recordset
        Dim rs As New ADODB.Recordset
        Dim rsdistrict As New ADODB.Recordset
        Dim Rsteff2 As New ADODB.Recordset

        ' Column layout: column 0 holds the product, column 1 the sample product, then one
        ' Sale/Sample pair per month starting at column 2, then three total columns.
        myFrm.MSHFlexGrid1.Row = 0
        myFrm.MSHFlexGrid1.Rows = 2
        myFrm.MSHFlexGrid1.Cols = 2
        myFrm.MSHFlexGrid1.TextMatrix(0, 0) = "Product Name"
        myFrm.MSHFlexGrid1.ColWidth(0) = 3000
        myFrm.MSHFlexGrid1.ColAlignment(0) = 1
        myFrm.MSHFlexGrid1.ColAlignmentFixed(0) = 1

        myFrm.MSHFlexGrid1.TextMatrix(0, 1) = "Sample Product"
        myFrm.MSHFlexGrid1.ColWidth(1) = 3000
        myFrm.MSHFlexGrid1.ColAlignment(1) = 1
        myFrm.MSHFlexGrid1.ColAlignmentFixed(1) = 1

        ' Each month appends two columns at the current end. With three months the pairs take
        ' columns 2 to 7 and the totals land in 8, 9 and 10. Every loop below starts ctr8 at 2 and
        ' steps it by 2 per month, so after a month loop ctr8 points at TOTAL(Sale).
        For p_m = LBound(P_GMonth) To UBound(P_GMonth)
            sq = myFrm.MSHFlexGrid1.Cols
            myFrm.MSHFlexGrid1.Cols = sq + 2
            myFrm.MSHFlexGrid1.TextMatrix(0, sq) = UCase(P_GMonth(p_m)) & "(Sale)"
            myFrm.MSHFlexGrid1.ColWidth(sq) = 1600
            myFrm.MSHFlexGrid1.ColAlignment(sq) = 7
            myFrm.MSHFlexGrid1.ColAlignmentFixed(sq) = 1
            myFrm.MSHFlexGrid1.TextMatrix(0, sq + 1) = "Sample"
            myFrm.MSHFlexGrid1.ColWidth(sq + 1) = 1600
            myFrm.MSHFlexGrid1.ColAlignment(sq + 1) = 7
            myFrm.MSHFlexGrid1.ColAlignmentFixed(sq + 1) = 1
        Next p_m


        sq = myFrm.MSHFlexGrid1.Cols
        myFrm.MSHFlexGrid1.Cols = sq + 3
        myFrm.MSHFlexGrid1.TextMatrix(0, sq) = "TOTAL(Sale)"
        myFrm.MSHFlexGrid1.ColAlignment(sq) = 7
        myFrm.MSHFlexGrid1.ColWidth(sq) = 1800
        myFrm.MSHFlexGrid1.TextMatrix(0, sq + 1) = "TOTAL(Sample)"
        myFrm.MSHFlexGrid1.ColAlignment(sq + 1) = 7
        myFrm.MSHFlexGrid1.ColWidth(sq + 1) = 1800

        ' This column holds total sample divided by total sale, times 100, formatted to two
        ' decimals.
        myFrm.MSHFlexGrid1.TextMatrix(0, sq + 2) = "Sale/Sample %"
        myFrm.MSHFlexGrid1.ColAlignment(sq + 2) = 7
        myFrm.MSHFlexGrid1.ColWidth(sq + 2) = 1800


        Dim sq11 As New ADODB.Recordset
        ' P_TPROD1 is placed inside IN(...) exactly as given, so it must already be a
        ' comma-separated list of quoted area names. Areas are processed in name order.
        SqlStr4 = "select area.* from area where area.areaname in(" & P_TPROD1 & ") order by areaname"

        ' A static cursor is used so that RecordCount returns the real count.
        sq11.Open(SqlStr4, CN, CursorTypeEnum.adOpenStatic)
        If sq11.RecordCount > 0 Then
            sq11.MoveFirst()
        End If
        Dim tct1 As Long
        tct1 = sq11.RecordCount

        Do Until sq11.EOF

            '---------------------------------
            If letterformat = 0 Then
                ' Progress is shown only when letterformat is 0. On the first area
                ' (AbsolutePosition 1) a process handle is created. On later areas
                ' pmsProcessStatus is checked, and a True result closes the connection and leaves
                ' the sub with the grid as built so far, without calling pmsCloseProcess.
                n1 = sq11.AbsolutePosition
                ctr14 = n1
                RepTitle1 = "SALE VS SAMPLE REPORT AREA WISE" & " FROM " & cdt1 & " To " & cdt2
                If Val(ctr14) = 1 Then
                    ProcHnd = pmsSetProcess("Please Wait !!! Preparing Report.....", RepTitle1)
                Else
                    If pmsProcessStatus(ProcHnd, "") = True Then CN.Close() : Exit Sub
                End If
                MyString = "Gathering Information....."
            End If
            '-------------------------------------

            ctr5 = 5

            ' Per-area reset: ctr10 counts the districts in this area that produced rows, and TSal
            ' and TSam start from zero so that AREA TOTAL covers only this area.
            area1 = 0
            ctr10 = 0
            district1 = 0
            chk = 0
            For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                TSal(p_m) = 0
                TSam(p_m) = 0
                Gt_SalQty(p_m) = 0
                Gt_SamQty(p_m) = 0
                Gt_SalVal(p_m) = 0
                Gt_SamVal(p_m) = 0
            Next p_m


            TArea = sq11.Fields("Areano").Value

            ' Districts are matched by the numeric value of their Areano against the current
            ' area's number.
            rsdistrict.Open("Select * From District Where Val(Areano) = '" & TArea & "'", CN, CursorTypeEnum.adOpenStatic)
            Do Until rsdistrict.EOF
                district1 = 0
                chk = 0
                Districtno = rsdistrict.Fields("Districtno").Value
                ' Zero here means the sale query below admits only products whose saleableno is
                ' greater than zero.
                Saleble_Sampno = 0

                ' Products sold to parties of this district in any month of P_Mnth. P_Mnth is
                ' compared with the 'MMMyy' format, while the per-month queries below compare
                ' P_GMonth with 'MMM yy', so each parameter must be supplied in its own form.
                sS = "Select Distinct Product.Pname As Product , Product.Pno1 As Prdno , Product.saleableno As Sampno,Product.sampleconvfactor As Conv" & _
                            " From Product ,Saledetail , Sale , Party" & _
                            " Where Sale.Invno = Saledetail.Invno And Saledetail.Pno1 = Product.Pno1 And Sale.Pcode = Party.Pcode" & _
                            " And Format(Sale.Invdate,'MMMyy') In (" & P_Mnth & ") And VAl(Party.Partydistrict) = '" & Districtno & "' And Val(Product.saleableno) > '" & Saleble_Sampno & "'" & _
                            " And Product.saleable = true"
                ' Products whose saleableno matches a product sampled at this headquarter in the
                ' period, so a sample with no matching sales still brings its saleable products
                ' into the list.
                sS1 = "Select Distinct Product.Pname As Product , Product.Pno1 As Prdno,Product.saleableno As Sampno,Product.sampleconvfactor As Conv" & _
                                 " From Product ,Sampledetail , Sample" & _
                                 " Where Sample.Invno = Sampledetail.Invno And Sampledetail.Pno1 = Product.saleableno" & _
                                 " And Format(Sample.Invdate,'MMMyy') In (" & P_Mnth & ") And VAl(Sample.headqtr) = '" & Districtno & "' And Product.saleable = true"
                ' UNION drops rows that appear in both lists. Ordering by Sampno places all
                ' products that share a sample product in consecutive rows, which the group-break
                ' test below relies on.
                SqlStr = "" & sS & " Union " & sS1 & " Order By Sampno,Product"
                rs.Open(SqlStr, CN, CursorTypeEnum.adOpenStatic)

                TRec = rs.RecordCount
                ' A district with no rows adds nothing to the grid, not even its headings.
                If TRec > 0 Then
                    p = 0
                    If ctr5 > 0 Then ctr5 = 0
                    ' ctr12 counts districts with data across the whole report; GRAND TOTAL is
                    ' printed only when it exceeds 1.
                    ctr12 = ctr12 + 1
                    Ctr = myFrm.MSHFlexGrid1.Rows
                    myFrm.MSHFlexGrid1.Rows = Ctr + 1
                    ' The yellow area heading is added for each district that has data, so an area
                    ' with two such districts shows its heading twice, each followed by an HQ row.
                    myFrm.MSHFlexGrid1.TextMatrix(Ctr, 0) = "ARE" & sq11.Fields("areaname").Value
                    myFrm.MSHFlexGrid1.Row = Ctr
                    myFrm.MSHFlexGrid1.Col = 0
                    myFrm.MSHFlexGrid1.CellBackColor = Color.Yellow
                    ctr10 = ctr10 + 1
                    Ctr = myFrm.MSHFlexGrid1.Rows
                    myFrm.MSHFlexGrid1.Rows = Ctr + 1
                    myFrm.MSHFlexGrid1.TextMatrix(Ctr, 0) = "HQ" & rsdistrict.Fields("Districtname").Value
                    myFrm.MSHFlexGrid1.Row = Ctr
                    myFrm.MSHFlexGrid1.Col = 0
                    myFrm.MSHFlexGrid1.CellFontBold = True

                    ' These are reset per district so that HQR TOTAL sums only this district's
                    ' rows.
                    For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                        Gt_SalQty(p_m) = 0
                        Gt_SamQty(p_m) = 0
                        Gt_SalVal(p_m) = 0
                        Gt_SamVal(p_m) = 0
                    Next p_m

                    ' chk counts the product rows in the current sample group. p holds the
                    ' previous row's Sampno and starts at 0, and district1 counts the groups
                    ' started in this district.
                    chk = 0

                    Do Until rs.EOF
                        ' A row is added for the current product. On a group break it may first be
                        ' used as the previous group's TOTAL row.
                        Ctr = myFrm.MSHFlexGrid1.Rows
                        myFrm.MSHFlexGrid1.Rows = Ctr + 1
                        Sampno = rs.Fields("Sampno").Value ' sampleno


                        ' A different sample product number closes the previous group and starts a
                        ' new one.
                        If Val(Sampno) <> Val(p) Then
                            '++++++++++

                            If Val(chk) > 1 Then
                                ' The previous group had more than one product row, so this newly
                                ' added row becomes its TOTAL row and another row is added for the
                                ' current product.
                                ctr6 = 0
                                ctr7 = 0


                                myFrm.MSHFlexGrid1.TextMatrix(Ctr, 0) = "TOTAL"
                                ctr8 = 2
                                For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                                    myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8) = Gt_SalVal(p_m)
                                    ' The sum is read back from the grid cell, so the totals match
                                    ' the displayed values.
                                    ctr6 = Val(ctr6) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8)
                                    myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1) = Gt_SamVal(p_m)
                                    ctr7 = Val(ctr7) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1)
                                    ctr8 = ctr8 + 2
                                Next p_m

                                myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8) = Val(ctr6)
                                myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1) = Val(ctr7)
                                If Val(ctr6) > 0 Then
                                    ' For example, a sale of 200 and a sample of 50 give 25.00.
                                    ' With a zero sale, ctr9 keeps the zero it was last reset to.
                                    ctr9 = (Val(ctr7) / Val(ctr6)) * 100
                                End If
                                myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 2) = Format(Val(ctr9), "########0.00")
                                ctr6 = 0
                                ctr7 = 0
                                ctr9 = 0
                                Ctr = myFrm.MSHFlexGrid1.Rows
                                myFrm.MSHFlexGrid1.Rows = Ctr + 1

                            ElseIf Ctr > 3 And Val(district1) > 0 Then
                                ' The previous group had a single product row. district1 > 0 means
                                ' a group already exists, and Ctr > 3 means the rows are past the
                                ' header rows. Its group totals are written onto that row itself
                                ' (Ctr - 1) instead of onto a separate TOTAL row.
                                ctr6 = 0
                                ctr7 = 0
                                ctr9 = 0
                                ctr8 = 2

                                For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                                    ctr6 = Val(ctr6) + Val(Gt_SalVal(p_m))
                                    ctr7 = Val(ctr7) + Val(Gt_SamVal(p_m))
                                    ' Only the column index moves here, so that ctr8 ends at the
                                    ' TOTAL(Sale) column.
                                    ctr8 = ctr8 + 2
                                Next p_m
                                myFrm.MSHFlexGrid1.TextMatrix(Ctr - 1, ctr8) = Val(ctr6)
                                myFrm.MSHFlexGrid1.TextMatrix(Ctr - 1, ctr8 + 1) = Val(ctr7)
                                If Val(ctr6) > 0 Then
                                    ctr9 = (Val(ctr7) / Val(ctr6)) * 100
                                End If
                                myFrm.MSHFlexGrid1.TextMatrix(Ctr - 1, ctr8 + 2) = Format(Val(ctr9), "########0.00")

                            End If
                            '++++++++++++++
                            N.Open("Select * From Product Where val(Pno1) = '" & Sampno & "'", CN, CursorTypeEnum.adOpenStatic)
                            ' The sample product's name comes from the Product row whose Pno1
                            ' equals Sampno. It is written only on the first row of each group.
                            myFrm.MSHFlexGrid1.TextMatrix(Ctr, 1) = N.Fields("Pname").Value
                            N.Close()

                            ' The group accumulators are restarted. ctr4 = 5 marks the first row,
                            ' so the sample quantity is fetched once per group.
                            For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                                Gt_SalVal(p_m) = 0
                                Gt_SamVal(p_m) = 0
                            Next p_m
                            ctr4 = 5
                            chk = 0
                            district1 = district1 + 1
                        End If
                        ' This value is kept for the next row's group-break test.
                        p = rs.Fields("Sampno").Value
                        myFrm.MSHFlexGrid1.TextMatrix(Ctr, 0) = rs.Fields("Product").Value
                        Prdno = rs.Fields("Prdno").Value
                        ' A blank conversion factor counts as 0.
                        If rs.Fields("Conv").Value <> "" Then
                            Conv = rs.Fields("Conv").Value
                        Else
                            Conv = 0
                        End If

                        ctr8 = 2
                        For p_m = LBound(P_GMonth) To UBound(P_GMonth)

                            ' The sale quantity for one month, product and district. SUM gives
                            ' NULL when no rows match, and that case becomes 0.
                            N.Open("Select Sum(Saledetail.Quantity) As Qty From Saledetail , Sale , Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Format(Sale.Invdate,'MMM yy') = '" & P_GMonth(p_m) & "' And Val(Saledetail.Pno1) = '" & Prdno & "' And VAl(Party.Partydistrict) = '" & Districtno & "'", CN, CursorTypeEnum.adOpenStatic)
                            If Not IsDBNull(N.Fields("Qty").Value) Then
                                Qty = N.Fields("Qty").Value   ' for sale
                            Else
                                Qty = 0
                            End If
                            ' When ch_k is 1 the sale is scaled by Conv percent: 40 units with
                            ' Conv 25 show as 10, and a product with no factor shows 0.
                            If Qty > 0 Then
                                If ch_k = 1 Then
                                    Qty = Val(Qty) * Val(Conv) / 100
                                End If
                            End If


                            myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8) = Val(Qty)
                            ctr6 = Val(ctr6) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8)
                            ' One cell value feeds five running totals: the row (ctr6), the
                            ' district (Gt_SalQty), the report (SK_GetSale), the area (TSal) and
                            ' the group (Gt_SalVal).
                            Gt_SalQty(p_m) = Val(Gt_SalQty(p_m)) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8)
                            SK_GetSale(p_m) = Val(SK_GetSale(p_m)) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8)
                            TSal(p_m) = Val(TSal(p_m)) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8)
                            Gt_SalVal(p_m) = Val(Gt_SalVal(p_m)) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8)
                            N.Close()

                            ' The sample quantity is looked up by sample product number, which is
                            ' the same for every product in the group, so it is fetched only on
                            ' the group's first row. Later rows leave their Sample cells empty and
                            ' add nothing to ctr7 or the totals, so it is counted once per group.
                            If Val(ctr4) > 0 Then
                                N.Open("Select Sum(Sampledetail.Quantity) As Qty From Sampledetail , Sample Where Sample.Invno = Sampledetail.Invno And Format(Sample.Invdate,'MMM yy') = '" & P_GMonth(p_m) & "' And Val(Sampledetail.Pno1) = '" & Sampno & "' And VAl(Sample.headqtr) = '" & Districtno & "'", CN, CursorTypeEnum.adOpenStatic)

                                If Not IsDBNull(N.Fields("Qty").Value) Then
                                    myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1) = N.Fields("Qty").Value ' sample
                                Else
                                    myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1) = 0
                                End If

                                ctr7 = Val(ctr7) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1)
                                Gt_SamQty(p_m) = Val(Gt_SamQty(p_m)) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1)
                                SK_GetSample(p_m) = Val(SK_GetSample(p_m)) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1)
                                TSam(p_m) = Val(TSam(p_m)) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1)
                                Gt_SamVal(p_m) = Val(Gt_SamVal(p_m)) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1)

                                N.Close()
                            End If
                            ctr8 = ctr8 + 2
                        Next p_m

                        ' Clearing the flag after the first row makes the remaining rows of the
                        ' group skip the sample query.
                        If ctr4 > 0 Then ctr4 = 0
                        ' The row's total sale, total sample and percentage go into the three
                        ' columns after the month pairs.
                        myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8) = Val(ctr6)
                        myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1) = Val(ctr7)
                        If Val(ctr6) > 0 Then
                            ctr9 = (Val(ctr7) / Val(ctr6)) * 100
                        End If
                        myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 2) = Format(Val(ctr9), "########0.00")
                        ctr6 = 0
                        ctr7 = 0
                        ctr9 = 0
                        ' The row is counted toward the group size that decides between a TOTAL
                        ' row and in-row totals.
                        chk = chk + 1
                        rs.MoveNext()
                    Loop

                    ' After the last product, the district's final group is closed the same way as
                    ' at a group break: a TOTAL row is appended when the group had more than one
                    ' row.
                    If Val(chk) > 1 Then
                        ctr8 = 2
                        Ctr = myFrm.MSHFlexGrid1.Rows
                        myFrm.MSHFlexGrid1.Rows = Ctr + 1

                        myFrm.MSHFlexGrid1.TextMatrix(Ctr, 0) = "TOTAL"

                        For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                            myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8) = Gt_SalVal(p_m)
                            ctr6 = Val(ctr6) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8)
                            myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1) = Gt_SamVal(p_m)
                            ctr7 = Val(ctr7) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1)
                            ctr8 = ctr8 + 2
                        Next p_m

                        myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8) = Val(ctr6)
                        myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1) = Val(ctr7)
                        If Val(ctr6) > 0 Then
                            ctr9 = (Val(ctr7) / Val(ctr6)) * 100
                        End If
                        myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 2) = Format(Val(ctr9), "########0.00")
                        ctr6 = 0
                        ctr7 = 0
                        ctr9 = 0
                        chk = 0
                    Else
                        ' The final group had a single row, so its totals are written onto that
                        ' row, which Ctr still points to.
                        ctr6 = 0
                        ctr7 = 0
                        ctr9 = 0
                        ctr8 = 2
                        For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                            ctr6 = Val(ctr6) + Val(Gt_SalVal(p_m))
                            ctr7 = Val(ctr7) + Val(Gt_SamVal(p_m))
                            ctr8 = ctr8 + 2
                        Next p_m
                        myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8) = Val(ctr6)
                        myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1) = Val(ctr7)
                        If Val(ctr6) > 0 Then
                            ctr9 = (Val(ctr7) / Val(ctr6)) * 100
                        End If
                        myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 2) = Format(Val(ctr9), "########0.00")
                        ctr6 = 0
                        ctr7 = 0
                        ctr9 = 0
                        chk = 0
                    End If

                    ' When the district had more than one sample group, HQR TOTAL is built from
                    ' the district-level Gt_SalQty and Gt_SamQty.
                    If Val(district1) > 1 Then
                        Ctr = myFrm.MSHFlexGrid1.Rows
                        myFrm.MSHFlexGrid1.Rows = Ctr + 1

                        myFrm.MSHFlexGrid1.TextMatrix(Ctr, 0) = "HQR TOTAL"
                        ctr8 = 2

                        For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                            myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8) = Gt_SalQty(p_m)
                            ctr6 = Val(ctr6) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8)
                            myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1) = Gt_SamQty(p_m)
                            ctr7 = Val(ctr7) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1)
                            ctr8 = ctr8 + 2
                        Next p_m

                        myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8) = Val(ctr6)
                        myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1) = Val(ctr7)
                        If Val(ctr6) > 0 Then
                            ctr9 = (Val(ctr7) / Val(ctr6)) * 100
                        End If
                        myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 2) = Format(Val(ctr9), "########0.00")
                        ctr6 = 0
                        ctr7 = 0
                        ctr9 = 0
                    End If
                End If
                ' The same recordset object is reopened for each district, so it must be closed
                ' before the next iteration.
                rs.Close()
                rsdistrict.MoveNext()


            Loop
            rsdistrict.Close()

            ' AREA TOTAL is added only when more than one district in the area had data, followed
            ' by a blank spacer row.
            If Val(ctr10) > 1 Then
                ctr8 = 2
                ctr6 = 0
                ctr7 = 0
                ctr9 = 0
                Ctr = myFrm.MSHFlexGrid1.Rows
                myFrm.MSHFlexGrid1.Rows = Ctr + 1

                myFrm.MSHFlexGrid1.TextMatrix(Ctr, 0) = "AREA TOTAL"

                For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                    myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8) = TSal(p_m)
                    ctr6 = Val(ctr6) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8)
                    myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1) = TSam(p_m)
                    ctr7 = Val(ctr7) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1)
                    ctr8 = ctr8 + 2
                Next p_m

                myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8) = Val(ctr6)
                myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1) = Val(ctr7)
                If Val(ctr6) > 0 Then
                    ctr9 = (Val(ctr7) / Val(ctr6)) * 100
                End If
                myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 2) = Format(Val(ctr9), "########0.00")
                ctr6 = 0
                ctr7 = 0
                ctr9 = 0
                Ctr = myFrm.MSHFlexGrid1.Rows
                myFrm.MSHFlexGrid1.Rows = Ctr + 1
            End If
            sq11.MoveNext()
        Loop


        ' GRAND TOTAL is added only when more than one district had data across the whole report.
        ' It follows a blank row and sums the never-reset SK_GetSale and SK_GetSample.
        If Val(ctr12) > 1 Then
            ctr8 = 2
            Ctr = myFrm.MSHFlexGrid1.Rows
            myFrm.MSHFlexGrid1.Rows = Ctr + 1
            Ctr = myFrm.MSHFlexGrid1.Rows
            myFrm.MSHFlexGrid1.Rows = Ctr + 1
            myFrm.MSHFlexGrid1.TextMatrix(Ctr, 0) = "GRAND TOTAL"
            myFrm.MSHFlexGrid1.Row = Ctr
            myFrm.MSHFlexGrid1.Col = 0
            myFrm.MSHFlexGrid1.CellFontBold = True


            For p_m = LBound(P_GMonth) To UBound(P_GMonth)

                myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8) = SK_GetSale(p_m)
                ctr6 = Val(ctr6) + myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8)
                myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1) = Val(SK_GetSample(p_m))
                ctr7 = Val(ctr7) + Val(myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1))
                ctr8 = ctr8 + 2
            Next p_m

            myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8) = Val(ctr6)
            myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 1) = Val(ctr7)
            If Val(ctr6) > 0 Then
                ctr9 = (Val(ctr7) / Val(ctr6)) * 100
            End If
            myFrm.MSHFlexGrid1.TextMatrix(Ctr, ctr8 + 2) = Format(Val(ctr9), "########0.00")
            ctr6 = 0
            ctr7 = 0
            ctr9 = 0
        End If

        '++++++++++++++++++++++++++++++++++++++++
        Ctr = myFrm.MSHFlexGrid1.Rows
        ' A trailing row is appended. The header row and the product-name column are then made
        ' fixed.
        myFrm.MSHFlexGrid1.Rows = Ctr + 1
        If myFrm.MSHFlexGrid1.Rows > 1 Then
            myFrm.MSHFlexGrid1.FixedRows = 1
        Else
            myFrm.MSHFlexGrid1.Rows = myFrm.MSHFlexGrid1.Rows + 1
        End If
        myFrm.MSHFlexGrid1.FixedRows = 1
        If myFrm.MSHFlexGrid1.Cols > 1 Then
            myFrm.MSHFlexGrid1.FixedCols = 1
        Else
            myFrm.MSHFlexGrid1.Cols = myFrm.MSHFlexGrid1.Cols + 1
        End If

        myFrm.MSHFlexGrid1.FixedCols = 1

        ' The form is shown, then the progress handle and the connection are closed.
        myFrm.Show()
        myFrm = Nothing
        Call pmsCloseProcess(ProcHnd)
        CN.Close()

        Exit Sub

Err1:
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next
    End Sub
End Class
