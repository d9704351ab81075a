' Builds a headquarters-and-party inventory report in a flex grid on a form passed in by the
' caller, reading its figures over an ADO connection. The one method first walks the date range
' day by day to split it into reporting periods, using fyeardetail rows where they exist and
' calendar months otherwise. It then sizes its label, date and total arrays to that period count.
' For each "$"-separated headquarters name it lists the parties with activity and, for each party
' and period, queries opening inventory, sales, current inventory, credit notes and collections,
' deriving two balance columns. Per-headquarters and grand totals are kept in parallel arrays and
' written as total rows.
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' myform must expose Show, MSHFlexGrid1 and Label3; P_RTYPE selects 1 primary sales, 2
    ''' transfers out, 3 both; P_HQ holds district names joined by "$". cdt1, cdt2, p_Dt1 and p_Dt2
    ''' are overwritten with the widened period bounds before any party query runs.
    ''' </summary>
    Public Sub SK_CommonReport_g160318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_HQ As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With Resume Next, a failing statement is skipped and the next one runs, so a failed
        ' query or grid call does not stop the report; later lines then work with whatever the
        ' variables already held.
        On Error Resume Next
        Dim pmsErrorLog As New clsPmsErrorLog
        Dim cDB As New ADODB.Connection
        ADOStrcnn = constring
        cDB.Open((constring))
        Dim mframe As Object = myform
        Dim rsRes As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim arrtype, gsdate, gedate, month, RStr, gRec, condtion, compareMonth As Object
        Dim LArr(), CArr(), RArr(), gArr(), tArr(), gRa1Arr(), lArr1() As Object
        Dim gRa2Arr(), lArr2(), gRa3Arr(), lArr3(), gRa4Arr(), lArr4(), gLastArr() As Object
        Dim gResult(), gdate1(), gdate2() As Object
        Dim iRow, iCol, arrHeader11 As Object
        Dim Proc_window As Object
        Dim gstrSQL, gstrSQL1, gstrSQL2, gstrSQL3, strQry As Object
        Dim farr1primaHeader1, iCount1primaHeader1, pValue, hrec, totrow, trec, tot, pcode, tcnt As Object
        Dim gopen, gclose, prevMonth, prevmon, prevMonth1 As Object
        Dim openval, psval, psval1, psval2, purval, creval, mdval, currbal, secbal As Object
        Dim hqNo As Long
        Dim CaptionStg As String
        '********  DEFINE VARIABLES ***********

        '***********CODE FOR FINDING MONTH COUNT ********************
        gsdate = cdt1
        gedate = cdt2
        ' First pass only counts periods into gRec, so the result arrays can be dimensioned before
        ' the second pass fills them.
        While gsdate <= gedate
            month = Format(gsdate, "MMM yy")
            ' Looks for a fyeardetail row whose month column formats to the same "MMM yy" label as
            ' the current day; such a row defines the period bounds in fdate and todate.
            Call rsRes.Open("Select * From fyeardetail Where Format(month,'MMM yy') = '" & month & "'", cDB, ADODB.CursorTypeEnum.adOpenStatic)
            Dim foc As Object = rsRes.RecordCount
            If foc > 0 Then
                arrtype = Format(rsRes.Fields("month").Value, "MMM yy")
                ' Jumping forward to the period's todate skips the rest of that period. The day
                ' added at the bottom then lands on the first day after it. A day of the month
                ' after that todate stays, so the walk goes on.
                If rsRes.Fields("todate").Value > gsdate Then gsdate = rsRes.Fields("todate").Value
            Else
                arrtype = Format(gsdate, "MMM yy")
            End If
            call rsres.Close()
            ' RStr starts as Nothing, so the first day always opens a period; after that a new
            ' period is counted only when the label changes. For example, a range touching three
            ' calendar months with no fyeardetail rows gives gRec = 3.
            If UCase(arrtype) <> UCase(RStr) Then
                RStr = arrtype
                Call rsRes.Open("Select * From fyeardetail Where Format(month,'MMM yy') = '" & RStr & "'", cDB, ADODB.CursorTypeEnum.adOpenStatic)
                Dim frec As Object = rsRes.RecordCount
                If frec > 0 Then
                    ' Moves the cursor to the end of the period so the DateAdd below starts the
                    ' next one.
                    gsdate = Format(rsRes.Fields("todate").Value, "dd/MM/yyyy")
                End If
                ' Val treats the initial Nothing as 0, so the first increment gives 1.
                gRec = Val(gRec) + 1
                call rsres.Close()
            End If
            gsdate = DateAdd("d", 1, gsdate)
        End While
        '****** CODE END FOR FIND OUT MONTH COUNT ***************
        '====== CODE FOR FIND OPENING AND CLOSING DATE =================================
        arrtype = ""
        RStr = ""
        month = ""
        ' Second pass restarts from cdt1, which the loop below rewinds to the first day of its
        ' calendar month so the first period without a fyeardetail row starts on day one.
        gsdate = cdt1
        condtion = Format(gsdate, "MMM yy")
        compareMonth = condtion
        ' Steps back one day while the label still matches cdt1's month; this ends on the last day
        ' of the previous month, and the next line adds the day back.
        Do While Not (condtion <> compareMonth)
            gsdate = DateAdd("d", -1, gsdate)
            condtion = Format(gsdate, "MMM yy")
        Loop
        gsdate = DateAdd("d", 1, gsdate)
        gedate = cdt2
        ' Index gRec - 1 gives exactly gRec slots, one per period counted above; gResult holds
        ' labels, gdate1 starts and gdate2 ends.
        ReDim gResult(gRec - 1)
        ReDim gdate1(gRec - 1)
        ReDim gdate2(gRec - 1)
        iRow = 0
        While gsdate <= gedate
            month = Format(gsdate, "MMM yy")
            Call rsRes.Open("Select * From fyeardetail Where Format(month,'MMM yy') = '" & month & "'", cDB, ADODB.CursorTypeEnum.adOpenStatic)
            Dim foc As Object = rsRes.RecordCount
            If foc > 0 Then
                arrtype = Format(rsRes.Fields("month").Value, "MMM yy")
                If rsRes.Fields("todate").Value > gsdate Then gsdate = rsRes.Fields("todate").Value
            Else
                arrtype = Format(gsdate, "MMM yy")
            End If
            call rsres.Close()

            If UCase(arrtype) <> UCase(RStr) Then
                RStr = arrtype
                ' iRow advances only when a new label starts, so index iRow of gResult, gdate1 and
                ' gdate2 always describe the same period.
                gResult(iRow) = arrtype
                Call rsRes.Open("Select * From fyeardetail Where Format(month,'MMM yy') = '" & RStr & "'", cDB, ADODB.CursorTypeEnum.adOpenStatic)
                Dim frec As Object = rsRes.RecordCount
                If frec > 0 Then
                    gdate1(iRow) = rsRes.Fields("fdate").Value
                    gdate2(iRow) = rsRes.Fields("todate").Value
                    gsdate = rsRes.Fields("todate").Value
                Else
                    ' With no fyeardetail row, the period runs from the current day to the last
                    ' day of that calendar month: the loop steps forward until the label changes,
                    ' then one day back.
                    gdate1(iRow) = gsdate
                    condtion = Format(gsdate, "MMM yy")
                    compareMonth = condtion
                    Do While Not (condtion <> compareMonth)
                        gsdate = DateAdd("d", 1, gsdate)
                        condtion = Format(gsdate, "MMM yy")
                    Loop
                    gsdate = DateAdd("d", -1, gsdate)
                    gdate2(iRow) = gsdate
                End If
                call rsres.Close()
                iRow = iRow + 1
            End If
            gsdate = DateAdd("d", 1, gsdate)
        End While
        ' The report range is widened to the first period's start and the last period's end, so
        ' every party query and the caption cover whole periods.
        arrHeader11 = LBound(gdate1)
        cdt1 = gdate1(arrHeader11)
        arrHeader11 = UBound(gdate2)
        cdt2 = gdate2(arrHeader11)
        ' MM/dd/yyyy is the order the #...# date literals in the SQL below expect.
        p_Dt1 = Format(cdt1, "MM/dd/yyyy")
        p_Dt2 = Format(cdt2, "MM/dd/yyyy")
        '====== CODE END FIND OPENING AND CLOSING DATE ====================

        mframe.Show()
        ' Row 0 is the header and row 1 stays blank; data rows are appended after them.
        mframe.MSHFlexGrid1.Rows = 2
        mframe.MSHFlexGrid1.set_Cols(1)
        mframe.MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME")
        mframe.MSHFlexGrid1.set_ColWidth(0, 3000)
        mframe.MSHFlexGrid1.set_ColAlignmentFixed(2)
        mframe.MSHFlexGrid1.set_ColAlignment(0, 1)
        ' gRec is reused here as a period index, not a count. Each period adds seven columns, so
        ' three periods give 1 + 3 * 7 = 22 columns, and period g occupies columns 1 + 7g to 7 +
        ' 7g.
        For gRec = LBound(gResult) To UBound(gResult)
            iCol = mframe.MSHFlexGrid1.get_Cols()
            mframe.MSHFlexGrid1.set_Cols(iCol + 1)
            mframe.MSHFlexGrid1.set_TextMatrix(0, iCol, "OP INV " & gResult(gRec))
            mframe.MSHFlexGrid1.set_ColWidth(iCol, 1500)
            mframe.MSHFlexGrid1.set_ColAlignment(iCol, 7)

            iCol = mframe.MSHFlexGrid1.get_Cols()
            mframe.MSHFlexGrid1.set_Cols(iCol + 1)
            mframe.MSHFlexGrid1.set_TextMatrix(0, iCol, "PRY SALE")
            mframe.MSHFlexGrid1.set_ColWidth(iCol, 1500)
            mframe.MSHFlexGrid1.set_ColAlignment(iCol, 7)

            iCol = mframe.MSHFlexGrid1.get_Cols()
            mframe.MSHFlexGrid1.set_Cols(iCol + 1)
            mframe.MSHFlexGrid1.set_TextMatrix(0, iCol, "CURR INV")
            mframe.MSHFlexGrid1.set_ColWidth(iCol, 1500)
            mframe.MSHFlexGrid1.set_ColAlignment(iCol, 7)

            iCol = mframe.MSHFlexGrid1.get_Cols()
            mframe.MSHFlexGrid1.set_Cols(iCol + 1)
            mframe.MSHFlexGrid1.set_TextMatrix(0, iCol, "SEC SALE")
            mframe.MSHFlexGrid1.set_ColWidth(iCol, 1500)
            mframe.MSHFlexGrid1.set_ColAlignment(iCol, 7)

            iCol = mframe.MSHFlexGrid1.get_Cols()
            mframe.MSHFlexGrid1.set_Cols(iCol + 1)
            mframe.MSHFlexGrid1.set_TextMatrix(0, iCol, "CREDIT NOTE")
            mframe.MSHFlexGrid1.set_ColWidth(iCol, 1500)
            mframe.MSHFlexGrid1.set_ColAlignment(iCol, 7)

            iCol = mframe.MSHFlexGrid1.get_Cols()
            mframe.MSHFlexGrid1.set_Cols(iCol + 1)
            mframe.MSHFlexGrid1.set_TextMatrix(0, iCol, "SEC-CDT")
            mframe.MSHFlexGrid1.set_ColWidth(iCol, 1500)
            mframe.MSHFlexGrid1.set_ColAlignment(iCol, 7)

            iCol = mframe.MSHFlexGrid1.get_Cols()
            mframe.MSHFlexGrid1.set_Cols(iCol + 1)
            mframe.MSHFlexGrid1.set_TextMatrix(0, iCol, "COLL")
            mframe.MSHFlexGrid1.set_ColWidth(iCol, 1500)
            mframe.MSHFlexGrid1.set_ColAlignment(iCol, 7)

        Next gRec
        ' Seven arrays (LArr, CArr, RArr, gArr, tArr, gRa1Arr, lArr1) hold totals for the current
        ' headquarters and are cleared for each one; the other seven (gRa2Arr, lArr2, gRa3Arr,
        ' lArr3, gRa4Arr, lArr4, gLastArr) keep the grand totals and are never cleared.
        arrHeader11 = UBound(gResult)
        ReDim LArr(arrHeader11)
        ReDim CArr(arrHeader11)
        ReDim RArr(arrHeader11)
        ReDim gArr(arrHeader11)
        ReDim tArr(arrHeader11)
        ReDim gRa1Arr(arrHeader11)
        ReDim lArr1(arrHeader11)


        ReDim gRa2Arr(arrHeader11)
        ReDim lArr2(arrHeader11)

        ReDim gRa3Arr(arrHeader11)
        ReDim lArr3(arrHeader11)

        ReDim gRa4Arr(arrHeader11)
        ReDim lArr4(arrHeader11)

        ReDim gLastArr(arrHeader11)
        arrHeader11 = 0
        ' Each "$"-separated piece is one headquarters, matched against the trimmed
        ' District.Districtname.
        Dim vany As Object = Split(P_HQ, "$")
        Dim harr As Long = UBound(vany)
        For farr1primaHeader1 = LBound(vany) To UBound(vany)
            iCount1primaHeader1 = farr1primaHeader1
            ' The progress window is only used when letterformat is 0: it is opened for the first
            ' headquarters, and before each later one the cancel status is checked, closing the
            ' connection and leaving without totals or caption if the user cancelled.
            If letterformat = 0 Then
                hqNo = CLng(iCount1primaHeader1) + 1
                pValue = "Hqr/Party Wise Inventory Report From " & cdt1 & " To " & cdt2
                If Val(hqNo) = 1 Then
                    Proc_window = pmsSetProcess("Please Wait !!! Preparing Report.....", pValue)
                Else
                    If pmsProcessStatus(Proc_window, "") = True Then ' pmsProcessStatus() function to check the status whether user press cancel or not
                        cDB.Close()
                        Exit Sub
                    End If
                End If
                CaptionStg = "Gathering Information....."
            End If

            ' hrec counts every headquarters name processed, including those with no parties, and
            ' decides whether the grand total row is written.
            hrec = Val(hrec) + 1
            totrow = 0
            trec = 0
            ' Clears only the per-headquarters totals so that the HQR TOTAL row reflects this
            ' headquarters alone.
            For arrHeader11 = LBound(LArr) To UBound(LArr)
                LArr(arrHeader11) = 0 'op mnth
                CArr(arrHeader11) = 0 'curr mnth
                RArr(arrHeader11) = 0
                gArr(arrHeader11) = 0
                tArr(arrHeader11) = 0
                gRa1Arr(arrHeader11) = 0
                lArr1(arrHeader11) = 0
            Next arrHeader11

            ' Doubling single quotes keeps a name such as one with an apostrophe inside the SQL
            ' string literal.
            Dim hqName As String = Replace(vany(farr1primaHeader1), "'", "''")
            gstrSQL = "Select Distinct Party.Pname As Party, Party.Pcode As Pcode From sale " & _
            "INNER Join  (Party INNER JOIN District On Party.Partydistrict = District.Districtno) " & _
            "On sale.pcode = Party.Pcode Where Ltrim(Rtrim(District.Districtname)) = '" & hqName & "' " & _
            "And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            gstrSQL1 = "Select Distinct Party.Pname As Party, Party.Pcode As Pcode From Transferout " & _
            "INNER Join  (Party INNER JOIN District On Party.Partydistrict = District.Districtno) " & _
            "On Transferout.pcode = Party.Pcode Where Ltrim(Rtrim(District.Districtname)) = '" & hqName & "' " & _
            "And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            '************************************************************************
            gstrSQL2 = "Select Distinct Party.Pname As Party, Party.Pcode As Pcode From Credit " & _
            "INNER Join  (Party INNER JOIN District On Party.Partydistrict = District.Districtno) " & _
            "On Credit.pcode = Party.Pcode Where Ltrim(Rtrim(District.Districtname)) = '" & hqName & "' " & _
            "And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            ' The inventory branch has no date filter, so any party in the district that ever had
            ' an inventory record is listed even without activity in the range.
            gstrSQL3 = "Select Distinct Party.Pname As Party, Party.Pcode As Pcode From Inventory " & _
            "INNER Join  (Party INNER JOIN District On Party.Partydistrict = District.Districtno) " & _
            "On Inventory.pcode = Party.Pcode Where Ltrim(Rtrim(District.Districtname)) = '" & hqName & "'"
            ' UNION drops duplicates, so a party with both sales and credits appears once; Order
            ' By Party sorts the combined list by name.
            If P_RTYPE = 1 Then
                '//Primary Sale
                strQry = "" & gstrSQL & " UNION " & gstrSQL2 & " UNION " & gstrSQL3 & " Order By Party"
            End If
            If P_RTYPE = 2 Then
                '//Secondary Sale
                strQry = "" & gstrSQL1 & " UNION " & gstrSQL2 & " UNION " & gstrSQL3 & " Order By Party"
            End If
            If P_RTYPE = 3 Then
                '//Both
                strQry = "" & gstrSQL & " UNION " & gstrSQL1 & " UNION " & gstrSQL2 & " UNION " & gstrSQL3 & " Order By Party"
            End If

            Call rs2.Open(strQry, cDB, ADODB.CursorTypeEnum.adOpenStatic)
            Dim rsrec As Object = rs2.RecordCount
            If rsrec > 0 Then
                While Not rs2.EOF
                    ' trec is a first-party flag: on the first party of a headquarters a yellow
                    ' header row with the headquarters name is inserted, then trec is set non-zero
                    ' so it is not repeated.
                    If trec = 0 Then
                        tot = mframe.MSHFlexGrid1.Rows
                        mframe.MSHFlexGrid1.Rows = tot + 1
                        mframe.MSHFlexGrid1.set_TextMatrix(tot, 0, vany(farr1primaHeader1))
                        trec = 5
                        mframe.MSHFlexGrid1.Row = tot
                        mframe.MSHFlexGrid1.Col = 0
                        'Shading of a Row
                        mframe.MSHFlexGrid1.CellBackColor = Color.Yellow
                    End If

                    tot = mframe.MSHFlexGrid1.Rows
                    mframe.MSHFlexGrid1.Rows = tot + 1

                    mframe.MSHFlexGrid1.set_TextMatrix(tot, 0, rs2.Fields("Party").Value)
                    pcode = rs2.Fields("Pcode").Value
                    tcnt = 1
                    totrow = totrow + 1
                    ' For each period the seven values are fetched, written to the party row and
                    ' added to both total sets.
                    For gRec = LBound(gResult) To UBound(gResult)
                        gopen = CDate(gdate1(gRec))
                        gclose = CDate(gdate2(gRec))

                        ' Opening inventory is the inventory valued in the calendar month before
                        ' the period's start, taken by its "MMM yy" label.
                        prevMonth = DateAdd("m", -1, gopen)
                        prevmon = Format(prevMonth, "MMM yy")

                        Call rsRes.Open("Select Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From inventorydetail INNER JOIN inventory On inventory.inventoryno = inventorydetail.inventoryno Where Val(Inventory.Pcode) = '" & pcode & "' And Format(inventory.dateofinventory,'MMM yy') = '" & prevmon & "'", cDB, ADODB.CursorTypeEnum.adOpenStatic)
                        If rsRes.Fields("Amount").Value <> "" Then
                            openval = Format(rsRes.Fields("Amount").Value, "########0.00")
                        Else
                            openval = "0.00"
                        End If

                        call rsres.Close()
                        ' Sales are net of line discounts; type 3 adds primary sales and transfers
                        ' out, computed separately into psval1 and psval2.
                        If P_RTYPE = 1 Then
                            Call rsRes.Open("Select Sum((Saledetail.quantity * Saledetail.rate) - Saledetail.discount) As Amount From Saledetail INNER JOIN sale On sale.invno = Saledetail.invno Where Val(Sale.Pcode) = '" & pcode & "' And sale.invdate Between #" & Format(gopen, "MM/dd/yyyy") & "# And #" & Format(gclose, "MM/dd/yyyy") & "#", cDB, ADODB.CursorTypeEnum.adOpenStatic)
                            If rsRes.Fields("Amount").Value <> "" Then
                                psval = Format(rsRes.Fields("Amount").Value, "########0.00")
                            Else
                                psval = "0.00"
                            End If

                            call rsres.Close()
                        ElseIf P_RTYPE = 2 Then
                            Call rsRes.Open("Select Sum((transferoutdetail.quantity * transferoutdetail.rate) - Transferoutdetail.discount) As Amount From transferoutdetail INNER JOIN transferout On transferout.invno = transferoutdetail.invno Where Val(Transferout.Pcode) = '" & pcode & "' And transferout.invdate Between #" & Format(gopen, "MM/dd/yyyy") & "# And #" & Format(gclose, "MM/dd/yyyy") & "#", cDB, ADODB.CursorTypeEnum.adOpenStatic)
                            If rsRes.Fields("Amount").Value <> "" Then
                                psval = Format(rsRes.Fields("Amount").Value, "########0.00")
                            Else
                                psval = "0.00"
                            End If
                            call rsres.Close()
                        ElseIf P_RTYPE = 3 Then
                            'primary sale
                            Call rsRes.Open("Select Sum((Saledetail.quantity * Saledetail.rate) - Saledetail.discount) As Amount From Saledetail INNER JOIN sale On sale.invno = Saledetail.invno Where Val(Sale.Pcode) = '" & pcode & "' And sale.invdate Between #" & Format(gopen, "MM/dd/yyyy") & "# And #" & Format(gclose, "MM/dd/yyyy") & "#", cDB, ADODB.CursorTypeEnum.adOpenStatic)
                            ' Appending an empty string turns a null sum, from a party with no
                            ' rows, into an empty string, so the branch falls to "0.00".
                            If rsRes.Fields("Amount").Value & "" <> "" Then
                                psval1 = Format(rsRes.Fields("Amount").Value, "########0.00")
                            Else
                                psval1 = "0.00"
                            End If

                            call rsres.Close()
                            'Secondary sale
                            Call rsRes.Open("Select Sum((transferoutdetail.quantity * transferoutdetail.rate) - Transferoutdetail.discount) As Amount From transferoutdetail INNER JOIN transferout On transferout.invno = transferoutdetail.invno Where Val(Transferout.Pcode) = '" & pcode & "' And transferout.invdate Between #" & Format(gopen, "MM/dd/yyyy") & "# And #" & Format(gclose, "MM/dd/yyyy") & "#", cDB, ADODB.CursorTypeEnum.adOpenStatic)
                            If rsRes.Fields("Amount").Value & "" <> "" Then
                                psval2 = Format(rsRes.Fields("Amount").Value, "########0.00")
                            Else
                                psval2 = "0.00"
                            End If
                            call rsres.Close()

                            psval = Val(psval1) + Val(psval2)
                        End If

                        ' Current inventory is the inventory recorded in the period's own start
                        ' month.
                        prevMonth1 = Format(gopen, "MMM yy")

                        Call rsRes.Open("Select Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From inventorydetail INNER JOIN inventory On inventory.inventoryno = inventorydetail.inventoryno Where Val(Inventory.Pcode) = '" & pcode & "' And Format(inventory.dateofinventory,'MMM yy') = '" & prevMonth1 & "'", cDB, ADODB.CursorTypeEnum.adOpenStatic)
                        If rsRes.Fields("Amount").Value <> "" Then
                            purval = Format(rsRes.Fields("Amount").Value, "########0.00")
                        Else
                            purval = "0.00"
                        End If

                        call rsres.Close()
                        Call rsRes.Open("Select Sum(creditdetail.amount) As Amount From creditdetail INNER JOIN credit on credit.creditno = creditdetail.creditno Where Val(Credit.Pcode) = '" & pcode & "' And credit.creditdate Between #" & Format(gopen, "MM/dd/yyyy") & "# And #" & Format(gclose, "MM/dd/yyyy") & "#", cDB, ADODB.CursorTypeEnum.adOpenStatic)
                        If rsRes.Fields("Amount").Value <> "" Then
                            creval = Format(rsRes.Fields("Amount").Value, "########0.00")
                        Else
                            creval = "0.00"
                        End If

                        call rsres.Close()
                        Call rsRes.Open("Select Sum(Moneydetail.Cramount) As Amount From Moneydetail Where Val(Moneydetail.Pcode) = '" & pcode & "' And Moneydetail.mdate Between #" & Format(gopen, "MM/dd/yyyy") & "# And #" & Format(gclose, "MM/dd/yyyy") & "#", cDB, ADODB.CursorTypeEnum.adOpenStatic)
                        If rsRes.Fields("Amount").Value <> "" Then
                            mdval = Format(rsRes.Fields("Amount").Value, "########0.00")
                        Else
                            mdval = "0.00"
                        End If

                        call rsres.Close()
                        '***********************
                        'sec-sale balance
                        currbal = Val(openval) + Val(psval) - Val(purval)

                        '***********************
                        'sec - cdt  balance
                        secbal = Val(currbal) - Val(creval)

                        ' Values go in header order: OP INV, PRY SALE, CURR INV, SEC SALE, CREDIT
                        ' NOTE, SEC-CDT, COLL; tcnt restarts at 1 for each party, so period 1's
                        ' opening lands in column 8.
                        mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(openval), "########0.00"))
                        tcnt = tcnt + 1
                        mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(psval), "########0.00"))
                        tcnt = tcnt + 1
                        mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(purval), "########0.00"))
                        tcnt = tcnt + 1
                        mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(currbal), "########0.00"))
                        tcnt = tcnt + 1
                        mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(creval), "########0.00"))
                        tcnt = tcnt + 1
                        mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(secbal), "########0.00"))
                        tcnt = tcnt + 1
                        mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(mdval), "########0.00"))
                        tcnt = tcnt + 1

                        ' Each value is added to its per-headquarters array and to the matching
                        ' grand-total array at the same period index.
                        LArr(gRec) = Val(LArr(gRec)) + Val(openval)
                        gRa2Arr(gRec) = Val(gRa2Arr(gRec)) + Val(openval)

                        CArr(gRec) = Val(CArr(gRec)) + Val(psval)
                        lArr2(gRec) = Val(lArr2(gRec)) + Val(psval)

                        RArr(gRec) = Val(RArr(gRec)) + Val(purval)
                        gRa3Arr(gRec) = Val(gRa3Arr(gRec)) + Val(purval)

                        gArr(gRec) = Val(gArr(gRec)) + Val(currbal)
                        lArr3(gRec) = Val(lArr3(gRec)) + Val(currbal)

                        tArr(gRec) = Val(tArr(gRec)) + Val(creval)
                        gRa4Arr(gRec) = Val(gRa4Arr(gRec)) + Val(creval)

                        gRa1Arr(gRec) = Val(gRa1Arr(gRec)) + Val(secbal)
                        lArr4(gRec) = Val(lArr4(gRec)) + Val(secbal)

                        lArr1(gRec) = Val(lArr1(gRec)) + Val(mdval)
                        gLastArr(gRec) = Val(gLastArr(gRec)) + Val(mdval)

                        ' Reset so a value from this period cannot carry into the next if a later
                        ' query fails and its assignment is skipped.
                        openval = 0
                        psval = 0
                        purval = 0
                        currbal = 0
                        creval = 0
                        secbal = 0
                        mdval = 0

                    Next gRec
                    rs2.MoveNext()
                End While
                ' A headquarters total row is written only when more than one party was listed;
                ' with a single party the party row already shows the same figures.
                If Val(totrow) > 1 Then
                    tcnt = 1
                    tot = mframe.MSHFlexGrid1.Rows
                    mframe.MSHFlexGrid1.Rows = tot + 1
                    mframe.MSHFlexGrid1.set_TextMatrix(tot, 0, "HQR TOTAL")

                    For gRec = LBound(gResult) To UBound(gResult)
                        mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(LArr(gRec)), "########0.00"))
                        tcnt = tcnt + 1
                        mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(CArr(gRec)), "########0.00"))
                        tcnt = tcnt + 1
                        mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(RArr(gRec)), "########0.00"))
                        tcnt = tcnt + 1
                        mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(gArr(gRec)), "########0.00"))
                        tcnt = tcnt + 1
                        mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(tArr(gRec)), "########0.00"))
                        tcnt = tcnt + 1
                        mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(gRa1Arr(gRec)), "########0.00"))
                        tcnt = tcnt + 1
                        mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(lArr1(gRec)), "########0.00"))
                        tcnt = tcnt + 1

                    Next gRec
                End If
                ' A blank row separates one headquarters block from the next.
                If Val(totrow) > 0 Then
                    tot = mframe.MSHFlexGrid1.Rows
                    mframe.MSHFlexGrid1.Rows = tot + 1
                End If
            End If
            ' Closed each time so rs2 can be reopened with the next headquarters' query.
            rs2.Close()
        Next farr1primaHeader1
        ' The grand total appears only when P_HQ named more than one headquarters, reading the
        ' arrays that were never cleared.
        If Val(hrec) > 1 Then
            tcnt = 1
            tot = mframe.MSHFlexGrid1.Rows
            mframe.MSHFlexGrid1.Rows = tot + 1
            mframe.MSHFlexGrid1.set_TextMatrix(tot, 0, "GRAND TOTAL")
            For gRec = LBound(gResult) To UBound(gResult)
                mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(gRa2Arr(gRec)), "########0.00"))
                tcnt = tcnt + 1
                mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(lArr2(gRec)), "########0.00"))
                tcnt = tcnt + 1
                mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(gRa3Arr(gRec)), "########0.00"))
                tcnt = tcnt + 1
                mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(lArr3(gRec)), "########0.00"))
                tcnt = tcnt + 1
                mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(gRa4Arr(gRec)), "########0.00"))
                tcnt = tcnt + 1
                mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(lArr4(gRec)), "########0.00"))
                tcnt = tcnt + 1
                mframe.MSHFlexGrid1.set_TextMatrix(tot, tcnt, Format(Val(gLastArr(gRec)), "########0.00"))
                tcnt = tcnt + 1

            Next gRec
        End If
        ' A trailing blank row is added before the first row and first column are fixed as
        ' headers.
        tot = mframe.MSHFlexGrid1.Rows
        mframe.MSHFlexGrid1.Rows = tot + 1
        If mframe.MSHFlexGrid1.Rows > 1 Then
            mframe.MSHFlexGrid1.FixedRows = 1
        Else
            mframe.MSHFlexGrid1.Rows = mframe.MSHFlexGrid1.Rows + 1
        End If
        mframe.MSHFlexGrid1.FixedRows = 1
        If mframe.MSHFlexGrid1.get_Cols() > 1 Then
            mframe.MSHFlexGrid1.FixedCols = 1
        Else
            mframe.MSHFlexGrid1.set_Cols(mframe.MSHFlexGrid1.get_Cols() + 1)
        End If
        mframe.MSHFlexGrid1.FixedCols = 1
        ' Selecting cell (1, 1) places the cursor on the first data cell rather than a fixed
        ' header.
        mframe.MSHFlexGrid1.Row = 1
        mframe.MSHFlexGrid1.Col = 1

        ' The caption shows the widened period bounds, not the dates first passed in.
        mframe.Label3.Text = "Hqr/Party Wise Inventory Report From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        mframe = Nothing
        ' The process window is closed before the connection; when letterformat is not 0,
        ' Proc_window was never set by this method.
        Call pmsCloseProcess(Proc_window)
        cDB.Close()
        Exit Sub
ErrorHandler_A:
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next
    End Sub
End Class
