Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Fills MSHFlexGrid1 on the given form with the chosen areas and their districts, listing
    ''' products grouped by sample number with each month's sale quantity beside the matching sample
    ''' quantity. Subtotal rows (TOTAL, HQR TOTAL, AREA TOTAL, GRAND TOTAL) are written in a single
    ''' pass as the grouping keys change, using running sums kept in per-month arrays. P_TPROD1 and
    ''' P_Mnth are spliced into SQL IN lists exactly as given. Each P_GMonth label must match an
    ''' invoice date formatted as 'MMM yy'.
    ''' </summary>
    Public Sub SK_AreawiseSaleVsSampleReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, _
                                            ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, _
                                            ByVal P_TPROD1 As Object, ByVal P_Mnth As Object, ByVal ch_k As Object, _
                                            ByVal P_GMonth As Object, ByVal p_m As Object, _
                                            ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)


        ' A statement that raises an error is skipped, and execution carries on with the statement
        ' after it.
        On Error Resume Next
        Dim g As New clsPmsErrorLog

        Dim cn As New ADODB.Connection, SQL As String, rec As Long, i As Integer
        Dim p_Area As Double, K As Integer, Ar_Prevsal As Double, Ar_Prevret As Double, F7 As Double, count As Integer
        Dim Partfild, F1, F2 As Double
        Dim F3, F4, F5, F6, F11 As Double
        Dim Prdname1, PrdName2, Prd1, prdno, convers, Qty As Double

        ' The connection string is also kept in ADOStrcnn, which is a member rather than a local.
        ADOStrcnn = constring
        cn.Open(constring)

        Dim myform1 = myform
        ' These arrays take their upper bound from p_m before p_m is reused as a loop index. Every
        ' loop indexes them from LBound to UBound of P_GMonth, so p_m - 1 must reach
        ' UBound(P_GMonth). Because p_m is ByVal, reusing it leaves the caller's value unchanged.
        Dim arrPval(p_m - 1), ArrTax(p_m - 1) As Object, ArrVal(p_m - 1) As Object, ArrOret(p_m - 1) As Object
        Dim AreaVal(p_m - 1) As Object

        ' Sums are kept at four levels: ArrVal and ArrPqty for the current sample group, ArrTax
        ' and ArrNTtax for the current district, AreaVal and AreaPqty for the current area, and
        ' arrPval and AreaPval for the whole report. The report-level pair is never reset.
        Dim AreaPval(p_m - 1), ArrNTtax(p_m - 1) As Object, ArrPqty(p_m - 1) As Object, AreaOret(p_m - 1) As Object, AreaPqty(p_m - 1) As Object


        myform1.Label3.Font = New System.Drawing.Font(myform1.Label3.Font.name.ToString(), myform1.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform1.Label3.Text = "SALE VS SAMPLE REPORT AREA WISE"

        Dim Rs As New ADODB.Recordset, Rsdist1 As New ADODB.Recordset, Rsdist As New ADODB.Recordset, Rsarea As New ADODB.Recordset
        ' Row 0 is the header and Rows = 2 leaves row 1 blank, so the first row added lands at
        ' index 2.
        myform1.MSHFlexGrid1.Row = 0
        myform1.MSHFlexGrid1.Rows = 2
        myform1.MSHFlexGrid1.set_Cols(2)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 0, "Product Name")
        myform1.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform1.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 1, "Sample Product")
        myform1.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform1.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        ' Each month adds a Sale column and a Sample column after the two name columns. The k-th
        ' month, counting from 0, takes columns 2 + 2k and 3 + 2k, so three months use sale
        ' columns 2, 4 and 6.
        For p_m = LBound(P_GMonth) To UBound(P_GMonth)
            i = myform1.MSHFlexGrid1.get_Cols
            myform1.MSHFlexGrid1.set_Cols(i + 2)
            myform1.MSHFlexGrid1.set_TextMatrix(0, i, UCase(P_GMonth(p_m)) & "(Sale)")
            myform1.MSHFlexGrid1.set_ColWidth(i, 1600)
            myform1.MSHFlexGrid1.set_ColAlignment(i, 7)
            myform1.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
            myform1.MSHFlexGrid1.set_TextMatrix(0, i + 1, "Sample")
            myform1.MSHFlexGrid1.set_ColWidth(i + 1, 1600)
            myform1.MSHFlexGrid1.set_ColAlignment(i + 1, 7)
            myform1.MSHFlexGrid1.set_ColAlignmentFixed(i + 1, 1)
        Next

        ' The three closing columns follow the last month pair. Each data loop below reaches them
        ' because F5 ends at 2 + 2 × month count, which is 8 for three months.
        i = myform1.MSHFlexGrid1.get_Cols
        myform1.MSHFlexGrid1.set_Cols(i + 3)
        myform1.MSHFlexGrid1.set_TextMatrix(0, i, "TOTAL(Sale)")
        myform1.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform1.MSHFlexGrid1.set_ColWidth(i, 1800)
        myform1.MSHFlexGrid1.set_TextMatrix(0, i + 1, "TOTAL(Sample)")
        myform1.MSHFlexGrid1.set_ColAlignment(i + 1, 7)
        myform1.MSHFlexGrid1.set_ColWidth(i + 1, 1800)
        myform1.MSHFlexGrid1.set_TextMatrix(0, i + 2, "Sale/Sample %")
        myform1.MSHFlexGrid1.set_ColAlignment(i + 2, 7)
        myform1.MSHFlexGrid1.set_ColWidth(i + 2, 1800)


        Dim Rsparty As New ADODB.Recordset

        ' P_TPROD1 goes into the IN list unchanged, so it must already be a comma list of quoted
        ' area names. Cursor type 3 is static, which gives a real RecordCount.
        SQL = "select area.* from area where area.areaname in(" & P_TPROD1 & ") order by areaname"
        Rsparty.Open(SQL, cn, 3)
        If Rsparty.RecordCount > 0 Then Rsparty.MoveFirst()
        rec = Rsparty.RecordCount

        Dim PB1 As Long
        Dim StatusText As String
        While Rsparty.EOF = False
            If letterformat = 0 Then
                count = Rsparty.AbsolutePosition
                PB1 = count
                StatusText = "Gathering Information....."
            End If

            Ar_Prevsal = 5
            Ar_Prevret = 0
            F1 = 0
            F7 = 0
            F2 = 0


            ' The area, district and group sums restart for each area, while arrPval and AreaPval
            ' keep running.
            For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                AreaVal(p_m) = 0
                AreaPqty(p_m) = 0

                ArrTax(p_m) = 0
                ArrNTtax(p_m) = 0

                ArrVal(p_m) = 0
                ArrPqty(p_m) = 0
            Next

            p_Area = Rsparty.Fields("Areano").Value
            ' Districts are matched to the area by the numeric value of their Areano.
            Rsdist.Open("Select * From District Where Val(Areano) = '" & p_Area & "'", cn, 3)

            While Rsdist.EOF = False
                ' F7 counts the sample groups in this district and F2 counts the products in the
                ' current group. Both restart for each district.
                F7 = 0
                F2 = 0

                Partfild = Rsdist.Fields("Districtno").Value

                Dim A1 As Double = 0
                ' The union lists products sold in this district during the P_Mnth months that
                ' have a sample number above zero, plus products whose sample number appears on
                ' this district's sample invoices. P_Mnth is matched as 'MMMyy' with no space,
                ' unlike P_GMonth. Ordering by Sampno puts products that share a sample number on
                ' adjacent rows, and the group break below depends on that.
                SQL = "Select Distinct Product.Pname As Product , Product.Pno1 As Prdno , Product.saleableno As Sampno,Product.sampleconvfactor As Conv From Product ,Saledetail , Sale , Party Where Sale.Invno = Saledetail.Invno And Saledetail.Pno1 = Product.Pno1 And Sale.Pcode = Party.Pcode And Format(Sale.Invdate,'MMMyy') In (" & P_Mnth & ") And VAl(Party.Partydistrict) = '" & Partfild & "' And Val(Product.saleableno) > '" & A1 & "' And Product.saleable = true"
                SQL = SQL & " Union Select Distinct Product.Pname As Product , Product.Pno1 As Prdno,Product.saleableno As Sampno,Product.sampleconvfactor As Conv From Product ,Sampledetail , Sample Where Sample.Invno = Sampledetail.Invno And Sampledetail.Pno1 = Product.saleableno And Format(Sample.Invdate,'MMMyy') In (" & P_Mnth & ") And VAl(Sample.headqtr) = '" & Partfild & "' And Product.saleable = true Order By Sampno,Product"
                Rsdist1.Open(SQL, cn, 3)
                ' SQL is reused to hold the row count, so a district with no products adds no
                ' rows.
                SQL = Rsdist1.RecordCount

                If Val(SQL) > 0 Then
                    PrdName2 = 0
                    If Ar_Prevsal > 0 Then Ar_Prevsal = 0
                    ' F11 counts districts with data across the whole report and F1 counts them
                    ' within this area. Their total rows appear only when the count is above one.
                    F11 = F11 + 1
                    K = myform1.MSHFlexGrid1.Rows
                    myform1.MSHFlexGrid1.Rows = K + 1
                    ' An area heading row is written for each district that has data, so an area
                    ' with two such districts shows its heading twice.
                    myform1.MSHFlexGrid1.set_TextMatrix(K, 0, "ARE" & Rsparty.Fields("areaname").Value)
                    myform1.MSHFlexGrid1.Row = K
                    myform1.MSHFlexGrid1.Col = 0
                    myform1.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    F1 = F1 + 1
                    K = myform1.MSHFlexGrid1.Rows
                    myform1.MSHFlexGrid1.Rows = K + 1
                    myform1.MSHFlexGrid1.set_TextMatrix(K, 0, "HQ" & Rsdist.Fields("Districtname").Value)
                    myform1.MSHFlexGrid1.Row = K
                    myform1.MSHFlexGrid1.Col = 0
                    myform1.MSHFlexGrid1.CellFontBold = True

                    ' The group and district sums start from zero for each district that has data.
                    For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                        ArrTax(p_m) = 0
                        ArrNTtax(p_m) = 0
                        ArrVal(p_m) = 0
                        ArrPqty(p_m) = 0
                    Next
                    F2 = 0
                    While (Rsdist1.EOF = False)
                        K = myform1.MSHFlexGrid1.Rows
                        myform1.MSHFlexGrid1.Rows = K + 1
                        ' A sample number that differs from PrdName2 starts a new group. PrdName2
                        ' is 0 at the start of each district, so the first product starts a group
                        ' unless its sample number is also 0.
                        Prdname1 = Rsdist1.Fields("Sampno").Value
                        If Val(Prdname1) = Val(PrdName2) Then
                        Else
                            ' When the group that just ended held more than one product, a TOTAL
                            ' row is written at K and the new product moves to a fresh row below
                            ' it. For example, products selling 100 and 300 with a group sample of
                            ' 40 give a TOTAL of 400 and 40, shown as 10.00.
                            If Val(F2) > 1 Then
                                F3 = 0
                                F4 = 0
                                myform1.MSHFlexGrid1.set_TextMatrix(K, 0, "TOTAL")
                                F5 = 2
                                For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                                    myform1.MSHFlexGrid1.set_TextMatrix(K, F5, ArrVal(p_m))
                                    F3 = Val(F3) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5)
                                    myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 1, ArrPqty(p_m))
                                    F4 = Val(F4) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5 + 1)
                                    F5 = F5 + 2
                                Next
                                myform1.MSHFlexGrid1.set_TextMatrix(K, F5, Val(F3))
                                myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 1, Val(F4))
                                ' The percentage is the sample total divided by the sale total,
                                ' times 100. A zero sale total leaves F6 at 0, so the cell shows
                                ' 0.00.
                                If Val(F3) > 0 Then F6 = Val(F4) / Val(F3) * 100
                                myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 2, Format(Val(F6), "########0.00"))
                                F3 = 0
                                F4 = 0
                                F6 = 0
                                K = myform1.MSHFlexGrid1.Rows
                                myform1.MSHFlexGrid1.Rows = K + 1
                            Else
                                ' Otherwise the ended group had at most one product, and its sums
                                ' overwrite the total columns of row K - 1. For a district's first
                                ' group that row is the HQ row, and the sums written there are
                                ' still zero.
                                If K > 3 Then
                                    F3 = 0
                                    F4 = 0
                                    F6 = 0
                                    F5 = 2
                                    For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                                        F3 = Val(F3) + Val(ArrVal(p_m))
                                        F4 = Val(F4) + Val(ArrPqty(p_m))
                                        F5 = F5 + 2
                                    Next
                                    myform1.MSHFlexGrid1.set_TextMatrix(K - 1, F5, Val(F3))
                                    myform1.MSHFlexGrid1.set_TextMatrix(K - 1, F5 + 1, Val(F4))
                                    If Val(F3) > 0 Then F6 = Val(F4) / Val(F3) * 100
                                    myform1.MSHFlexGrid1.set_TextMatrix(K - 1, F5 + 2, Format(Val(F6), "########0.00"))
                                End If
                            End If

                            ' Column 1 shows the name of the product whose Pno1 equals the group's
                            ' sample number. It is looked up once per group.
                            Rs.Open("Select * From Product Where val(Pno1) = '" & Prdname1 & "'", cn, 3)
                            myform1.MSHFlexGrid1.set_TextMatrix(K, 1, Rs.Fields("Pname").Value)
                            Rs.Close()
                            For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                                ArrVal(p_m) = 0
                                ArrPqty(p_m) = 0
                            Next
                            ' Prd1 = 5 marks the group's first row. Only that row fetches sample
                            ' quantities, so the shared sample is counted once per group and the
                            ' group's other rows leave their Sample cells empty.
                            Prd1 = 5
                            F2 = 0
                            F7 = F7 + 1
                        End If
                        PrdName2 = Rsdist1.Fields("Sampno").Value
                        myform1.MSHFlexGrid1.set_TextMatrix(K, 0, Rsdist1.Fields("Product").Value)
                        prdno = Rsdist1.Fields("Prdno").Value  'on saledetail
                        ' A blank conversion factor counts as 0, which makes any converted sale
                        ' quantity 0 when ch_k is 1.
                        If Rsdist1.Fields("Conv").Value <> "" Then
                            convers = Rsdist1.Fields("Conv").Value
                        Else
                            convers = 0
                        End If
                        F5 = 2
                        For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                            ' Each month's sale is summed for this product and district by
                            ' matching the invoice date, formatted 'MMM yy', to the month label.
                            ' Any quotes in the label are doubled so it stays a valid literal, and
                            ' a null sum is read as 0.
                            Rs.Open("Select Sum(Saledetail.Quantity) As Qty From Saledetail , Sale , Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Format(Sale.Invdate,'MMM yy') = '" & Replace(CStr(P_GMonth(p_m)), "'", "''") & "' And Val(Saledetail.Pno1) = '" & prdno & "' And VAl(Party.Partydistrict) = '" & Partfild & "'", cn, 3)
                            If Rs.Fields("Qty").Value & "" <> "" Then
                                Qty = Rs.Fields("Qty").Value
                            Else
                                Qty = 0
                            End If
                            ' When ch_k is 1, the sale is scaled by the conversion factor as a
                            ' percentage, so 200 units with a factor of 25 become 200 × 25 / 100 =
                            ' 50.
                            If Qty > 0 Then
                                If ch_k = 1 Then
                                    Qty = Val(Qty) * Val(convers) / 100
                                End If
                            End If
                            myform1.MSHFlexGrid1.set_TextMatrix(K, F5, Val(Qty))
                            ' The value is read back from the grid, so each level adds the same
                            ' number that is shown: F3 for the row, ArrTax for the district,
                            ' arrPval for the report, AreaVal for the area and ArrVal for the
                            ' group.
                            F3 = Val(F3) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5)
                            ArrTax(p_m) = Val(ArrTax(p_m)) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5)
                            arrPval(p_m) = Val(arrPval(p_m)) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5)
                            AreaVal(p_m) = Val(AreaVal(p_m)) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5)
                            ArrVal(p_m) = Val(ArrVal(p_m)) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5)


                            Rs.Close()
                            If Val(Prd1) > 0 Then
                                ' The sample sum is matched on Prdname1, the group's sample
                                ' number, and on this district as the headquarters.
                                Rs.Open("Select Sum(Sampledetail.Quantity) As Qty From Sampledetail , Sample Where Sample.Invno = Sampledetail.Invno And Format(Sample.Invdate,'MMM yy') = '" & Replace(CStr(P_GMonth(p_m)), "'", "''") & "' And Val(Sampledetail.Pno1) = '" & Prdname1 & "' And VAl(Sample.headqtr) = '" & Partfild & "'", cn, 3)
                                If Not IsDBNull(Rs.Fields("Qty").Value) Then
                                    myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 1, Rs.Fields("Qty").Value)
                                Else
                                    myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 1, 0)
                                End If
                                ' Each sample quantity is added to F4 for the row, ArrNTtax for
                                ' the district, AreaPval for the report, AreaPqty for the area and
                                ' ArrPqty for the group.
                                F4 = Val(F4) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5 + 1)
                                ArrNTtax(p_m) = Val(ArrNTtax(p_m)) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5 + 1)
                                AreaPval(p_m) = Val(AreaPval(p_m)) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5 + 1)
                                AreaPqty(p_m) = Val(AreaPqty(p_m)) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5 + 1)
                                ArrPqty(p_m) = Val(ArrPqty(p_m)) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5 + 1)
                                Rs.Close()
                            End If
                            F5 = F5 + 2
                        Next
                        ' Clearing Prd1 stops the later rows of the same group from fetching the
                        ' sample again.
                        If Prd1 > 0 Then
                            Prd1 = 0
                        End If
                        ' F5 now points at the first closing column, where the row's own sale and
                        ' sample totals and their percentage go. F3, F4 and F6 are then cleared
                        ' for the next row.
                        myform1.MSHFlexGrid1.set_TextMatrix(K, F5, Val(F3))
                        myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 1, Val(F4))
                        If Val(F3) > 0 Then F6 = Val(F4) / Val(F3) * 100
                        myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 2, Format(Val(F6), "########0.00"))
                        F3 = 0
                        F4 = 0
                        F6 = 0
                        ' F2 counts the products written so far in the current group.
                        F2 = F2 + 1
                        Rsdist1.MoveNext()
                    End While
                    ' The district's last group is closed the same way as at a group change. If it
                    ' held more than one product it gets a TOTAL row; otherwise its sums go into
                    ' the totals of row K, the last product row.
                    If Val(F2) > 1 Then
                        F5 = 2
                        K = myform1.MSHFlexGrid1.Rows
                        myform1.MSHFlexGrid1.Rows = K + 1
                        myform1.MSHFlexGrid1.set_TextMatrix(K, 0, "TOTAL")
                        For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                            myform1.MSHFlexGrid1.set_TextMatrix(K, F5, ArrVal(p_m))
                            F3 = Val(F3) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5)
                            myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 1, ArrPqty(p_m))
                            F4 = Val(F4) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5 + 1)
                            F5 = F5 + 2
                        Next
                        myform1.MSHFlexGrid1.set_TextMatrix(K, F5, Val(F3))
                        myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 1, Val(F4))
                        If Val(F3) > 0 Then F6 = Val(F4) / Val(F3) * 100
                        myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 2, Format(Val(F6), "########0.00"))
                        F3 = 0
                        F4 = 0
                        F6 = 0
                        F2 = 0
                    Else
                        F3 = 0
                        F4 = 0
                        F6 = 0
                        F5 = 2
                        For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                            F3 = Val(F3) + Val(ArrVal(p_m))
                            F4 = Val(F4) + Val(ArrPqty(p_m))
                            F5 = F5 + 2
                        Next
                        myform1.MSHFlexGrid1.set_TextMatrix(K, F5, Val(F3))
                        myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 1, Val(F4))
                        If Val(F3) > 0 Then F6 = Val(F4) / Val(F3) * 100
                        myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 2, Format(Val(F6), "########0.00"))
                        F3 = 0
                        F4 = 0
                        F6 = 0
                        F2 = 0
                    End If
                    ' HQR TOTAL appears only when the district held more than one sample group.
                    ' With a single group, the district sums equal that group's sums and no row is
                    ' added.
                    If Val(F7) > 1 Then
                        K = myform1.MSHFlexGrid1.Rows
                        myform1.MSHFlexGrid1.Rows = K + 1
                        myform1.MSHFlexGrid1.set_TextMatrix(K, 0, "HQR TOTAL")
                        F5 = 2
                        For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                            myform1.MSHFlexGrid1.set_TextMatrix(K, F5, ArrTax(p_m))
                            F3 = Val(F3) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5)
                            myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 1, ArrNTtax(p_m))
                            F4 = Val(F4) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5 + 1)
                            F5 = F5 + 2
                        Next
                        myform1.MSHFlexGrid1.set_TextMatrix(K, F5, Val(F3))
                        myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 1, Val(F4))
                        If Val(F3) > 0 Then F6 = Val(F4) / Val(F3) * 100
                        myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 2, Format(Val(F6), "########0.00"))
                        F3 = 0
                        F4 = 0
                        F6 = 0
                    End If
                End If
                ' Rsdist1 is closed for every district, whether or not it returned rows, so it can
                ' be opened again for the next district.
                Rsdist1.Close()
                Rsdist.MoveNext()
            End While
            Rsdist.Close()
            ' AREA TOTAL is built from AreaVal and AreaPqty and is followed by an empty spacer
            ' row. It appears only when more than one district in this area had data.
            If Val(F1) > 1 Then
                F5 = 2
                F3 = 0
                F4 = 0
                F6 = 0
                K = myform1.MSHFlexGrid1.Rows
                myform1.MSHFlexGrid1.Rows = K + 1
                myform1.MSHFlexGrid1.set_TextMatrix(K, 0, "AREA TOTAL")
                For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                    myform1.MSHFlexGrid1.set_TextMatrix(K, F5, AreaVal(p_m))
                    F3 = Val(F3) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5)
                    myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 1, AreaPqty(p_m))
                    F4 = Val(F4) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5 + 1)
                    F5 = F5 + 2
                Next
                myform1.MSHFlexGrid1.set_TextMatrix(K, F5, Val(F3))
                myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 1, Val(F4))
                If Val(F3) > 0 Then F6 = Val(F4) / Val(F3) * 100
                myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 2, Format(Val(F6), "########0.00"))
                F3 = 0
                F4 = 0
                F6 = 0
                K = myform1.MSHFlexGrid1.Rows
                myform1.MSHFlexGrid1.Rows = K + 1
            End If
            Rsparty.MoveNext()
        End While

        ' GRAND TOTAL comes after an empty row and is built from arrPval and AreaPval, which were
        ' never reset. It appears only when more than one district across all areas had data.
        If Val(F11) > 1 Then
            F5 = 2
            K = myform1.MSHFlexGrid1.Rows
            myform1.MSHFlexGrid1.Rows = K + 1
            K = myform1.MSHFlexGrid1.Rows
            myform1.MSHFlexGrid1.Rows = K + 1
            myform1.MSHFlexGrid1.set_TextMatrix(K, 0, "GRAND TOTAL")
            myform1.MSHFlexGrid1.Row = K
            myform1.MSHFlexGrid1.Col = 0
            myform1.MSHFlexGrid1.CellFontBold = True
            For p_m = LBound(P_GMonth) To UBound(P_GMonth)
                myform1.MSHFlexGrid1.set_TextMatrix(K, F5, arrPval(p_m))
                F3 = Val(F3) + myform1.MSHFlexGrid1.get_TextMatrix(K, F5)
                myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 1, Val(AreaPval(p_m)))
                F4 = Val(F4) + Val(myform1.MSHFlexGrid1.get_TextMatrix(K, F5 + 1))
                F5 = F5 + 2
            Next
            myform1.MSHFlexGrid1.set_TextMatrix(K, F5, Val(F3))
            myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 1, Val(F4))
            If Val(F3) > 0 Then F6 = Val(F4) / Val(F3) * 100
            myform1.MSHFlexGrid1.set_TextMatrix(K, F5 + 2, Format(Val(F6), "########0.00"))
            F3 = 0
            F4 = 0
            F6 = 0
        End If

        ' A trailing empty row is always added, so Rows is above one and a fixed header row can be
        ' set. The grid also always has at least five columns, so one fixed column is set.
        K = myform1.MSHFlexGrid1.Rows
        myform1.MSHFlexGrid1.Rows = K + 1
        If myform1.MSHFlexGrid1.Rows > 1 Then
            myform1.MSHFlexGrid1.FixedRows = 1
        Else
            myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
        End If
        myform1.MSHFlexGrid1.FixedRows = 1

        If myform1.MSHFlexGrid1.get_Cols > 1 Then
            myform1.MSHFlexGrid1.FixedCols = 1
        Else
            myform1.MSHFlexGrid1.set_Cols(myform1.MSHFlexGrid1.get_Cols + 1)
        End If
        myform1.MSHFlexGrid1.FixedCols = 1
        myform1.Show()

        ' Only the local alias is cleared. myform still refers to the form, and its caption and
        ' the first 200 characters of Label3 are written to the user log before the connection
        ' closes.
        myform1 = Nothing

        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()

    End Sub
End Class
