' Builds the HQtr-wise product report in the form's MSHFlexGrid, showing quantity and amount per
' selected district for each product over a date range. The data comes from sales, transfers out,
' or both, depending on P_RTYPE. It first resolves the ticked district numbers into names and
' codes, then sets up two grid columns per district. For each product it runs one aggregate query
' per district, marks the district with the highest quantity in a remarks column, and keeps
' running amount totals and best counts. Grand-total and per-district "BEST n" rows follow at the
' end. ToDistrictNoList cleans the incoming district list before it is placed in SQL.
Option Strict Off
Option Explicit On

Imports System.Math
Imports ADODB


Partial Public Class PmsMGTReportNet4


    Sub SK_HQRWiseGroupwiseProdSaleReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal p_p As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With Resume Next, any failing statement, such as a query error or an out-of-range array
        ' write, is skipped and the routine carries on, so a partly filled grid can result instead
        ' of an exception.
        On Error Resume Next
        ' The dates are later wrapped in # date literals inside the SQL text. Stripping any # the
        ' caller already added keeps them from doubling to ##.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")
        '-----------------------------------------------
        Dim Chk As Object, Enddt As Object, Midp As Object, DlrStr As String, I As Object
        Dim errlog As New clsPmsErrorLog
        '-----------------------------------------------
        Dim cn1 As ADODB.Connection
        Dim Proceed As Boolean
        Dim Z As Integer
        Dim Processid As Integer

        cn1 = New ADODB.Connection
        cn1.Open(constring)
        '--------------------------------------------------------
        Dim statusstr As String
        Dim lngcnt As Integer
        Dim districtdet As String
        Dim distid As Integer
        Dim districtnos As String
        Dim i1 As Integer
        '--------------------------------------------------------
        Dim sql1 As String, RcHK As New ADODB.Recordset
        Dim i2 As Integer
        '--------------------------------------------------------
        Dim mrowno As Integer
        Dim mdistrict() As Object
        Dim mdistrictcd() As Object
        Dim mrowcnt As Integer
        Dim Rstestsale As ADODB.Recordset
        Dim Rstestout As ADODB.Recordset
        Dim sql As String
        '-------------------------------------------------
        Dim i5 As Integer
        Dim UniqueProduct As String
        Dim RcHK1 As ADODB.Recordset
        Dim UniqueProductid As Integer
        '-------------------------------------------------
        Dim i6 As Integer, i7 As Integer
        Dim nRow As Integer, NCol As Integer
        Dim Strsalegroupwise As Object
        '-------------------------------------------------
        Dim EdDt As Object, a As Integer
        '-------------------------------------------------
        Dim DlrStr1 As Object
        '-------------------------------------------------
        Dim SQLstr As String
        Dim rs1 As ADODB.Recordset
        Dim a1 As String, rcnt As String
        '-----------------------------------
        Dim consaleorrec As Object
        Dim rcHK2 As New ADODB.Recordset
        Dim salerec As Integer
        Dim intcnt As Object, a2 As Integer
        Dim UniqueProductid1 As Integer
        Dim totqty As Integer
        '-----------------------------------
        Dim totamt As Double
        Dim bestprodname As String
        Dim bestqty As Integer
        Dim bestidx As Integer
        '-------------------------------------------
        Dim fdramt As Object(), fdqty As Object(), fdbestsale As Object()
        Dim rcHK3 As New ADODB.Recordset
        Dim totalsale As Integer
        Dim totalout As Object
        Dim totalsaleout As Object
        Dim amtsale As Double
        Dim qtysale As Double
        Dim amtout As Double
        Dim qtyout As Double
        Dim bestcount As Long()
        Dim finalcnt As Integer
        Dim vCurrTot As Object

        Dim grndamt As Object
        Dim ab1 As Object
        Dim ab2 As Object
        Dim grndqty As Object
        Dim ab3 As Object
        Dim ab4 As Object
        Dim ab5 As Object
        Dim bestnumber As Integer


        Dim letterstartrow As Integer
        Dim X1() As Object

        ' A nonzero letterformat runs the report on a hidden form. It also skips all progress
        ' handling in the district loop, so Processid stays at its default.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Label3.Text = "HQtr Wise Product Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "HQtr Wise Product Sale Report"
        With myform

            ' One slot per ticked district (indices 0 to p_p - 1); each column loop below runs over
            ' them.
            ReDim mdistrict(CInt(p_p) - 1)
            ReDim mdistrictcd(CInt(p_p))
            ReDim fdramt(CInt(p_p))
            ReDim bestcount(CInt(p_p))
            lngcnt = 0

            ' Districts are sorted by name, and that order fixes the left-to-right order of the
            ' district column pairs in the grid.
            sql1 = "Select DISTRICTNAME,DISTRICTNO From DISTRICT where DISTRICTNO in (" & ToDistrictNoList(P_TPROD1) & ") order By DISTRICTNAME"

            RcHK = Nothing
            RcHK = New ADODB.Recordset
            RcHK.Open(sql1, cn1, CursorTypeEnum.adOpenStatic)
            While Not RcHK.EOF
                If letterformat = 0 Then
                    ' AbsolutePosition is 1 on the first district, which opens the progress
                    ' window. On later districts, a True from pmsProcessStatus closes the
                    ' recordset and connection and leaves the routine early.
                    i1 = RcHK.AbsolutePosition
                    districtdet = i1
                    statusstr = "HQtr Wise Product Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(districtdet) = 1 Then
                        Processid = pmsSetProcess("Please Wait !!! Preparing Report.....", statusstr)
                    Else
                        If pmsProcessStatus(Processid, "") Then
                            RcHK.Close()
                            cn1.Close()
                            Exit Sub
                        End If
                    End If
                    DlrStr = "Gathering Information....."
                End If

                RcHK3 = Nothing
                RcHK3 = New ADODB.Recordset
                ' The district number is read again by matching the trimmed name, with embedded
                ' quotes doubled so the literal stays valid. When the lookup gives an empty value,
                ' distid keeps the number from the previous district.
                RcHK3.Open("Select * From District Where Ltrim(Rtrim(Districtname)) = '" & Replace(LTrim(RTrim(RcHK.Fields("districtname").Value)), "'", "''") & "'", cn1, CursorTypeEnum.adOpenStatic)
                If CStr(RcHK3.Fields("Districtno").Value) <> "" Then
                    distid = RcHK3.Fields("Districtno").Value
                End If
                RcHK3.Close()
                mdistrict(lngcnt) = RcHK.Fields("districtname").Value
                mdistrictcd(lngcnt) = distid
                lngcnt = lngcnt + 1
                ' Builds a comma list of the resolved district numbers, such as "3,7,12", for the
                ' IN clause of the product query.
                If districtnos = "" Then
                    districtnos = Val(distid)
                Else
                    districtnos = districtnos & "," & Val(distid)
                End If

                RcHK.MoveNext()
            End While
            If Not IsNothing(RcHK) Then
                If RcHK.State = 1 Then
                    RcHK.Close()
                End If
                RcHK = Nothing
            End If

            ' Resets the grid to one header row holding only the product column. Each later column
            ' is added by growing Cols by one or two.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(1)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT / HQtr")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            For I = LBound(mdistrict) To UBound(mdistrict)

                ' Each district takes two adjacent columns: quantity under the district name, then
                ' AMT. With two districts the layout is 0 product, 1–2 first district, 3–4 second
                ' district, 5 remarks. Alignment 7 right-aligns both cells and headers.
                NCol = .MSHFlexGrid1.get_Cols()
                .MSHFlexGrid1.set_Cols(NCol + 2)
                .MSHFlexGrid1.set_TextMatrix(0, NCol, mdistrict(I))
                .MSHFlexGrid1.set_ColWidth(NCol, 2000)
                .MSHFlexGrid1.set_ColAlignment(NCol, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(NCol, 7)
                .MSHFlexGrid1.set_TextMatrix(0, NCol + 1, "AMT")
                .MSHFlexGrid1.set_ColWidth(NCol + 1, 2000)
                .MSHFlexGrid1.set_ColAlignment(NCol + 1, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(NCol + 1, 7)
            Next I

            ' REMARKS is the last column, left-aligned (1), and receives the name of the
            ' top-selling district for each row.
            NCol = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(NCol + 1)
            .MSHFlexGrid1.set_TextMatrix(0, NCol, "REMARKS")
            .MSHFlexGrid1.set_ColWidth(NCol, 2000)
            .MSHFlexGrid1.set_ColAlignment(NCol, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(NCol, 1)

            ' Type 1 lists products sold, type 2 products transferred out, and type 3 the union of
            ' both. Each is limited to parties in the selected districts within the dates and
            ' sorted by group and then product name, which sets the row order.
            If P_RTYPE = 1 Then
                a1 = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno1, Product.Groupname As Groupname From Sale,Saledetail,Product,Party Where Sale.Invno = Saledetail.invno And Saledetail.Pno1 = Product.Pno1 And Sale.Pcode = Party.Pcode And Party.Partydistrict In (" & districtnos & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Product.Groupname,Product.Pname"

            ElseIf P_RTYPE = 2 Then
                a1 = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno1,Product.Groupname As Groupname From Transferout,Transferoutdetail,Product,Party Where Transferout.Invno = Transferoutdetail.invno And Transferoutdetail.Pno1 = Product.Pno1 And Transferout.Pcode = Party.Pcode And Party.Partydistrict In (" & districtnos & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Product.Groupname,Product.Pname"

            ElseIf P_RTYPE = 3 Then
                a1 = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno1, Product.Groupname As Groupname From Sale,Saledetail,Product,Party Where Sale.Invno = Saledetail.invno And Saledetail.Pno1 = Product.Pno1 And Sale.Pcode = Party.Pcode And Party.Partydistrict In (" & districtnos & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Union Select Distinct Product.Pname As Product,Product.Pno1 As Pno1,Product.Groupname As Groupname From Transferout,Transferoutdetail,Product,Party Where Transferout.Invno = Transferoutdetail.invno And Transferoutdetail.Pno1 = Product.Pno1 And Transferout.Pcode = Party.Pcode And Party.Partydistrict In (" & districtnos & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Groupname,Product"
            End If

            RcHK2 = Nothing
            RcHK2 = New ADODB.Recordset
            RcHK2.Open(a1, cn1, CursorTypeEnum.adOpenStatic)
            ' The static cursor gives a real RecordCount. A zero count skips the product loop, so
            ' no product rows are added.
            rcnt = RcHK2.RecordCount
            If rcnt > 0 Then
                While Not RcHK2.EOF

                    nRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = nRow + 1

                    ' The product number drives every per-district aggregate query for this row.
                    salerec = RcHK2.Fields("Pno1").Value
                    .MSHFlexGrid1.set_TextMatrix(nRow, 0, RcHK2.Fields("Product").Value)

                    ' a points at the quantity column of the current district and moves by two per
                    ' district. It starts at 1 because column 0 holds the product name.
                    a = 1
                    ' bestqty and bestprodname are reset for each product.
                    bestqty = 0
                    bestprodname = ""
                    For I = LBound(mdistrict) To UBound(mdistrict)
                        distid = mdistrictcd(I)
                        If P_RTYPE = 1 Then
                            RcHK3 = Nothing
                            RcHK3 = New ADODB.Recordset
                            ' Sums quantity and line value (Quantity * Rate - Discount) for this
                            ' product, district and date range. For example, qty 10 at rate 5 with
                            ' discount 2 gives an amount of 48. With no matching lines the sums
                            ' come back as NULL, which the checks below turn into zero.
                            RcHK3.Open("Select Sum(Saledetail.Quantity) As Qty , Sum(Saledetail.Quantity * Saledetail.Rate - Saledetail.Discount) As Amount From Sale,Saledetail,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Party.Partydistrict = (" & Val(distid) & ") And Saledetail.Pno1 = (" & Val(salerec) & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn1, CursorTypeEnum.adOpenStatic)

                            If Not IsDBNull(RcHK3.Fields("Qty").Value) Then
                                totqty = RcHK3.Fields("Qty").Value
                            Else
                                totqty = 0
                            End If

                            If Not IsDBNull(RcHK3.Fields("Amount").Value) Then
                                totamt = RcHK3.Fields("Amount").Value
                            Else
                                ' totamt is a Double, so the text "0.00" converts to 0.
                                totamt = "0.00"
                            End If
                            If Not IsNothing(RcHK3) Then
                                If RcHK3.State = 1 Then
                                    RcHK3.Close()
                                End If
                                RcHK3 = Nothing
                            End If
                        ElseIf P_RTYPE = 2 Then
                            RcHK3 = Nothing
                            RcHK3 = New ADODB.Recordset
                            ' Same aggregation as type 1, but over transfer-out documents.
                            RcHK3.Open("Select Sum(Transferoutdetail.Quantity) As Qty , Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate - Transferoutdetail.Discount) As Amount From Transferout,Transferoutdetail,Party Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And Party.Partydistrict = (" & Val(distid) & ") And Transferoutdetail.Pno1 = (" & Val(salerec) & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn1, CursorTypeEnum.adOpenStatic)

                            If Not IsDBNull(RcHK3.Fields("Qty").Value) Then
                                totqty = RcHK3.Fields("Qty").Value
                            Else
                                totqty = 0
                            End If

                            If Not IsDBNull(RcHK3.Fields("Amount").Value) Then
                                totamt = RcHK3.Fields("Amount").Value
                            Else
                                totamt = "0.00"
                            End If
                            If Not IsNothing(RcHK3) Then
                                If RcHK3.State = 1 Then
                                    RcHK3.Close()
                                End If
                                RcHK3 = Nothing
                            End If
                        ElseIf P_RTYPE = 3 Then
                            RcHK3 = Nothing
                            RcHK3 = New ADODB.Recordset
                            ' Type 3 runs both the sale and the transfer-out aggregate for the
                            ' same product and district, then adds them.
                            RcHK3.Open("Select Sum(Saledetail.Quantity) As Qty , Sum(Saledetail.Quantity * Saledetail.Rate - Saledetail.Discount) As Amount From Sale,Saledetail,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Party.Partydistrict = (" & Val(distid) & ") And Saledetail.Pno1 = (" & Val(salerec) & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn1, CursorTypeEnum.adOpenStatic)

                            If Not IsDBNull(RcHK3.Fields("Qty").Value) Then
                                qtysale = RcHK3.Fields("Qty").Value
                            Else
                                qtysale = 0
                            End If

                            If Not IsDBNull(RcHK3.Fields("Amount").Value) Then
                                amtsale = RcHK3.Fields("Amount").Value
                            Else
                                amtsale = "0.00"
                            End If
                            If Not IsNothing(RcHK3) Then
                                If RcHK3.State = 1 Then
                                    RcHK3.Close()
                                End If
                                RcHK3 = Nothing
                            End If
                            RcHK3 = Nothing
                            RcHK3 = New ADODB.Recordset
                            RcHK3.Open("Select Sum(Transferoutdetail.Quantity) As Qty , Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate - Transferoutdetail.Discount) As Amount From Transferout,Transferoutdetail,Party Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And Party.Partydistrict = (" & Val(distid) & ") And Transferoutdetail.Pno1 = (" & Val(salerec) & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn1, CursorTypeEnum.adOpenStatic)

                            If Not IsDBNull(RcHK3.Fields("Qty").Value) Then
                                qtyout = RcHK3.Fields("Qty").Value
                            Else
                                qtyout = 0
                            End If

                            If Not IsDBNull(RcHK3.Fields("Amount").Value) Then
                                amtout = RcHK3.Fields("Amount").Value
                            Else
                                amtout = "0.00"
                            End If
                            If Not IsNothing(RcHK3) Then
                                If RcHK3.State = 1 Then
                                    RcHK3.Close()
                                End If
                                RcHK3 = Nothing
                            End If

                            ' For example, 10 sold plus 4 transferred out gives 14 in the quantity
                            ' cell. Amounts add the same way.
                            totqty = Val(qtysale) + Val(qtyout)
                            totamt = Val(amtsale) + Val(amtout)
                        End If

                        ' Quantity goes in column a and the amount, formatted to two decimals, in
                        ' column a + 1.
                        .MSHFlexGrid1.set_TextMatrix(nRow, a, totqty)
                        .MSHFlexGrid1.set_TextMatrix(nRow, a + 1, Format(Val(totamt), "########0.00"))


                        ' The district's running amount total is read back from the formatted
                        ' cell, so each product adds its rounded value. For example, 48.456 adds
                        ' 48.46.
                        fdramt(I) = Val(fdramt(I)) + Val(.MSHFlexGrid1.get_TextMatrix(nRow, a + 1))
                        ' A strictly greater test means a tie keeps the earlier district in name
                        ' order. Quantities of 5, 9, 9 mark the second district. A product with
                        ' zero quantity everywhere leaves bestprodname empty.
                        If Val(totqty) > Val(bestqty) Then
                            bestprodname = mdistrict(I)
                            bestqty = totqty
                            bestidx = I
                        End If


                        a = a + 2
                    Next I
                    ' Each product counts once, for the district where it was top.
                    If Val(bestqty) > 0 Then
                        ' bestidx is only read when some quantity was positive, so a leftover
                        ' index from an earlier product is never counted.
                        bestcount(bestidx) = Val(bestcount(bestidx)) + 1
                    End If
                    ' After the loop, a has moved past every district pair and points at the
                    ' REMARKS column.
                    .MSHFlexGrid1.set_TextMatrix(nRow, a, bestprodname)

                    ' finalcnt counts product rows and decides below whether a grand total row is
                    ' written.
                    finalcnt = finalcnt + 1
                    RcHK2.MoveNext()
                End While
            End If

            If Not IsNothing(RcHK2) Then
                If RcHK2.State = 1 Then
                    RcHK2.Close()
                End If
                RcHK2 = Nothing
            End If

            '' DISTRICT WISE GRAND TOTAL AMT


            If Val(finalcnt) > 1 Then

                ' Two rows are added: the first stays blank as a separator, and the second becomes
                ' the grand total row. This happens only when there is more than one product row.
                nRow = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = nRow + 1
                nRow = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = nRow + 1

                ' Cell colouring works by selecting the cell through Row and Col and then setting
                ' CellBackColor on that selection.
                myform.MSHFlexGrid1.Row = nRow
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(nRow, 0, "GRAND TOTAL : ")

                a = 1
                ' Totals go only in each district's AMT column (a + 1). The quantity columns of
                ' this row stay empty.
                For I = LBound(mdistrict) To UBound(mdistrict)

                    myform.MSHFlexGrid1.Row = nRow
                    myform.MSHFlexGrid1.Col = a + 1
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(nRow, a + 1, Format(Val(fdramt(I)), "########0.00"))

                    a = a + 2
                Next I

            End If

            ' Adds a blank row between the totals and the best-district summary.
            nRow = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = nRow + 1

            totalsale = .MSHFlexGrid1.Rows

            For I = LBound(mdistrict) To UBound(mdistrict)

                ' A district that was top for no product gets no summary row.
                If Val(bestcount(I)) > 0 Then
                    nRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = nRow + 1

                    myform.MSHFlexGrid1.Row = nRow
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(nRow, 0, mdistrict(I))

                    myform.MSHFlexGrid1.Row = nRow
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(nRow, 1, "BEST " & Val(bestcount(I)))

                    ' CellAlignment 1 left-aligns the "BEST n" text in the quantity column, which
                    ' is otherwise right-aligned.
                    .MSHFlexGrid1.Row = nRow
                    .MSHFlexGrid1.Col = 1
                    .MSHFlexGrid1.CellAlignment = 1
                End If

            Next I

            ' Adds a final blank row. The grid always has the header plus the added rows here, so
            ' the header row is fixed as the only fixed row.
            nRow = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = nRow + 1
            If .MSHFlexGrid1.Rows > 1 Then
                .MSHFlexGrid1.FixedRows = 1
            Else
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.FixedRows = 1
            End If

        End With
        ' Records the report title and up to the first 200 characters of the period label against
        ' the operator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' Closes the progress window opened for the first district, then the connection. The
        ' recordset references are released before a forced collection.
        pmsCloseProcess(Processid)
        cn1.Close()
        RcHK3 = Nothing
        RcHK2 = Nothing
        RcHK = Nothing
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Rebuilds the district list so that each entry is the numeric text of Val on that entry
    ''' before it is joined into the IN clause. For example, " 3, 7x ,abc" becomes "3,7,0". An empty
    ''' or blank input returns an empty string.
    ''' </summary>
    Private Function ToDistrictNoList(ByVal ids As Object) As String
        Dim idText As String = Trim(CStr(ids))
        If idText = "" Then Return ""
        Dim parts() As String = Split(idText, ",")
        ' Val reads leading digits and yields 0 when there are none, so every returned entry is a
        ' number.
        For k As Integer = 0 To UBound(parts)
            parts(k) = CStr(Val(Trim(parts(k))))
        Next
        Return Join(parts, ",")
    End Function

End Class
