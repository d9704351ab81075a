' Builds a district-wise sale and credit report inside the grid of the form it is given, with one
' block of six columns per selected month followed by six total columns. It reads the chosen
' districts, and for each district runs a union query to find the products that had sales,
' transfers-out or credits in the chosen months. For each product and month it then runs sum
' queries against the sale or transfer tables and against the credit table, once per credit status
' F, B and E. It writes the quantities to a product row and adds the amounts into per-month
' arrays, keeping one set for the current district and one for all districts. When quantity-value
' mode is on, it writes amount total rows for each district and a grand total row at the end.
' NumberInList and TextInList rebuild the comma lists that are spliced into the SQL IN clauses.
Imports ADODB

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' The form must expose Label3, MSHFlexGrid1, Text, Show and Hide. P_TPROD1 is a comma list of
    ''' district numbers. P_Pmnth is a comma list of month labels, and P_GMonth holds the same
    ''' labels one per element. Each label is matched against Format(date,'MMM yy') on the database
    ''' side, so a label must use that exact text form. cdt1 and cdt2 are used only for the caption
    ''' text. P_RTYPE selects the source tables, and a nonzero letterformat runs the report hidden
    ''' and without progress polling.
    ''' </summary>
    Public Sub SK_SaleCreditDetailMonthlyHQRWise(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal stype As Object, ByVal Qtyvalue As Boolean, ByVal P_Pmnth As String, ByVal P_GMonth() As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error in the rest of the method, such as a failed query or field read, sends
        ' execution to the next statement. The report therefore keeps running and fills cells from
        ' whatever the variables hold at that point.
        On Error Resume Next
        Dim clsErr As New clsPmsErrorLog
        Dim mstrConn As New ADODB.Connection
        ' All queries in this method share this one connection. It is closed on cancel and again
        ' when the method ends.
        mstrConn.Open(constring)
        Dim i, k As Object
        Dim j, Lgmonth As Integer
        Dim Strsql As String
        Dim Reccnt2 As Integer
        Dim srefno, Strqry, msg4 As String
        Dim Reccnt As Integer
        Dim SelectCmd As String
        Dim gdist As Integer
        Dim StrQuery, Gen1, SRETNO3, T101 As String
        Dim Reccnt1, ind As Integer
        Dim rowcnt, Pno1, bcol, R1Qty, T1Qty, B1Qty, E1Qty, f1Qty, Y1Qty As Integer
        Dim Bcqty, BCamt, Sqty1, Samt1, Tqty1, Tamt1 As Double
        Dim Y1 As String
        Dim Crcqty As Integer
        Dim CrcAmt, Crcqty1, CrcAmt1 As Double
        Dim Creqty As Integer
        Dim CreAmt As String
        Dim RECCNT5 As Integer
        Dim Xamt, Qamt, Nrsamt As Double
        Dim G1(), g2(), SRetA(), BAMT1(), CREamt111(), GAmt111(), SaleAmt(), Amt(), Cramt11(), CRAmt1211(), ExpAmt11(), GRetAmt11() As Object
        Dim datmain As New ADODB.Recordset
        Dim datT As New ADODB.Recordset
        Dim datcombo1 As New ADODB.Recordset


        ' With letterformat 0 the form is shown and the progress window is driven from inside the
        ' district loop. Any other value keeps the form hidden and skips that polling entirely.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If


        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        ' This caption text is also written to the user log at the end, cut to its first 200
        ' characters.
        myform.Label3.Text = "HQtr Wise Sale / Credit Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "HQtr Wise Sale / Credit Report"
        With myform
            Dim bdat1 As Object
            Dim b1dat As Object
            bdat1 = cdt1
            b1dat = cdt2
            ' The grid is reset to a header row plus one row and a single column. Column 0 holds
            ' the district names and the product names in later rows.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(1)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)



            ' Each month label appends six columns, and j is the first new column. With three
            ' months the blocks are columns 1-6, 7-12 and 13-18. The filling code relies on this
            ' fixed order of primary, S RET, breakage, expiry, G RET and net, because bcol
            ' advances one column per value in the same order.
            For i = LBound(P_GMonth) To UBound(P_GMonth)
                j = .MSHFlexGrid1.get_Cols()
                .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols() + 6)
                .MSHFlexGrid1.set_TextMatrix(0, j, "PRIMARY(" & UCase(P_GMonth(i)) & ")")
                .MSHFlexGrid1.set_ColWidth(j, 2000)
                .MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
                .MSHFlexGrid1.set_ColAlignment(j, 7)
                .MSHFlexGrid1.set_TextMatrix(0, j + 1, "S RET")
                .MSHFlexGrid1.set_ColWidth(j + 1, 1500)
                .MSHFlexGrid1.set_ColAlignmentFixed(j + 1, 7)
                .MSHFlexGrid1.set_ColAlignment(j + 1, 7)
                .MSHFlexGrid1.set_TextMatrix(0, j + 2, "BREAKAGE")
                .MSHFlexGrid1.set_ColWidth(j + 2, 1500)
                .MSHFlexGrid1.set_ColAlignmentFixed(j + 2, 7)
                .MSHFlexGrid1.set_ColAlignment(j + 2, 7)
                .MSHFlexGrid1.set_TextMatrix(0, j + 3, "EXPIRY")
                .MSHFlexGrid1.set_ColWidth(j + 3, 1500)
                .MSHFlexGrid1.set_ColAlignmentFixed(j + 3, 7)
                .MSHFlexGrid1.set_ColAlignment(j + 3, 7)
                .MSHFlexGrid1.set_TextMatrix(0, j + 4, "G RET")
                .MSHFlexGrid1.set_ColWidth(j + 4, 1500)
                .MSHFlexGrid1.set_ColAlignmentFixed(j + 4, 7)
                .MSHFlexGrid1.set_ColAlignment(j + 4, 7)
                .MSHFlexGrid1.set_TextMatrix(0, j + 5, "NET SALE")
                .MSHFlexGrid1.set_ColWidth(j + 5, 1500)
                .MSHFlexGrid1.set_ColAlignmentFixed(j + 5, 7)
                .MSHFlexGrid1.set_ColAlignment(j + 5, 7)

            Next


            ' The six total columns follow the month blocks. With one month, j is 7 here, so these
            ' columns get width 1 and stay practically invisible, since their values would equal
            ' that month's block. With two or more months, j is at least 13 and they get full
            ' width.
            j = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols() + 6)
            .MSHFlexGrid1.set_TextMatrix(0, j, "PRIMARY(T)")
            If j > 7 Then
                .MSHFlexGrid1.set_ColWidth(j, 2000)
            Else
                .MSHFlexGrid1.set_ColWidth(j, 1)
            End If
            .MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
            .MSHFlexGrid1.set_ColAlignment(j, 7)
            .MSHFlexGrid1.set_TextMatrix(0, j + 1, "S RET(T)")

            If j > 7 Then
                .MSHFlexGrid1.set_ColWidth(j + 1, 1500)
            Else
                .MSHFlexGrid1.set_ColWidth(j + 1, 1)
            End If

            .MSHFlexGrid1.set_ColAlignmentFixed(j + 1, 7)
            .MSHFlexGrid1.set_ColAlignment(j + 1, 7)
            .MSHFlexGrid1.set_TextMatrix(0, j + 2, "BREAKAGE(T)")

            If j > 7 Then
                .MSHFlexGrid1.set_ColWidth(j + 2, 1500)
            Else
                .MSHFlexGrid1.set_ColWidth(j + 2, 1)
            End If

            .MSHFlexGrid1.set_ColAlignmentFixed(j + 2, 7)
            .MSHFlexGrid1.set_ColAlignment(j + 2, 7)
            .MSHFlexGrid1.set_TextMatrix(0, j + 3, "EXPIRY(T)")

            If j > 7 Then
                .MSHFlexGrid1.set_ColWidth(j + 3, 1500)
            Else
                .MSHFlexGrid1.set_ColWidth(j + 3, 1)
            End If
            .MSHFlexGrid1.set_ColAlignmentFixed(j + 3, 7)
            .MSHFlexGrid1.set_ColAlignment(j + 3, 7)
            .MSHFlexGrid1.set_TextMatrix(0, j + 4, "G RET(T)")
            If j > 7 Then
                .MSHFlexGrid1.set_ColWidth(j + 4, 1500)
            Else
                .MSHFlexGrid1.set_ColWidth(j + 4, 1)
            End If
            .MSHFlexGrid1.set_ColAlignmentFixed(j + 4, 7)
            .MSHFlexGrid1.set_ColAlignment(j + 4, 7)
            .MSHFlexGrid1.set_TextMatrix(0, j + 5, "NET SALE(T)")
            If j > 7 Then
                .MSHFlexGrid1.set_ColWidth(j + 5, 1500)
            Else
                .MSHFlexGrid1.set_ColWidth(j + 5, 1)
            End If
            .MSHFlexGrid1.set_ColAlignmentFixed(j + 5, 7)
            .MSHFlexGrid1.set_ColAlignment(j + 5, 7)



            ' Lgmonth is the upper bound for the month arrays. With UBound 2 it becomes 3, so the
            ' arrays run 0..3. With UBound 0 it stays 0, so the arrays run 0..0. The arrays are
            ' indexed by the month position i used in the P_GMonth loops.
            If UBound(P_GMonth) > 0 Then
                Lgmonth = UBound(P_GMonth) + 1
            Else
                Lgmonth = UBound(P_GMonth)
            End If

            ' G1, SRetA, BAMT1, CREamt111, GAmt111 and g2 collect amounts across all districts for
            ' the grand total. SaleAmt, Cramt11, CRAmt1211, ExpAmt11, GRetAmt11 and Amt hold the
            ' current district only and are zeroed again at the start of each district.
            ReDim G1(Lgmonth)
            ReDim g2(Lgmonth)
            ReDim SRetA(Lgmonth)
            ReDim BAMT1(Lgmonth)
            ReDim CREamt111(Lgmonth)
            ReDim GAmt111(Lgmonth)
            ReDim SaleAmt(Lgmonth)
            ReDim Amt(Lgmonth)
            ReDim Cramt11(Lgmonth)
            ReDim CRAmt1211(Lgmonth)
            ReDim ExpAmt11(Lgmonth)
            ReDim GRetAmt11(Lgmonth)


            For k = 0 To Lgmonth
                g2(k) = 0
                G1(k) = 0
                SRetA(k) = 0
                BAMT1(k) = 0
                CREamt111(k) = 0
                GAmt111(k) = 0
                Amt(k) = 0
                SaleAmt(k) = 0
                Cramt11(k) = 0
                CRAmt1211(k) = 0
                ExpAmt11(k) = 0
                GRetAmt11(k) = 0
            Next

            ' NumberInList reduces the district list to plain numbers before it is spliced into
            ' the SQL. Ordering by name makes the district groups appear alphabetically in the
            ' grid.
            Strsql = "select district.* from district where districtno in (" & NumberInList(P_TPROD1) & ") order by districtname"

            datmain = Nothing
            datmain = New ADODB.Recordset
            datmain.Open(Strsql, mstrConn, CursorTypeEnum.adOpenStatic)
            ' The outer loop runs once per district. It adds a highlighted heading row and the
            ' product rows only when the district has at least one matching product.
            Do While datmain.EOF = False
                If letterformat = 0 Then
                    ' The first record (AbsolutePosition 1) opens the progress window and keeps
                    ' its handle in ind. On each later record the code polls that window. When
                    ' pmsProcessStatus returns True, the code closes the recordset and connection
                    ' and leaves, so the grid keeps only the rows built so far.
                    Reccnt2 = datmain.AbsolutePosition
                    srefno = Reccnt2
                    Strqry = " HQtr Wise Sale / Credit Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(srefno) = 1 Then
                        ind = pmsSetProcess("Please Wait !!! Preparing Report.....", Strqry)
                    Else
                        If pmsProcessStatus(ind, "") Then
                            datmain.Close()
                            mstrConn.Close()
                            Exit Sub
                        End If
                    End If

                    msg4 = "Gathering Information....."
                End If


                ' These per-district amount arrays must be cleared here. Otherwise one district's
                ' TOTAL (AMT) row would include the previous district's amounts. The all-district
                ' arrays are deliberately left alone.
                Reccnt = 0
                For k = 0 To Lgmonth
                    Amt(k) = 0
                    SaleAmt(k) = 0
                    Cramt11(k) = 0
                    CRAmt1211(k) = 0
                    ExpAmt11(k) = 0
                    GRetAmt11(k) = 0

                Next
                datT = Nothing
                datT = New ADODB.Recordset
                ' The district is looked up again by its number to get its Districtno. A Null
                ' number becomes 0.
                datT = AsmOpenStaticRecordset(mstrConn, "Select * From District Where Districtno = ?", New List(Of Object) From {Val(datmain.Fields("Districtno").Value & "")})
                ' gdist becomes the district filter in every query below. A Null Districtno in the
                ' looked-up row gives 0.
                If IsDBNull(datT.Fields("Districtno").Value) = False Then
                    gdist = datT.Fields("Districtno").Value
                Else
                    gdist = 0
                End If
                ' A State value of 1 means the recordset is open. It is closed before the variable
                ' is dropped and reused for the next query.
                If IsNothing(datT) = False Then
                    If datT.State = 1 Then
                        datT.Close()
                    End If
                    datT = Nothing
                End If
                ' Three distinct-product queries are built, one each over Sale, Transferout and
                ' Credit. Each is restricted to parties in the district and to dates whose 'MMM
                ' yy' text is in the P_Pmnth list. TextInList re-quotes each label and doubles any
                ' embedded quote.
                SelectCmd = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno1 From Sale,Saledetail,Product,Party Where Sale.Invno = Saledetail.Invno And Saledetail.Pno1 = Product.Pno1 And Sale.Pcode = Party.Pcode And Party.Partydistrict = (" & Val(gdist) & ") And Format(Sale.Invdate,'MMM yy') In (" & TextInList(P_Pmnth) & ")"
                StrQuery = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno1 From Transferout,Transferoutdetail,Product,Party Where Transferout.Invno = Transferoutdetail.Invno And Transferoutdetail.Pno1 = Product.Pno1 And Transferout.Pcode = Party.Pcode And Party.Partydistrict = (" & Val(gdist) & ") And Format(Transferout.Invdate,'MMM yy') In (" & TextInList(P_Pmnth) & ")"
                Gen1 = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno1 From Credit,Creditdetail,Product,Party Where Credit.Creditno = Creditdetail.Creditno And Creditdetail.Pno1 = Product.Pno1 And Credit.Pcode = Party.Pcode And Party.Partydistrict = (" & Val(gdist) & ") And Format(Credit.Creditdate,'MMM yy') In (" & TextInList(P_Pmnth) & ")"
                ' P_RTYPE 1 combines sale with credit products, 2 combines transfer-out with
                ' credit, and 3 combines all three. Union removes duplicates, so a product found
                ' in several sources gets a single row, sorted by product name.
                If P_RTYPE = 1 Then
                    T101 = SelectCmd & " Union " & Gen1 & " Order By Product"
                Else
                    If P_RTYPE = 2 Then
                        T101 = StrQuery & " Union " & Gen1 & " Order By Product"
                    Else
                        If P_RTYPE = 3 Then
                            T101 = SelectCmd & " Union " & StrQuery & " Union " & Gen1 & " Order By Product"
                        End If
                    End If
                End If

                datcombo1 = Nothing
                datcombo1 = New ADODB.Recordset
                ' A static cursor makes RecordCount return the real number of rows. A district
                ' with no matching products therefore gets no heading row and no total row.
                datcombo1.Open(T101, mstrConn, CursorTypeEnum.adOpenStatic)
                SRETNO3 = datcombo1.RecordCount
                If SRETNO3 > 0 Then
                    ' Reccnt1 counts the districts that produced product rows. The grand total row
                    ' is written only when more than one did.
                    Reccnt1 = Reccnt1 + 1
                    Reccnt = 0
                    ' The district heading goes in column 0 of a new row. Selecting that cell lets
                    ' CellBackColor mark only the heading in yellow.
                    rowcnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rowcnt + 1
                    .MSHFlexGrid1.set_TextMatrix(rowcnt, 0, datmain.Fields("districtname").Value)
                    .MSHFlexGrid1.Row = rowcnt
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    Do While datcombo1.EOF = False
                        ' Each product adds one row. The month values are written across its
                        ' columns, followed by the six row totals.
                        rowcnt = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rowcnt + 1
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, 0, datcombo1.Fields("Product").Value)
                        Pno1 = datcombo1.Fields("Pno1").Value
                        ' bcol starts at the first month column and moves right by one for each
                        ' value written. The six accumulators collect this row's quantities across
                        ' months for the total columns, in the order primary, S RET, breakage,
                        ' expiry, G RET and net.
                        bcol = 1
                        R1Qty = 0
                        T1Qty = 0
                        B1Qty = 0
                        E1Qty = 0
                        f1Qty = 0
                        Y1Qty = 0
                        For i = LBound(P_GMonth) To UBound(P_GMonth)
                            ' For type 1, primary quantity and amount come from sale details for
                            ' this district, product and month. The amount is the sum of quantity
                            ' times rate minus discount, and a month with no rows gives Null,
                            ' which becomes 0.
                            If P_RTYPE = 1 Then
                                datT = Nothing
                                datT = New ADODB.Recordset
                                datT.Open("Select Sum(Saledetail.quantity) As Qty, Sum(Saledetail.quantity * Saledetail.rate - Saledetail.Discount) As Amount From Sale,Saledetail,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(gdist) & ") And Saledetail.Pno1 = (" & Val(Pno1) & ") And Format(Sale.Invdate,'MMM yy') = '" & Replace(P_GMonth(i) & "", "'", "''") & "'", mstrConn, CursorTypeEnum.adOpenStatic)
                                If IsDBNull(datT.Fields("Qty").Value) = False Then
                                    Bcqty = datT.Fields("Qty").Value
                                Else
                                    Bcqty = 0
                                End If
                                If IsDBNull(datT.Fields("Amount").Value) = False Then
                                    ' BCamt is a Double, so the two-decimal text from Format is
                                    ' converted back to a number here.
                                    BCamt = Format(datT.Fields("Amount").Value, "########0.00")
                                Else
                                    BCamt = "0.00"
                                End If
                                If IsNothing(datT) = False Then
                                    If datT.State = 1 Then
                                        datT.Close()
                                    End If
                                    datT = Nothing
                                End If
                            Else
                                ' Type 2 computes the same quantity and amount from transfer-out
                                ' details instead of sale details.
                                If P_RTYPE = 2 Then
                                    datT = Nothing
                                    datT = New ADODB.Recordset
                                    datT.Open("Select Sum(Transferoutdetail.quantity) As Qty, Sum(Transferoutdetail.quantity * Transferoutdetail.rate - Transferoutdetail.Discount) As Amount From Transferout,Transferoutdetail,Party Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(gdist) & ") And Transferoutdetail.Pno1 = (" & Val(Pno1) & ") And Format(Transferout.Invdate,'MMM yy') = '" & Replace(P_GMonth(i) & "", "'", "''") & "'", mstrConn, CursorTypeEnum.adOpenStatic)
                                    If IsDBNull(datT.Fields("Qty").Value) = False Then
                                        Bcqty = datT.Fields("Qty").Value
                                    Else
                                        Bcqty = 0
                                    End If
                                    If IsDBNull(datT.Fields("Amount").Value) = False Then
                                        BCamt = Format(datT.Fields("Amount").Value, "########0.00")
                                    Else
                                        BCamt = "0.00"
                                    End If
                                    If IsNothing(datT) = False Then
                                        If datT.State = 1 Then
                                            datT.Close()
                                        End If
                                        datT = Nothing
                                    End If
                                Else
                                    ' Type 3 runs both the sale and the transfer-out sums and adds
                                    ' them together. For example, sales of 10 units worth 500.00
                                    ' plus transfers of 4 units worth 200.00 give 14 units and
                                    ' 700.00.
                                    If P_RTYPE = 3 Then
                                        datT = Nothing
                                        datT = New ADODB.Recordset
                                        datT.Open("Select Sum(Saledetail.quantity) As Qty, Sum(Saledetail.quantity * Saledetail.rate - Saledetail.Discount) As Amount From Sale,Saledetail,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(gdist) & ") And Saledetail.Pno1 = (" & Val(Pno1) & ") And Format(Sale.Invdate,'MMM yy') = '" & Replace(P_GMonth(i) & "", "'", "''") & "'", mstrConn, CursorTypeEnum.adOpenStatic)
                                        If IsDBNull(datT.Fields("Qty").Value) = False Then
                                            Sqty1 = datT.Fields("Qty").Value
                                        Else
                                            Sqty1 = 0
                                        End If
                                        If IsDBNull(datT.Fields("Amount").Value) = False Then
                                            Samt1 = Format(datT.Fields("Amount").Value, "########0.00")
                                        Else
                                            Samt1 = "0.00"
                                        End If
                                        If IsNothing(datT) = False Then
                                            If datT.State = 1 Then
                                                datT.Close()
                                            End If
                                            datT = Nothing
                                        End If
                                        datT = Nothing
                                        datT = New ADODB.Recordset
                                        datT.Open("Select Sum(Transferoutdetail.quantity) As Qty, Sum(Transferoutdetail.quantity * Transferoutdetail.rate - Transferoutdetail.Discount) As Amount From Transferout,Transferoutdetail,Party Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(gdist) & ") And Transferoutdetail.Pno1 = (" & Val(Pno1) & ") And Format(Transferout.Invdate,'MMM yy') = '" & Replace(P_GMonth(i) & "", "'", "''") & "'", mstrConn, CursorTypeEnum.adOpenStatic)
                                        If IsDBNull(datT.Fields("Qty").Value) = False Then
                                            Tqty1 = datT.Fields("Qty").Value
                                        Else
                                            Tqty1 = 0
                                        End If
                                        If IsDBNull(datT.Fields("Amount").Value) = False Then
                                            Tamt1 = Format(datT.Fields("Amount").Value, "########0.00")
                                        Else
                                            Tamt1 = "0.00"
                                        End If
                                        If IsNothing(datT) = False Then
                                            If datT.State = 1 Then
                                                datT.Close()
                                            End If
                                            datT = Nothing
                                        End If

                                        ' Val is applied to both parts so that the string "0.00"
                                        ' assigned on a Null amount adds as zero.
                                        Bcqty = Val(Sqty1) + Val(Tqty1)
                                        BCamt = Val(Samt1) + Val(Tamt1)
                                    End If
                                End If
                            End If
                            'credit
                            Y1 = "F"
                            ' Three credit sums follow for this product and month, identical
                            ' except for the Creditdetail status: F feeds the S RET column, B
                            ' feeds BREAKAGE and E feeds EXPIRY. Each credit amount is Amount
                            ' minus Discount.
                            datT = Nothing
                            datT = New ADODB.Recordset
                            datT.Open("Select Sum(Creditdetail.Quantity) As Qty ,Sum(Creditdetail.Amount - Creditdetail.Discount) As Amount From Credit,Creditdetail,Party Where Credit.Creditno = Creditdetail.Creditno And Credit.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(gdist) & ") And Creditdetail.Pno1 = (" & Val(Pno1) & ") And Creditdetail.Status = '" & Y1 & "' And Format(Credit.Creditdate,'MMM yy') = '" & Replace(P_GMonth(i) & "", "'", "''") & "'", mstrConn, CursorTypeEnum.adOpenStatic)
                            If IsDBNull(datT.Fields("Qty").Value) = False Then
                                Crcqty = datT.Fields("Qty").Value

                            Else
                                Crcqty = 0

                            End If
                            If IsDBNull(datT.Fields("Amount").Value) = False Then
                                CrcAmt = Format(datT.Fields("Amount").Value, "########0.00")

                            Else
                                CrcAmt = "0.00"

                            End If
                            If IsNothing(datT) = False Then
                                If datT.State = 1 Then
                                    datT.Close()
                                End If
                                datT = Nothing
                            End If


                            Y1 = "B"
                            datT = Nothing
                            datT = New ADODB.Recordset
                            datT.Open("Select Sum(Creditdetail.Quantity) As Qty ,Sum(Creditdetail.Amount - Creditdetail.Discount) As Amount From Credit,Creditdetail,Party Where Credit.Creditno = Creditdetail.Creditno And Credit.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(gdist) & ") And Creditdetail.Pno1 = (" & Val(Pno1) & ") And Creditdetail.Status = '" & Y1 & "' And Format(Credit.Creditdate,'MMM yy') = '" & Replace(P_GMonth(i) & "", "'", "''") & "'", mstrConn, CursorTypeEnum.adOpenStatic)
                            If IsDBNull(datT.Fields("Qty").Value) = False Then
                                Crcqty1 = datT.Fields("Qty").Value

                            Else
                                Crcqty1 = 0

                            End If
                            If IsDBNull(datT.Fields("Amount").Value) = False Then
                                CrcAmt1 = Format(datT.Fields("Amount").Value, "########0.00")

                            Else
                                CrcAmt1 = "0.00"

                            End If
                            If IsNothing(datT) = False Then
                                If datT.State = 1 Then
                                    datT.Close()
                                End If
                                datT = Nothing
                            End If
                            Y1 = "E"
                            datT = Nothing
                            datT = New ADODB.Recordset
                            datT.Open("Select Sum(Creditdetail.Quantity) As Qty ,Sum(Creditdetail.Amount - Creditdetail.Discount) As Amount From Credit,Creditdetail,Party Where Credit.Creditno = Creditdetail.Creditno And Credit.Pcode = Party.Pcode And Party.Partydistrict = (" & Val(gdist) & ") And Creditdetail.Pno1 = (" & Val(Pno1) & ") And Creditdetail.Status = '" & Y1 & "' And Format(Credit.Creditdate,'MMM yy') = '" & Replace(P_GMonth(i) & "", "'", "''") & "'", mstrConn, CursorTypeEnum.adOpenStatic)
                            If IsDBNull(datT.Fields("Qty").Value) = False Then
                                Creqty = datT.Fields("Qty").Value

                            Else
                                Creqty = 0

                            End If
                            If IsDBNull(datT.Fields("Amount").Value) = False Then
                                CreAmt = Format(datT.Fields("Amount").Value, "########0.00")

                            Else
                                CreAmt = "0.00"
                            End If
                            If IsNothing(datT) = False Then
                                If datT.State = 1 Then
                                    datT.Close()
                                End If
                                datT = Nothing
                            End If
                            ' The G RET quantity is the sum of the three credit quantities, and
                            ' net is primary minus G RET. For example, primary 14 with 2, 1 and 0
                            ' credited gives G RET 3 and net 11. Amounts work the same way: 700.00
                            ' minus 100.00, 50.00 and 0.00 gives 550.00.
                            RECCNT5 = Val(Crcqty) + Val(Crcqty1) + Val(Creqty)
                            Xamt = Val(CrcAmt) + Val(CrcAmt1) + Val(CreAmt)
                            Qamt = Val(Bcqty) - Val(RECCNT5)
                            Nrsamt = Val(BCamt) - Val(Xamt)
                            ' Each quantity is written to its cell and then read back with Val
                            ' into the row accumulator, so the total columns add exactly what is
                            ' displayed. The matching amount goes into both the district array and
                            ' the all-district array at month index i.
                            .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Bcqty)
                            R1Qty = Val(R1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                            G1(i) = Val(G1(i)) + Val(BCamt)
                            SaleAmt(i) = Val(SaleAmt(i)) + Val(BCamt)
                            bcol = bcol + 1
                            .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Crcqty)
                            T1Qty = Val(T1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                            SRetA(i) = Val(SRetA(i)) + Val(CrcAmt)
                            Cramt11(i) = Val(Cramt11(i)) + Val(CrcAmt)
                            bcol = bcol + 1
                            .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Crcqty1)
                            B1Qty = Val(B1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                            BAMT1(i) = Val(BAMT1(i)) + Val(CrcAmt1)
                            CRAmt1211(i) = Val(CRAmt1211(i)) + Val(CrcAmt1)
                            bcol = bcol + 1
                            .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Creqty)
                            E1Qty = Val(E1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                            CREamt111(i) = Val(CREamt111(i)) + Val(CreAmt)
                            ExpAmt11(i) = Val(ExpAmt11(i)) + Val(CreAmt)
                            bcol = bcol + 1
                            .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, RECCNT5)
                            f1Qty = Val(f1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                            GAmt111(i) = Val(GAmt111(i)) + Val(Xamt)
                            GRetAmt11(i) = Val(GRetAmt11(i)) + Val(Xamt)
                            bcol = bcol + 1
                            .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Qamt)
                            Y1Qty = Val(Y1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                            g2(i) = Val(g2(i)) + Val(Nrsamt)
                            Amt(i) = Val(Amt(i)) + Val(Nrsamt)
                            bcol = bcol + 1

                        Next
                        ' After the month loop, bcol points at the first total column. With three
                        ' months that is column 19, where the six row totals are written.
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, R1Qty)
                        bcol = bcol + 1
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, T1Qty)
                        bcol = bcol + 1
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, B1Qty)
                        bcol = bcol + 1
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, E1Qty)
                        bcol = bcol + 1
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, f1Qty)
                        bcol = bcol + 1
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Y1Qty)
                        bcol = bcol + 1

                        Reccnt = Reccnt + 1
                        datcombo1.MoveNext()
                    Loop
                End If
                If IsNothing(datcombo1) = False Then
                    If datcombo1.State = 1 Then
                        datcombo1.Close()
                    End If
                    datcombo1 = Nothing
                End If
                ' Amounts are collected even when Qtyvalue is False, but they appear only in the
                ' total rows written here. A district gets its TOTAL (AMT) row only when it has
                ' more than one product row.
                If Qtyvalue = True Then
                    If Val(Reccnt) > 1 Then
                        rowcnt = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rowcnt + 1
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, 0, "TOTAL (AMT)")
                        bcol = 1
                        R1Qty = 0
                        T1Qty = 0
                        B1Qty = 0
                        E1Qty = 0
                        f1Qty = 0
                        Y1Qty = 0
                        For i = LBound(P_GMonth) To UBound(P_GMonth)
                            ' Each month's district amount is shown with two decimals. The
                            ' displayed text is read back into the accumulators to build the six
                            ' amount total columns at the end of the row.
                            .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Format(Val(SaleAmt(i)), "########0.00"))
                            R1Qty = Val(R1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                            bcol = bcol + 1
                            .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Format(Val(Cramt11(i)), "########0.00"))
                            T1Qty = Val(T1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                            bcol = bcol + 1
                            .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Format(Val(CRAmt1211(i)), "########0.00"))
                            B1Qty = Val(B1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                            bcol = bcol + 1
                            .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Format(Val(ExpAmt11(i)), "########0.00"))
                            E1Qty = Val(E1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                            bcol = bcol + 1
                            .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Format(Val(GRetAmt11(i)), "########0.00"))
                            f1Qty = Val(f1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                            bcol = bcol + 1
                            .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Format(Val(Amt(i)), "########0.00"))
                            Y1Qty = Val(Y1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                            bcol = bcol + 1
                        Next
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, R1Qty)
                        bcol = bcol + 1
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, T1Qty)
                        bcol = bcol + 1
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, B1Qty)
                        bcol = bcol + 1
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, E1Qty)
                        bcol = bcol + 1
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, f1Qty)
                        bcol = bcol + 1
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Y1Qty)
                        bcol = bcol + 1

                    End If
                End If

                If Val(Reccnt) > 0 Then
                    rowcnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rowcnt
                End If


                ' Moving to the next district. The all-district arrays keep growing across
                ' iterations, and the per-district arrays are cleared at the top of the loop.
                datmain.MoveNext()
            Loop
            ' The district recordset is released once every district has been processed.
            If IsNothing(datmain) = False Then
                If datmain.State = 1 Then
                    datmain.Close()
                End If
                datmain = Nothing
            End If


            ' The grand total row needs Qtyvalue and more than one district with product rows. It
            ' reads the all-district arrays in the same six-column order as the district total
            ' rows.
            If Qtyvalue = True Then

                If Val(Reccnt1) > 1 Then
                    rowcnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rowcnt + 1
                    .MSHFlexGrid1.set_TextMatrix(rowcnt, 0, "GRAND TOTAL (AMT)")

                    bcol = 1
                    R1Qty = 0
                    T1Qty = 0
                    B1Qty = 0
                    E1Qty = 0
                    f1Qty = 0
                    Y1Qty = 0
                    For i = LBound(P_GMonth) To UBound(P_GMonth)
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Format(Val(G1(i)), "########0.00"))
                        R1Qty = Val(R1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                        bcol = bcol + 1
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Format(Val(SRetA(i)), "########0.00"))
                        T1Qty = Val(T1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                        bcol = bcol + 1
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Format(Val(BAMT1(i)), "########0.00"))
                        B1Qty = Val(B1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                        bcol = bcol + 1
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Format(Val(CREamt111(i)), "########0.00"))
                        E1Qty = Val(E1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                        bcol = bcol + 1
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Format(Val(GAmt111(i)), "########0.00"))
                        f1Qty = Val(f1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                        bcol = bcol + 1
                        .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Format(Val(g2(i)), "########0.00"))
                        Y1Qty = Val(Y1Qty) + Val(.MSHFlexGrid1.get_TextMatrix(rowcnt, bcol))
                        bcol = bcol + 1
                    Next
                    .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, R1Qty)
                    bcol = bcol + 1
                    .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, T1Qty)
                    bcol = bcol + 1
                    .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, B1Qty)
                    bcol = bcol + 1
                    .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, E1Qty)
                    bcol = bcol + 1
                    .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, f1Qty)
                    bcol = bcol + 1
                    .MSHFlexGrid1.set_TextMatrix(rowcnt, bcol, Y1Qty)
                    bcol = bcol + 1

                End If
            End If
            mstrConn.Close()
            ' One more row is appended before the header row is fixed. The current cell is then
            ' placed on the first data cell.
            rowcnt = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = rowcnt + 1

            If .MSHFlexGrid1.Rows > 1 Then
                .MSHFlexGrid1.FixedRows = 1
            Else
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.FixedRows = 1
            End If
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1
            ' The run is logged with the form title and up to 200 characters of the caption. The
            ' progress window opened through ind is then closed.
            Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
            pmsCloseProcess(ind)
        End With

        mstrConn.Close()
        ' All references to the ADO objects are dropped, and a collection is forced so those
        ' objects are released at this point.
        datmain = Nothing
        datT = Nothing
        datcombo1 = Nothing
        GC.Collect()


    End Sub

    ''' <summary>
    ''' Splits the value on commas, trims spaces and surrounding single quotes from each piece, and
    ''' converts it with Val using invariant digits. Any text therefore turns into a number. For
    ''' example, "12, '7',x" gives "12,7,0". Empty pieces are skipped, and an empty input returns an
    ''' empty string.
    ''' </summary>
    Private Function NumberInList(ByVal values As Object) As String
        Dim parts As New System.Collections.Generic.List(Of String)
        For Each item As String In (values & "").ToString().Split(","c)
            Dim token As String = item.Trim().Trim("'"c).Trim()
            If token <> "" Then parts.Add(Val(token).ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", parts.ToArray())
    End Function

    ''' <summary>
    ''' Splits on commas and trims each piece. A piece wrapped in single quotes has one pair removed
    ''' and its doubled quotes undoubled, and it is then re-wrapped with every quote doubled again.
    ''' For example, "'Jan 24', Feb 24" gives "'Jan 24','Feb 24'". Empty pieces are dropped, and a
    ''' comma inside a label splits it into two.
    ''' </summary>
    Private Function TextInList(ByVal values As String) As String
        Dim parts As New System.Collections.Generic.List(Of String)
        For Each item As String In (values & "").Split(","c)
            Dim token As String = item.Trim()
            If token.Length >= 2 AndAlso token.StartsWith("'") AndAlso token.EndsWith("'") Then
                token = token.Substring(1, token.Length - 2).Replace("''", "'")
            End If
            If token <> "" Then parts.Add("'" & token.Replace("'", "''") & "'")
        Next
        Return String.Join(",", parts.ToArray())
    End Function


End Class
