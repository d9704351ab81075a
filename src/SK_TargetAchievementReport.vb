Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds a product-wise target-versus-sale grid on myform.MSHFlexGrid1, one block per district
    ''' listed in P_TPROD1, then shows the form. P_TPROD1 must be a comma list of district numbers
    ''' and P_Pmnth a quoted list of 'MMM yy' labels. P_GMonth holds the same month labels, one per
    ''' column triplet. P_D must be at least UBound(P_GMonth), because the H arrays are indexed by
    ''' month. secsale and P_RTYPE choose which quantities count as the sale. letterformat = 0 turns
    ''' on the progress window.
    ''' </summary>
    Public Sub SK_TargetAchievementReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal P_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal P_Pmnth As String, ByVal P_GMonth() As Object, ByVal P_D As Object, ByVal secsale As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Every runtime error is skipped and execution continues with the next statement, so a
        ' failed query or grid call does not stop the report.
        On Error Resume Next
        Dim ObjPmsErrorLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim cnt As Integer
        Dim rs1 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim rs5 As New ADODB.Recordset
        ' H1 and H2 hold one district's target and sale per month and are zeroed for each
        ' district. H3 and H4 hold the same sums across all districts for the grand total and are
        ' never reset inside this method.
        Dim H1(P_D) As Object
        Dim H2(P_D) As Object
        Dim H3(P_D) As Object
        Dim H4(P_D) As Object
        Dim Y1 As String
        Dim Y As String
        Dim Y3 As String
        Dim P_ITEM As Long
        Dim HCnt As Integer
        Dim bm As Long
        Dim ii As Integer
        Dim r_cnt As Integer
        Dim i As Integer
        Dim srno As Integer
        Dim v As Integer
        Dim dr As Double
        Dim QSale As Double
        Dim brkcnt As Integer
        Dim TotAVal As Double
        Dim TotBVal As Double
        Dim TotAVal1 As Double
        Dim TotBVal1 As Double
        Dim Ach As Double
        Dim AccAch As Double
        Dim HAch As Double
        Dim GAch As Double

        ' The grid starts as a header row plus one data row with a single name column. The data
        ' row stays blank and each district block is appended below it.
        myform.MSHFlexGrid1.Clear()

        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(1)

        ' Each month adds three columns (target, sale, achievement %) after the current last
        ' column. r_cnt is the column count before the add, so the first month gets columns 1 to 3
        ' and the second gets 4 to 6.
        For i = LBound(P_GMonth) To UBound(P_GMonth)
            r_cnt = myform.MSHFlexGrid1.get_Cols()
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 3)
            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / PRODUCT NAME")
            myform.MSHFlexGrid1.set_ColWidth(0, 3000)
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, r_cnt, P_GMonth(i) & " (TGT)")
            myform.MSHFlexGrid1.set_ColWidth(r_cnt, 1600)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(r_cnt, 7)
            myform.MSHFlexGrid1.set_ColAlignment(r_cnt, 7)
            myform.MSHFlexGrid1.set_TextMatrix(0, r_cnt + 1, "SALE")
            myform.MSHFlexGrid1.set_ColWidth(r_cnt + 1, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(r_cnt + 1, 7)
            myform.MSHFlexGrid1.set_ColAlignment(r_cnt + 1, 7)
            myform.MSHFlexGrid1.set_TextMatrix(0, r_cnt + 2, "ACH %")
            myform.MSHFlexGrid1.set_ColWidth(r_cnt + 2, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(r_cnt + 2, 7)
            myform.MSHFlexGrid1.set_ColAlignment(r_cnt + 2, 7)
        Next
        ' Cumulative columns exist only when P_GMonth's upper bound is above 0, which means more
        ' than one month for a zero-based array. With three months they are columns 10, 11 and 12,
        ' giving 13 columns in all.
        If UBound(P_GMonth) > 0 Then
            r_cnt = myform.MSHFlexGrid1.get_Cols()
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 3)
            myform.MSHFlexGrid1.set_TextMatrix(0, r_cnt, "ACCU TGT(Q)")
            myform.MSHFlexGrid1.set_ColWidth(r_cnt, 2000)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(r_cnt, 7)
            myform.MSHFlexGrid1.set_ColAlignment(r_cnt, 7)
            myform.MSHFlexGrid1.set_TextMatrix(0, r_cnt + 1, "ACCU SALE(Q)")
            myform.MSHFlexGrid1.set_ColWidth(r_cnt + 1, 2000)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(r_cnt + 1, 7)
            myform.MSHFlexGrid1.set_ColAlignment(r_cnt + 1, 7)
            myform.MSHFlexGrid1.set_TextMatrix(0, r_cnt + 2, "ACCU ACH %")
            myform.MSHFlexGrid1.set_ColWidth(r_cnt + 2, 2000)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(r_cnt + 2, 7)
            myform.MSHFlexGrid1.set_ColAlignment(r_cnt + 2, 7)
        End If


        ' Loads the chosen districts ordered by name. Each one becomes a grid block only if it has
        ' targeted products in the period.
        Y = "select district.* from district where districtno in (" & P_TPROD1 & ") order by district.districtname"

        rs5 = Nothing
        rs5 = New ADODB.Recordset
        rs5.Open(Y, cn, ADODB.CursorTypeEnum.adOpenStatic)

        Do Until rs5.EOF
            ' The progress window is used only when letterformat is 0, so ii is assigned only on
            ' that path.
            If letterformat = 0 Then

                ' AbsolutePosition is the 1-based position of the current district in rs5.
                ' Position 1 creates the progress window, and every later district polls it
                ' instead.
                srno = rs5.AbsolutePosition
                bm = srno
                Y1 = "Target Achievement Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                If Val(bm) = 1 Then
                    ii = pmsSetProcess("Please Wait !!! Preparing Report.....", Y1)
                Else
                    ' When the status call returns True, the open recordsets and the connection
                    ' are closed and the method exits without showing the form.
                    If pmsProcessStatus(ii, "") Then
                        If IsNothing(rs3) = False Then
                            If rs3.State = 1 Then rs3.Close()
                        End If
                        If rs5.State = 1 Then rs5.Close()
                        cn.Close()
                        Exit Sub
                    End If
                End If

                Y3 = "Gathering Information....."
            End If

            rs3 = Nothing
            rs3 = New ADODB.Recordset
            ' Lists each distinct product that has a target row for this district in any month of
            ' P_Pmnth, ordered by group and then name. The static cursor makes RecordCount usable
            ' as a row count.
            rs3.Open("Select Distinct Product.Pname As Product , Product.Pno1 As Prdno,Product.Groupname As Groupname From Target ,Targetdetail,District,Product Where Target.targetno = Targetdetail.targetno And Target.Districtno = District.Districtno And Targetdetail.Pno = Product.Pno1 And  Format(Target.targetmonth,'MMM yy') In(" & P_Pmnth & ") And District.DistrictnO = " & rs5.Fields("DISTRICTNO").Value & " Order By Product.Groupname,Product.Pname", cn, ADODB.CursorTypeEnum.adOpenStatic)
            cnt = rs3.RecordCount
            ' A district with no targeted products gets no header, no rows and no spacer, and it
            ' does not count toward brkcnt.
            If cnt > 0 Then
                ' Only H1 and H2 are cleared per district. H3 and H4 keep growing so that they
                ' cover every district.
                For i = LBound(P_GMonth) To UBound(P_GMonth)
                    H1(i) = 0
                    H2(i) = 0
                Next
                ' Appends the district header row and colours its name cell yellow. brkcnt counts
                ' how many district blocks were produced, which later decides whether the grand
                ' total row appears.
                HCnt = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = HCnt + 1
                myform.MSHFlexGrid1.set_TextMatrix(HCnt, 0, rs5.Fields("DISTRICTNAME").Value)
                myform.MSHFlexGrid1.Row = HCnt
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                brkcnt = brkcnt + 1


                ' srno is reused here to count this district's products. Its earlier value from
                ' AbsolutePosition is discarded.
                srno = 0
                Do Until rs3.EOF

                    srno = Val(srno) + 1
                    HCnt = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = HCnt + 1

                    myform.MSHFlexGrid1.set_TextMatrix(HCnt, 0, rs3.Fields("Product").Value)

                    P_ITEM = rs3.Fields("Prdno").Value


                    ' v is the first column of the current month's triplet. It starts at 1 and
                    ' moves by 3 for each month.
                    v = 1
                    TotBVal1 = 0.0
                    TotAVal1 = 0.0

                    For i = LBound(P_GMonth) To UBound(P_GMonth)


                        rs1 = Nothing
                        rs1 = New ADODB.Recordset
                        ' The target for this product and month is the summed Targetdetail
                        ' quantity whose target month formats to the same 'MMM yy' label. When no
                        ' row matches, the sum is NULL and is treated as 0.
                        rs1.Open("Select Sum(Targetdetail.quantity) As Qty From Target,Targetdetail,District Where Target.targetno = Targetdetail.targetno And Target.Districtno = District.Districtno And Format(Target.targetmonth,'MMM yy') = '" & P_GMonth(i) & "' And District.DistrictnO = " & rs5.Fields("DISTRICTNO").Value & " And Val(Targetdetail.Pno) = '" & P_ITEM & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)

                        If IsDBNull(rs1.Fields("Qty").Value) = False Then
                            QSale = rs1.Fields("Qty").Value
                        Else
                            QSale = 0
                        End If

                        If IsNothing(rs1) = False Then
                            If rs1.State = 1 Then rs1.Close()
                            rs1 = Nothing
                        End If

                        ' Fix drops the fraction toward zero, so a summed target of 12.7 becomes
                        ' 12.
                        QSale = Fix(Val(QSale))

                        ' With secsale = 1, the sale is the primary quantity minus the inventory
                        ' quantity for the same district, product and month. P_RTYPE 1 uses sales,
                        ' 2 uses transfer-outs and 3 uses sales plus transfer-outs.
                        If secsale = 1 Then
                            If P_RTYPE = 1 Then
                                rs1 = Nothing
                                rs1 = New ADODB.Recordset
                                rs1.Open("Select Sum(Saledetail.quantity) As Qty From Sale,Saledetail,District,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And Format(Sale.Invdate,'MMM yy') = '" & P_GMonth(i) & "' And District.DistrictnO = " & rs5.Fields("DISTRICTNO").Value & " And Val(Saledetail.Pno1) = '" & P_ITEM & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)

                                If IsDBNull(rs1.Fields("Qty").Value) = False Then
                                    dr = rs1.Fields("Qty").Value
                                Else
                                    dr = 0
                                End If

                                If IsNothing(rs1) = False Then
                                    If rs1.State = 1 Then rs1.Close()
                                    rs1 = Nothing
                                End If

                                ' The inventory quantity for the month is subtracted from the
                                ' sale. For example, a sale of 100 with inventory of 30 gives 70.
                                ' A NULL sum leaves dr unchanged.
                                Y = "Select Sum(inventorydetail.quantity) As Qty From inventory,inventorydetail,District,Party Where inventory.inventoryno = inventorydetail.inventoryno And inventory.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And Format(inventory.dateofinventory,'MMM yy') = '" & P_GMonth(i) & "' And District.DistrictnO = " & rs5.Fields("DISTRICTNO").Value & " And Val(inventorydetail.Pno) = '" & P_ITEM & "'"

                                rs4 = Nothing
                                rs4 = New ADODB.Recordset
                                rs4.Open(Y, cn, ADODB.CursorTypeEnum.adOpenStatic)

                                If IsDBNull(rs4.Fields("Qty").Value) = False Then
                                    dr = dr - Val(rs4.Fields("Qty").Value)
                                Else
                                    dr = dr
                                End If

                                If IsNothing(rs4) = False Then
                                    If rs4.State = 1 Then rs4.Close()
                                    rs4 = Nothing
                                End If

                            ElseIf P_RTYPE = 2 Then

                                rs1 = Nothing
                                rs1 = New ADODB.Recordset
                                rs1.Open("Select Sum(TransferOutdetail.quantity) As Qty From TransferOut,TransferOutdetail,District,Party Where TransferOut.Invno = TransferOutdetail.Invno And TransferOut.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And Format(TransferOut.Invdate,'MMM yy') = '" & P_GMonth(i) & "' And District.DistrictnO = " & rs5.Fields("DISTRICTNO").Value & " And Val(TransferOutdetail.Pno1) = '" & P_ITEM & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)

                                If IsDBNull(rs1.Fields("Qty").Value) = False Then
                                    dr = rs1.Fields("Qty").Value
                                Else
                                    dr = 0
                                End If

                                If IsNothing(rs1) = False Then
                                    If rs1.State = 1 Then rs1.Close()
                                    rs1 = Nothing
                                End If


                                rs4 = Nothing
                                rs4 = New ADODB.Recordset
                                rs4.Open("Select Sum(inventorydetail.quantity) As Qty From inventory,inventorydetail,District,Party Where inventory.inventoryno = inventorydetail.inventoryno And inventory.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And Format(inventory.dateofinventory,'MMM yy') = '" & P_GMonth(i) & "' And District.DistrictnO = " & rs5.Fields("DISTRICTNO").Value & " And Val(inventorydetail.Pno) = '" & P_ITEM & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)

                                If IsDBNull(rs4.Fields("Qty").Value) = False Then
                                    dr = dr - Val(rs4.Fields("Qty").Value)
                                Else
                                    dr = dr
                                End If

                                If IsNothing(rs4) = False Then
                                    If rs4.State = 1 Then rs4.Close()
                                    rs4 = Nothing
                                End If
                            ElseIf P_RTYPE = 3 Then

                                'Sls
                                rs1 = Nothing
                                rs1 = New ADODB.Recordset
                                rs1.Open("Select Sum(Saledetail.quantity) As Qty From Sale,Saledetail,District,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And Format(Sale.Invdate,'MMM yy') = '" & P_GMonth(i) & "' And District.DistrictnO = " & rs5.Fields("DISTRICTNO").Value & " And Val(Saledetail.Pno1) = '" & P_ITEM & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)

                                If IsDBNull(rs1.Fields("Qty").Value) = False Then
                                    TotAVal = rs1.Fields("Qty").Value
                                Else
                                    TotAVal = 0
                                End If

                                If IsNothing(rs1) = False Then
                                    If rs1.State = 1 Then rs1.Close()
                                    rs1 = Nothing
                                End If

                                'Tout
                                rs1 = Nothing
                                rs1 = New ADODB.Recordset
                                rs1.Open("Select Sum(TransferOutdetail.quantity) As Qty From TransferOut,TransferOutdetail,District,Party Where TransferOut.Invno = TransferOutdetail.Invno And TransferOut.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And Format(TransferOut.Invdate,'MMM yy') = '" & P_GMonth(i) & "' And District.DistrictnO = " & rs5.Fields("DISTRICTNO").Value & " And Val(TransferOutdetail.Pno1) = '" & P_ITEM & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)

                                If IsDBNull(rs1.Fields("Qty").Value) = False Then
                                    TotBVal = rs1.Fields("Qty").Value
                                Else
                                    TotBVal = 0
                                End If

                                If IsNothing(rs1) = False Then
                                    If rs1.State = 1 Then rs1.Close()
                                    rs1 = Nothing
                                End If

                                ' For P_RTYPE 3 the two sources are added before inventory is
                                ' taken away. A sale of 80 plus a transfer of 20, minus inventory
                                ' of 10, gives 90.
                                dr = Val(TotAVal) + Val(TotBVal)

                                rs4 = Nothing
                                rs4 = New ADODB.Recordset
                                rs4.Open("Select Sum(inventorydetail.quantity) As Qty From inventory,inventorydetail,District,Party Where inventory.inventoryno = inventorydetail.inventoryno And inventory.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And Format(inventory.dateofinventory,'MMM yy') = '" & P_GMonth(i) & "' And District.DistrictnO = " & rs5.Fields("DISTRICTNO").Value & " And Val(inventorydetail.Pno) = '" & P_ITEM & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)

                                If IsDBNull(rs4.Fields("Qty").Value) = False Then
                                    dr = dr - Val(rs4.Fields("Qty").Value)
                                Else
                                    dr = dr
                                End If
                                If IsNothing(rs4) = False Then
                                    If rs4.State = 1 Then rs4.Close()
                                    rs4 = Nothing
                                End If
                            End If

                        Else

                            ' With secsale = 0 the same three P_RTYPE choices apply, but inventory
                            ' is never subtracted.
                            If secsale = 0 Then

                                If P_RTYPE = 1 Then
                                    rs1 = Nothing
                                    rs1 = New ADODB.Recordset
                                    rs1.Open("Select Sum(Saledetail.quantity) As Qty From Sale,Saledetail,District,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And Format(Sale.Invdate,'MMM yy') = '" & P_GMonth(i) & "' And District.DistrictnO = " & rs5.Fields("DISTRICTNO").Value & " And Val(Saledetail.Pno1) = '" & P_ITEM & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)

                                    If IsDBNull(rs1.Fields("Qty").Value) = False Then
                                        dr = rs1.Fields("Qty").Value
                                    Else
                                        dr = 0
                                    End If

                                    If IsNothing(rs1) = False Then
                                        If rs1.State = 1 Then rs1.Close()
                                        rs1 = Nothing
                                    End If

                                ElseIf P_RTYPE = 2 Then

                                    rs1 = Nothing
                                    rs1 = New ADODB.Recordset
                                    rs1.Open("Select Sum(TransferOutdetail.quantity) As Qty From TransferOut,TransferOutdetail,District,Party Where TransferOut.Invno = TransferOutdetail.Invno And TransferOut.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And Format(TransferOut.Invdate,'MMM yy') = '" & P_GMonth(i) & "' And District.DistrictnO = " & rs5.Fields("DISTRICTNO").Value & " And Val(TransferOutdetail.Pno1) = '" & P_ITEM & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)

                                    If IsDBNull(rs1.Fields("Qty").Value) = False Then
                                        dr = rs1.Fields("Qty").Value
                                    Else
                                        dr = 0
                                    End If

                                    If IsNothing(rs1) = False Then
                                        If rs1.State = 1 Then rs1.Close()
                                        rs1 = Nothing
                                    End If

                                ElseIf P_RTYPE = 3 Then
                                    rs1 = Nothing
                                    rs1 = New ADODB.Recordset
                                    rs1.Open("Select Sum(Saledetail.quantity) As Qty From Sale,Saledetail,District,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And Format(Sale.Invdate,'MMM yy') = '" & P_GMonth(i) & "' And District.DistrictnO = " & rs5.Fields("DISTRICTNO").Value & " And Val(Saledetail.Pno1) = '" & P_ITEM & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)

                                    If IsDBNull(rs1.Fields("Qty").Value) = False Then
                                        TotAVal = rs1.Fields("Qty").Value
                                    Else
                                        TotAVal = 0
                                    End If

                                    If IsNothing(rs1) = False Then
                                        If rs1.State = 1 Then rs1.Close()
                                        rs1 = Nothing
                                    End If
                                    rs1 = Nothing
                                    rs1 = New ADODB.Recordset
                                    rs1.Open("Select Sum(TransferOutdetail.quantity) As Qty From TransferOut,TransferOutdetail,District,Party Where TransferOut.Invno = TransferOutdetail.Invno And TransferOut.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And Format(TransferOut.Invdate,'MMM yy') = '" & P_GMonth(i) & "' And District.DistrictnO = " & rs5.Fields("DISTRICTNO").Value & " And Val(TransferOutdetail.Pno1) = '" & P_ITEM & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)

                                    If IsDBNull(rs1.Fields("Qty").Value) = False Then
                                        TotBVal = rs1.Fields("Qty").Value
                                    Else
                                        TotBVal = 0
                                    End If

                                    If IsNothing(rs1) = False Then
                                        If rs1.State = 1 Then rs1.Close()
                                        rs1 = Nothing
                                    End If
                                    dr = Val(TotAVal) + Val(TotBVal)
                                End If

                            End If
                        End If

                        ' The target goes in column v and the sale in column v + 1 of the
                        ' product's row.
                        myform.MSHFlexGrid1.set_TextMatrix(HCnt, v, QSale)
                        myform.MSHFlexGrid1.set_TextMatrix(HCnt, v + 1, dr)

                        ' Achievement is sale divided by target times 100, and only when both are
                        ' positive. Otherwise it is 0. A target of 200 with a sale of 150 shows
                        ' 75.00, and a negative net sale shows 0.00.
                        If dr > 0 Then
                            If QSale > 0 Then
                                Ach = Val(dr) / Val(QSale) * 100
                            Else
                                Ach = 0
                            End If

                        Else
                            Ach = 0
                        End If


                        myform.MSHFlexGrid1.set_TextMatrix(HCnt, v + 2, Format(Val(Ach), "########0.00"))

                        ' The row and month totals are read back from the grid cells just written,
                        ' through Val. TotBVal1 sums this product's targets and TotAVal1 its sales
                        ' across the months.
                        TotBVal1 = Val(TotBVal1) + Val(myform.MSHFlexGrid1.get_TextMatrix(HCnt, v))
                        TotAVal1 = Val(TotAVal1) + Val(myform.MSHFlexGrid1.get_TextMatrix(HCnt, v + 1))

                        ' The same cell values feed the per-month district sums (H1 and H2) and
                        ' the all-district sums (H3 and H4).
                        H1(i) = Val(H1(i)) + Val(myform.MSHFlexGrid1.get_TextMatrix(HCnt, v))
                        H2(i) = Val(H2(i)) + Val(myform.MSHFlexGrid1.get_TextMatrix(HCnt, v + 1))
                        H3(i) = Val(H3(i)) + Val(myform.MSHFlexGrid1.get_TextMatrix(HCnt, v))
                        H4(i) = Val(H4(i)) + Val(myform.MSHFlexGrid1.get_TextMatrix(HCnt, v + 1))

                        v = v + 3
                    Next
                    ' After the month loop, v points just past the last triplet, so the cumulative
                    ' target, sale and % land in the three columns added for the multi-month case.
                    If UBound(P_GMonth) > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(HCnt, v, Val(TotBVal1))
                        myform.MSHFlexGrid1.set_TextMatrix(HCnt, v + 1, Val(TotAVal1))
                        ' Cumulative achievement is total sale over total target times 100.
                        ' Targets of 100 and 200 with sales of 150 and 90 give 240 / 300 = 80.00.
                        If TotAVal1 > 0 Then

                            If TotBVal1 > 0 Then
                                AccAch = Val(TotAVal1) / Val(TotBVal1) * 100
                            Else
                                AccAch = 0
                            End If

                        Else
                            AccAch = 0
                        End If


                        myform.MSHFlexGrid1.set_TextMatrix(HCnt, v + 2, Format(Val(AccAch), "########0.00"))

                    End If

                    ' Clears the per-product accumulators so the next product row starts from
                    ' zero.
                    TotBVal1 = 0
                    TotAVal1 = 0

                    Ach = 0
                    AccAch = 0

                    rs3.MoveNext()
                Loop
                ' A district subtotal row appears only when the district had more than one
                ' product. A single product row already equals the subtotal.
                If Val(srno) > 1 Then

                    HCnt = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = HCnt + 1
                    myform.MSHFlexGrid1.row = HCnt
                    myform.MSHFlexGrid1.col = 0
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(HCnt, 0, "HQtr TOTAL : ")

                    TotBVal1 = 0
                    TotAVal1 = 0

                    ' Rebuilds the subtotal triplets from H1 and H2, and again sums the written
                    ' cells into TotBVal1 and TotAVal1 for the cumulative columns.
                    v = 1
                    For i = LBound(P_GMonth) To UBound(P_GMonth)

                        myform.MSHFlexGrid1.row = HCnt
                        myform.MSHFlexGrid1.col = v
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(HCnt, v, Val(H1(i)))

                        myform.MSHFlexGrid1.row = HCnt
                        myform.MSHFlexGrid1.col = v + 1
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(HCnt, v + 1, Val(H2(i)))

                        ' District achievement per month is H2 over H1 times 100, and only when
                        ' both are positive. Otherwise it is 0.
                        If H2(i) > 0 Then
                            If H1(i) > 0 Then
                                HAch = Val(H2(i)) / Val(H1(i)) * 100
                            Else
                                HAch = 0
                            End If

                        Else
                            HAch = 0
                        End If

                        myform.MSHFlexGrid1.row = HCnt
                        myform.MSHFlexGrid1.col = v + 2
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(HCnt, v + 2, Format(Val(HAch), "########0.00"))

                        TotBVal1 = Val(TotBVal1) + Val(myform.MSHFlexGrid1.get_TextMatrix(HCnt, v))
                        TotAVal1 = Val(TotAVal1) + Val(myform.MSHFlexGrid1.get_TextMatrix(HCnt, v + 1))

                        v = v + 3
                    Next

                    ' The district's cumulative target, sale and % are written after the last
                    ' month triplet, in bold like the rest of the row.
                    myform.MSHFlexGrid1.row = HCnt
                    myform.MSHFlexGrid1.col = v
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(HCnt, v, Val(TotBVal1))

                    myform.MSHFlexGrid1.row = HCnt
                    myform.MSHFlexGrid1.col = v + 1
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(HCnt, v + 1, Val(TotAVal1))
                    If TotAVal1 > 0 Then
                        If TotBVal1 > 0 Then
                            AccAch = Val(TotAVal1) / Val(TotBVal1) * 100
                        Else
                            AccAch = 0
                        End If

                    Else
                        AccAch = 0
                    End If

                    myform.MSHFlexGrid1.row = HCnt
                    myform.MSHFlexGrid1.col = v + 2
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(HCnt, v + 2, Format(Val(AccAch), "########0.00"))

                End If
                ' Adds an empty spacer row after each district block and releases that district's
                ' product recordset.
                HCnt = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = HCnt + 1

                If IsNothing(rs3) = False Then
                    If rs3.State = 1 Then rs3.Close()
                    rs3 = Nothing
                End If

            End If
            rs5.MoveNext()
        Loop

        If IsNothing(rs5) = False Then
            If rs5.State = 1 Then rs5.Close()
            rs5 = Nothing
        End If

        ' The grand total row appears only when more than one district block was produced. It uses
        ' H3 and H4, which by now hold the sums over every district that had products.
        If Val(brkcnt) > 1 Then
            HCnt = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = HCnt + 1
            myform.MSHFlexGrid1.row = HCnt
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(HCnt, 0, "G TOTAL : ")

            TotBVal1 = 0
            TotAVal1 = 0

            v = 1
            For i = LBound(P_GMonth) To UBound(P_GMonth)
                myform.MSHFlexGrid1.row = HCnt
                myform.MSHFlexGrid1.col = v
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(HCnt, v, Val(H3(i)))

                myform.MSHFlexGrid1.row = HCnt
                myform.MSHFlexGrid1.col = v + 1
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(HCnt, v + 1, Val(H4(i)))

                ' Grand achievement per month is H4 over H3 times 100, and only when both are
                ' positive. Otherwise it is 0.
                If H4(i) > 0 Then
                    If H3(i) > 0 Then
                        GAch = Val(H4(i)) / Val(H3(i)) * 100
                    Else
                        GAch = 0
                    End If

                Else
                    GAch = 0
                End If

                myform.MSHFlexGrid1.row = HCnt
                myform.MSHFlexGrid1.col = v + 2
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(HCnt, v + 2, Format(Val(GAch), "########0.00"))

                ' The grand cumulative target and sale are summed from the grand total cells just
                ' written, then turned into a % with the same both-positive rule.
                TotBVal1 = Val(TotBVal1) + Val(myform.MSHFlexGrid1.get_TextMatrix(HCnt, v))
                TotAVal1 = Val(TotAVal1) + Val(myform.MSHFlexGrid1.get_TextMatrix(HCnt, v + 1))

                v = v + 3
            Next

            myform.MSHFlexGrid1.row = HCnt
            myform.MSHFlexGrid1.col = v
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(HCnt, v, Val(TotBVal1))

            myform.MSHFlexGrid1.row = HCnt
            myform.MSHFlexGrid1.col = v + 1
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(HCnt, v + 1, Val(TotAVal1))
            If TotAVal1 > 0 Then
                If TotBVal1 > 0 Then
                    AccAch = Val(TotAVal1) / Val(TotBVal1) * 100
                Else
                    AccAch = 0
                End If

            Else
                AccAch = 0
            End If

            myform.MSHFlexGrid1.row = HCnt
            myform.MSHFlexGrid1.col = v + 2
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(HCnt, v + 2, Format(Val(AccAch), "########0.00"))
        End If


        ' Adds one trailing empty row after all the blocks.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        With myform

            ' One fixed row makes row 0 the column header, and the current cell moves to the first
            ' data row.
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0

            .Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            ' The label carries the report period in dd/MM/yy form. The first 200 characters of
            ' this text are also written to the user log below.
            .Label3.Text = "Target Achievement Report [ Product Wise ] From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            .Text = "|| TARGET ACHIEVEMENT REPORT ||"

            .Show()

        End With
        ' The log entry uses the form caption and the period label, both set just above, so it
        ' must come after them.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' Closes the progress window opened for the first district, using the handle kept in ii.
        Call pmsCloseProcess(ii)
        ' myform is passed ByVal, so this clears only the local reference. The form the caller
        ' holds stays open and shown.
        myform = Nothing

        ' The connection is closed, and the four recordset variables are dropped before the
        ' garbage collection is forced.
        cn.Close()
        rs1 = Nothing
        rs3 = Nothing
        rs4 = Nothing
        rs5 = Nothing
        GC.Collect()

    End Sub

End Class
