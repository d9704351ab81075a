Imports System.Drawing

Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Builds a headquarters sales-analysis grid on myform. Each district chosen in P_TPROD1 gets a
    ''' yellow header row. Each party in that district gets one row holding five period sums and one
    ''' all-time balance. Each district then gets a bold total row, and a yellow grand-total row
    ''' comes last. The connection, recordsets and grid layout are all local; beyond the grid, the
    ''' method calls only the progress helpers and WriteUserlog.
    ''' </summary>
    Public Sub SalesAnalysisParty(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' On Error Resume Next skips any failing query or grid call and carries on. Every sum
        ' below is set to 0 before its field is read, so a failed read shows 0.00 instead of the
        ' previous party's figure.
        On Error Resume Next
        Dim myErrorLog As New clsPmsErrorLog
        Dim mysql As String

        Dim mConn As New ADODB.Connection
        mConn.Open(constring)
        ' Setting rows and columns to 0 first discards whatever the grid held before it is resized
        ' to 4 rows by 8 columns below.
        myform.mshflexgrid1.rows = 0

        myform.mshflexgrid1.cols = 0
        Dim pname, lstr, mname, uname, headerstr As String
        Dim i, j, extraqty, inqty, guestid, porderid, assetid, premisesid, sr As Integer
        Dim curamount, amount, receiptamount, stockamount, collectiontotal, receiveqty, collectionamount, tempamount, stocktotal, pprice, credittotal, sprice, curval, curqty, totalstrength, returnid As Double
        Dim salesmanid, districtno, pcode, pctcode, pprint As String
        Dim setdt, orderid, childid, chid As Integer
        Dim mreportheading(12) As String
        Dim GTotal(10) As Double
        Dim RsC As New ADODB.Recordset
        Dim RsP As New ADODB.Recordset
        ' A letterformat of 0 shows the form and turns on the progress window in the district
        ' loop. Any other value hides the form and skips every progress call.
        If letterformat = 0 Then

            myform.Show()
        Else
            myform.hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "||Sales Analysis For HQtr||"
        myform.Label3.Text() = "Sales Analysis For HQtr From :  " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' Row 0 holds the fixed headings, row 1 stays blank and row 2 takes the first district
        ' header. From here on Rows is kept equal to i + 2, so the row about to be written always
        ' exists with one spare row below it.
        myform.MSHFlexGrid1.Rows = 4
        myform.MSHFlexGrid1.Cols = 8
        myform.MSHFlexGrid1.Fixedrows = 1

        mreportheading(1) = " P CODE"
        mreportheading(2) = "HQtr / PARTY"
        mreportheading(3) = "PRY SALE"
        mreportheading(4) = "STOCK HOLD"
        mreportheading(5) = "SEC SALE"
        mreportheading(6) = "CREDIT NOTE"
        mreportheading(7) = "COLLECTION"
        mreportheading(8) = "OUTSTANDING"

        ' The headings sit in mreportheading(1..8) but fill grid columns 0..7, hence the j + 1
        ' offset.
        For j = 0 To 7


            myform.MSHFlexGrid1.TextMatrix(0, j) = mreportheading(j + 1)
        Next j



        myform.mshflexgrid1.ColWidth(0) = 1000
        myform.mshflexgrid1.ColWidth(1) = 3500
        myform.mshflexgrid1.ColWidth(2) = 1500
        myform.mshflexgrid1.ColWidth(3) = 1500
        myform.mshflexgrid1.ColWidth(4) = 1500
        myform.mshflexgrid1.ColWidth(5) = 1500
        myform.mshflexgrid1.ColWidth(6) = 1500
        myform.mshflexgrid1.ColWidth(7) = 1500

        ' In the flex grid alignment setting, 1 is left-centre and 7 is right-centre. Codes and
        ' names therefore align left and the six money columns align right, and each Fixed call
        ' applies the same alignment to the heading row.
        myform.mshflexgrid1.ColAlignment(0) = 1
        myform.mshflexgrid1.ColAlignmentFixed(0) = 1
        myform.mshflexgrid1.ColAlignment(1) = 1
        myform.mshflexgrid1.ColAlignmentFixed(1) = 1
        myform.mshflexgrid1.ColAlignment(2) = 7
        myform.mshflexgrid1.ColAlignmentFixed(2) = 7
        myform.mshflexgrid1.ColAlignment(3) = 7
        myform.mshflexgrid1.ColAlignmentFixed(3) = 7
        myform.mshflexgrid1.ColAlignment(4) = 7
        myform.mshflexgrid1.ColAlignmentFixed(4) = 7
        myform.mshflexgrid1.ColAlignment(5) = 7
        myform.mshflexgrid1.ColAlignmentFixed(5) = 7
        myform.mshflexgrid1.ColAlignment(6) = 7
        myform.mshflexgrid1.ColAlignmentFixed(6) = 7
        myform.mshflexgrid1.ColAlignment(7) = 7
        myform.mshflexgrid1.ColAlignmentFixed(7) = 7
        i = 2
        Dim ival As Long
        Dim Rsd As New ADODB.Recordset
        Dim RsP1 As New ADODB.Recordset
        Dim districtlist As String = ""
        ' Only digits, commas and spaces from P_TPROD1 are kept, so the IN list below is built
        ' from district numbers and separators alone. For example, "'3','12'" becomes "3,12".
        For Each ch As Char In CStr(P_TPROD1)
            If Char.IsDigit(ch) Or ch = ","c Or ch = " "c Then districtlist = districtlist & ch
        Next
        ' The dates are later spliced between # delimiters, so a value passed in already wrapped
        ' in # would otherwise produce doubled delimiters in every between clause.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")
        mysql = "select district.districtname,district.districtno from district WHERE DISTRICT.DISTRICTNO IN(" & districtlist & ") order by district.districtname"
        If Rsd.State = 1 Then Rsd.Close()
        ' A static cursor makes RecordCount and AbsolutePosition hold real values, and both are
        ' read in the loop below.
        Rsd.Open(mysql, mConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If Rsd.RecordCount > 0 Then Rsd.MoveFirst()
        ival = Rsd.RecordCount
        While Rsd.EOF = False
            If letterformat = 0 Then
                ' AbsolutePosition is 1 for the first district, which opens the progress window
                ' and keeps its handle in setdt. Each later district checks pmsProcessStatus with
                ' that handle; a True result closes the recordsets and the connection and leaves
                ' before any grand total is written.
                inqty = Rsd.AbsolutePosition
                Dim progcountercentral As Long
                progcountercentral = inqty
                uname = "Sales Analysis For HQtr" & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(progcountercentral) = 1 Then
                    setdt = pmsSetProcess("Please Wait !!! Preparing Report.....", uname)
                Else
                    If pmsProcessStatus(setdt, "") Then
                        If RsP1.State = 1 Then RsP1.Close()
                        If Rsd.State = 1 Then Rsd.Close()
                        mConn.Close()
                        Exit Sub
                    End If
                End If

                pprint = "Gathering Information....."
            End If
            districtno = Rsd.Fields("districtno").Value
            ' Str puts a leading space before a non-negative number, and LTrim/RTrim remove it
            ' before the value goes into the SQL. The same pattern is used for every pcode filter
            ' below.
            mysql = "select party.* from party where partydistrict = " & LTrim(RTrim(Str(districtno)))
            If RsP1.State = 1 Then RsP1.Close()
            RsP1.Open(mysql, mConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If RsP1.RecordCount > 0 Then RsP1.MoveFirst()

            ' These are the district accumulators: curamount for column 2, stocktotal for column
            ' 3, amount for column 4, credittotal for column 5, collectiontotal for column 6 and
            ' totalstrength for column 7. porderid stays 0 and is formatted into any cell whose
            ' sum is not shown.
            curamount = 0
            amount = 0
            stocktotal = 0
            collectiontotal = 0
            totalstrength = 0
            porderid = 0
            credittotal = 0
            ' CellBackColor acts on the grid's current cell, so Row and Col must be set first. The
            ' header text is the district name followed by its number.
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(i, 1) = Rsd.Fields("districtname").Value + "    " + LTrim(RTrim(Str(Rsd.Fields("districtno").Value)))
            ' After the header, i skips two rows and Rows grows by two, leaving a blank row under
            ' the header. For example, a header on row 2 puts the first party on row 4 with Rows =
            ' 6.
            i = i + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            While RsP1.EOF = False
                pcode = RsP1.Fields("pcode").Value

                myform.MSHFlexGrid1.TextMatrix(i, 0) = Str(RsP1.Fields("pcode").Value)
                myform.MSHFlexGrid1.TextMatrix(i, 1) = RsP1.Fields("pname").Value

                tempamount = 0

                ' The primary sale is the gross total of the party's sale rows whose invdate falls
                ' in the period. SUM returns NULL when no row matches, and the IsDBNull check
                ' turns that into 0.
                mysql = "select sum(gross) as m7 from sale where ((invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode =" & LTrim(RTrim(Str(pcode))) & ")"
                RsC = Nothing
                RsC = New ADODB.Recordset
                RsC.Open(mysql, mConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                receiptamount = 0
                If Not IsDBNull(RsC.Fields("m7").Value) Then
                    receiptamount = RsC.Fields("m7").Value
                End If
                ' Only a positive sum is written and added to curamount; a zero or negative sum
                ' shows 0.00 and is left out of the district total.
                If receiptamount > 0 Then
                    myform.MSHFlexGrid1.TextMatrix(i, 2) = Format(receiptamount, "########0.00")
                    curamount = curamount + receiptamount
                Else
                    myform.MSHFlexGrid1.TextMatrix(i, 2) = Format(porderid, "########0.00")
                End If
                stockamount = 0
                mysql = "select sum(amount) as m3 from inventory where ((dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode =" & LTrim(RTrim(Str(pcode))) & ")"
                ' RsP is replaced by a fresh recordset, so Open never meets one still left open
                ' from the previous party.
                RsP = Nothing
                RsP = New ADODB.Recordset
                RsP.Open(mysql, mConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                receiptamount = 0
                If Not IsDBNull(RsP.Fields("m3").Value) Then
                    receiptamount = RsP.Fields("m3").Value
                End If

                If Not IsNothing(RsP) Then
                    If RsP.State = 1 Then RsP.Close()

                    RsP = Nothing
                End If
                returnid = 0
                ' RsC is still open on the sale query, so returnid is the same period gross shown
                ' in column 2, and column 4 is that gross minus the inventory amount. For example,
                ' a gross of 5000 and inventory of 1200 show 1200.00 and 3800.00, adding 3800 to
                ' amount and 1200 to stocktotal.
                If Not IsDBNull(RsC.Fields("m7").Value) Then
                    returnid = RsC.Fields("m7").Value
                End If
                ' When both sums are zero or negative, both cells show 0.00 and nothing is added.
                ' When only inventory is positive, column 4 goes negative; for example, a gross of
                ' 0 and inventory of 300 give -300.00.
                If receiptamount > 0 Or returnid > 0 Then
                    myform.MSHFlexGrid1.TextMatrix(i, 3) = Format(receiptamount, "########0.00")
                    myform.MSHFlexGrid1.TextMatrix(i, 4) = Format(returnid - receiptamount, "########0.00")
                    amount = amount + (returnid - receiptamount)
                    stocktotal = stocktotal + receiptamount
                Else
                    myform.MSHFlexGrid1.TextMatrix(i, 3) = Format(porderid, "########0.00")
                    myform.MSHFlexGrid1.TextMatrix(i, 4) = Format(porderid, "########0.00")
                End If


                tempamount = 0
                ' RsC can be released only here, after the column 4 step has read it, because the
                ' credit query replaces it next.
                If Not IsNothing(RsC) Then
                    If RsC.State = 1 Then RsC.Close()

                    RsC = Nothing
                End If
                mysql = "select sum(gross) as m7 from credit where ((creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode =" & LTrim(RTrim(Str(pcode))) & ")"
                RsC = Nothing
                RsC = New ADODB.Recordset
                RsC.Open(mysql, mConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                receiptamount = 0
                If Not IsDBNull(RsC.Fields("m7").Value) Then
                    receiptamount = RsC.Fields("m7").Value
                End If
                ' Credit notes test <> 0 rather than > 0, so a negative credit sum is shown and
                ' lowers credittotal; for example, -250 prints as -250.00.
                If receiptamount <> 0 Then
                    myform.MSHFlexGrid1.TextMatrix(i, 5) = Format(receiptamount, "########0.00")
                    credittotal = credittotal + receiptamount
                Else
                    myform.MSHFlexGrid1.TextMatrix(i, 5) = Format(porderid, "########0.00")
                End If
                If Not IsNothing(RsC) Then
                    If RsC.State = 1 Then RsC.Close()

                    RsC = Nothing
                End If
                tempamount = 0
                mysql = "select sum(cramount) as m7 from moneydetail where ((mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode=" & LTrim(RTrim(Str(pcode))) & ")"
                RsC = Nothing
                RsC = New ADODB.Recordset
                RsC.Open(mysql, mConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                receiptamount = 0
                If Not IsDBNull(RsC.Fields("m7").Value) Then
                    receiptamount = RsC.Fields("m7").Value
                End If
                If receiptamount > 0 Then
                    myform.MSHFlexGrid1.TextMatrix(i, 6) = Format(receiptamount, "########0.00")
                    collectiontotal = collectiontotal + receiptamount
                Else
                    myform.MSHFlexGrid1.TextMatrix(i, 6) = Format(porderid, "########0.00")
                End If

                RsC.Close()
                ' Outstanding has no date filter: it is gross minus paid over every sale row of
                ' the party, so it covers the whole balance and not just the chosen period. Only a
                ' positive balance is shown and added to totalstrength.
                mysql = "select sum(gross-paid) as m7 from sale where pcode =" & LTrim(RTrim(Str(pcode)))
                RsC = Nothing
                RsC = New ADODB.Recordset
                RsC.Open(mysql, mConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                receiptamount = 0
                If Not IsDBNull(RsC.Fields("m7").Value) Then
                    receiptamount = RsC.Fields("m7").Value
                End If
                If Not IsNothing(RsC) Then
                    If RsC.State = 1 Then RsC.Close()

                    RsC = Nothing
                End If
                If receiptamount > 0 Then
                    myform.MSHFlexGrid1.TextMatrix(i, 7) = Format(receiptamount, "########0.00")
                    totalstrength = totalstrength + receiptamount
                Else
                    myform.MSHFlexGrid1.TextMatrix(i, 7) = Format(porderid, "########0.00")
                End If
                ' Rows and i both grow by one here, which keeps Rows equal to i + 2.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                i = i + 1
                RsP1.MoveNext()
                ' chid counts the party rows of the current district. It starts from the Integer
                ' default of 0 and is reset once the district total row has used it.
                chid = chid + 1
            End While
            RsP1.Close()
            guestid = i - 1

            ' The district total takes the row directly below the last party. For each column the
            ' cell is selected so it can be made bold, then its figure is written and added into
            ' GTotal, and then the accumulator is cleared for the next district.
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.TextMatrix(i, 0) = "Total : "
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            ' Column 1 of the total row holds the party count rather than a name, and GTotal(1)
            ' adds these counts up into the grand party count.
            myform.MSHFlexGrid1.TextMatrix(i, 1) = Val(chid)
            GTotal(1) = GTotal(1) + chid
            chid = 0
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.TextMatrix(i, 2) = Format(curamount, "########0.00")
            GTotal(2) = GTotal(2) + curamount
            curamount = 0
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.TextMatrix(i, 3) = Format(stocktotal, "########0.00")
            GTotal(3) = GTotal(3) + stocktotal
            stocktotal = 0
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.TextMatrix(i, 4) = Format(amount, "########0.00")
            GTotal(4) = GTotal(4) + amount
            amount = 0
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.TextMatrix(i, 5) = Format(credittotal, "########0.00")
            GTotal(5) = GTotal(5) + credittotal
            credittotal = 0
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.TextMatrix(i, 6) = Format(collectiontotal, "########0.00")
            GTotal(6) = GTotal(6) + collectiontotal
            collectionamount = 0
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 7
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.TextMatrix(i, 7) = Format(totalstrength, "########0.00")
            GTotal(7) = GTotal(7) + totalstrength
            totalstrength = 0
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1
            Rsd.MoveNext()

        End While

        ' This extra step leaves a blank row between the last district total and the grand total;
        ' for example, a last total on row 9 puts the grand total on row 11.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        i = i + 1
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.col = 0

        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(i, 0) = "G Total : "
        j = 0
        ' GTotal(1..7) map straight onto columns 1..7, with each cell selected first so it can be
        ' painted yellow. The wider mask only allows more digits before the point, so the output
        ' keeps the same two-decimal style with no grouping.
        For j = 1 To 7
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.col = j
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(i, j) = Format(GTotal(j), "##########0.00")
        Next j

        ' setdt keeps its Integer default of 0 when letterformat is nonzero, because no progress
        ' window was opened, and pmsCloseProcess is called with it either way.
        pmsCloseProcess(setdt)
        ' The user log receives the form title and, through Mid, at most the first 200 characters
        ' of the label text.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        mConn.Close()
        RsC = Nothing
        RsP = Nothing
        GC.Collect()
    End Sub
End Class
