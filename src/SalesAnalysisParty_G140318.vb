Imports ADODB
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Builds the headquarters sales-analysis grid on myform from the district numbers in P_TPROD1.
    ''' Each district gets a yellow header row, followed by one row per party with period sums for
    ''' sale, inventory, credit notes and collections plus an all-time outstanding balance. Each
    ''' district then gets a total row, and a yellow grand-total row comes last. No progress window
    ''' is opened in this method.
    ''' </summary>
    Public Sub SalesAnalysisParty_G140318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing call is skipped. Each sums1 is set to 0 before its field is read, so a
        ' failed query shows 0.00 instead of the last figure read.
        On Error Resume Next
        Dim myCon As New ADODB.Connection
        ' The connection string is also stored in the shared Module1.ADOStrcnn field.
        Module1.ADOStrcnn = constring
        myCon.Open(constring)
        Dim myRs As New ADODB.Recordset
        Dim moneydetailRs As New ADODB.Recordset
        Dim inventoryRs As New ADODB.Recordset
        Dim creditRs As New ADODB.Recordset
        Dim salesRsv As New ADODB.Recordset
        Dim moneydetailRsv As New ADODB.Recordset
        Dim salesRs As New ADODB.Recordset
        Dim creditRsv As New ADODB.Recordset
        Dim totalarray(10) As Double
        Dim myTName As Object
        Dim i As Integer
        Dim cr_tamt As Double
        Dim my_pTaxNo As Object
        Dim mcnt As Object
        Dim opt As Double
        Dim TDiff As Double
        Dim sums As Object
        Dim incrow As Object
        Dim incrow1 As Object
        Dim sums1 As Object
        Dim inv_amt As Object
        Dim tsecsale As Object
        Dim tsumscts As Double
        Dim tdeposite As Object
        Dim My_TPdcAmt As Double
        Dim pchk As Object
        Dim repTitle(12) As String
        Dim rsno As Object
        ' Row 0 holds the headings and row 2 takes the first district header. Two fixed columns
        ' keep the code and name in place while the amount columns scroll.
        myform.MSHFlexGrid1.Rows = 4
        myform.MSHFlexGrid1.set_Cols(8)
        myform.MSHFlexGrid1.FixedCols = 2
        myform.Text = "Sales Analysis For Head Quarter"
        myform.Label3.Text = "Sales Analysis For H. Qtr. From " & Format$(cdt1, "dd/MM/yyyy") & " To " & Format$(cdt2, "dd/MM/yyyy")
        repTitle(1) = "Code"
        repTitle(2) = "Party Name"
        repTitle(3) = "Pry. Sale"
        repTitle(4) = "Stock Hold"
        repTitle(5) = "Sec. Sale"
        repTitle(6) = "Credit Note"
        repTitle(7) = "Collection"
        repTitle(8) = "Outstanding"
        ' repTitle(1..8) fill grid columns 0..7, hence the i + 1 offset.
        For i = 0 To 7
            myform.MSHFlexGrid1.set_TextMatrix(0, i, repTitle(i + 1))
        Next i
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3500)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        ' Alignment 1 is left-centre and 7 is right-centre, so the code and name columns align
        ' left and the six amount columns align right.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        ' mcnt is the next grid row to write. Every step that moves it also grows Rows by the same
        ' amount, so Rows stays equal to mcnt + 2 and the target row always exists.
        mcnt = 2
        If (letterformat = 0) Then
            myform.Show()
        Else
            myform.Hide()
        End If
        Dim myRs1 As New ADODB.Recordset
        Dim partyRs As New ADODB.Recordset
        ' P_TPROD1 is placed in the IN list exactly as passed, so it must already be a
        ' comma-separated list of district numbers. Districts come back ordered by name.
        myTName = "select district.districtname,district.districtno from district" & _
               " WHERE DISTRICT.DISTRICTNO IN" & "(" & P_TPROD1 & ")" & " order by district.districtname"
        ' A static cursor makes RecordCount hold the real number of districts.
        myRs1.Open(myTName, myCon, CursorTypeEnum.adOpenStatic)
        If myRs1.RecordCount > 0 Then
            myRs1.MoveFirst()
        End If
        Dim rcount As Long
        rcount = myRs1.RecordCount
        Dim pcode As Integer
        While Not myRs1.EOF
            pcode = myRs1.Fields("districtno").Value
            myTName = "select party.* from party where partydistrict = " & LTrim(RTrim(Str(pcode)))
            ' partyRs is one object reused for every district, so it must be closed after its
            ' party loop before it can be opened again.
            partyRs.Open(myTName, myCon, CursorTypeEnum.adOpenStatic)
            If partyRs.RecordCount > 0 Then
                partyRs.MoveFirst()
            End If
            ' These are the per-district accumulators: cr_tamt for column 2, tsumscts for column
            ' 3, TDiff for column 4, tdeposite for column 5, My_TPdcAmt for column 6 and opt for
            ' column 7. incrow stays 0 and only supplies the 0.00 shown for sums that are not
            ' written.
            cr_tamt = 0
            TDiff = 0
            tsumscts = 0
            My_TPdcAmt = 0
            opt = 0
            incrow = 0
            tdeposite = 0
            ' CellBackColor paints the current cell, so Row and Col are set first. Adding two rows
            ' after the header leaves a blank row before the first party.
            myform.MSHFlexGrid1.Row = mcnt
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(mcnt, 1, myRs1.Fields("districtname").Value + "    " + LTrim(RTrim(Str(myRs1.Fields("districtno").Value))))
            mcnt = mcnt + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            While Not partyRs.EOF
                my_pTaxNo = partyRs.Fields("pcode").Value
                myform.MSHFlexGrid1.set_TextMatrix(mcnt, 0, Str(partyRs.Fields("pcode").Value))
                myform.MSHFlexGrid1.set_TextMatrix(mcnt, 1, partyRs.Fields("pname").Value)
                sums = 0
                ' The primary sale is the period gross for this party. p_Dt1 and p_Dt2 are spliced
                ' between # delimiters here, so they must arrive without # of their own.
                myTName = "select sum(gross) as m7 from sale where ((invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode =" & LTrim(RTrim(Str(my_pTaxNo))) & ")"
                salesRs.Open(myTName, myCon, CursorTypeEnum.adOpenStatic)
                sums1 = 0
                If Not IsDBNull(salesRs.Fields("m7").Value) Then
                    sums1 = salesRs.Fields("m7").Value
                End If
                ' Only a positive sum is written and added to cr_tamt; a zero, negative or NULL
                ' sum shows 0.00.
                If sums1 > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(mcnt, 2, Format$(sums1, "########0.00"))
                    cr_tamt = cr_tamt + sums1
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(mcnt, 2, Format$(incrow, "########0.00"))
                End If
                inv_amt = 0
                myTName = "select sum(amount) as m3 from inventory where ((dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode =" & LTrim(RTrim(Str(my_pTaxNo))) & ")"
                ' The inventory recordset is closed right after it is read, while salesRs stays
                ' open so its sale total can be read again below.
                inventoryRs.Open(myTName, myCon, CursorTypeEnum.adOpenStatic)
                sums1 = 0
                If Not IsDBNull(inventoryRs.Fields("m3").Value) Then
                    sums1 = inventoryRs.Fields("m3").Value
                End If
                inventoryRs.Close()
                tsecsale = 0
                ' tsecsale is the same period gross shown in column 2, and column 4 is that gross
                ' minus the inventory sum. For example, a gross of 8000 and inventory of 2500 give
                ' 2500.00 and 5500.00, adding 5500 to TDiff and 2500 to tsumscts.
                If Not IsDBNull(salesRs.Fields("m7").Value) Then
                    tsecsale = salesRs.Fields("m7").Value
                End If
                ' When both sums are zero or negative, both cells show 0.00. When only inventory
                ' is positive, column 4 comes out negative.
                If (sums1 > 0 Or tsecsale > 0) Then
                    myform.MSHFlexGrid1.set_TextMatrix(mcnt, 3, Format$(sums1, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(mcnt, 4, Format$(tsecsale - sums1, "########0.00"))
                    TDiff = TDiff + (tsecsale - sums1)
                    tsumscts = tsumscts + sums1
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(mcnt, 3, Format$(incrow, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(mcnt, 4, Format$(incrow, "########0.00"))
                End If
                sums = 0
                ' salesRs has to be closed here before it can be reopened on the credit query.
                salesRs.Close()
                myTName = "select sum(gross) as m7 from credit where ((creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode =" & LTrim(RTrim(Str(my_pTaxNo))) & ")"
                salesRs.Open(myTName, myCon, CursorTypeEnum.adOpenStatic)
                sums1 = 0
                If Not IsDBNull(salesRs.Fields("m7").Value) Then
                    sums1 = salesRs.Fields("m7").Value
                End If
                ' Credit uses <> 0, so a negative credit sum is shown and lowers tdeposite.
                If sums1 <> 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(mcnt, 5, Format$(sums1, "########0.00"))
                    tdeposite = tdeposite + sums1
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(mcnt, 5, Format$(incrow, "########0.00"))
                End If
                salesRs.Close()
                sums = 0
                myTName = "select sum(cramount) as m7 from moneydetail where ((mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode=" & LTrim(RTrim(Str(my_pTaxNo))) & ")"
                salesRs.Open(myTName, myCon, CursorTypeEnum.adOpenStatic)
                sums1 = 0
                If Not IsDBNull(salesRs.Fields("m7").Value) Then
                    sums1 = salesRs.Fields("m7").Value
                End If
                If sums1 > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(mcnt, 6, Format$(sums1, "########0.00"))
                    My_TPdcAmt = My_TPdcAmt + sums1
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(mcnt, 6, Format$(incrow, "########0.00"))
                End If
                salesRs.Close()
                ' Outstanding has no date condition: it is gross minus paid summed over all of the
                ' party's sale rows. Only a positive result is shown and added to opt.
                myTName = "select sum(gross-paid) as m7 from sale where pcode =" & LTrim(RTrim(Str(my_pTaxNo)))
                salesRs.Open(myTName, myCon, CursorTypeEnum.adOpenStatic)
                sums1 = 0
                If Not IsDBNull(salesRs.Fields("m7").Value) Then
                    sums1 = salesRs.Fields("m7").Value
                End If
                salesRs.Close()
                If sums1 > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(mcnt, 7, Format$(sums1, "########0.00"))
                    opt = opt + sums1
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(mcnt, 7, Format$(incrow, "########0.00"))
                End If
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                mcnt = mcnt + 1
                partyRs.MoveNext()
                ' incrow1 counts the parties of this district. Because it is an Object, the first
                ' addition treats its Nothing value as 0.
                incrow1 = incrow1 + 1
            End While
            partyRs.Close()
            rsno = mcnt - 1
            ' The total row lies directly under the last party, with the party count in column 1.
            ' Each accumulator is written, added into totalarray and then reset for the next
            ' district.
            myform.MSHFlexGrid1.set_TextMatrix(mcnt, 0, "Total")
            myform.MSHFlexGrid1.set_TextMatrix(mcnt, 1, Val(incrow1))
            totalarray(1) = totalarray(1) + incrow1
            incrow1 = 0
            myform.MSHFlexGrid1.set_TextMatrix(mcnt, 2, Format$(cr_tamt, "########0.00"))
            totalarray(2) = totalarray(2) + cr_tamt
            cr_tamt = 0
            myform.MSHFlexGrid1.set_TextMatrix(mcnt, 3, Format$(tsumscts, "########0.00"))
            totalarray(3) = totalarray(3) + tsumscts
            tsumscts = 0
            myform.MSHFlexGrid1.set_TextMatrix(mcnt, 4, Format$(TDiff, "########0.00"))
            totalarray(4) = totalarray(4) + TDiff
            TDiff = 0
            myform.MSHFlexGrid1.set_TextMatrix(mcnt, 5, Format$(tdeposite, "########0.00"))
            totalarray(5) = totalarray(5) + tdeposite
            tdeposite = 0
            myform.MSHFlexGrid1.set_TextMatrix(mcnt, 6, Format$(My_TPdcAmt, "########0.00"))
            totalarray(6) = totalarray(6) + My_TPdcAmt
            My_TPdcAmt = 0
            myform.MSHFlexGrid1.set_TextMatrix(mcnt, 7, Format$(opt, "########0.00"))
            totalarray(7) = totalarray(7) + opt
            opt = 0
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            mcnt = mcnt + 1
            myRs1.MoveNext()
        End While
        ' Adding two leaves two blank rows before the grand total; for example, a last district
        ' total on row 9 puts the grand total on row 12.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        mcnt = mcnt + 2
        myform.MSHFlexGrid1.Row = mcnt
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(mcnt, 0, "G Total")
        i = 0
        ' totalarray(1..7) map onto columns 1..7, with each cell selected first so it can be
        ' painted yellow.
        For i = 1 To 7
            myform.MSHFlexGrid1.Row = mcnt
            myform.MSHFlexGrid1.Col = i
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(mcnt, i, Format$(totalarray(i), "##########0.00"))
        Next i
        myRs1.Close()
        myCon.Close()
        SK_ModGlobal.pmsCloseProcess(pchk)
        Exit Sub
ErrorHandler:
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next
    End Sub
End Class
