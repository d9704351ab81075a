Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Drawing
Partial Public Class PmsMGTReportNet4
    '**********************************SK_StatewiseSaleVsSampleReport_g160318*******************************************
    Public Sub SK_StatewiseSaleVsSampleReport_g160318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal P_Mnth As Object, ByVal ch_k As Object, ByVal P_GMonth As Object, ByVal p_m As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Fills myform's grid with a month-by-month comparison of sale quantity against sample
        ' quantity for the chosen states. It walks each state's areas and each area's districts,
        ' which act as headquarters. For every district it lists the saleable products sold or
        ' sampled there, grouped by their linked sample product, and reads each month's summed
        ' sale quantity per product and summed sample quantity per sample product. The same
        ' month-indexed arrays collect group, district, area, state and grand sums. A TOTAL, HQ
        ' TOTAL, AREA TOTAL, STATE TOTAL or GRAND TOTAL row is written only when that level holds
        ' more than one member.
        On Error Resume Next
        Dim PROGBAR1 As Object
        Dim tStn As Object
        Dim Cnt As Object
        Dim C1 As Object
        Dim IRCnt As Object
        Dim UnCnt As Object
        Dim tArea As Object
        Dim Cnt2 As Object
        Dim uCnt As Object
        Dim iGCoCd As Object
        Dim tHqNo As Object
        Dim tSal_Qry1 As Object
        Dim tSamp_Qry As Object
        Dim tSal_Qry As Object
        Dim RcCnt As Object
        Dim ch_Prd As Object
        Dim tRow As Object
        Dim iSamp_Prd As Object
        Dim totpqty As Object
        Dim totpamt As Object
        Dim tdpqty As Object
        Dim TRat As Object
        Dim Ch_Val As Object
        Dim tSamp_Prd As Object
        Dim Conv As Object '''050508
        Dim iExlCnt As Object
        Dim PROGBAR As String
        ' The ten arrays hold one entry per month. The ..._Sale and _Qty arrays carry sale
        ' quantity, and the ..._Samp_Qty, SampQty and _Amt arrays carry sample quantity. tPrmx_Qty
        ' and tPrmx_Amt cover the current sample-product group, iHq_ the district, iArea_ the area
        ' and iStn_ the state. tPrd_Qty and tSamp_Qty cover the whole report.
        Dim tPrd_Qty() As Object
        Dim iHq_Sale() As Object
        Dim tPrmx_Qty() As Object
        Dim iStn_sale() As Object
        Dim iArea_Sale() As Object
        Dim tSamp_Qty() As Object
        Dim iHq_Samp_Qty() As Object
        Dim tPrmx_Amt() As Object
        Dim iStn_Samp_Qty() As Object
        Dim iArea_SampQty() As Object

        Dim DbCnt As ADODB.Connection
        DbCnt = New ADODB.Connection
        ' The connection string is also kept in ADOStrcnn, which is not local to this routine.
        ADOStrcnn = constring
        DbCnt.Open(constring)

        With myform
            .Label3.Text = "SALE VS SAMPLE REPORT STATE WISE"

            Dim cdrStat As ADODB.Recordset
            Dim cdrArr As ADODB.Recordset
            Dim cdrHQ As ADODB.Recordset
            cdrStat = New ADODB.Recordset
            cdrArr = New ADODB.Recordset
            cdrHQ = New ADODB.Recordset
            Dim cdrArea As ADODB.Recordset
            cdrArea = New ADODB.Recordset

            Dim dpt1 As Object
            Dim dpt2 As Object

            dpt1 = cdt1
            dpt2 = cdt2

            ' Each array gets p_m slots, indexed 0 to p_m - 1. They are later indexed by position
            ' in P_GMonth, so the indexes fit only when p_m equals the number of months and
            ' P_GMonth starts at 0. With three months, p_m is 3 and slots 0 to 2 are used.
            ReDim tPrd_Qty((p_m - 1))
            ReDim iHq_Sale((p_m - 1))
            ReDim tPrmx_Qty((p_m - 1))
            ReDim iStn_sale((p_m - 1))
            ReDim iArea_Sale((p_m - 1))
            ReDim tSamp_Qty((p_m - 1))
            ReDim iHq_Samp_Qty((p_m - 1))
            ReDim tPrmx_Amt((p_m - 1))
            ReDim iStn_Samp_Qty((p_m - 1))
            ReDim iArea_SampQty((p_m - 1))
            ' Row 0 is the header and row 1 stays blank. Every later row is appended by raising
            ' Rows by one and writing to the new last row.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(2)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "Product Name")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "Sample Product")
            .MSHFlexGrid1.set_ColWidth(1, 3000)
            .MSHFlexGrid1.set_ColAlignment(1, 1)

            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            ' From here on p_m is reused as the month loop variable, so the value passed in only
            ' sizes the arrays. Each month adds a Sale column and a Sample column. With three
            ' months they fill columns 2 to 7.
            For p_m = LBound((P_GMonth)) To UBound((P_GMonth))
                iGCoCd = .MSHFlexGrid1.get_Cols()
                .MSHFlexGrid1.set_Cols(iGCoCd + 2)
                .MSHFlexGrid1.set_TextMatrix(0, iGCoCd, UCase(P_GMonth(p_m)) & "(Sale)")
                .MSHFlexGrid1.set_ColWidth(iGCoCd, 1600)
                .MSHFlexGrid1.set_ColAlignment(iGCoCd, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(iGCoCd, 1)
                .MSHFlexGrid1.set_TextMatrix(0, iGCoCd + 1, "Sample")
                .MSHFlexGrid1.set_ColWidth(iGCoCd + 1, 1600)
                .MSHFlexGrid1.set_ColAlignment(iGCoCd + 1, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(iGCoCd + 1, 1)
            Next
            ' Three columns close the layout: summed sale, summed sample, and sample as a
            ' percentage of sale. With three months they are columns 8, 9 and 10. Column 8 is
            ' where tdpqty lands after starting at 2 and stepping by 2 for each month.
            iGCoCd = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(iGCoCd + 3)
            .MSHFlexGrid1.set_TextMatrix(0, iGCoCd, "TOTAL(Sale)")
            .MSHFlexGrid1.set_ColAlignment(iGCoCd, 7)
            .MSHFlexGrid1.set_ColWidth(iGCoCd, 1800)
            .MSHFlexGrid1.set_ColAlignmentFixed(iGCoCd, 1)
            .MSHFlexGrid1.set_TextMatrix(0, iGCoCd + 1, "TOTAL(Sample)")
            .MSHFlexGrid1.set_ColAlignment(iGCoCd + 1, 7)
            .MSHFlexGrid1.set_ColWidth(iGCoCd + 1, 1800)
            .MSHFlexGrid1.set_ColAlignmentFixed(iGCoCd + 1, 1)
            .MSHFlexGrid1.set_TextMatrix(0, iGCoCd + 2, "Sale/Sample %")
            .MSHFlexGrid1.set_ColAlignment(iGCoCd + 2, 7)
            .MSHFlexGrid1.set_ColWidth(iGCoCd + 2, 1800)
            .MSHFlexGrid1.set_ColAlignmentFixed(iGCoCd + 2, 1)

            Dim CrcStat As ADODB.Recordset
            CrcStat = New ADODB.Recordset

            Dim qFld_StatesTmp As Object
            ' P_TPROD1 goes into the IN list as it stands, so it must already be a comma list of
            ' quoted state names. Sorting by name sets the order of the state blocks.
            qFld_StatesTmp = "SELECT STATE.* FROM STATE WHERE STATE.STATENAME IN(" & P_TPROD1 & ") ORDER BY STATENAME"
            CrcStat.Open(qFld_StatesTmp, DbCnt, CursorTypeEnum.adOpenStatic)
            If CrcStat.RecordCount > 0 Then
                CrcStat.MoveFirst()
            End If
            Dim stncount As Long
            stncount = CrcStat.RecordCount

            While Not CrcStat.EOF
                ' The progress window is used only when letterformat is 0.
                If letterformat = 0 Then

                    Dim rcount As Object
                    rcount = CrcStat.AbsolutePosition
                    Dim tppos As Long
                    tppos = rcount

                    Dim myreportname As Object
                    myreportname = "SALE VS SAMPLE REPORT STATE WISE FROM " & cdt1 & " To " & cdt2

                    ' AbsolutePosition is 1 for the first state, and that state opens the progress
                    ' window. For each later state, a True result from pmsProcessStatus closes the
                    ' connection and ends the routine. The rows built so far stay in the grid, and
                    ' the form is not shown.
                    If Val(tppos) = 1 Then
                        PROGBAR1 = pmsSetProcess("Please Wait !!! Preparing Report.....", myreportname)
                    Else
                        If pmsProcessStatus(PROGBAR1, "") Then
                            DbCnt.Close()
                            Exit Sub
                        End If
                    End If
                    '*****PROGRESS CODE
                    PROGBAR = "Gathering Information....."
                End If

                tStn = 5
                ' Cnt counts this state's districts that produced rows, and it decides whether a
                ' STATE TOTAL row is written.
                Cnt = 0
                C1 = 0
                IRCnt = 0
                UnCnt = 0

                ' The state, area and district sums start at zero for each state. tPrd_Qty and
                ' tSamp_Qty are not reset here, so they keep adding across all states for the
                ' grand total.
                For p_m = LBound((P_GMonth)) To UBound((P_GMonth))
                    iStn_sale((p_m)) = 0
                    iStn_Samp_Qty((p_m)) = 0
                    iArea_Sale((p_m)) = 0
                    iArea_SampQty((p_m)) = 0
                    iHq_Sale((p_m)) = 0
                    iHq_Samp_Qty((p_m)) = 0
                    tPrmx_Qty((p_m)) = 0
                    tPrmx_Amt((p_m)) = 0
                Next
                ' The state number is read back by name. Single quotes are doubled so that a name
                ' holding an apostrophe stays inside the SQL literal.
                cdrStat.Open("Select * From State Where Statename = '" & Replace(CrcStat.Fields("STATENAME").Value & "", "'", "''") & "'", (DbCnt), CursorTypeEnum.adOpenStatic)
                Dim tstnno As Object
                tstnno = cdrStat.Fields("Stateno").Value
                cdrStat.Close()

                ' Areas are matched on the numeric value of their state number.
                cdrArea.Open("Select * From Area Where Val(Stateno) = '" & Replace(tstnno & "", "'", "''") & "'", (DbCnt), CursorTypeEnum.adOpenStatic)

                While Not cdrArea.EOF
                    ' For each area, its sums and the district count Cnt2 start at zero. Cnt2
                    ' later decides the AREA TOTAL row.
                    For p_m = LBound((P_GMonth)) To UBound((P_GMonth))
                        iArea_Sale((p_m)) = 0
                        iArea_SampQty((p_m)) = 0
                        iHq_Sale((p_m)) = 0
                        iHq_Samp_Qty((p_m)) = 0
                        tPrmx_Qty((p_m)) = 0
                        tPrmx_Amt((p_m)) = 0
                    Next
                    tArea = 5
                    C1 = 0
                    IRCnt = 0
                    UnCnt = 0
                    Cnt2 = 0

                    Dim tareano As Object
                    tareano = cdrArea.Fields("Areano").Value
                    cdrHQ.Open("Select * From District Where Val(Areano) = '" & Replace(tareano & "", "'", "''") & "'", DbCnt, ADODB.CursorTypeEnum.adOpenStatic)

                    While Not cdrHQ.EOF
                        IRCnt = 0
                        UnCnt = 0

                        ' tHqNo is matched against Party.Partydistrict for sales and against
                        ' Sample.headqtr for samples.
                        tHqNo = cdrHQ.Fields("Districtno").Value
                        Dim totppqty As Object
                        totppqty = 0

                        ' First half of the product list: saleable products sold to parties of
                        ' this district in any month of P_Mnth. P_Mnth is inserted as given, so it
                        ' must be a quoted list in the 'MMMyy' form. The list is limited to
                        ' products whose saleableno is above totppqty, which is 0.
                        tSal_Qry1 = "Select Distinct Product.Pname As Product , Product.Pno1 As Prdno , Product.saleableno As Sampno,Product.sampleconvfactor As Conv From Product ,Saledetail , Sale , Party Where Sale.Invno = Saledetail.Invno And Saledetail.Pno1 = Product.Pno1 And Sale.Pcode = Party.Pcode And Format(Sale.Invdate,'MMMyy') In (" & P_Mnth & ") And VAl(Party.Partydistrict) = '" & Replace(tHqNo & "", "'", "''") & "' And Val(Product.saleableno) > '" & totppqty & "' And Product.saleable = true"
                        ' Second half: saleable products whose saleableno was issued as a sample
                        ' at this headquarters in those months. Such a product is listed even if
                        ' it had no sales.
                        tSamp_Qry = "Select Distinct Product.Pname As Product , Product.Pno1 As Prdno,Product.saleableno As Sampno,Product.sampleconvfactor As Conv From Product ,Sampledetail , Sample Where Sample.Invno = Sampledetail.Invno And Sampledetail.Pno1 = Product.saleableno And Format(Sample.Invdate,'MMMyy') In (" & P_Mnth & ") And VAl(Sample.headqtr) = '" & Replace(tHqNo & "", "'", "''") & "' And Product.saleable = true"

                        ' Union removes products found by both halves. Ordering by Sampno keeps
                        ' the products that share one sample product next to each other, and the
                        ' group detection below depends on that order.
                        tSal_Qry = tSal_Qry1 & " Union " & tSamp_Qry & " Order By Sampno,Product"

                        cdrArr.Open(tSal_Qry, DbCnt, ADODB.CursorTypeEnum.adOpenStatic)
                        RcCnt = cdrArr.RecordCount

                        ' A district with no products adds no rows and is not counted at any
                        ' level.
                        If RcCnt > 0 Then

                            ch_Prd = 0

                            If tStn > 0 Then
                                tStn = 0
                            End If
                            ' uCnt, Cnt and Cnt2 count the districts that have products, for the
                            ' grand, state and area totals. uCnt is never reset, so it spans all
                            ' states.
                            uCnt = uCnt + 1
                            ' Each district with products writes its own STATE, ARE and HQ heading
                            ' rows before its product rows.
                            tRow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = tRow + 1
                            .MSHFlexGrid1.set_TextMatrix(tRow, 0, "STATE" & CrcStat.Fields("STATENAME").Value)
                            .MSHFlexGrid1.Row = tRow
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellBackColor = Color.Yellow

                            If tArea > 0 Then
                                tArea = 0
                            End If
                            Cnt = Cnt + 1
                            tRow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = tRow + 1
                            .MSHFlexGrid1.set_TextMatrix(tRow, 0, "ARE" & cdrArea.Fields("Areaname").Value)

                            .MSHFlexGrid1.Row = tRow
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True

                            Cnt2 = Cnt2 + 1
                            tRow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = tRow + 1
                            .MSHFlexGrid1.set_TextMatrix(tRow, 0, "HQ" & cdrHQ.Fields("Districtname").Value)
                            .MSHFlexGrid1.Row = tRow
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True

                            ' Group and district sums start at zero for this district.
                            For p_m = LBound((P_GMonth)) To UBound((P_GMonth))
                                iHq_Sale((p_m)) = 0
                                iHq_Samp_Qty((p_m)) = 0
                                tPrmx_Qty((p_m)) = 0
                                tPrmx_Amt((p_m)) = 0
                            Next

                            UnCnt = 0

                            While Not cdrArr.EOF
                                tRow = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = tRow + 1

                                iSamp_Prd = cdrArr.Fields("Sampno").Value
                                ' A change in Sampno from the previous row starts a new
                                ' sample-product group. ch_Prd is set to 0 for each district, so
                                ' the district's first product always opens a group.
                                If Val(iSamp_Prd) <> Val(ch_Prd) Then
                                    ' If the group that just ended had more than one product, the
                                    ' new row becomes that group's TOTAL row, filled from
                                    ' tPrmx_Qty and tPrmx_Amt. A further row is then appended for
                                    ' the current product.
                                    If Val(UnCnt) > 1 Then
                                        totpqty = 0
                                        totpamt = 0

                                        .MSHFlexGrid1.set_TextMatrix(tRow, 0, "TOTAL")
                                        tdpqty = 2
                                        For p_m = LBound((P_GMonth)) To UBound((P_GMonth))
                                            .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty, tPrmx_Qty(p_m))
                                            totpqty = Val(totpqty) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty)
                                            .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 1, tPrmx_Amt(p_m))
                                            totpamt = Val(totpamt) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty + 1)
                                            tdpqty = tdpqty + 2
                                        Next

                                        .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty, Val(totpqty))
                                        .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 1, Val(totpamt))

                                        If Val(totpqty) > 0 Then
                                            ' The percentage is sample over sale, times 100. A
                                            ' sale of 200 and a sample of 50 give 25.00. With no
                                            ' sale, TRat stays at its cleared value of 0 and 0.00
                                            ' is shown.
                                            TRat = (Val(totpamt) / Val(totpqty)) * 100
                                        End If

                                        .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 2, Format(Val(TRat), "########0.00"))
                                        totpqty = 0
                                        totpamt = 0
                                        TRat = 0
                                        tRow = .MSHFlexGrid1.Rows
                                        .MSHFlexGrid1.Rows = tRow + 1
                                    Else
                                        ' Otherwise the row above gets its total and percentage
                                        ' columns rewritten from the group sums. For a
                                        ' single-product group these match the values already
                                        ' there.
                                        If Val(tRow) > 3 Then
                                            totpqty = 0
                                            totpamt = 0
                                            TRat = 0
                                            tdpqty = 2

                                            For p_m = LBound((P_GMonth)) To UBound((P_GMonth))
                                                totpqty = Val(totpqty) + Val(tPrmx_Qty(p_m))
                                                totpamt = Val(totpamt) + Val(tPrmx_Amt(p_m))
                                                tdpqty = tdpqty + 2
                                            Next
                                            .MSHFlexGrid1.set_TextMatrix(tRow - 1, tdpqty, Val(totpqty))
                                            .MSHFlexGrid1.set_TextMatrix(tRow - 1, tdpqty + 1, Val(totpamt))
                                            If Val(totpqty) > 0 Then
                                                TRat = (Val(totpamt) / Val(totpqty)) * 100
                                            End If

                                            .MSHFlexGrid1.set_TextMatrix(tRow - 1, tdpqty + 2, Format(Val(TRat), "########0.00"))

                                        End If

                                    End If

                                    ' The sample product's name goes in column 1 of the group's
                                    ' first row only. It is looked up by a Pno1 equal to the
                                    ' Sampno.
                                    cdrStat.Open("Select * From Product Where val(Pno1) = '" & Replace(iSamp_Prd & "", "'", "''") & "'")
                                    .MSHFlexGrid1.set_TextMatrix(tRow, 1, cdrStat.Fields("Pname").Value)
                                    cdrStat.Close()

                                    ' The new group's sums start at zero. Ch_Val marks that sample
                                    ' quantities are still to be read, and IRCnt counts groups for
                                    ' the HQ TOTAL row.
                                    For p_m = LBound((P_GMonth)) To UBound((P_GMonth))
                                        tPrmx_Qty((p_m)) = 0
                                        tPrmx_Amt((p_m)) = 0
                                    Next
                                    Ch_Val = 5
                                    UnCnt = 0
                                    IRCnt = IRCnt + 1
                                End If

                                ch_Prd = cdrArr.Fields("Sampno").Value
                                .MSHFlexGrid1.set_TextMatrix(tRow, 0, cdrArr.Fields("Product").Value)

                                tSamp_Prd = cdrArr.Fields("Prdno").Value
                                ' A blank conversion factor counts as 0.
                                If cdrArr.Fields("Conv").Value.ToString() <> "" Then '050508
                                    Conv = cdrArr.Fields("Conv").Value '050508
                                Else
                                    Conv = 0
                                End If

                                tdpqty = 2

                                For p_m = LBound((P_GMonth)) To UBound((P_GMonth))

                                    ' Reads the sale quantity for this product, district and
                                    ' month. P_GMonth entries are matched against the 'MMM yy'
                                    ' form, with a space, unlike P_Mnth. A Null sum is written as
                                    ' 0.
                                    cdrStat.Open("Select Sum(Saledetail.Quantity) As Qty From Saledetail , Sale , Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Format(Sale.Invdate,'MMM yy') = '" & Replace(P_GMonth(p_m) & "", "'", "''") & "' And Val(Saledetail.Pno1) = '" & Replace(tSamp_Prd & "", "'", "''") & "' And VAl(Party.Partydistrict) = '" & Replace(tHqNo & "", "'", "''") & "'", (DbCnt), ADODB.CursorTypeEnum.adOpenStatic)
                                    If cdrStat.Fields("Qty").Value.ToString() <> "" Then
                                        iExlCnt = cdrStat.Fields("Qty").Value
                                    Else
                                        iExlCnt = 0
                                    End If
                                    If Val(iExlCnt) > 0 Then
                                        ' When ch_k is 1, a positive quantity is scaled by Conv
                                        ' percent. For example, 40 with Conv 25 gives 10, and a
                                        ' factor of 0 gives 0.
                                        If ch_k = 1 Then
                                            iExlCnt = Val(iExlCnt) * Val(Conv) / 100 '050508
                                        End If
                                    End If

                                    ' The value is written to its month's Sale cell. It is then
                                    ' read back from the grid into the row total and into the
                                    ' group, district, grand, state and area sums.
                                    .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty, Val(iExlCnt)) '050508

                                    totpqty = Val(totpqty) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty)
                                    iHq_Sale(p_m) = Val(iHq_Sale(p_m)) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty)
                                    tPrd_Qty(p_m) = Val(tPrd_Qty(p_m)) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty)
                                    iStn_sale(p_m) = Val(iStn_sale(p_m)) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty)
                                    iArea_Sale(p_m) = Val(iArea_Sale(p_m)) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty)
                                    tPrmx_Qty(p_m) = Val(tPrmx_Qty(p_m)) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty)

                                    cdrStat.Close()

                                    ' The sample quantity depends only on the sample product, so
                                    ' it is read for the group's first row only. Reading it on
                                    ' every product of the group would count it several times. The
                                    ' group's later rows keep blank Sample cells.
                                    If Val(Ch_Val) > 0 Then
                                        cdrStat.Open("Select Sum(Sampledetail.Quantity) As Qty From Sampledetail , Sample Where Sample.Invno = Sampledetail.Invno And Format(Sample.Invdate,'MMM yy') = '" & Replace(P_GMonth(p_m) & "", "'", "''") & "' And Val(Sampledetail.Pno1) = '" & Replace(iSamp_Prd & "", "'", "''") & "' And VAl(Sample.headqtr) = '" & Replace(tHqNo & "", "'", "''") & "'", (DbCnt), ADODB.CursorTypeEnum.adOpenStatic)
                                        If cdrStat.Fields("Qty").Value.ToString() <> "" Then
                                            .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 1, cdrStat.Fields("Qty").Value)

                                        Else

                                            .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 1, 0)

                                        End If
                                        totpamt = Val(totpamt) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty + 1)

                                        iHq_Samp_Qty(p_m) = Val(iHq_Samp_Qty(p_m)) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty + 1)
                                        tSamp_Qty(p_m) = Val(tSamp_Qty(p_m)) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty + 1)
                                        iStn_Samp_Qty(p_m) = Val(iStn_Samp_Qty(p_m)) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty + 1)
                                        iArea_SampQty(p_m) = Val(iArea_SampQty(p_m)) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty + 1)
                                        tPrmx_Amt(p_m) = Val(tPrmx_Amt(p_m)) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty + 1)
                                        cdrStat.Close()
                                    End If

                                    tdpqty = tdpqty + 2
                                Next

                                ' Clearing Ch_Val after the first row stops the sample reads for
                                ' the rest of the group.
                                If Val(Ch_Val) > 0 Then
                                    Ch_Val = 0
                                End If
                                ' Writes the row totals: summed sale, summed sample and the
                                ' percentage. The row sums are then cleared, and UnCnt counts the
                                ' row in its group.
                                .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty, Val(totpqty))
                                .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 1, Val(totpamt))
                                If Val(totpqty) > 0 Then
                                    TRat = (Val(totpamt) / Val(totpqty)) * 100
                                End If

                                .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 2, Format(Val(TRat), "########0.00"))
                                totpqty = 0
                                totpamt = 0
                                TRat = 0
                                UnCnt = UnCnt + 1

                                cdrArr.MoveNext()
                            End While
                            ' After the last product, the open group is closed the same way as at
                            ' a group change. A TOTAL row is added only if the group held more
                            ' than one product. Otherwise the last row's totals are rewritten from
                            ' the group sums.
                            If Val(UnCnt) > 1 Then
                                tRow = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = tRow + 1
                                .MSHFlexGrid1.set_TextMatrix(tRow, 0, "TOTAL")
                                tdpqty = 2

                                For p_m = LBound((P_GMonth)) To UBound((P_GMonth))
                                    .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty, tPrmx_Qty(p_m))
                                    totpqty = Val(totpqty) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty)
                                    .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 1, tPrmx_Amt(p_m))
                                    totpamt = Val(totpamt) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty + 1)
                                    tdpqty = tdpqty + 2
                                Next

                                .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty, Val(totpqty))
                                .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 1, Val(totpamt))

                                If Val(totpqty) > 0 Then
                                    TRat = (Val(totpamt) / Val(totpqty)) * 100
                                End If
                                .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 2, Format(Val(TRat), "########0.00"))
                                totpqty = 0
                                totpamt = 0
                                TRat = 0
                                UnCnt = 0
                            Else
                                totpqty = 0
                                totpamt = 0
                                TRat = 0
                                tdpqty = 2

                                For p_m = LBound((P_GMonth)) To UBound((P_GMonth))
                                    totpqty = Val(totpqty) + Val(tPrmx_Qty(p_m))
                                    totpamt = Val(totpamt) + Val(tPrmx_Amt(p_m))
                                    tdpqty = tdpqty + 2
                                Next

                                .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty, Val(totpqty))
                                .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 1, Val(totpamt))

                                If Val(totpqty) > 0 Then
                                    TRat = (Val(totpamt) / Val(totpqty)) * 100
                                End If
                                .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 2, Format(Val(TRat), "########0.00"))
                                totpqty = 0
                                totpamt = 0
                                TRat = 0
                                UnCnt = 0
                            End If

                            ' HQ TOTAL is added only when the district had more than one
                            ' sample-product group. It sums the district arrays month by month.
                            If Val(IRCnt) > 1 Then
                                tRow = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = tRow + 1
                                .MSHFlexGrid1.set_TextMatrix(tRow, 0, "HQ TOTAL")
                                tdpqty = 2

                                For p_m = LBound((P_GMonth)) To UBound((P_GMonth))
                                    .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty, iHq_Sale((p_m)))
                                    totpqty = Val(totpqty) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty)
                                    .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 1, iHq_Samp_Qty((p_m)))
                                    totpamt = Val(totpamt) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty + 1)
                                    tdpqty = tdpqty + 2
                                Next

                                .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty, Val(totpqty))
                                .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 1, Val(totpamt))

                                If Val(totpqty) > 0 Then
                                    TRat = (Val(totpamt) / Val(totpqty)) * 100
                                End If
                                .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 2, Format(Val(TRat), "########0.00"))
                                totpqty = 0
                                totpamt = 0
                                TRat = 0
                            End If

                        End If
                        ' The product list is closed for every district, including one with no
                        ' products, so that cdrArr can be reopened for the next district.
                        cdrArr.Close()
                        cdrHQ.MoveNext()
                    End While
                    cdrHQ.Close()

                    ' AREA TOTAL needs more than one district with products in the area.
                    If Val(Cnt2) > 1 Then
                        totpqty = 0
                        totpamt = 0
                        TRat = 0

                        tRow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = tRow + 1
                        .MSHFlexGrid1.set_TextMatrix(tRow, 0, "AREA TOTAL")

                        tdpqty = 2

                        For p_m = LBound((P_GMonth)) To UBound((P_GMonth))

                            .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty, iArea_Sale((p_m)))
                            totpqty = Val(totpqty) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty)

                            .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 1, iArea_SampQty((p_m)))
                            totpamt = Val(totpamt) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty + 1)

                            tdpqty = tdpqty + 2
                        Next

                        .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty, Val(totpqty))
                        .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 1, Val(totpamt))

                        If Val(totpqty) > 0 Then
                            TRat = (Val(totpamt) / Val(totpqty)) * 100
                        End If
                        .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 2, Format(Val(TRat), "########0.00"))
                        totpqty = 0
                        totpamt = 0
                        TRat = 0
                    End If
                    cdrArea.MoveNext()
                End While
                cdrArea.Close()

                ' STATE TOTAL needs more than one district with products in the state, counted
                ' across all its areas. A blank row follows it.
                If Val(Cnt) > 1 Then
                    tdpqty = 2
                    totpqty = 0
                    totpamt = 0
                    TRat = 0
                    tRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = tRow + 1
                    .MSHFlexGrid1.set_TextMatrix(tRow, 0, "STATE TOTAL")
                    .MSHFlexGrid1.Row = tRow
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True

                    For p_m = LBound((P_GMonth)) To UBound((P_GMonth))

                        .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty, iStn_sale((p_m)))
                        totpqty = Val(totpqty) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty)

                        .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 1, iStn_Samp_Qty((p_m)))
                        totpamt = Val(totpamt) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty + 1)

                        tdpqty = tdpqty + 2
                    Next

                    .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty, Val(totpqty))
                    .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 1, Val(totpamt))

                    If Val(totpqty) > 0 Then
                        TRat = (Val(totpamt) / Val(totpqty)) * 100
                    End If
                    .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 2, Format(Val(TRat), "########0.00"))
                    totpqty = 0
                    totpamt = 0
                    TRat = 0
                    tRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = tRow + 1
                End If
                CrcStat.MoveNext()
            End While

            ' GRAND TOTAL needs more than one district with products in the whole run. It uses
            ' tPrd_Qty and tSamp_Qty, which are never reset.
            If Val(uCnt) > 1 Then
                tdpqty = 2
                tRow = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = tRow + 1
                .MSHFlexGrid1.set_TextMatrix(tRow, 0, "GRAND TOTAL")
                .MSHFlexGrid1.Row = tRow
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellFontBold = True

                For p_m = LBound((P_GMonth)) To UBound((P_GMonth))

                    .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty, tPrd_Qty(p_m))
                    totpqty = Val(totpqty) + .MSHFlexGrid1.get_TextMatrix(tRow, tdpqty)

                    .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 1, Val(tSamp_Qty(p_m)))
                    totpamt = Val(totpamt) + Val(.MSHFlexGrid1.get_TextMatrix(tRow, tdpqty + 1))

                    tdpqty = tdpqty + 2
                Next

                .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty, Val(totpqty))
                .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 1, Val(totpamt))

                If Val(totpqty) > 0 Then
                    TRat = (Val(totpamt) / Val(totpqty)) * 100
                End If
                .MSHFlexGrid1.set_TextMatrix(tRow, tdpqty + 2, Format(Val(TRat), "########0.00"))
                totpqty = 0
                totpamt = 0
                TRat = 0
            End If

            ' A blank row closes the grid. The header row is made fixed, and a row is added first
            ' if the grid has only one. The first column is also made fixed.
            tRow = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = tRow + 1

            If .MSHFlexGrid1.Rows > 1 Then
                .MSHFlexGrid1.FixedRows = 1
            Else
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.FixedRows = 1
            End If
            If .MSHFlexGrid1.get_Cols() > 1 Then
                .MSHFlexGrid1.FixedCols = 1
            Else
                .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols() + 1)
            End If
            .MSHFlexGrid1.FixedCols = 1

            ' The form is shown only when the run reaches this point, and the progress window is
            ' closed after it.
            .Show()
        End With
        pmsCloseProcess(PROGBAR1)

Exit_Sub:
        ' The connection is closed once the grid is complete.
        DbCnt.Close()
        Exit Sub
ErrTrap:
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next

        '*****PROGRESS CODE END
    End Sub

End Class
