Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Fills MSHFlexGrid1 on myform with a district-by-product table. Each district in P_TPROD1
    ''' gets a yellow heading row, then one row per product. For every month in P_GMonth, a product
    ''' row holds a primary quantity, a net quantity after credits, and a secondary quantity after
    ''' stock movement, followed by row totals and an achievement percentage. P_RTYPE picks the
    ''' primary source: 1 sales, 2 transfers out, 3 both. When Qtyvalue is True, amount total rows
    ''' are added per district and overall. P_Pmnth must hold the same months as quoted 'MMM yy'
    ''' text for SQL IN lists.
    ''' </summary>
    Public Sub SK_P4rimarySecSaleHQRWise(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal stype As Object, ByVal Qtyvalue As Boolean, ByVal P_Pmnth As String, ByVal P_GMonth() As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any statement that raises an error is skipped and the next one runs, so a failed query
        ' or grid call does not stop the report; a variable whose assignment failed keeps its
        ' earlier value.
        On Error Resume Next
        Dim eRec As clsPmsErrorLog = New clsPmsErrorLog
        Dim cn As ADODB.Connection
        ' This one connection serves every query in the report and is closed at the end, or
        ' earlier if the progress check stops the run.
        cn = New ADODB.Connection
        cn.Open(constring)
        ' Emptying the grid first drops every row and column from a previous run before the layout
        ' is rebuilt below.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 0


        Dim iCol, iRow As Integer
        Dim pCode, pstr, pstr2 As String
        Dim ival, iCnt, cCnt As Integer
        Dim s As Integer
        Dim i As Object
        Dim pr, sy, net, ach As Double
        Dim iMcnt, nCnt As Integer
        ' Quantities are kept as Double, while the matching amounts (sval and sVal1 to sVal5) are
        ' kept as text with two decimals and turned back into numbers with Val wherever they are
        ' added or subtracted.
        Dim nSales, nSale1, nSale2, nSale3, nSale4, nSale5, netSVal As Double
        Dim sval, sVal1, sVal2, sVal3, sVal4, sVal5 As String

        Dim mRs As ADODB.Recordset
        Dim mRs1 As ADODB.Recordset
        Dim mRs2 As ADODB.Recordset
        mRs = New ADODB.Recordset
        mRs1 = New ADODB.Recordset
        mRs2 = New ADODB.Recordset

        ' A letterformat other than 0 keeps the form hidden while the grid is filled.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' The heading shows the range as dd/MM/yy; the same text is reused as the progress detail
        ' and, cut to 200 characters, in the user log.
        myform.Label3.Text = "HQtr WISE PRY/SEC SALE FROM : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")

        myform.Text = "HQtr WISE PRY/SEC SALE"

        With myform
            .MSHFlexGrid1.Clear()
            ' Row 0 becomes the header and row 1 stays blank, so the first district heading is
            ' appended at row 2.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.Cols = 1
            .MSHFlexGrid1.TextMatrix(0, 0) = "HQtr / PRODUCT NAME"
            .MSHFlexGrid1.ColWidth(0) = 3500
            .MSHFlexGrid1.ColAlignment(0) = 1
            .MSHFlexGrid1.ColAlignmentFixed(0) = 1

            ' Each month adds three columns in the order primary, net, secondary; with three
            ' months the grid has 10 columns here and 14 after the four total columns below, and
            ' the fill loop relies on this order when it steps iCol by one per value.
            For s = LBound(P_GMonth) To UBound(P_GMonth) Step 1
                iCol = .MSHFlexGrid1.Cols
                .MSHFlexGrid1.Cols = .MSHFlexGrid1.Cols + 3
                .MSHFlexGrid1.TextMatrix(0, iCol) = "PRIMARY(" & UCase(P_GMonth(s)) & ")"
                .MSHFlexGrid1.ColWidth(iCol) = 1900
                .MSHFlexGrid1.ColAlignmentFixed(iCol) = 7
                .MSHFlexGrid1.ColAlignment(iCol) = 7

                .MSHFlexGrid1.TextMatrix(0, iCol + 1) = "NET SALE"
                .MSHFlexGrid1.ColWidth(iCol + 1) = 1600
                .MSHFlexGrid1.ColAlignmentFixed(iCol + 1) = 7
                .MSHFlexGrid1.ColAlignment(iCol + 1) = 7

                .MSHFlexGrid1.TextMatrix(0, iCol + 2) = "SEC SALE"
                .MSHFlexGrid1.ColWidth(iCol + 2) = 1600
                .MSHFlexGrid1.ColAlignmentFixed(iCol + 2) = 7
                .MSHFlexGrid1.ColAlignment(iCol + 2) = 7
            Next s

            ' The four trailing columns hold each row's totals across all months and the
            ' achievement percentage.
            iCol = .MSHFlexGrid1.Cols
            .MSHFlexGrid1.Cols = .MSHFlexGrid1.Cols + 4
            .MSHFlexGrid1.TextMatrix(0, iCol) = "PRIMARY(T)"
            .MSHFlexGrid1.ColWidth(iCol) = 1500
            .MSHFlexGrid1.ColAlignmentFixed(iCol) = 7
            .MSHFlexGrid1.ColAlignment(iCol) = 7

            .MSHFlexGrid1.TextMatrix(0, iCol + 1) = "NET SALE(T)"
            .MSHFlexGrid1.ColWidth(iCol + 1) = 1500
            .MSHFlexGrid1.ColAlignmentFixed(iCol + 1) = 7
            .MSHFlexGrid1.ColAlignment(iCol + 1) = 7

            .MSHFlexGrid1.TextMatrix(0, iCol + 2) = "SEC SALE(T)"
            .MSHFlexGrid1.ColWidth(iCol + 2) = 1500
            .MSHFlexGrid1.ColAlignmentFixed(iCol + 2) = 7
            .MSHFlexGrid1.ColAlignment(iCol + 2) = 7

            .MSHFlexGrid1.TextMatrix(0, iCol + 3) = "AVERAGE ACH"
            .MSHFlexGrid1.ColWidth(iCol + 3) = 1500
            .MSHFlexGrid1.ColAlignmentFixed(iCol + 3) = 7
            .MSHFlexGrid1.ColAlignment(iCol + 3) = 7


            ' These six accumulators are indexed by month position; the G arrays run over all
            ' districts for the grand total, while the A arrays are reset per district. By what
            ' the fill loop stores, m_NetG and m_NetA gather primary amounts, m_PrybG and m_prya
            ' net amounts, and m_SycG and m_supa secondary amounts.
            Dim m_PrybG(), m_SycG(), m_NetG() As Object
            Dim m_prya() As Object
            Dim m_supa() As Object
            Dim m_NetA() As Object
            Dim iBound As Long
            ' With more than one month a spare slot is added: three months (UBound 2) give iBound
            ' 3, so indexes 0 to 3, while a single month (UBound 0) gives one slot.
            If UBound(P_GMonth) > 0 Then
                iBound = UBound(P_GMonth) + 1
            Else
                iBound = UBound(P_GMonth)
            End If

            ReDim m_PrybG(iBound), m_SycG(iBound), m_NetG(iBound), m_prya(iBound), m_supa(iBound), m_NetA(iBound)

            For i = 0 To iBound Step 1
                m_PrybG(i) = 0
                m_SycG(i) = 0
                m_NetG(i) = 0
                m_prya(i) = 0
                m_supa(i) = 0
                m_NetA(i) = 0
            Next i

            Dim pStr3, pval As String
            Dim curDist As Integer
            ' P_TPROD1 is placed as-is inside the IN list, so it must be a comma-separated list of
            ' district numbers; districts come back sorted by name, which sets the block order in
            ' the grid.
            pstr3 = "Select * From District Where DistrictnO IN (" & P_TPROD1 & ") ORDER BY DISTRICTNAME"
            mRs = Nothing
            mRs = New ADODB.Recordset
            ' A static cursor is opened so AbsolutePosition and RecordCount report real values.
            mRs.Open(pstr3, cn, ADODB.CursorTypeEnum.adOpenStatic)
            While mRs.EOF = False
                ' The first district (position 1) opens the progress display and keeps its handle
                ' in ival. Each later district polls it, and a True result stops the report at
                ' once, closing the district recordset and the connection and leaving the grid
                ' with the rows built so far.
                cCnt = mRs.AbsolutePosition
                iCnt = cCnt
                Dim pdetStr As String
                pdetStr = "HQtr WISE PRY/SEC SALE FROM : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
                If Val(iCnt) = 1 Then
                    ival = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", pdetStr)
                Else
                    If SK_ModGlobal.pmsProcessStatus(ival, "") Then
                        If mRs.State = 1 Then mRs.Close()
                        cn.Close()
                        Exit Sub
                    End If
                End If

                pval = "Gathering Information....."
                Dim f1 As Integer
                f1 = 0

                ' The per-district amount accumulators restart at zero so each district's total
                ' row covers only its own products.
                For i = LBound(P_GMonth) To UBound(P_GMonth) Step 1
                    m_prya(i) = 0
                    m_supa(i) = 0
                    m_NetA(i) = 0
                Next i

                mRs1 = Nothing
                mRs1 = New ADODB.Recordset
                ' The district number is looked up again as the single bound value; curDist falls
                ' back to 0 when the stored number is Null.
                mRs1 = AsmOpenStaticRecordset(cn, "Select * From District Where Districtno = ?", New List(Of Object) From {Val(mRs.Fields("districtno").Value & "")})
                If Not IsDBNull(mRs1.Fields("Districtno").Value) Then
                    curDist = mRs1.Fields("Districtno").Value
                Else
                    curDist = 0
                End If
                If Not IsNothing(mRs1) Then
                    If mRs1.State = 1 Then mRs1.Close()
                    mRs1 = Nothing
                End If

                ' Each of these queries lists distinct products that have at least one line for a
                ' party of this district in any requested month; the lists from sales, transfers
                ' out, credits and stock counts are unioned below.
                pstr = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno1 " & _
                "From Sale,Saledetail,Product,Party " & _
                "Where Sale.Invno = Saledetail.Invno And Saledetail.Pno1 = Product.Pno1 And Sale.Pcode = Party.Pcode And Val(Party.Partydistrict) = '" & curDist & "' And " & _
                " Format(Sale.Invdate,'MMM yy') In (" & P_Pmnth & ")"
                pstr2 = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno1 " & _
                "From Sale,Saledetail,Product,Party " & _
                "Where Sale.Invno = Saledetail.Invno And Saledetail.Pno1 = Product.Pno1 And Sale.Pcode = Party.Pcode And Val(Party.Partydistrict) = '" & curDist & "' And " & _
                " Format(Sale.Invdate,'MMM yy') In (" & P_Pmnth & ")"
                pstr3 = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno1 " & _
                "From Transferout,Transferoutdetail,Product,Party " & _
                "Where Transferout.Invno = Transferoutdetail.Invno And Transferoutdetail.Pno1 = Product.Pno1 And Transferout.Pcode = Party.Pcode And Val(Party.Partydistrict) = '" & curDist & "' And " & _
                "Format(Transferout.Invdate,'MMM yy') In (" & P_Pmnth & ")"
                Dim pStr4 As String
                pStr4 = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno1 " & _
                  "From Transferout,Transferoutdetail,Product,Party " & _
                  "Where Transferout.Invno = Transferoutdetail.Invno And Transferoutdetail.Pno1 = Product.Pno1 And Transferout.Pcode = Party.Pcode And Val(Party.Partydistrict) = '" & curDist & "' And " & _
                  "Format(Transferout.Invdate,'MMM yy') In (" & P_Pmnth & ")"

                Dim sale1, sale2 As String
                sale1 = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno1 " & _
                 "From Credit,Creditdetail,Product,Party " & _
                 "Where Credit.Creditno = Creditdetail.Creditno And Creditdetail.Pno1 = Product.Pno1 And Credit.Pcode = Party.Pcode And Val(Party.Partydistrict) = '" & curDist & "' And " & _
                 "Format(Credit.Creditdate,'MMM yy') In (" & P_Pmnth & ")"
                sale2 = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno1 " & _
                  "From Credit,Creditdetail,Product,Party " & _
                  "Where Credit.Creditno = Creditdetail.Creditno And Creditdetail.Pno1 = Product.Pno1 And Credit.Pcode = Party.Pcode And Val(Party.Partydistrict) = '" & curDist & "' And " & _
                  "Format(Credit.Creditdate,'MMM yy') In (" & P_Pmnth & ")"

                Dim sam1, sam2 As String
                sam1 = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno1 " & _
                 "From Inventory,Inventorydetail,Product,Party " & _
                 "Where Inventory.Inventoryno = Inventorydetail.Inventoryno And Inventorydetail.Pno = Product.Pno1 And Inventory.Pcode = Party.Pcode And Val(Party.Partydistrict) = '" & curDist & "' And " & _
                 "Format(Inventory.dateofinventory,'MMM yy') In (" & P_Pmnth & ")"
                sam2 = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno1 " & _
                     "From Inventory,Inventorydetail,Product,Party " & _
                     "Where Inventory.Inventoryno = Inventorydetail.Inventoryno And Inventorydetail.Pno = Product.Pno1 And Inventory.Pcode = Party.Pcode And Val(Party.Partydistrict) = '" & curDist & "' And " & _
                     "Format(Inventory.dateofinventory,'MMM yy') In (" & P_Pmnth & ")"

                Dim strprod As String
                ' Sales queries are joined for type 1, transfer-out queries for type 2 and both
                ' for type 3. Credit and stock-count products are always included, so a product
                ' with only returns or stock still gets a row. UNION drops repeats, so each
                ' product appears once, ordered by name.
                If P_RTYPE = 1 Then
                    strprod = pstr + " Union " + pstr2 + " Union " + sale1 + " Union " + sale2 + " Union " + sam1 + " Union " + sam2 + " Order By Product"
                ElseIf P_RTYPE = 2 Then
                    strprod = pstr3 + " Union " + pstr4 + " Union " + sale1 + " Union " + sale2 + " Union " + sam1 + " Union " + sam2 + " Order By Product"
                ElseIf P_RTYPE = 3 Then
                    strprod = pstr + " Union " + pstr2 + " Union " + pstr3 + " Union " + pstr4 + " Union " + sale1 + " Union " + sale2 + " Union " + sam1 + " Union " + sam2 + " Order By Product"
                End If

                mRs2 = Nothing
                mRs2 = New ADODB.Recordset
                mRs2.Open(strprod, cn, ADODB.CursorTypeEnum.adOpenStatic)

                ' RecordCount from the static cursor decides whether the district gets a heading
                ' at all; a district with no products adds no rows and is not counted in nCnt.
                iMcnt = mRs2.RecordCount

                If iMcnt > 0 Then
                    ' nCnt counts the districts that produced rows; the grand total row needs more
                    ' than one.
                    nCnt += 1
                    f1 = 0
                    iRow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = iRow + 1
                    myform.MSHFlexGrid1.TextMatrix(iRow, 0) = mRs.Fields("districtname").Value
                    ' CellBackColor applies to the current cell, so Row and Col are set first to
                    ' colour only the district name cell.
                    myform.MSHFlexGrid1.Row = iRow
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    While mRs2.EOF = False
                        ' Each product gets a new row; iCol restarts at 1, and pr, sy and net
                        ' restart at zero so the trailing totals cover this product only.
                        iRow = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = iRow + 1
                        myform.MSHFlexGrid1.TextMatrix(iRow, 0) = mRs2.Fields("Product").Value
                        ' The product number is kept as pCode and compared with Val of each detail
                        ' table's product column in the monthly queries.
                        pCode = mRs2.Fields("Pno1").Value
                        iCol = 1

                        pr = 0
                        sy = 0
                        net = 0

                        For s = LBound(P_GMonth) To UBound(P_GMonth) Step 1
                            ' Type 1 reads sale lines and type 2 transfer-out lines. In both, the
                            ' amount is the sum of quantity times rate less discount, and Null
                            ' sums (no lines in the month) become 0 and "0.00".
                            If P_RTYPE = 1 Then
                                mRs1 = Nothing
                                mRs1 = New ADODB.Recordset
                                mRs1.Open("Select Sum(Saledetail.quantity) As Qty, Sum(Saledetail.quantity * Saledetail.rate - Saledetail.Discount) As Amount " & _
                                "From Sale,Saledetail,Party " & _
                                "Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And  Val(Party.Partydistrict) = '" & curDist & "' And " & _
                                "Val(Saledetail.Pno1) = '" & pCode & "' And " & _
                                "Format(Sale.Invdate,'MMM yy') = '" & P_GMonth(s) & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
                                If Not IsDBNull(mRs1.Fields("Qty").Value) Then
                                    nSales = mRs1.Fields("Qty").Value
                                Else
                                    nSales = 0
                                End If
                                If Not IsDBNull(mRs1.Fields("Amount").Value) Then
                                    sval = Format(mRs1.Fields("Amount").Value, "########0.00")
                                Else
                                    sval = "0.00"
                                End If
                                If Not IsNothing(mRs1) Then
                                    If mRs1.State = 1 Then mRs1.Close()
                                    mRs1 = Nothing
                                End If

                            ElseIf P_RTYPE = 2 Then
                                mRs1 = Nothing
                                mRs1 = New ADODB.Recordset
                                mRs1.Open("Select Sum(Transferoutdetail.quantity) As Qty, Sum(Transferoutdetail.quantity * Transferoutdetail.rate - Transferoutdetail.Discount) As Amount " & _
                               "From Transferout,Transferoutdetail,Party " & _
                               "Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And  Val(Party.Partydistrict) = '" & curDist & "' And " & _
                               "Val(Transferoutdetail.Pno1) = '" & pCode & "' And " & _
                               "Format(Transferout.Invdate,'MMM yy') = '" & P_GMonth(s) & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
                                If Not IsDBNull(mRs1.Fields("Qty").Value) Then
                                    nSales = mRs1.Fields("Qty").Value
                                Else
                                    nSales = 0
                                End If
                                If Not IsDBNull(mRs1.Fields("Amount").Value) Then
                                    sval = Format(mRs1.Fields("Amount").Value, "########0.00")
                                Else
                                    sval = "0.00"
                                End If
                                If Not IsNothing(mRs1) Then
                                    If mRs1.State = 1 Then mRs1.Close()
                                    mRs1 = Nothing
                                End If

                            ElseIf P_RTYPE = 3 Then
                                ' Type 3 runs both queries and adds them: 40 sold plus 10
                                ' transferred gives a primary quantity of 50, and the amounts add
                                ' the same way.
                                mRs1 = Nothing
                                mRs1 = New ADODB.Recordset
                                mRs1.Open("Select Sum(Saledetail.quantity) As Qty, Sum(Saledetail.quantity * Saledetail.rate - Saledetail.Discount) As Amount " & _
                                "From Sale,Saledetail,Party " & _
                                "Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And  Val(Party.Partydistrict) = '" & curDist & "' And " & _
                                "Val(Saledetail.Pno1) = '" & pCode & "' And " & _
                                "Format(Sale.Invdate,'MMM yy') = '" & P_GMonth(s) & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
                                If Not IsDBNull(mRs1.Fields("Qty").Value) Then
                                    nSale1 = mRs1.Fields("Qty").Value
                                Else
                                    nSale1 = 0
                                End If
                                If Not IsDBNull(mRs1.Fields("Amount").Value) Then
                                    sVal1 = Format(mRs1.Fields("Amount").Value, "########0.00")
                                Else
                                    sVal1 = "0.00"
                                End If
                                If Not IsNothing(mRs1) Then
                                    If mRs1.State = 1 Then mRs1.Close()
                                    mRs1 = Nothing
                                End If

                                mRs1 = Nothing
                                mRs1 = New ADODB.Recordset
                                mRs1.Open("Select Sum(Transferoutdetail.quantity) As Qty, Sum(Transferoutdetail.quantity * Transferoutdetail.rate - Transferoutdetail.Discount) As Amount " & _
                                "From Transferout,Transferoutdetail,Party " & _
                                "Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And  Val(Party.Partydistrict) = '" & curDist & "' And " & _
                                "Val(Transferoutdetail.Pno1) = '" & pCode & "' And " & _
                                "Format(Transferout.Invdate,'MMM yy') = '" & P_GMonth(s) & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
                                If Not IsDBNull(mRs1.Fields("Qty").Value) Then
                                    nSale2 = mRs1.Fields("Qty").Value
                                Else
                                    nSale2 = 0
                                End If
                                If Not IsDBNull(mRs1.Fields("Amount").Value) Then
                                    sVal2 = Format(mRs1.Fields("Amount").Value, "########0.00")
                                Else
                                    sVal2 = "0.00"
                                End If
                                mRs1.Close()

                                nSales = Val(nSale1) + Val(nSale2)
                                sval = Val(sVal1) + Val(sVal2)
                            End If

                            ' The primary quantity goes into the month's first column. pr is
                            ' summed by reading that cell back, and the amount is added to both
                            ' the grand and the district primary accumulators.
                            myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = nSales
                            pr = Val(pr) + Val(myform.MSHFlexGrid1.TextMatrix(iRow, iCol))
                            m_NetG(s) = Val(m_NetG(s)) + Val(sval)
                            m_NetA(s) = Val(m_NetA(s)) + Val(sval)

                            iCol = iCol + 1
                            Dim teStr As String
                            Dim rtStr As Double
                            ' Credit lines with status P are left out of the returns.
                            teStr = "P"

                            mRs1 = Nothing
                            mRs1 = New ADODB.Recordset
                            ' The credit amount is Amount less Discount, summed over the month's
                            ' credit lines for this product and district.
                            mRs1.Open("Select Sum(Creditdetail.Quantity) As Qty ,Sum(Creditdetail.Amount - Creditdetail.Discount) As Amount " & _
                            "From Credit,Creditdetail,Party " & _
                            "Where Credit.Creditno = Creditdetail.Creditno And Credit.Pcode = Party.Pcode And  Val(Party.Partydistrict) = '" & curDist & "' And " & _
                            "Val(Creditdetail.Pno1) = '" & pCode & "' And Creditdetail.Status <> '" & teStr & "' And " & _
                            "Format(Credit.Creditdate,'MMM yy') = '" & P_GMonth(s) & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
                            If Not IsDBNull(mRs1.Fields("Qty").Value) Then
                                nSale3 = mRs1.Fields("Qty").Value
                            Else
                                nSale3 = 0
                            End If
                            If Not IsDBNull(mRs1.Fields("Amount").Value) Then
                                sVal3 = Format(mRs1.Fields("Amount").Value, "########0.00")
                            Else
                                sVal3 = "0.00"
                            End If
                            If Not IsNothing(mRs1) Then
                                If mRs1.State = 1 Then mRs1.Close()
                                mRs1 = Nothing
                            End If

                            ' Opening stock is the count dated in the month before, closing stock the count dated in this month.
                            Dim invSql As String = "Select Sum(Inventorydetail.Quantity) As Qty, Sum(Inventorydetail.Quantity * Inventorydetail.Rate) As Amount " & _
                            "From Inventory,Inventorydetail,Party " & _
                            "Where Inventory.Inventoryno = Inventorydetail.Inventoryno And Inventory.Pcode = Party.Pcode And Val(Party.Partydistrict) = ? And " & _
                            "Val(Inventorydetail.Pno) = ? And "
                            ' The three bound values fill the two placeholders in invSql and the
                            ' month placeholder appended here, in that order.
                            mRs1 = AsmOpenStaticRecordset(cn, invSql & "Format(DateAdd('m', 1, Inventory.dateofinventory),'MMM yy') = ?", New List(Of Object) From {CDbl(curDist), Val(pCode), P_GMonth(s) & ""})
                            ' Concatenating with an empty string turns a Null sum into empty text,
                            ' so Val gives 0 when no stock count matches; the opening quantity
                            ' lands in nSale4 and its value in sVal4.
                            nSale4 = Val(mRs1.Fields("Qty").Value & "")
                            sVal4 = Format(Val(mRs1.Fields("Amount").Value & ""), "########0.00")
                            mRs1.Close()
                            mRs1 = AsmOpenStaticRecordset(cn, invSql & "Format(Inventory.dateofinventory,'MMM yy') = ?", New List(Of Object) From {CDbl(curDist), Val(pCode), P_GMonth(s) & ""})
                            nSale5 = Val(mRs1.Fields("Qty").Value & "")
                            sVal5 = Format(Val(mRs1.Fields("Amount").Value & ""), "########0.00")
                            mRs1.Close()

                            Dim Secval, netval As Double
                            ' The net quantity is primary less credited: 50 primary and 5 credited
                            ' give 45 in the NET SALE column, and the amount version goes to the
                            ' net accumulators.
                            netval = Val(nSales) - Val(nSale3)
                            Secval = Val(sval) - Val(sVal3)

                            myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = netval
                            sy = Val(sy) + Val(myform.MSHFlexGrid1.TextMatrix(iRow, iCol))
                            m_PrybG(s) = Val(m_PrybG(s)) + Val(Secval)
                            m_prya(s) = Val(m_prya(s)) + Val(Secval)
                            iCol = iCol + 1

                            ' The secondary quantity is opening stock plus net less closing stock:
                            ' opening 20, net 45 and closing 15 give 50 in the SEC SALE column.
                            ' The value version uses the stock amounts at quantity times rate.
                            rtStr = Val(nSale4) + Val(netval) - Val(nSale5)
                            netSVal = Val(sVal4) + Val(Secval) - Val(sVal5)
                            myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = rtStr
                            net = Val(net) + Val(myform.MSHFlexGrid1.TextMatrix(iRow, iCol))
                            m_SycG(s) = Val(m_SycG(s)) + Val(netSVal)
                            m_supa(s) = Val(m_supa(s)) + Val(netSVal)

                            iCol = iCol + 1
                        Next s
                        ' The trailing columns hold the product's quantity totals over all months:
                        ' primary, net, then secondary.
                        myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = pr
                        iCol = iCol + 1
                        myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = sy
                        iCol = iCol + 1
                        myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = net
                        iCol = iCol + 1
                        ' Achievement is secondary over net times 100, computed only when both are
                        ' positive: net 200 and secondary 150 give 75.00, while a zero or negative
                        ' total leaves 0.00.
                        ach = 0.0
                        If Val(sy) > 0 Then
                            If Val(net) > 0 Then
                                ach = Val(net) / Val(sy) * 100
                            End If
                        End If

                        myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = Format(ach, "########0.00")
                        ' f1 counts the products written for this district; the district total row
                        ' needs more than one.
                        f1 = f1 + 1
                        mRs2.MoveNext()
                    End While
                End If

                If Not IsNothing(mRs2) Then
                    If mRs2.State = 1 Then mRs2.Close()
                    mRs2 = Nothing
                End If


                ' The district total row appears only in amount mode and only with at least two
                ' products. It shows per-month amounts from the A arrays, whereas the product rows
                ' above show quantities.
                If Qtyvalue = True Then
                    If Val(f1) > 1 Then
                        iRow = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = iRow + 1
                        myform.MSHFlexGrid1.TextMatrix(iRow, 0) = "TOTAL (AMT)"
                        iCol = 1
                        pr = 0
                        sy = 0
                        net = 0
                        ' Three cells per month are written in the same order as the header:
                        ' primary, net and secondary amounts.
                        For s = LBound(P_GMonth) To UBound(P_GMonth) Step 1
                            myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = Format(Val(m_NetA(s)), "########0.00")
                            ' These totals are summed from the formatted cell text just written,
                            ' so they carry the two-decimal rounding.
                            pr = Val(pr) + Val(myform.MSHFlexGrid1.TextMatrix(iRow, iCol))
                            iCol = iCol + 1
                            myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = Format(Val(m_prya(s)), "########0.00")
                            sy = Val(sy) + Val(myform.MSHFlexGrid1.TextMatrix(iRow, iCol))
                            iCol = iCol + 1
                            myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = Format(Val(m_supa(s)), "########0.00")
                            net = Val(net) + Val(myform.MSHFlexGrid1.TextMatrix(iRow, iCol))
                            iCol = iCol + 1
                        Next s
                        myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = pr
                        iCol = iCol + 1
                        myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = sy
                        iCol = iCol + 1
                        myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = net
                        iCol = iCol + 1
                        ach = 0.0
                        If Val(sy) > 0 Then
                            If Val(net) > 0 Then
                                ach = Val(net) / Val(sy) * 100
                            End If
                        End If
                        myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = Format(ach, "########0.00")
                    End If
                End If

                ' A blank row separates this district's block from the next one.
                If Val(f1) > 0 Then
                    iRow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = iRow + 1
                End If

                mRs.MoveNext()
            End While

            If Not IsNothing(mRs) Then
                If mRs.State = 1 Then mRs.Close()
                mRs = Nothing
            End If


            ' The grand total shows the G arrays, which kept adding across every district, and
            ' needs more than one district with products.
            If Qtyvalue = True Then

                If Val(nCnt) > 1 Then
                    iRow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = iRow + 1
                    myform.MSHFlexGrid1.TextMatrix(iRow, 0) = "GRAND TOTAL (AMT)"
                    iCol = 1
                    pr = 0
                    sy = 0
                    net = 0
                    For s = LBound(P_GMonth) To UBound(P_GMonth) Step 1
                        myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = Format(Val(m_NetG(s)), "########0.00")
                        pr = Val(pr) + Val(myform.MSHFlexGrid1.TextMatrix(iRow, iCol))
                        iCol = iCol + 1
                        myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = Format(Val(m_PrybG(s)), "########0.00")
                        sy = Val(sy) + Val(myform.MSHFlexGrid1.TextMatrix(iRow, iCol))
                        iCol = iCol + 1
                        myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = Format(Val(m_SycG(s)), "########0.00")
                        net = Val(net) + Val(myform.MSHFlexGrid1.TextMatrix(iRow, iCol))
                        iCol = iCol + 1
                    Next s
                    myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = pr
                    iCol = iCol + 1
                    myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = sy
                    iCol = iCol + 1
                    myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = net
                    iCol = iCol + 1
                    ach = 0.0
                    If Val(sy) > 0 Then
                        If Val(net) > 0 Then
                            ach = Val(net) / Val(sy) * 100
                        End If
                    End If
                    myform.MSHFlexGrid1.TextMatrix(iRow, iCol) = Format(ach, "########0.00")
                End If
            End If

            iRow = myform.MSHFlexGrid1.Rows

            myform.MSHFlexGrid1.Rows = iRow


            ' FixedRows is set to 1 only after making sure the grid has at least two rows, so a
            ' header row stays fixed even when no district produced data.
            If myform.MSHFlexGrid1.Rows > 1 Then
                myform.MSHFlexGrid1.FixedRows = 1
            Else
                myform.MSHFlexGrid1.Rows += 1
                myform.MSHFlexGrid1.FixedRows = 1
            End If

            ' The run is written to the user log with the form title and the first 200 characters
            ' of the heading, and then the progress display opened for the first district is
            ' closed.
            SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
            SK_ModGlobal.pmsCloseProcess(ival)
        End With

        ' The connection is closed and the recordset references are cleared before GC.Collect
        ' forces a full collection.
        cn.Close()
        mRs = Nothing
        mRs1 = Nothing
        mRs2 = Nothing
        GC.Collect()
    End Sub

End Class
