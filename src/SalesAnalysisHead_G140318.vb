Imports ADODB
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Fills the same headquarters monthly grid as SalesAnalysisHead, with the same queries and the
    ''' same row layout. The differences: P_TPROD1 passes through DistrictNumberList, # characters
    ''' are stripped from the date text before use, two columns are fixed, totals are not bold, and
    ''' the district total row sits one row lower.
    ''' </summary>
    Public Sub SalesAnalysisHead_G140318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                                         ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, _
                                         ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Errors are skipped and the report continues with the next statement.
        On Error Resume Next
        Dim strSql, recPosition, processTitle, processHandle, zeroValue, partyCredit As Object
        Dim hqGross, hqSecSale, hqStock, hqCollection, hqOutstanding, hqSpare, hqCredit, partyCode, monthSale, fieldAmount, monthStock, saleAmount, partyCount, lastRow As Object
        Dim statusText As String

        Dim con As New Connection
        ' The connection string is also stored in ADOStrcnn, outside this method.
        ADOStrcnn = constring
        con.Open(constring)
        ' Stripping # lets callers pass dates with or without their own delimiters, since each
        ' query adds exactly one pair.
        p_Dt1 = p_Dt1.Replace("#", "")
        p_Dt2 = p_Dt2.Replace("#", "")
        ' G_TOTAL(1) counts parties; G_TOTAL(2) to G_TOTAL(7) sum the district totals of columns 2
        ' to 7.
        Dim G_TOTAL(10) As Double
        Dim I, J As Integer

        Dim rs As New Recordset
        Dim rs2 As New Recordset
        Dim rs4 As New Recordset
        Dim rs20 As New Recordset
        Dim rs21 As New Recordset
        Dim rs3 As New Recordset
        Dim rs5 As New Recordset
        Dim rs15 As New Recordset
        Dim rs44 As New Recordset
        Dim CRDT_AMT_TOTAL_DAY, DBT_GROSS_TOTAL_DAY, RETUNAMT_TOTAL_DAY, DEPOSIT_TOTAL_DAY, A_PL_RATE_TOTAL_MONTH As Double
        Dim PRODNAME(12) As String
        Dim DISTRICTNO As Integer

        myform.MSHFlexGrid1.Rows = 4
        myform.MSHFlexGrid1.set_Cols(8)
        ' The code and name columns stay fixed while the amount columns scroll.
        myform.MSHFlexGrid1.FixedCols = 2
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), Drawing.FontStyle.Bold)
        myform.Text = "Sales Analysis Monthly For H. Qtr. From " + Format(cdt1, "MMM. yyyy") + " To " + Format(cdt2, "MMM. yyyy")
        myform.Label3.Text = "Sales Analysis Monthly For H. Qtr From " + Format(cdt1, "MMM. yyyy") + " To " + Format(cdt2, "MMM. yyyy")
        PRODNAME(1) = "Code"
        PRODNAME(2) = "Party Name"
        PRODNAME(3) = "Pry. Sale"
        PRODNAME(4) = "Stock Hold"
        PRODNAME(5) = "Sec. Sale"
        PRODNAME(6) = "Credit Note"
        PRODNAME(7) = "Collection"
        PRODNAME(8) = "Outstanding"
        For I = 0 To 7
            myform.MSHFlexGrid1.set_TextMatrix(0, I, PRODNAME(I + 1))
        Next I
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3500)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        ' letterformat 0 shows the form and also turns on the progress and cancel checks in the
        ' district loop.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' i1 is the grid row being written; row 0 holds headers, so district titles start on row
        ' 2.
        Dim i1 As Integer = 2
        strSql = ""
        Dim RS_DISTRICT As New Recordset
        Dim RS_SALE As New Recordset
        ' Only the integer tokens of P_TPROD1 reach the IN list.
        strSql = "select district.districtname,district.districtno from district WHERE DISTRICT.DISTRICTNO IN(" & DistrictNumberList(P_TPROD1) & ") order by district.districtname"
        ' A static cursor supplies RecordCount and AbsolutePosition.
        RS_DISTRICT.Open(strSql, con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If RS_DISTRICT.RecordCount > 0 Then RS_DISTRICT.MoveFirst()
        Dim irow As Long = RS_DISTRICT.RecordCount
        Do While Not RS_DISTRICT.EOF
            If letterformat = 0 Then
                ' Position 1 starts the progress process and keeps its handle. Each later district
                ' polls the status, and a True result closes the district recordset and the
                ' connection and returns without writing totals.
                recPosition = RS_DISTRICT.AbsolutePosition
                Dim I_COUNT As Long = recPosition
                processTitle = "Sales Analysis For Head Quarter " & CStr(cdt1) & " To " & CStr(cdt2)
                If Val(I_COUNT) = 1 Then
                    processHandle = pmsSetProcess("Please Wait !!! Preparing Report.....", processTitle)
                Else
                    If pmsProcessStatus(processHandle, "") Then
                        RS_DISTRICT.Close()
                        con.Close()
                        Exit Sub
                    End If
                End If
                statusText = "Gathering Information....."
            End If
            DISTRICTNO = RS_DISTRICT.Fields("districtno").Value
            strSql = "select party.* from party where partydistrict = " & LTrim(RTrim(Str(DISTRICTNO))) & " order by pname"
            ' RS_SALE is reused for each district, so it must be closed before the next Open; that
            ' Close follows its party loop.
            RS_SALE.Open(strSql, con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If RS_SALE.RecordCount > 0 Then RS_SALE.MoveFirst()
            ' Per-party accumulators by column: DBT_GROSS 2, DEPOSIT 3 (inventory), RETUNAMT 4
            ' (sale less inventory), partyCredit 5, CRDT_AMT 6, A_PL_RATE 7; the hq variables
            ' gather them per district.
            CRDT_AMT_TOTAL_DAY = 0
            DBT_GROSS_TOTAL_DAY = 0
            DEPOSIT_TOTAL_DAY = 0
            RETUNAMT_TOTAL_DAY = 0
            A_PL_RATE_TOTAL_MONTH = 0
            zeroValue = 0
            partyCredit = 0
            hqGross = 0
            hqSecSale = 0
            hqStock = 0
            hqCollection = 0
            hqOutstanding = 0
            hqSpare = 0
            hqCredit = 0
            myform.MSHFlexGrid1.Row = i1
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i1, 1, RS_DISTRICT.Fields("districtname").Value + "    " + LTrim(RTrim(Str(RS_DISTRICT.Fields("districtno").Value))))
            i1 = i1 + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            ' Each party writes a name row, one row per month, a "Total" row and then two blank
            ' rows.
            Do While Not RS_SALE.EOF
                partyCode = RS_SALE.Fields("pcode").Value
                myform.MSHFlexGrid1.set_TextMatrix(i1, 0, Str(RS_SALE.Fields("pcode").Value))
                myform.MSHFlexGrid1.set_TextMatrix(i1, 1, RS_SALE.Fields("pname").Value)
                Dim cdt As Date
                ' Months run from the first of cdt1's month while not later than cdt2; e.g. 20 Apr
                ' to 5 Jun gives April, May and June rows.
                cdt = DateSerial(Year(cdt1), Month(cdt1), 1)
                Do While cdt <= cdt2
                    i1 = i1 + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.set_TextMatrix(i1, 1, Format(cdt, "MMM. yyyy"))
                    monthSale = 0
                    ' A row must fall in the full range and match the month's yyMM; cdt becomes
                    ' text through the string concatenation.
                    strSql = "select sum(gross) as m7 from sale where ((invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode =" & LTrim(RTrim(Str(partyCode))) & ")AND Format(sale.invdate, 'yyMM')=Format('" & cdt & "', 'yyMM')"
                    ' rs20 stays open during the inventory query because its sale value is read
                    ' again below for column 4.
                    rs20.Open(strSql, con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    fieldAmount = 0
                    If IsDBNull(rs20.Fields("m7").Value) = False Then
                        fieldAmount = rs20.Fields("m7").Value
                    End If
                    If fieldAmount > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(i1, 2, Format(fieldAmount, "########0.00"))
                        DBT_GROSS_TOTAL_DAY = DBT_GROSS_TOTAL_DAY + fieldAmount
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i1, 2, Format(zeroValue, "########0.00"))
                    End If
                    monthStock = 0
                    strSql = "select sum(amount) as m3 from inventory where ((dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode =" & LTrim(RTrim(Str(partyCode))) & ")AND Val(Format(dateofinventory, 'yyMM'))=Val(Format('" & cdt & "', 'yyMM'))"
                    rs4.Open(strSql, con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    fieldAmount = 0
                    If IsDBNull(rs4.Fields("m3").Value) = False Then
                        fieldAmount = rs4.Fields("m3").Value
                    End If
                    rs4.Close()
                    saleAmount = 0
                    ' saleAmount repeats the column 2 month sale, negatives included; rs20 is then
                    ' closed so it can be reopened for the credit query.
                    If IsDBNull(rs20.Fields("m7").Value) = False Then
                        saleAmount = rs20.Fields("m7").Value
                    End If
                    rs20.Close()
                    ' Example: sale 1000 and inventory 300 write 300.00 in column 3 and 700.00 in
                    ' column 4.
                    If fieldAmount > 0 Or saleAmount > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(i1, 3, Format(fieldAmount, "########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(i1, 4, Format(saleAmount - fieldAmount, "########0.00"))
                        RETUNAMT_TOTAL_DAY = RETUNAMT_TOTAL_DAY + (saleAmount - fieldAmount)
                        DEPOSIT_TOTAL_DAY = DEPOSIT_TOTAL_DAY + fieldAmount
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i1, 3, Format(zeroValue, "########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(i1, 4, Format(zeroValue, "########0.00"))
                    End If
                    monthSale = 0
                    strSql = "select sum(gross) as m7 from credit where ((creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode =" & LTrim(RTrim(Str(partyCode))) & ")AND Val(Format(credit.creditdate, 'yyMM'))=Val(Format('" & cdt & "', 'yyMM'))"
                    rs20.Open(strSql, con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    fieldAmount = 0
                    If IsDBNull(rs20.Fields("m7").Value) = False Then
                        fieldAmount = rs20.Fields("m7").Value
                    End If
                    rs20.Close()
                    ' The non-zero test keeps negative credit sums in the column and in the total.
                    If fieldAmount <> 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(i1, 5, Format(fieldAmount, "########0.00"))
                        partyCredit = partyCredit + fieldAmount
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i1, 5, Format(zeroValue, "########0.00"))
                    End If
                    monthSale = 0
                    ' The month's collection is the sum of cramount in moneydetail for the party.
                    strSql = "select sum(cramount) as m7 from moneydetail where ((mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode=" & LTrim(RTrim(Str(partyCode))) & ") AND Format(mdate, 'yyMM')=Format('" & cdt & "', 'yyMM')"
                    rs20.Open(strSql, con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    fieldAmount = 0
                    If IsDBNull(rs20.Fields("m7").Value) = False Then
                        fieldAmount = rs20.Fields("m7").Value
                    End If
                    If fieldAmount > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(i1, 6, Format(fieldAmount, "########0.00"))
                        CRDT_AMT_TOTAL_DAY = CRDT_AMT_TOTAL_DAY + fieldAmount
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i1, 6, Format(zeroValue, "########0.00"))
                    End If
                    rs20.Close()
                    cdt = DateAdd("M", 1, cdt)
                Loop
                ' Outstanding is unpaid sales up to p_Dt2 plus the unpaid 'Distribution' opening
                ' balance, written in column 7 of the last month row; only a positive result is
                ' shown and totalled.
                strSql = "select sum(gross-paid) as m7 from sale where pcode =" & LTrim(RTrim(Str(partyCode))) & " and invdate <=  # " & p_Dt2 & "#"
                rs20.Open(strSql, con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                strSql = "select sum(dramount-paid) as m70 from openingbalance where pcode =" & LTrim(RTrim(Str(partyCode))) & " and type='Distribution'"
                rs21.Open(strSql, con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                fieldAmount = 0
                If IsDBNull(rs20.Fields("m7").Value) = False Then
                    fieldAmount = rs20.Fields("m7").Value
                End If
                If IsDBNull(rs21.Fields("M70").Value) = False Then
                    fieldAmount = Val(fieldAmount) + rs21.Fields("M70").Value
                End If
                If Val(fieldAmount) > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(i1, 7, Format(Val(fieldAmount), "########0.00"))
                    A_PL_RATE_TOTAL_MONTH = Val(A_PL_RATE_TOTAL_MONTH) + Val(fieldAmount)
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(i1, 7, Format(Val(zeroValue), "########0.00"))
                End If
                rs20.Close()
                rs21.Close()
                ' The party total row goes directly below the last month row.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                i1 = i1 + 1
                myform.MSHFlexGrid1.set_TextMatrix(i1, 1, "Total")
                myform.MSHFlexGrid1.set_TextMatrix(i1, 2, Format(DBT_GROSS_TOTAL_DAY, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(i1, 3, Format(DEPOSIT_TOTAL_DAY, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(i1, 4, Format(RETUNAMT_TOTAL_DAY, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(i1, 5, Format(partyCredit, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(i1, 6, Format(CRDT_AMT_TOTAL_DAY, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(i1, 7, Format(A_PL_RATE_TOTAL_MONTH, "########0.00"))
                ' Party totals roll into the district totals and are then reset for the next
                ' party.
                hqGross = hqGross + DBT_GROSS_TOTAL_DAY
                hqStock = hqStock + DEPOSIT_TOTAL_DAY
                hqSecSale = hqSecSale + RETUNAMT_TOTAL_DAY
                hqCredit = hqCredit + partyCredit
                hqCollection = hqCollection + CRDT_AMT_TOTAL_DAY
                hqOutstanding = hqOutstanding + A_PL_RATE_TOTAL_MONTH
                DBT_GROSS_TOTAL_DAY = 0
                DEPOSIT_TOTAL_DAY = 0
                RETUNAMT_TOTAL_DAY = 0
                partyCredit = 0
                CRDT_AMT_TOTAL_DAY = 0
                A_PL_RATE_TOTAL_MONTH = 0
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                i1 = i1 + 2
                RS_SALE.MoveNext()
                ' Counts parties in the district for G_TOTAL(1).
                partyCount = partyCount + 1
            Loop
            RS_SALE.Close()
            lastRow = i1 - 1
            ' "H Total" is written at i1, the second blank row after the last party; e.g. a party
            ' total on row 8 puts it on row 10.
            myform.MSHFlexGrid1.set_TextMatrix(i1, 1, "H Total")
            ' Each district total is added into G_TOTAL and reset right after it is written.
            G_TOTAL(1) = G_TOTAL(1) + partyCount
            partyCount = 0
            myform.MSHFlexGrid1.set_TextMatrix(i1, 2, Format(hqGross, "########0.00"))
            G_TOTAL(2) = G_TOTAL(2) + hqGross
            hqGross = 0
            myform.MSHFlexGrid1.set_TextMatrix(i1, 3, Format(hqStock, "########0.00"))
            G_TOTAL(3) = G_TOTAL(3) + hqStock
            hqStock = 0
            myform.MSHFlexGrid1.set_TextMatrix(i1, 4, Format(hqSecSale, "########0.00"))
            G_TOTAL(4) = G_TOTAL(4) + hqSecSale
            hqSecSale = 0
            myform.MSHFlexGrid1.set_TextMatrix(i1, 5, Format(hqCredit, "########0.00"))
            G_TOTAL(5) = G_TOTAL(5) + hqCredit
            hqCredit = 0
            myform.MSHFlexGrid1.set_TextMatrix(i1, 6, Format(hqCollection, "########0.00"))
            G_TOTAL(6) = G_TOTAL(6) + hqCollection
            hqCollection = 0
            myform.MSHFlexGrid1.set_TextMatrix(i1, 7, Format(hqOutstanding, "########0.00"))
            G_TOTAL(7) = G_TOTAL(7) + hqOutstanding
            hqOutstanding = 0
            RS_DISTRICT.MoveNext()
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i1 = i1 + 1
        Loop
        ' The grand total row is placed two rows below the row after the last district.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        i1 = i1 + 2
        myform.MSHFlexGrid1.Row = i1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i1, 0, "G Total")
        J = 0
        ' Columns 1 to 7 of the grand total take G_TOTAL, so column 1 shows the party count.
        For J = 1 To 7
            myform.MSHFlexGrid1.Row = i1
            myform.MSHFlexGrid1.Col = J
            myform.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i1, J, Format(G_TOTAL(J), "##########0.00"))
        Next J
        ' Receives the handle returned by pmsSetProcess; when letterformat is not 0, that handle
        ' was never set.
        pmsCloseProcess(processHandle)
        RS_DISTRICT.Close()
        con.Close()
        Exit Sub
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next
    End Sub

    ''' <summary>
    ''' Turns P_TPROD1 into a comma list of whole numbers: each comma-separated part is trimmed, and
    ''' only parts that parse as Long are kept, written back from the parsed value. Example: " 3,
    ''' 07,x,12" gives "3,7,12". When no part parses, the result is an empty list.
    ''' </summary>
    Private Shared Function DistrictNumberList(ByVal value As Object) As String
        Dim numbers As New System.Collections.Generic.List(Of String)
        For Each part As String In CStr(value).Split(","c)
            Dim number As Long
            If Long.TryParse(part.Trim(), number) Then numbers.Add(number.ToString())
        Next
        Return String.Join(",", numbers)
    End Function
End Class
