Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports cls = PmsMGTReportNet4.clsreportfunc
Imports System.Security.Cryptography
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Builds a product-wise grid of targets against achieved quantities on the passed form,
    ''' grouped by district. It reads everything through one ADO connection opened with constring.
    ''' For each district in P_TPROD1, it lists every product that has a target in any month of
    ''' P_Pmnth. For each month in P_GMonth, it then queries the target and an achieved quantity
    ''' whose source tables are chosen by P_RTYPE and secsale, and writes three columns per month,
    ''' plus an accumulated block when several months are given. Per-month arrays collect district
    ''' subtotals (reset per district) and grand totals (kept across districts), which become the
    ''' HQR TOTAL and GRAND TOTAL rows. Last, it sets the heading, shows the form and passes the run
    ''' to WriteUserlog.
    ''' </summary>
    Public Sub SK_TargetAchievementReport_gg(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal P_Pmnth As String, ByVal P_GMonth As Object(), ByVal P_D As Object, ByVal secsale As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any failing statement is skipped and execution carries on with the next one, so a failed
        ' query or grid call does not stop the report; variables that the failed statement would
        ' have set keep whatever they held before.
        On Error Resume Next


        ' The single connection shared by all four recordsets; it stays open until the district
        ' loop ends and is closed before the grand total, which needs only the arrays and the
        ' grid.
        Dim Jcn As ADODB.Connection
        Dim rssale As ADODB.Recordset
        Dim rssale1 As ADODB.Recordset
        Dim rssalereturn As ADODB.Recordset
        Dim rstrec1 As ADODB.Recordset
        ' P_Trec and P_Srec hold per-month target and sale sums for the current district only,
        ' while P_Qty and P_SRecreturn hold the same sums across every district for the grand
        ' total.
        Dim P_Trec() As Object
        Dim P_Srec() As Object
        Dim P_SRecreturn() As Object
        Dim P_Qty() As Object
        Dim sqlst As String
        Dim PCode As Long
        Dim clm As Integer
        Dim lno As Integer
        Dim r As Integer
        Dim tqty As Double
        Dim bqty As Double
        Dim sqty As Double
        Dim sretqty As Double
        Dim cnt As Integer
        Dim rows As Integer
        ' Running target and sale sums across the months of the row being built; they are reused
        ' for the subtotal and grand total rows and zeroed before each use.
        Dim tacurqty As Double
        Dim rowstot As Integer
        Dim tachperc As Double
        Dim tacuholdqty As Double
        Dim tacuperc As Double
        Dim cuachqty As Double
        Dim cuholdqty As Double

        Jcn = New ADODB.Connection
        Jcn.Open(constring)
        rssale = New ADODB.Recordset
        rssale1 = New ADODB.Recordset
        rssalereturn = New ADODB.Recordset
        rstrec1 = New ADODB.Recordset

        ' Each array gets indices 0 to P_D but is indexed by r over the bounds of P_GMonth, so P_D
        ' must be at least UBound(P_GMonth).
        ReDim P_Trec(P_D)
        ReDim P_Srec(P_D)
        ReDim P_Qty(P_D)
        ReDim P_SRecreturn(P_D)

        With myform
            ' The grid starts with a header row, one empty row and only the product-name column;
            ' the first district row therefore lands at row 2, because rows is read from the
            ' current row count.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(1)
            ' Each month adds a target, sale and percentage column after the existing ones; with
            ' two months, the first month uses columns 1 to 3, the second uses 4 to 6, and the
            ' accumulated block added below takes 7 to 9.
            For r = LBound(P_GMonth) To UBound(P_GMonth)
                lno = .MSHFlexGrid1.get_Cols
                .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols + 3)
                .MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
                .MSHFlexGrid1.set_ColWidth(0, 3000)
                .MSHFlexGrid1.set_ColAlignment(0, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
                .MSHFlexGrid1.set_TextMatrix(0, lno, P_GMonth(r) & " (TGT)")
                .MSHFlexGrid1.set_ColWidth(lno, 1600)
                .MSHFlexGrid1.set_ColAlignmentFixed(lno, 1)
                .MSHFlexGrid1.set_ColAlignment(lno, 7)

                .MSHFlexGrid1.set_TextMatrix(0, lno + 1, "SALE")
                .MSHFlexGrid1.set_ColWidth(lno + 1, 1500)
                .MSHFlexGrid1.set_ColAlignmentFixed(lno + 1, 1)
                .MSHFlexGrid1.set_ColAlignment(lno + 1, 7)

                .MSHFlexGrid1.set_TextMatrix(0, lno + 2, "ACH%")
                .MSHFlexGrid1.set_ColWidth(lno + 2, 1500)
                .MSHFlexGrid1.set_ColAlignmentFixed(lno + 2, 1)
                .MSHFlexGrid1.set_ColAlignment(lno + 2, 7)
            Next

            ' With a zero-based month array, this holds only when two or more months are given, so
            ' a single month gets no accumulated columns.
            If UBound(P_GMonth) > 0 Then

                lno = .MSHFlexGrid1.get_Cols
                .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols + 3)
                .MSHFlexGrid1.set_TextMatrix(0, lno, "ACCU TGT(Q)")
                .MSHFlexGrid1.set_ColWidth(lno, 2000)
                .MSHFlexGrid1.set_ColAlignmentFixed(lno, 1)
                .MSHFlexGrid1.set_ColAlignment(lno, 7)

                .MSHFlexGrid1.set_TextMatrix(0, lno + 1, "ACCU SALE(Q)")
                .MSHFlexGrid1.set_ColWidth(lno + 1, 2000)
                .MSHFlexGrid1.set_ColAlignmentFixed(lno + 1, 1)
                .MSHFlexGrid1.set_ColAlignment(lno + 1, 7)

                .MSHFlexGrid1.set_TextMatrix(0, lno + 2, "ACCU ACH%")
                .MSHFlexGrid1.set_ColWidth(lno + 2, 2000)
                .MSHFlexGrid1.set_ColAlignmentFixed(lno + 2, 1)
                .MSHFlexGrid1.set_ColAlignment(lno + 2, 7)
            End If

            ' P_TPROD1 is placed into the IN list as it stands, so it must be a comma-separated
            ' list of district numbers; districts come back ordered by name.
            sqlst = "select district.* from district where districtno in (" & P_TPROD1 & ") order by district.districtname"
            rstrec1.Open(sqlst, Jcn, ADODB.CursorTypeEnum.adOpenStatic)

            While rstrec1.EOF = False

                ' Lists each product once if the district has a target for it in any month of
                ' P_Pmnth, which must be quoted 'MMM yy' strings joined by commas. Products with
                ' sales but no target never appear. Rows are ordered by group name, then product
                ' name.
                rssale1.Open("Select Distinct Product.Pname As Product , Product.Pno1 As Prdno,Product.Groupname As Groupname From Target ,Targetdetail,District,Product" & _
                   " Where Target.targetno = Targetdetail.targetno And Target.Districtno = District.Districtno And Targetdetail.Pno = Product.Pno1 And  Format(Target.targetmonth,'MMM yy') In(" & P_Pmnth & ")" & _
                   " And District.DistrictnO = " & rstrec1.Fields("DISTRICTNO").Value & " Order By Product.Groupname,Product.Pname", Jcn, ADODB.CursorTypeEnum.adOpenStatic)
                ' The static cursor makes RecordCount available, so a district with no targeted
                ' products can be recognised before any row is added.
                rowstot = rssale1.RecordCount

                ' A district with no targeted products adds no rows at all and is not counted in
                ' cnt.
                If rowstot > 0 Then

                    ' Only the district arrays are reset here; P_Qty and P_SRecreturn keep running
                    ' so the grand total covers all districts.
                    For r = LBound(P_GMonth) To UBound(P_GMonth)
                        P_Trec(r) = 0
                        P_Srec(r) = 0
                    Next
                    ' Adds the district name row and paints its first cell yellow to separate the
                    ' groups.
                    rows = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rows + 1
                    .MSHFlexGrid1.set_TextMatrix(rows, 0, rstrec1.Fields("DISTRICTNAME").Value)
                    .MSHFlexGrid1.Row = rows
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    ' cnt counts districts that produced rows and decides later whether a GRAND
                    ' TOTAL row is written.
                    cnt = cnt + 1
                    clm = 0

                    While Not rssale1.EOF
                        ' clm counts product rows in this district and decides whether an HQR
                        ' TOTAL row is written.
                        clm = Val(clm) + 1
                        rows = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rows + 1
                        .MSHFlexGrid1.set_TextMatrix(rows, 0, rssale1.Fields("Product").Value)

                        PCode = rssale1.Fields("Prdno").Value

                        ' lno points at the current month's target column; it starts at 1 and
                        ' moves 3 columns per month, matching the header layout.
                        lno = 1
                        tacurqty = 0
                        tacuholdqty = 0

                        For r = LBound(P_GMonth) To UBound(P_GMonth)

                            ' Sums the target quantity for this district, product and month. The
                            ' month is matched by formatting the target date as 'MMM yy', so
                            ' P_GMonth entries must use that exact text form, and the product is
                            ' matched on the numeric value of its number.
                            rssale.Open("Select Sum(Targetdetail.quantity) As Qty From Target,Targetdetail,District" & _
                                    " Where Target.targetno = Targetdetail.targetno And Target.Districtno = District.Districtno And Format(Target.targetmonth,'MMM yy') = '" & P_GMonth(r) & "'" & _
                                    " And District.DistrictnO = " & rstrec1.Fields("DISTRICTNO").Value & " And Val(Targetdetail.Pno) = '" & PCode & "'", Jcn, ADODB.CursorTypeEnum.adOpenStatic)

                            ' A sum over no rows comes back as null, which counts as zero here.
                            If IsDBNull(rssale.Fields("Qty").Value) = False Then tqty = rssale.Fields("Qty").Value Else tqty = 0
                            rssale.Close()

                            ' Fix drops the fractional part toward zero, so a target of 12.7 is
                            ' shown and totalled as 12, and -3.5 as -3.
                            tqty = Fix(Val(tqty))

                            ' When secsale is 1, each branch subtracts the inventory quantity
                            ' recorded for the same party district, month and product from its
                            ' sale figure; when it is 0, the same sources are used without that
                            ' subtraction. For other values of secsale or P_RTYPE, bqty is not
                            ' reassigned.
                            If secsale = 1 Then

                                ' Type 1 takes the achieved quantity from sale invoices only, with
                                ' the district taken from the invoiced party.
                                If P_RTYPE = 1 Then

                                    rssale.Open("Select Sum(Saledetail.quantity) As Qty From Sale,Saledetail,District,Party" & _
                                            " Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno" & _
                                            " And Format(Sale.Invdate,'MMM yy') = '" & P_GMonth(r) & "'" & _
                                            " And District.DistrictnO = " & rstrec1.Fields("DISTRICTNO").Value & " And Val(Saledetail.Pno1) = '" & PCode & "'", Jcn, ADODB.CursorTypeEnum.adOpenStatic)
                                    If IsDBNull(rssale.Fields("Qty").Value) = False Then bqty = rssale.Fields("Qty").Value Else bqty = 0
                                    rssale.Close()
                                    ' Inventory lines are linked to the district through their
                                    ' party, like the sales; for example, sales of 100 with
                                    ' inventory of 15 give an achieved figure of 85.
                                    sqlst = "Select Sum(inventorydetail.quantity) As Qty From inventory,inventorydetail,District,Party" & _
                                            " Where inventory.inventoryno = inventorydetail.inventoryno And inventory.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno" & _
                                            " And Format(inventory.dateofinventory,'MMM yy') = '" & P_GMonth(r) & "'" & _
                                            " And District.DistrictnO = " & rstrec1.Fields("DISTRICTNO").Value & " And Val(inventorydetail.Pno) = '" & PCode & "'"
                                    rssalereturn.Open(sqlst, Jcn, ADODB.CursorTypeEnum.adOpenStatic)
                                    If IsDBNull(rssalereturn.Fields("Qty").Value) = False Then bqty = bqty - Val(rssalereturn.Fields("Qty").Value) Else bqty = bqty
                                    rssalereturn.Close()

                                ElseIf P_RTYPE = 2 Then

                                    ' Type 2 takes the achieved quantity from transfer-out
                                    ' documents only, again less inventory.
                                    rssale.Open("Select Sum(TransferOutdetail.quantity) As Qty From TransferOut,TransferOutdetail,District,Party" & _
                                            " Where TransferOut.Invno = TransferOutdetail.Invno And TransferOut.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno" & _
                                            " And Format(TransferOut.Invdate,'MMM yy') = '" & P_GMonth(r) & "'" & _
                                            " And District.DistrictnO = " & rstrec1.Fields("DISTRICTNO").Value & " And Val(TransferOutdetail.Pno1) = '" & PCode & "'", Jcn, ADODB.CursorTypeEnum.adOpenStatic)
                                    If IsDBNull(rssale.Fields("Qty").Value) = False Then bqty = rssale.Fields("Qty").Value Else bqty = 0
                                    rssale.Close()
                                    rssalereturn.Open("Select Sum(inventorydetail.quantity) As Qty From inventory,inventorydetail,District,Party" & _
                                       " Where inventory.inventoryno = inventorydetail.inventoryno And inventory.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno" & _
                                       " And Format(inventory.dateofinventory,'MMM yy') = '" & P_GMonth(r) & "'" & _
                                       " And District.DistrictnO = " & rstrec1.Fields("DISTRICTNO").Value & " And Val(inventorydetail.Pno) = '" & PCode & "'", Jcn, ADODB.CursorTypeEnum.adOpenStatic)
                                    If IsDBNull(rssalereturn.Fields("Qty").Value) = False Then bqty = bqty - Val(rssalereturn.Fields("Qty").Value) Else bqty = bqty
                                    rssalereturn.Close()

                                ElseIf P_RTYPE = 3 Then

                                    ' Type 3 adds sale and transfer-out quantities, then subtracts
                                    ' inventory; for example, 60 sold plus 25 transferred less 10
                                    ' in inventory gives 75.
                                    rssale.Open("Select Sum(Saledetail.quantity) As Qty From Sale,Saledetail,District,Party" & _
                                              " Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno" & _
                                              " And Format(Sale.Invdate,'MMM yy') = '" & P_GMonth(r) & "'" & _
                                              " And District.DistrictnO = " & rstrec1.Fields("DISTRICTNO").Value & " And Val(Saledetail.Pno1) = '" & PCode & "'", Jcn, ADODB.CursorTypeEnum.adOpenStatic)
                                    If IsDBNull(rssale.Fields("Qty").Value) = False Then sqty = rssale.Fields("Qty").Value Else sqty = 0
                                    rssale.Close()
                                    rssale.Open("Select Sum(TransferOutdetail.quantity) As Qty From TransferOut,TransferOutdetail,District,Party" & _
                                            " Where TransferOut.Invno = TransferOutdetail.Invno And TransferOut.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno" & _
                                            " And Format(TransferOut.Invdate,'MMM yy') = '" & P_GMonth(r) & "'" & _
                                            " And District.DistrictnO = " & rstrec1.Fields("DISTRICTNO").Value & " And Val(TransferOutdetail.Pno1) = '" & PCode & "'", Jcn, ADODB.CursorTypeEnum.adOpenStatic)
                                    If IsDBNull(rssale.Fields("Qty").Value) = False Then sretqty = rssale.Fields("Qty").Value Else sretqty = 0
                                    rssale.Close()
                                    bqty = Val(sqty) + Val(sretqty)
                                    rssalereturn.Open("Select Sum(inventorydetail.quantity) As Qty From inventory,inventorydetail,District,Party" & _
                                       " Where inventory.inventoryno = inventorydetail.inventoryno And inventory.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno" & _
                                       " And Format(inventory.dateofinventory,'MMM yy') = '" & P_GMonth(r) & "'" & _
                                       " And District.DistrictnO = " & rstrec1.Fields("DISTRICTNO").Value & " And Val(inventorydetail.Pno) = '" & PCode & "'", Jcn, ADODB.CursorTypeEnum.adOpenStatic)
                                    If IsDBNull(rssalereturn.Fields("Qty").Value) = False Then bqty = bqty - Val(rssalereturn.Fields("Qty").Value) Else bqty = bqty
                                    rssalereturn.Close()

                                End If
                            ElseIf secsale = 0 Then

                                ' Without the secsale adjustment, the three types use the same
                                ' sources as above but keep the plain sums.
                                If P_RTYPE = 1 Then

                                    rssale.Open("Select Sum(Saledetail.quantity) As Qty From Sale,Saledetail,District,Party" & _
                                            " Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno" & _
                                            " And Format(Sale.Invdate,'MMM yy') = '" & P_GMonth(r) & "'" & _
                                            " And District.DistrictnO = " & rstrec1.Fields("DISTRICTNO").Value & " And Val(Saledetail.Pno1) = '" & PCode & "'", Jcn, ADODB.CursorTypeEnum.adOpenStatic)
                                    If IsDBNull(rssale.Fields("Qty").Value) = False Then bqty = rssale.Fields("Qty").Value Else bqty = 0
                                    rssale.Close()

                                ElseIf P_RTYPE = 2 Then

                                    rssale.Open("Select Sum(TransferOutdetail.quantity) As Qty From TransferOut,TransferOutdetail,District,Party" & _
                                            " Where TransferOut.Invno = TransferOutdetail.Invno And TransferOut.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno" & _
                                            " And Format(TransferOut.Invdate,'MMM yy') = '" & P_GMonth(r) & "'" & _
                                            " And District.DistrictnO = " & rstrec1.Fields("DISTRICTNO").Value & " And Val(TransferOutdetail.Pno1) = '" & PCode & "'", Jcn, ADODB.CursorTypeEnum.adOpenStatic)
                                    If IsDBNull(rssale.Fields("Qty").Value) = False Then bqty = rssale.Fields("Qty").Value Else bqty = 0
                                    rssale.Close()

                                ElseIf P_RTYPE = 3 Then

                                    rssale.Open("Select Sum(Saledetail.quantity) As Qty From Sale,Saledetail,District,Party" & _
                                            " Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno" & _
                                            " And Format(Sale.Invdate,'MMM yy') = '" & P_GMonth(r) & "'" & _
                                            " And District.DistrictnO = " & rstrec1.Fields("DISTRICTNO").Value & " And Val(Saledetail.Pno1) = '" & PCode & "'", Jcn, ADODB.CursorTypeEnum.adOpenStatic)
                                    If IsDBNull(rssale.Fields("Qty").Value) = False Then sqty = rssale.Fields("Qty").Value Else sqty = 0
                                    rssale.Close()
                                    rssale.Open("Select Sum(TransferOutdetail.quantity) As Qty From TransferOut,TransferOutdetail,District,Party" & _
                                            " Where TransferOut.Invno = TransferOutdetail.Invno And TransferOut.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno" & _
                                            " And Format(TransferOut.Invdate,'MMM yy') = '" & P_GMonth(r) & "'" & _
                                            " And District.DistrictnO = " & rstrec1.Fields("DISTRICTNO").Value & " And Val(TransferOutdetail.Pno1) = '" & PCode & "'", Jcn, ADODB.CursorTypeEnum.adOpenStatic)
                                    If IsDBNull(rssale.Fields("Qty").Value) = False Then sretqty = rssale.Fields("Qty").Value Else sretqty = 0
                                    rssale.Close()
                                    ' Type 3 again combines both sources; a missing sum on either
                                    ' side counts as zero.
                                    bqty = Val(sqty) + Val(sretqty)
                                End If

                            End If

                            ' Target and achieved figures are written as plain numbers into this
                            ' month's first two columns.
                            .MSHFlexGrid1.set_TextMatrix(rows, lno, tqty)
                            .MSHFlexGrid1.set_TextMatrix(rows, lno + 1, bqty)
                            ' The percentage is computed only when both figures are positive, so a
                            ' zero target never divides and a sale cut below zero by inventory
                            ' shows 0.00; for example, 30 against a target of 40 gives 75.00.
                            If bqty > 0 Then
                                If tqty > 0 Then
                                    tachperc = Val(bqty) / Val(tqty) * 100
                                Else
                                    tachperc = 0
                                End If
                            Else
                                tachperc = 0
                            End If
                            .MSHFlexGrid1.set_TextMatrix(rows, lno + 2, Format(Val(tachperc), "########0.00"))

                            ' The running sums are read back from the grid text through Val, so
                            ' they add the values exactly as written into the cells.
                            tacurqty = Val(tacurqty) + Val(.MSHFlexGrid1.get_TextMatrix(rows, lno))
                            tacuholdqty = Val(tacuholdqty) + Val(.MSHFlexGrid1.get_TextMatrix(rows, lno + 1))

                            ' The same cell values feed both the district arrays and the
                            ' grand-total arrays for this month index.
                            P_Trec(r) = Val(P_Trec(r)) + Val(.MSHFlexGrid1.get_TextMatrix(rows, lno))
                            P_Srec(r) = Val(P_Srec(r)) + Val(.MSHFlexGrid1.get_TextMatrix(rows, lno + 1))
                            P_Qty(r) = Val(P_Qty(r)) + Val(.MSHFlexGrid1.get_TextMatrix(rows, lno))
                            P_SRecreturn(r) = Val(P_SRecreturn(r)) + Val(.MSHFlexGrid1.get_TextMatrix(rows, lno + 1))

                            lno = lno + 3
                        Next

                        ' After the month loop, lno points at the accumulated block, for example
                        ' column 7 with two months; its percentage follows the same positive-only
                        ' rule.
                        If UBound(P_GMonth) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(rows, lno, Val(tacurqty))
                            .MSHFlexGrid1.set_TextMatrix(rows, lno + 1, Val(tacuholdqty))
                            If tacuholdqty > 0 Then
                                If tacurqty > 0 Then
                                    tacuperc = Val(tacuholdqty) / Val(tacurqty) * 100
                                Else
                                    tacuperc = 0
                                End If
                            Else
                                tacuperc = 0
                            End If
                            .MSHFlexGrid1.set_TextMatrix(rows, lno + 2, Format(Val(tacuperc), "########0.00"))
                        End If

                        ' Cleared so the next product row starts its accumulation from zero.
                        tacurqty = 0
                        tacuholdqty = 0
                        tachperc = 0
                        tacuperc = 0

                        rssale1.MoveNext()
                    End While

                    ' A district with a single product gets no subtotal, since that product's row
                    ' already shows the same figures.
                    If Val(clm) > 1 Then

                        rows = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rows + 1
                        .MSHFlexGrid1.set_TextMatrix(rows, 0, "HQR TOTAL")

                        tacurqty = 0
                        tacuholdqty = 0

                        lno = 1

                        ' Writes each month's district sums and derives the month percentage from
                        ' them, not by averaging the product percentages.
                        For r = LBound(P_GMonth) To UBound(P_GMonth)
                            .MSHFlexGrid1.set_TextMatrix(rows, lno, Val(P_Trec(r)))
                            .MSHFlexGrid1.set_TextMatrix(rows, lno + 1, Val(P_Srec(r)))
                            If P_Srec(r) > 0 Then
                                If P_Trec(r) > 0 Then
                                    cuachqty = Val(P_Srec(r)) / Val(P_Trec(r)) * 100
                                Else
                                    cuachqty = 0
                                End If
                            Else
                                cuachqty = 0
                            End If
                            .MSHFlexGrid1.set_TextMatrix(rows, lno + 2, Format(Val(cuachqty), "########0.00"))

                            tacurqty = Val(tacurqty) + Val(.MSHFlexGrid1.get_TextMatrix(rows, lno))
                            tacuholdqty = Val(tacuholdqty) + Val(.MSHFlexGrid1.get_TextMatrix(rows, lno + 1))

                            lno = lno + 3
                        Next
                        ' The accumulated subtotal is the sum of the month subtotals, so it agrees
                        ' with adding the products' accumulated columns.
                        .MSHFlexGrid1.set_TextMatrix(rows, lno, Val(tacurqty))
                        .MSHFlexGrid1.set_TextMatrix(rows, lno + 1, Val(tacuholdqty))
                        If tacuholdqty > 0 Then
                            If tacurqty > 0 Then
                                tacuperc = Val(tacuholdqty) / Val(tacurqty) * 100
                            Else
                                tacuperc = 0
                            End If
                        Else
                            tacuperc = 0
                        End If
                        .MSHFlexGrid1.set_TextMatrix(rows, lno + 2, Format(Val(tacuperc), "########0.00"))
                    End If
                    ' Leaves an empty spacer row after each district that produced rows.
                    rows = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rows + 1

                End If
                ' Closed on every pass, including for districts with no products, so the recordset
                ' can be reopened for the next district.
                rssale1.Close()

                rstrec1.MoveNext()
            End While
            rstrec1.Close()
            ' The connection is released here; everything after this point works only from the
            ' arrays and the grid.
            Jcn.Close()

            ' The grand total appears only when at least two districts produced rows; with one
            ' district it would repeat that district's subtotal.
            If Val(cnt) > 1 Then
                rows = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = rows + 1
                .MSHFlexGrid1.set_TextMatrix(rows, 0, "GRAND TOTAL")

                tacurqty = 0
                tacuholdqty = 0
                lno = 1
                For r = LBound(P_GMonth) To UBound(P_GMonth)
                    ' The figures come from the arrays that were never reset per district, so each
                    ' month's total spans all listed districts.
                    .MSHFlexGrid1.set_TextMatrix(rows, lno, Val(P_Qty(r)))
                    .MSHFlexGrid1.set_TextMatrix(rows, lno + 1, Val(P_SRecreturn(r)))
                    If P_SRecreturn(r) > 0 Then
                        If P_Qty(r) > 0 Then
                            cuholdqty = Val(P_SRecreturn(r)) / Val(P_Qty(r)) * 100
                        Else
                            cuholdqty = 0
                        End If
                    Else
                        cuholdqty = 0
                    End If
                    .MSHFlexGrid1.set_TextMatrix(rows, lno + 2, Format(Val(cuholdqty), "########0.00"))

                    tacurqty = Val(tacurqty) + Val(.MSHFlexGrid1.get_TextMatrix(rows, lno))
                    tacuholdqty = Val(tacuholdqty) + Val(.MSHFlexGrid1.get_TextMatrix(rows, lno + 1))

                    lno = lno + 3
                Next
                .MSHFlexGrid1.set_TextMatrix(rows, lno, Val(tacurqty))
                .MSHFlexGrid1.set_TextMatrix(rows, lno + 1, Val(tacuholdqty))
                If tacuholdqty > 0 Then
                    If tacurqty > 0 Then
                        tacuperc = Val(tacuholdqty) / Val(tacurqty) * 100
                    Else
                        tacuperc = 0
                    End If
                Else
                    tacuperc = 0
                End If
                .MSHFlexGrid1.set_TextMatrix(rows, lno + 2, Format(Val(tacuperc), "########0.00"))

            End If
            ' Adds a trailing blank row, keeps row 0 as the fixed header and places the cursor on
            ' the first data row.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            ' Rebuilds the label font from its current name and size so only the bold style
            ' changes.
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            ' The dates in the heading come from cdt1 and cdt2 in dd/MM/yy form, while the figures
            ' themselves are selected by the month strings.
            .Label3.Text = "TARGET ACHIEVEMENT REPORT [ PRODUCT WISE ] FROM " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Text = "TARGET ACHIEVEMENT REPORT"
            .Show()
            ' Passes the window title, the first 200 characters of the heading, the connection
            ' string and the operator name to WriteUserlog.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With
        Exit Sub

loop1:
        ' Shows the error description and number, then resumes at the statement after the one that
        ' failed.
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next
    End Sub

End Class
