' Builds a month-by-month inventory report on the form's MSHFlexGrid1, showing quantity and amount
' per product, grouped either by HQtr (district) or by party depending on qtype. The date range is
' walked first to create one QTY/AMT column pair per calendar month plus a final total pair, and
' to build two month strings that every later query depends on. The selected districts or parties
' come from P_TPROD1 through SqlInList; for each group a coloured header row is written, then one
' row per product with per-month sums from separate queries, then a subtotal row. Party codes seen
' across all groups collect in VisitDoc, which feeds the closing grand-total row. Finally the run
' is written to the user log and the progress display and connection are closed.
Imports VB = Microsoft.VisualBasic

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Reads and writes the form late-bound, so myform must expose MSHFlexGrid1, Label3, Text, Show
    ''' and Hide. cdt1 and cdt2 bound the months, P_TPROD1 holds the chosen district numbers (qtype
    ''' 1) or party codes (qtype 2), and letterformat 0 means an on-screen run with a progress
    ''' display.
    ''' </summary>
    Public Sub SK_InventoryReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As DateTime, ByVal cdt2 As DateTime, ByVal P_TPROD1 As Object, ByVal qtype As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and execution continues with the next one, so errors
        ' are not raised to the caller and a failed query simply leaves its cells or rows
        ' unfilled.
        On Error Resume Next

        ' All of these are late-bound Object variables that hold strings at one moment and numbers
        ' at another, which is why sums below always go through Val. smonthyr and MonthYear are
        ' built once from the date range; VisitDoc gathers every party code for the grand total.
        Dim SQLOTHER, SQLHQTR, SQLPARTY, EXSTR, dt1, dt2, j, smonthyr, smonth, smno, MonthYear, i, r, cproduct, ssdt1, cprocess As Object
        ' orsprd is the AMT column of the month pair being filled (its QTY column is orsprd - 1),
        ' totpr is the first row of the current group, tot counts product rows in a group, and
        ' totpcode counts groups that produced rows.
        Dim pbaltot, ppaltot, totpr, selproduct, VisitDoc, totpcode, tot, pbas, ppas, orsprd, hmno, chklf, Rmak, tmak, lntq, dcol, qunit, fl1, fr1, dmf, countr1, iq, ia, icol, pas, irow, countprd As Object
        Dim oDBEngine As New clsPmsErrorLog
        Dim CN As ADODB.Connection
        Dim rsw As ADODB.Recordset
        Dim rsprd As ADODB.Recordset
        Dim rs2 As ADODB.Recordset
        ' The connection is opened once and closed on each way out: the two progress-cancel exits
        ' and the normal end.
        CN = New ADODB.Connection
        CN.Open(constring)
        rsw = New ADODB.Recordset
        ' letterformat 0 shows the form and also enables the progress calls below; any other value
        ' hides the form and skips them.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        With myform
            SQLOTHER = "Select PRODUCT.PNAME,Sum(inventorydetail.quantity) As Qty, Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From Product Inner JOin(inventorydetail INNER JOIN inventory On inventorydetail.inventoryno = inventory.inventoryno) On inventorydetail.Pno = Product.Pno1 " & _
                   "GROUP BY product.pname"

            rsprd = New ADODB.Recordset
            rs2 = New ADODB.Recordset
            ' Row 0 is the header and the first group header lands in row 2. From here on the grid
            ' always ends in one empty row: each addition writes into that row (r - 1) and grows
            ' Rows by one to keep a fresh empty row below it.
            .MSHFlexGrid1.Rows = 3
            .MSHFlexGrid1.set_Cols(1)
            .MSHFlexGrid1.MergeCells = 0
            ' dt1 is advanced one day at a time while cdt1 is left intact for the caption text.
            dt1 = cdt1
            dt2 = cdt2
            j = 2
            smonthyr = ""
            ' Walks the range day by day, inclusive of both ends, and reacts only when the "MMM
            ' yy" text changes, so each calendar month touched adds exactly one column pair. A
            ' range covering three months takes Cols from 1 to 7 (month pairs at 1-2, 3-4, 5-6).
            ' If cdt1 is after cdt2 no month is added and the later month loops do not run.
            While CDate(dt1) <= CDate(dt2)
                smonth = Format(dt1, "MMM yy")
                ' On the first day smno holds no month yet, so the comparison differs and the
                ' first month is always recorded.
                If UCase(smonth) <> UCase(smno) Then
                    smno = Format(dt1, "MMM yy")
                    ' smonthyr keeps the months as space-separated "MMMyy" tokens for the
                    ' per-month loops to peel apart; MonthYear keeps the same tokens quoted and
                    ' comma-separated for use inside SQL IN clauses, e.g. three months give "'t1'
                    ' , 't2' , 't3'".
                    If smonthyr = "" Then
                        smonthyr = Format(dt1, "MMMyy")
                    Else
                        smonthyr = smonthyr & " " & Format(dt1, "MMMyy")
                    End If
                    If MonthYear = "" Then
                        MonthYear = "'" & Format(dt1, "MMMyy") & "'"
                    Else
                        MonthYear = MonthYear & " , '" & Format(dt1, "MMMyy") & "'"
                    End If
                    ' The new pair starts at the current column count: QTY at i and AMT at i + 1.
                    ' Column 0 is re-set on every pass with the same values, so repeating it
                    ' changes nothing.
                    i = .MSHFlexGrid1.get_Cols
                    .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols + 2)
                    .MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / PARTY [PRODUCT]")
                    .MSHFlexGrid1.set_ColWidth(0, 3000)
                    .MSHFlexGrid1.set_ColAlignment(0, 0)
                    .MSHFlexGrid1.set_ColAlignmentfixed(0, 0)
                    .MSHFlexGrid1.set_TextMatrix(0, i, smno & " (QTY)")
                    .MSHFlexGrid1.set_ColWidth(i, 1200)
                    .MSHFlexGrid1.set_ColAlignment(i, 0)
                    .MSHFlexGrid1.set_ColAlignmentfixed(i, 0)
                    ' The amount header must be exactly "AMT", because the subtotal code picks
                    ' two-decimal formatting by matching this text.
                    .MSHFlexGrid1.set_TextMatrix(0, i + 1, "AMT")
                    .MSHFlexGrid1.set_ColWidth(i + 1, 1500)
                    .MSHFlexGrid1.set_ColAlignment(i + 1, 0)
                    .MSHFlexGrid1.set_ColAlignmentfixed(i + 1, 0)
                    r = .MSHFlexGrid1.Rows
                End If
                ' DateAdd moves one day, so a range spanning several months takes one pass per day
                ' even though only the first day of each month does any work.
                dt1 = DateAdd("d", 1, CDate(dt1))
            End While
            ' The total pair goes after the last month, so it lands exactly where orsprd ends
            ' after stepping two columns per month (7 and 8 for three months).
            i = .MSHFlexGrid1.get_Cols
            .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols + 2)
            .MSHFlexGrid1.set_TextMatrix(0, i, "TOTAL (QTY)")
            .MSHFlexGrid1.set_ColWidth(i, 1200)
            .MSHFlexGrid1.set_ColAlignment(i, 0)
            .MSHFlexGrid1.set_ColAlignmentfixed(i, 0)
            .MSHFlexGrid1.set_TextMatrix(0, i + 1, "AMT")
            .MSHFlexGrid1.set_ColWidth(i + 1, 1500)
            .MSHFlexGrid1.set_ColAlignment(i + 1, 0)
            .MSHFlexGrid1.set_ColAlignmentfixed(i + 1, 0)
            ' smno is reused below as the current month token, so its last header value is cleared
            ' first.
            smno = ""
            ' qtype 1 groups by district and qtype 2 by party; any other value leaves only the
            ' header columns in the grid.
            If qtype = 1 Then
                .Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
                .Text = "HQtr Product Wise Inventory Report"
                .Label3.Text = "HQtr Product Wise Inventory Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' SqlInList turns P_TPROD1 into a literal list for the IN clause; districts come
                ' back in name order, which is the order of the report groups.
                SQLHQTR = "SELECT district.districtname,district.districtno FROM DISTRICT WHERE DISTRICT.DISTRICTNO IN(" & SqlInList(P_TPROD1) & ") ORDER BY DISTRICTNAME"
                rsw.Open(SQLHQTR, CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                Dim countp As Long = rsw.RecordCount
                If rsw.RecordCount > 0 Then
                    If letterformat = 0 Then
                        ' Runs once, before the district loop. While the cursor sits on the first
                        ' record (position 1) a progress display is started and kept in cprocess;
                        ' otherwise pmsProcessStatus is polled and a True result closes the
                        ' connection and leaves.
                        cproduct = rsw.AbsolutePosition
                        Dim cproductno As Long = cproduct
                        ssdt1 = "Inventory product Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        If Val(cproductno) = 1 Then
                            cprocess = pmsSetProcess("Please Wait !!! Preparing Report.....", ssdt1)
                        Else
                            If pmsProcessStatus(cprocess, "") Then CN.Close() : Exit Sub
                        End If
                        Dim ssdt2 As String = "Gathering Information....."
                    End If
                    pbaltot = "0"
                    ppaltot = "0"
                    ' totpr = 2 matches the row where the first group header will be written.
                    totpr = 2
                    ' RecordCount was already checked above, so MoveFirst here only rewinds a
                    ' cursor known to hold rows.
                    rsw.MoveFirst()
                    Do While Not rsw.EOF
                        rs2 = New ADODB.Recordset
                        ' Finds the distinct parties of this district that have inventory in any
                        ' of the report's months; the district link is matched through Val on the
                        ' party's district field.
                        rs2.Open("Select Distinct inventory.Pcode As Pcode From Inventory INNER JOIN Party on inventory.Pcode = Party.Pcode Where Val(Party.Partydistrict) = '" & rsw.Fields("DISTRICTNO").Value & "' And Format(inventory.dateofinventory,'MMMyy') In(" & MonthYear & ")", CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        selproduct = ""
                        ' The state check means that if the query could not be opened, no codes
                        ' are collected, selproduct stays empty and the district is skipped rather
                        ' than looped on.
                        Do While rs2.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs2.EOF
                            ' selproduct becomes a quoted, comma-separated list of this district's
                            ' party codes, reused in both the product query and every month query
                            ' for the group.
                            If selproduct = "" Then
                                selproduct = "'" & rs2.Fields("Pcode").Value & "'"
                            Else
                                selproduct = selproduct & " , '" & rs2.Fields("Pcode").Value & "'"
                            End If
                            rs2.MoveNext()
                        Loop
                        rs2.Close()
                        ' VisitDoc keeps the party codes of every district processed, so the
                        ' grand-total queries later cover all groups at once.
                        If selproduct <> "" Then
                            If VisitDoc = "" Then
                                VisitDoc = selproduct
                            Else
                                VisitDoc = VisitDoc & " , " & selproduct
                            End If
                        End If
                        ' A district whose parties had no inventory in the range adds no rows and
                        ' does not count toward totpcode.
                        If selproduct <> "" Then
                            totpcode = Val(totpcode) + 1
                            r = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = r + 1
                            ' The district name goes in column 0 of the group header row with a
                            ' yellow background; its other cells stay blank and count as 0 in the
                            ' subtotal.
                            .MSHFlexGrid1.set_TextMatrix(r - 1, 0, rsw.Fields("DISTRICTNAME").Value)
                            .MSHFlexGrid1.Row = r - 1
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellBackColor = Color.Yellow
                            ' Lists each distinct product bought by this district's parties in the
                            ' report months; each becomes one row.
                            rs2.Open("Select Distinct inventorydetail.Pno As Productno, Product.Pname As Productname From Product INNER JOIN (inventorydetail INNER JOIN Inventory On inventorydetail.inventoryno = inventory.inventoryno) On inventorydetail.Pno = Product.Pno1 Where Format(inventory.dateofinventory,'MMMyy') In(" & MonthYear & ")  And Val(inventory.Pcode) In(" & selproduct & ")", CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            tot = "0"
                            Do While Not rs2.EOF
                                pbas = "0"
                                ppas = "0"
                                ' Starts at the first month pair: QTY in column 1, AMT in column
                                ' 2. pbas and ppas gather this product's total quantity and amount
                                ' across months.
                                orsprd = 2
                                r = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = r + 1
                                hmno = rs2.Fields("Productno").Value
                                i = .MSHFlexGrid1.get_Cols - 1
                                .MSHFlexGrid1.set_TextMatrix(r - 1, 0, rs2.Fields("Productname").Value)
                                ' chklf holds the length of the month text still to process; the
                                ' loop ends once every token has been taken off Rmak.
                                chklf = Len(Trim(smonthyr))
                                Rmak = smonthyr
                                Do While Not chklf = 0
                                    smno = ""
                                    i = .MSHFlexGrid1.get_Cols
                                    ' Adds two columns only if the header did not already create
                                    ' the pair about to be written; with the header built above
                                    ' this normally does nothing.
                                    If i < orsprd Then
                                        .MSHFlexGrid1.set_Cols(i + 2)
                                    End If
                                    tmak = Rmak
                                    lntq = Len(tmak)
                                    ' Takes the first token by scanning for a space. With Rmak
                                    ' holding two five-character tokens and one space (length 11),
                                    ' the space is at position 6 and smno gets the first 5
                                    ' characters.
                                    For dcol = 1 To lntq
                                        qunit = Mid(tmak, dcol, 1)
                                        If qunit = " " Then
                                            smno = (Left(tmak, dcol - 1))
                                            Exit For
                                        End If
                                    Next
                                    ' No space means Rmak holds a single last token, which is
                                    ' taken whole.
                                    If smno = "" Then
                                        If Rmak <> "" Then
                                            smno = Rmak
                                        End If
                                    End If
                                    ' Drops the token from the front: for length 11, dmf = 11 - 5
                                    ' = 6 keeps the space plus the second token, and trimming
                                    ' leaves that token. On the last token dmf = 0, Rmak becomes
                                    ' empty and the loop stops.
                                    fl1 = Len(smno)
                                    fr1 = Len(Rmak)
                                    dmf = fr1 - fl1
                                    Rmak = Right(Rmak, (dmf))
                                    Rmak = LTrim(RTrim(Rmak))
                                    ' Sums quantity and quantity times rate for one product, one
                                    ' month and the group's parties. Filters compare Access-style
                                    ' Format and Val results with quoted text, so month tokens
                                    ' must match the "MMMyy" form built in the header loop.
                                    rsprd.Open("Select Sum(inventorydetail.quantity) As Qty, Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From Product INNER JOIN (inventorydetail INNER JOIN inventory On inventorydetail.inventoryno = inventory.inventoryno) On inventorydetail.Pno = Product.Pno1 Where Format(inventory.dateofinventory,'MMMYY') = '" & LTrim(RTrim(smno)) & "' and  val(inventorydetail.Pno) = '" & hmno & "' And Val(inventory.Pcode) In(" & selproduct & ")", CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                    countr1 = rsprd.RecordCount
                                    EXSTR = "Select Sum(inventorydetail.quantity) As Qty, Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From Product INNER JOIN (inventorydetail INNER JOIN inventory On inventorydetail.inventoryno = inventory.inventoryno) On inventorydetail.Pno = Product.Pno1 Where Format(inventory.dateofinventory,'MMMYY') = '" & LTrim(RTrim(smno)) & "' and  val(inventorydetail.Pno) = '" & hmno & "' And Val(inventory.Pcode) In(" & selproduct & ")"
                                    ' QTY goes one column left of orsprd, AMT into orsprd itself.
                                    .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd - 1, rsprd.Fields("Qty").Value)
                                    ' A month with no matching rows leaves the cell blank, so it
                                    ' is set to 0 to keep every month cell numeric for the
                                    ' subtotal sums.
                                    If .MSHFlexGrid1.get_TextMatrix(r - 1, orsprd - 1) = "" Then
                                        .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd - 1, "0")
                                    End If
                                    iq = rsprd.Fields("Qty").Value
                                    ia = rsprd.Fields("Amount").Value
                                    ' Val treats a missing sum as 0, so months without sales add
                                    ' nothing to the row totals.
                                    pbas = Val(pbas) + Val(iq)
                                    ppas = Val(ppas) + Val(ia)
                                    ' The amount shows two decimals with at least one leading
                                    ' digit; a blank result is replaced by 0.00 just below.
                                    .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd, Format(rsprd.Fields("Amount").Value, "########0.00"))
                                    If .MSHFlexGrid1.get_TextMatrix(r - 1, orsprd) = "" Then
                                        .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd, "0.00")
                                    End If
                                    ' Closing here is required because the same rsprd object is
                                    ' reopened for the next month.
                                    rsprd.Close()
                                    chklf = Len(Rmak)
                                    orsprd = orsprd + 2
                                Loop
                                ' After the month loop orsprd points at the total AMT column (2 +
                                ' 2 per month), so the row totals land under the TOTAL headers.
                                i = .MSHFlexGrid1.get_Cols
                                If i < orsprd Then
                                    .MSHFlexGrid1.set_Cols(i + 2)
                                End If
                                .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd - 1, pbas)
                                .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd, Format(Val(ppas), "########0.00"))
                                ' tot counts the product rows written for this group and is shown
                                ' in the subtotal label.
                                tot = Val(tot) + 1
                                rs2.MoveNext()
                            Loop
                            rs2.Close()
                            ' A subtotal row is added only when the group has more than one
                            ' product, since a single product row already shows its own totals.
                            If tot > 1 Then
                                r = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = r + 1
                                ' For every data column, adds up all rows from the group header
                                ' (totpr) to the grid's last row. The group header cells, the
                                ' empty trailing row and the not-yet-written subtotal cell are
                                ' blank and count as 0, so only the group's product rows
                                ' contribute.
                                For icol = 1 To .MSHFlexGrid1.get_Cols - 1
                                    pas = 0
                                    For irow = totpr To .MSHFlexGrid1.Rows - 1
                                        ia = .MSHFlexGrid1.get_TextMatrix(irow, icol)
                                        pas = Val(pas) + Val(ia)
                                    Next
                                    .MSHFlexGrid1.row = r - 1
                                    .MSHFlexGrid1.col = 0
                                    .MSHFlexGrid1.cellfontbold = True
                                    ' The label and bold style in column 0 are rewritten on each
                                    ' column pass, which leaves the same result as writing them
                                    ' once.
                                    .MSHFlexGrid1.set_TextMatrix(r - 1, 0, "Total : " & tot)
                                    ' Amount columns are found by their "AMT" header and get
                                    ' two-decimal formatting; quantity columns receive the raw
                                    ' sum.
                                    If .MSHFlexGrid1.get_TextMatrix(0, icol) = "AMT" Then
                                        .MSHFlexGrid1.row = r - 1
                                        .MSHFlexGrid1.col = icol
                                        .MSHFlexGrid1.cellfontbold = True
                                        .MSHFlexGrid1.set_TextMatrix(r - 1, icol, Format(Val(pas), "########0.00"))
                                    Else
                                        .MSHFlexGrid1.set_TextMatrix(r - 1, icol, pas)
                                    End If
                                Next
                            End If
                            ' The current empty row is left blank as a spacer between groups,
                            ' totpr moves to the row after it where the next group header will go,
                            ' and one more empty row is added to keep the trailing-row pattern.
                            r = .MSHFlexGrid1.Rows
                            totpr = r
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        End If
                        rsw.MoveNext()
                    Loop
                End If
                ' A grand-total row appears only when more than one district produced rows; with
                ' one group the subtotal already covers everything.
                If Val(totpcode) > 1 Then
                    r = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = r + 1
                    pbas = "0"
                    ppas = "0"
                    orsprd = 2
                    chklf = Len(Trim(smonthyr))
                    Rmak = smonthyr
                    ' Same token walk as the product rows, but each month is summed over all
                    ' products and all parties gathered in VisitDoc.
                    Do While Not chklf = 0
                        smno = ""
                        i = .MSHFlexGrid1.get_Cols
                        If i < orsprd Then
                            .MSHFlexGrid1.set_Cols(i + 2)
                        End If
                        tmak = Rmak
                        lntq = Len(tmak)
                        For dcol = 1 To lntq
                            qunit = Mid(tmak, dcol, 1)
                            If qunit = " " Then
                                smno = (Left(tmak, dcol - 1))
                                Exit For
                            End If
                        Next
                        If smno = "" Then
                            If Rmak <> "" Then
                                smno = Rmak
                            End If
                        End If
                        fl1 = Len(smno)
                        fr1 = Len(Rmak)
                        dmf = fr1 - fl1
                        Rmak = Right(Rmak, (dmf))
                        Rmak = LTrim(RTrim(Rmak))
                        ' VisitDoc carries party codes from every district, so this month total
                        ' matches the sum across all groups.
                        rsprd.Open("Select Sum(inventorydetail.quantity) As Qty, Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From Product Inner JOin(inventorydetail INNER JOIN inventory On inventorydetail.inventoryno = inventory.inventoryno) On inventorydetail.Pno = Product.Pno1 Where Format(inventory.dateofinventory,'MMMyy') = '" & LTrim(RTrim(smno)) & "' And Val(inventory.Pcode) In(" & VisitDoc & ")", CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        iq = rsprd.Fields("Qty").Value
                        .MSHFlexGrid1.row = r - 1
                        .MSHFlexGrid1.col = orsprd - 1
                        .MSHFlexGrid1.cellbackcolor = Color.Yellow
                        ' Grand-total cells are written through Val and painted yellow, unlike the
                        ' product rows.
                        .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd - 1, Val(iq))
                        If .MSHFlexGrid1.get_TextMatrix(r - 1, orsprd - 1) = "" Then
                            .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd - 1, "0")
                        End If
                        ia = rsprd.Fields("Amount").Value
                        pbas = Val(pbas) + Val(iq)
                        ppas = Val(ppas) + Val(ia)
                        .MSHFlexGrid1.row = r - 1
                        .MSHFlexGrid1.col = orsprd
                        .MSHFlexGrid1.cellbackcolor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd, Format(Val(ia), "########0.00"))
                        If .MSHFlexGrid1.get_TextMatrix(r - 1, orsprd) = "" Then
                            .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd, "0.00")
                        End If
                        rsprd.Close()
                        chklf = Len(Rmak)
                        orsprd = orsprd + 2
                    Loop
                    ' As with product rows, orsprd now points at the total AMT column, where the
                    ' overall quantity and amount are written.
                    i = .MSHFlexGrid1.get_Cols
                    If i < orsprd Then
                        .MSHFlexGrid1.set_Cols(i + 2)
                    End If
                    .MSHFlexGrid1.row = r - 1
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(r - 1, 0, "Grand Total : ")
                    .MSHFlexGrid1.row = r - 1
                    .MSHFlexGrid1.col = orsprd - 1
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd - 1, pbas)
                    .MSHFlexGrid1.row = r - 1
                    .MSHFlexGrid1.col = orsprd
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd, Format(Val(ppas), "########0.00"))
                End If
            ElseIf qtype = 2 Then
                .Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
                .Text = "Party Product Wise Inventory Report "
                .Label3.Text = "Party Product Wise Inventory Report From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' Parties are picked directly from the P_TPROD1 list and come back in name order,
                ' one report group per party.
                SQLPARTY = "SELECT DISTINCT party.pname,party.pcode FROM party WHERE PARTY.PCODE in(" & SqlInList(P_TPROD1) & ") ORDER BY PARTY.PNAME"
                rsw.Open(SQLPARTY, CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If rsw.RecordCount > 0 Then
                    pbaltot = "0"
                    ppaltot = "0"
                    totpr = 2
                    rsw.MoveFirst()
                    ' countp and ssdt2 are declared here at branch scope because this branch needs
                    ' them inside the loop.
                    Dim ssdt2 As String
                    Dim countp As Long = rsw.RecordCount
                    Do While Not rsw.EOF
                        ' Unlike the district branch, the progress check runs once per party: the
                        ' first record starts the display and each later one polls
                        ' pmsProcessStatus, and a True result closes both the recordset and the
                        ' connection and leaves.
                        If letterformat = 0 Then
                            cproduct = rsw.AbsolutePosition
                            Dim cproductno As Long = cproduct
                            ssdt1 = "Inventory product Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                            If Val(cproductno) = 1 Then
                                cprocess = pmsSetProcess("Please Wait !!! Preparing Report.....", ssdt1)
                            Else
                                If pmsProcessStatus(cprocess, "") Then rsw.Close() : CN.Close() : Exit Sub
                            End If
                            ssdt2 = "Gathering Information....."
                        End If
                        ' Each group covers a single party, so its code is used directly rather
                        ' than a list from a second lookup.
                        selproduct = rsw.Fields("PCODE").Value
                        If selproduct <> "" Then
                            ' VisitDoc collects the quoted code of every listed party, including
                            ' those that end up with no rows; such parties add nothing to the
                            ' grand-total sums.
                            If VisitDoc = "" Then
                                VisitDoc = "'" & selproduct & "'"
                            Else
                                VisitDoc = VisitDoc & " , '" & selproduct & "'"
                            End If
                        End If
                        ' Lists distinct products for this one party in the report months; the
                        ' static cursor makes RecordCount usable just below.
                        rs2.Open("Select Distinct inventorydetail.Pno As Productno, Product.Pname As Productname From Product INNER JOIN (inventorydetail INNER JOIN Inventory On inventorydetail.inventoryno = inventory.inventoryno) On inventorydetail.Pno = Product.Pno1 Where Format(inventory.dateofinventory,'MMMyy') In(" & MonthYear & ")  And Val(inventory.Pcode) = '" & selproduct & "'", CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        countprd = rs2.RecordCount
                        ' Parties without products in the range add no rows and do not count
                        ' toward totpcode.
                        If countprd > 0 Then
                            totpcode = Val(totpcode) + 1
                            r = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = r + 1
                            .MSHFlexGrid1.set_TextMatrix(r - 1, 0, rsw.Fields("PNAME").Value)
                            .MSHFlexGrid1.Row = r - 1
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellBackColor = Color.Yellow
                            tot = "0"
                            Do While Not rs2.EOF
                                pbas = "0"
                                ppas = "0"
                                orsprd = 2
                                r = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = r + 1
                                hmno = rs2.Fields("Productno").Value
                                i = .MSHFlexGrid1.get_Cols - 1
                                .MSHFlexGrid1.set_TextMatrix(r - 1, 0, rs2.Fields("Productname").Value)
                                chklf = Len(Trim(smonthyr))
                                Rmak = smonthyr
                                Do While Not chklf = 0
                                    smno = ""
                                    i = .MSHFlexGrid1.get_Cols
                                    If i < orsprd Then
                                        .MSHFlexGrid1.set_Cols(i + 2)
                                    End If
                                    tmak = Rmak
                                    lntq = Len(tmak)
                                    For dcol = 1 To lntq
                                        qunit = Mid(tmak, dcol, 1)
                                        If qunit = " " Then
                                            smno = (Left(tmak, dcol - 1))
                                            Exit For
                                        End If
                                    Next
                                    If smno = "" Then
                                        If Rmak <> "" Then
                                            smno = Rmak
                                        End If
                                    End If
                                    fl1 = Len(smno)
                                    fr1 = Len(Rmak)
                                    dmf = fr1 - fl1
                                    Rmak = Right(Rmak, (dmf))
                                    Rmak = LTrim(RTrim(Rmak))

                                    ' Same per-month sum as the district branch, but filtered on a
                                    ' single party code instead of a list.
                                    rsprd.Open("Select Sum(inventorydetail.quantity) As Qty, Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From Product INNER JOIN (inventorydetail INNER JOIN inventory On inventorydetail.inventoryno = inventory.inventoryno) On inventorydetail.Pno = Product.Pno1 Where Format(inventory.dateofinventory,'MMMyy') = '" & LTrim(RTrim(smno)) & "' and  val(inventorydetail.Pno) = '" & hmno & "' And Val(inventory.Pcode) = '" & selproduct & "'", CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                    countr1 = rsprd.RecordCount
                                    cproduct = countr1
                                    .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd - 1, rsprd.Fields("Qty").Value)
                                    If .MSHFlexGrid1.get_TextMatrix(r - 1, orsprd - 1) = "" Then
                                        .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd - 1, "0")
                                    End If
                                    iq = rsprd.Fields("Qty").Value
                                    ia = rsprd.Fields("Amount").Value
                                    pbas = Val(pbas) + Val(iq)
                                    ppas = Val(ppas) + Val(ia)
                                    .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd, Format(rsprd.Fields("Amount").Value, "########0.00"))
                                    If .MSHFlexGrid1.get_TextMatrix(r - 1, orsprd) = "" Then
                                        .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd, "0.00")
                                    End If
                                    rsprd.Close()
                                    chklf = Len(Rmak)
                                    orsprd = orsprd + 2
                                Loop
                                i = .MSHFlexGrid1.get_Cols
                                If i < orsprd Then
                                    .MSHFlexGrid1.set_Cols(i + 2)
                                End If
                                .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd - 1, pbas)
                                .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd, Format(Val(ppas), "########0.00"))
                                tot = Val(tot) + 1
                                rs2.MoveNext()
                            Loop
                            ' Same subtotal rule as the district branch: only groups with more
                            ' than one product row get a "Total" row.
                            If tot > 1 Then
                                r = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = r + 1
                                For icol = 1 To .MSHFlexGrid1.get_Cols - 1
                                    pas = 0
                                    For irow = totpr To .MSHFlexGrid1.Rows - 1
                                        ia = .MSHFlexGrid1.get_TextMatrix(irow, icol)
                                        pas = Val(pas) + Val(ia)
                                    Next
                                    .MSHFlexGrid1.row = r - 1
                                    .MSHFlexGrid1.col = 0
                                    .MSHFlexGrid1.cellfontbold = True
                                    .MSHFlexGrid1.set_TextMatrix(r - 1, 0, "Total : " & tot)
                                    If .MSHFlexGrid1.get_TextMatrix(0, icol) = "AMT" Then
                                        .MSHFlexGrid1.row = r - 1
                                        .MSHFlexGrid1.col = icol
                                        .MSHFlexGrid1.cellfontbold = True
                                        .MSHFlexGrid1.set_TextMatrix(r - 1, icol, Format(Val(pas), "########0.00"))
                                    Else
                                        .MSHFlexGrid1.set_TextMatrix(r - 1, icol, pas)
                                    End If
                                Next
                            End If
                            r = .MSHFlexGrid1.Rows
                            totpr = r
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        End If
                        ' rs2 is closed whether or not rows were written, so the next party's
                        ' query can reopen the same object.
                        rs2.Close()
                        rsw.MoveNext()
                    Loop
                End If
                ' Grand total over every party in VisitDoc, added only when more than one party
                ' produced rows.
                If Val(totpcode) > 1 Then
                    r = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = r + 1
                    pbas = "0"
                    ppas = "0"
                    orsprd = 2
                    chklf = Len(Trim(smonthyr))
                    Rmak = smonthyr
                    Do While Not chklf = 0
                        smno = ""
                        i = .MSHFlexGrid1.get_Cols
                        If i < orsprd Then
                            .MSHFlexGrid1.set_Cols(i + 2)
                        End If
                        tmak = Rmak
                        lntq = Len(tmak)
                        For dcol = 1 To lntq
                            qunit = Mid(tmak, dcol, 1)
                            If qunit = " " Then
                                smno = (Left(tmak, dcol - 1))
                                Exit For
                            End If
                        Next
                        If smno = "" Then
                            If Rmak <> "" Then
                                smno = Rmak
                            End If
                        End If
                        fl1 = Len(smno)
                        fr1 = Len(Rmak)
                        dmf = fr1 - fl1
                        Rmak = Right(Rmak, (dmf))
                        Rmak = LTrim(RTrim(Rmak))
                        rsprd.Open("Select Sum(inventorydetail.quantity) As Qty, Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From Product Inner JOin(inventorydetail INNER JOIN inventory On inventorydetail.inventoryno = inventory.inventoryno) On inventorydetail.Pno = Product.Pno1 Where Format(inventory.dateofinventory,'MMMyy') = '" & LTrim(RTrim(smno)) & "' And Val(inventory.Pcode) In(" & VisitDoc & ")", CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        iq = rsprd.Fields("Qty").Value
                        .MSHFlexGrid1.row = r - 1
                        .MSHFlexGrid1.col = orsprd - 1
                        .MSHFlexGrid1.cellbackcolor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd - 1, Val(iq))
                        If .MSHFlexGrid1.get_TextMatrix(r - 1, orsprd - 1) = "" Then
                            .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd - 1, 0)
                        End If
                        ia = rsprd.Fields("Amount").Value
                        pbas = Val(pbas) + Val(iq)
                        ppas = Val(ppas) + Val(ia)
                        .MSHFlexGrid1.row = r - 1
                        .MSHFlexGrid1.col = orsprd
                        .MSHFlexGrid1.cellbackcolor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd, Format(Val(ia), "########0.00"))
                        If .MSHFlexGrid1.get_TextMatrix(r - 1, orsprd) = "" Then
                            .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd, "0.00")
                        End If
                        rsprd.Close()
                        chklf = Len(Rmak)
                        orsprd = orsprd + 2
                    Loop
                    i = .MSHFlexGrid1.get_Cols
                    If i < orsprd Then
                        .MSHFlexGrid1.set_Cols(i + 2)
                    End If
                    .MSHFlexGrid1.row = r - 1
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(r - 1, 0, "Grand Total : ")
                    .MSHFlexGrid1.row = r - 1
                    .MSHFlexGrid1.col = orsprd - 1
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd - 1, pbas)
                    .MSHFlexGrid1.row = r - 1
                    .MSHFlexGrid1.col = orsprd
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(r - 1, orsprd, Format(Val(ppas), "########0.00"))
                    ' One extra empty row is added after the grand total in this branch.
                    r = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = r + 1
                End If
            End If

            ' Records the report caption and at most the first 200 characters of the label text,
            ' which holds the report name and date range.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
            ' Called on every normal completion; when letterformat is not 0 no progress display
            ' was started and cprocess holds no value.
            Call pmsCloseProcess(cprocess)
            rsw.Close()
            CN.Close()
        End With
    End Sub

    ''' <summary>
    ''' Turns a loose comma-separated selection into a SQL IN list: quoted items keep their text
    ''' with embedded quotes doubled, plain numbers go in bare, other text is trimmed and quoted,
    ''' and blank unquoted items are dropped.
    ''' </summary>
    Private Shared Function SqlInList(ByVal list As Object) As String
        ' Convert.ToString returns an empty string for Nothing, which makes the whole result
        ' empty.
        Dim s As String = Convert.ToString(list)
        Dim items As New System.Collections.Generic.List(Of String)
        Dim cur As New System.Text.StringBuilder
        Dim inQuote As Boolean = False
        Dim quoted As Boolean = False
        Dim k As Integer = 0
        ' The loop runs one step past the end and treats that step as a comma, so the last item is
        ' flushed by the same code as the others.
        Do While k <= s.Length
            Dim ch As Char = If(k < s.Length, s.Chars(k), ","c)
            ' Inside quotes, commas and spaces are kept as part of the value; only a quote can end
            ' the quoted section.
            If inQuote AndAlso k < s.Length Then
                If ch = "'"c Then
                    ' Two quotes in a row inside a quoted section stand for one literal quote, and
                    ' the second is skipped.
                    If k + 1 < s.Length AndAlso s.Chars(k + 1) = "'"c Then
                        cur.Append("'"c)
                        k += 1
                    Else
                        inQuote = False
                    End If
                Else
                    cur.Append(ch)
                End If
            ElseIf ch = "'"c AndAlso k < s.Length Then
                inQuote = True
                quoted = True
            ElseIf ch = ","c Then
                Dim item As String = cur.ToString()
                ' Quoted items are kept even when empty: '' in the input yields '' in the output.
                If quoted Then
                    items.Add("'" & item.Replace("'", "''") & "'")
                ElseIf item.Trim() <> "" Then
                    ' Only an optional minus sign, digits and an optional decimal part count as
                    ' numeric, so "12" stays bare while "1e3" or "12a" are quoted.
                    If System.Text.RegularExpressions.Regex.IsMatch(item.Trim(), "^-?\d+(\.\d+)?$") Then
                        items.Add(item.Trim())
                    Else
                        items.Add("'" & item.Trim().Replace("'", "''") & "'")
                    End If
                End If
                ' Resets the buffer and both flags so each item is parsed independently of the one
                ' before.
                cur.Length = 0
                quoted = False
                inQuote = False
            Else
                cur.Append(ch)
            End If
            k += 1
        Loop
        ' For the input 12, ab ,'x''y',,-3.5 the items are 12, 'ab', 'x''y' and -3.5 (the empty
        ' item between the commas is dropped), joined as 12,'ab','x''y',-3.5.
        Return String.Join(",", items.ToArray())
    End Function

End Class
