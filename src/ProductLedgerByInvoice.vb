' Builds a product-by-invoice ledger in the flex grid of a late-bound form (Option Strict Off is
' what lets the MSHFlexGrid1 calls on an Object compile). The code reads the product list to lay
' out one quantity column per product and map each product number to its column. It then walks the
' sale and/or transfer-out headers in the date range, querying each invoice's detail lines to fill
' quantities and an amount. When letterformat is 0, a progress dialog can cancel the run midway.
' It finishes with a yellow totals row and a user-log entry.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsMGTReportNet4

    Public Sub ProductLedgerByInvoice(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped and execution continues with the next statement, so a
        ' failed query or a null field leaves cells blank instead of stopping the report.
        On Error Resume Next
        Dim g As New clsPmsErrorLog
        Dim db As New Connection
        db.Open((constring))
        Dim rs1 As New Recordset
        Dim rs2 As New Recordset
        Dim Rs11 As New Recordset
        Dim rs3 As New Recordset
        Dim sqlstr1 As String ' assign query to this string.
        Dim billserieslength As String
        Dim invnowherestring1 As String
        Dim invnowherestring2 As String
        Dim count1 As String
        Dim maxx As String
        Dim ctr As Long
        Dim maxc As Integer
        Dim vcol As Double
        Dim productcols() As String
        Dim vcols() As Integer
        Dim reportdataprocessed As String
        Dim reptdataprocess As String
        Dim invnewstr As String
        Dim tm As Double
        Dim ctr2 As Double
        Dim ctr3 As Double
        Dim tot As Double

        Dim zz As Double
        Dim rowpos As Integer
        Dim totv() As Double
        Dim pc As Double
        Dim processno As Integer
        Dim Temp_qty As Double

        sqlstr1 = "select product.* from product  order by pno1"
		rs1 = Nothing
		rs1 = New ADODB.Recordset
		' Static cursors are used throughout so RecordCount and AbsolutePosition hold real values.
		' The pno1 order here fixes the left-to-right order of the product columns.
		rs1.Open(sqlstr1, db, CursorTypeEnum.adOpenStatic,LockTypeEnum.adLockUnspecified)
		If rs1.RecordCount > 0 Then
			rs1.MoveFirst()
		End If
        Dim rs21 As New ADODB.Recordset
        sqlstr1 = "SELECT * From parameter"
        rs21.Open(sqlstr1, db, CursorTypeEnum.adOpenStatic,LockTypeEnum.adLockUnspecified)
        billserieslength = rs21.Fields("BillSeriesSize").Value
        ' BillSeriesSize is the start position passed to Jet's mid, so a2 is the numeric part of a
        ' sale invoice after its series prefix, e.g. size 3 and invno "AB0012" gives val("0012") =
        ' 12; transfer-outs take the whole invno from position 1.
        invnowherestring1 = "'S' as a1,val(mid(invno," & LTrim(RTrim(Str(billserieslength))) & ")) as a2,"
        invnowherestring2 = "'T' as a1,val(mid(invno," & LTrim(RTrim(Str(1))) & ")) as a2,"
		' Type 3 unions both tables and tags rows 'S' or 'T', so on one date sales come before
		' transfers, each in numeric invoice order; types 1 and 2 keep entry order through
		' autoinc.
		If (P_RTYPE = 3) Then
			' SALE & TRANSFER OUT
            sqlstr1 = "(select " & invnowherestring1 & " invno,invdate,PARTY.pcode,gross,type,PARTY.PNAME,DISTRICT.DISTRICTNAME from (sale LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#) union " & "(select " & invnowherestring2 & " invno,invdate,party.pcode,gross,type,PARTY.PNAME,DISTRICT.DISTRICTNAME  from (transferout LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#) order by invdate,a1,a2"
		ElseIf (P_RTYPE = 1) Then
			'sale
            sqlstr1 = "select autoinc,invno,invdate,PARTY.pcode,gross,type,PARTY.PNAME,DISTRICT.DISTRICTNAME from (sale LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  order by invdate,autoinc"
		ElseIf (P_RTYPE = 2) Then
			'Transfer out
            sqlstr1 = "select autoinc,invno,invdate,PARTY.pcode,gross,type,PARTY.PNAME,DISTRICT.DISTRICTNAME  from (transferout LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# order by invdate,autoinc"
		End If

		rs2 = Nothing
		rs2 = New ADODB.Recordset
		rs2.Open(sqlstr1, db, CursorTypeEnum.adOpenStatic,LockTypeEnum.adLockUnspecified)

		sqlstr1 = "select max(pno1) as pq from product"
		Rs11 = Nothing
		Rs11 = New ADODB.Recordset
		Rs11.Open(sqlstr1, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		' maxx is the highest product number and sizes vcols so it can be indexed directly by
		' pno1.
		maxx = Rs11.Fields("pq").Value
		Rs11.Close()
		sqlstr1 = "select count(*) as pq from product"
		Rs11 = Nothing
		Rs11 = New ADODB.Recordset
		Rs11.Open(sqlstr1, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		' Five extra slots hold the fixed columns, e.g. 12 products give count1 = 17 and grid
		' columns 0 to 16; productcols and totv are used from index 1, leaving 0 unused.
		count1 = Rs11.Fields("pq").Value + 5
		If Not IsNothing(Rs11) Then
			If Rs11.State = ADODB.ObjectStateEnum.adStateOpen Then
				Rs11.Close()
			End If
			Rs11 = Nothing
		End If
		ReDim productcols(count1)
		ReDim vcols(maxx)
        ReDim totv(count1)
        myform.Show()
        pc = 1
        While pc <= count1
            totv(pc) = 0
            pc = pc + 1
        End While
        ' Row 0 is the header and row 1 the first invoice row; one row is added after each
        ' invoice.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(count1)
		' maxc is a 1-based column number, so every grid call uses maxc - 1 as the grid index.
		maxc = 1
		productcols(maxc) = "INV NO"
        myform.MSHFlexGrid1.set_ColWidth((maxc - 1), (1500))
        myform.MSHFlexGrid1.set_ColAlignment((maxc - 1), 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed((maxc - 1), 1)
        maxc = maxc + 1
		productcols(maxc) = "INV DATE"
        myform.MSHFlexGrid1.set_ColWidth((maxc - 1), (1500))
        myform.MSHFlexGrid1.set_ColAlignment((maxc - 1), 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed((maxc - 1), 1)
        maxc = maxc + 1
		productcols(maxc) = "PARTY NAME"
        myform.MSHFlexGrid1.set_ColWidth((maxc - 1), (3000))
        myform.MSHFlexGrid1.set_ColAlignment((maxc - 1), 1)

        maxc = maxc + 1
		productcols(maxc) = "HQtr"
        myform.MSHFlexGrid1.set_ColWidth((maxc - 1), (2500))
        myform.MSHFlexGrid1.set_ColAlignment((maxc - 1), 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed((maxc - 1), 1)

		maxc = maxc + 1
		productcols(maxc) = "AMT"
        myform.MSHFlexGrid1.set_ColWidth((maxc - 1), (1500))
        myform.MSHFlexGrid1.set_ColAlignment((maxc - 1), 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed((maxc - 1), 7)
		maxc = maxc + 1
		While Not rs1.EOF
			productcols(maxc) = rs1.Fields("pname").Value
			' vcols maps a product number to its 1-based column, e.g. if the first product has
			' pno1 4, vcols(4) = 6 and its quantities go to grid column 5.
			vcols(rs1.Fields("pno1").Value) = maxc
            myform.MSHFlexGrid1.set_ColWidth((maxc - 1), (3000))
            myform.MSHFlexGrid1.set_ColAlignment((maxc - 1), 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed((maxc - 1), 7)
			maxc = maxc + 1
			rs1.MoveNext()
		End While
		For rowpos = 1 To count1
			myform.MSHFlexGrid1.set_TextMatrix(0, (rowpos - 1), productcols(rowpos))
		Next
		' Rebuilds the label font from its own name and size to make it bold.
		myform.Label3.Font = New System.Drawing.Font((myform.Label3.Font.name.ToString), myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
		myform.Text = "Product Wise Ledger By Invoice"
		myform.Label3.Text = "Product Wise Ledger By Invoice From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Dim sn As Integer
        Dim totdiskqty, totschqty As Double
		totdiskqty = 0
		totschqty = 0
        tot = 0
        rowpos = 1
        Dim StrSaleNO As String
        Dim pcntr As Double

		If rs2.RecordCount > 0 Then
			rs2.MoveFirst()
		End If
        While Not rs2.EOF
            If letterformat = 0 Then
                ' The record's 1-based position: the first record opens the progress dialog, and
                ' every later record polls it. A True status closes the connection and recordsets
                ' and leaves the grid partly filled.
                sn = rs2.AbsolutePosition
                StrSaleNO = sn
                reportdataprocessed = "Product Wise Ledger By Invoice From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(StrSaleNO) = 1 Then
                    processno = pmsSetProcess("Please Wait !!! Preparing Report.....", reportdataprocessed)
                ElseIf pmsProcessStatus(processno, "") Then
                    rs2.Close()
                    rs1.Close()
                    rs21.Close()
                    db.Close()
                    Exit Sub
                End If
                reptdataprocess = "Gathering Information....."
            End If
            ' Kept for the detail query below, where it is trimmed and its single quotes doubled
            ' so it can sit inside a quoted SQL literal.
            invnewstr = rs2.Fields("invno").Value
            zz = 0
            If rs2.Fields("type").Value = "SALE" Then
                myform.MSHFlexGrid1.set_TextMatrix(rowpos, 0, "SALE-" & LTrim(rs2.Fields("invno").Value))
			Else
				' Transfer-out rows are labelled with the toutreportword value from the first
				' parameter row, which stays open for the whole loop.
				myform.MSHFlexGrid1.set_TextMatrix(rowpos, 0, rs21.Fields("toutreportword").Value + "-" + Str(rs2.Fields("invno").Value))
			End If

            myform.MSHFlexGrid1.set_TextMatrix(rowpos, 1, Format(rs2.Fields("invdate").Value, "dd/MM/yy"))
            myform.MSHFlexGrid1.set_TextMatrix(rowpos, 2, rs2.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(rowpos, 3, rs2.Fields("districtname").Value)
            If rs1.RecordCount > 0 Then
                rs1.MoveFirst()
            End If
            If rs2.Fields("type").Value = "SALE" Then
                sqlstr1 = "select saledetail.* from saledetail where invno='" & Replace(LTrim(RTrim(invnewstr)), "'", "''") & "'  order by pno1"
			Else
				sqlstr1 = "select transferoutdetail.* from transferoutdetail where invno='" & Replace(LTrim(RTrim(invnewstr)), "'", "''") & "' order by pno1"
			End If
			rs3 = Nothing
			rs3 = New ADODB.Recordset
			rs3.Open(sqlstr1, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			If rs3.RecordCount > 0 Then
				rs3.MoveFirst()
			End If
            ' ctr2 restarts at 0 for each invoice, and product columns start at 6, so the first
            ' detail line always takes the reset branch.
            tm = 0
            ctr2 = 0
            ctr3 = 0
            While Not rs3.EOF
                ' Details are ordered by pno1, so repeated lines for one product are adjacent and
                ' their running sum is rewritten into the same cell, e.g. lines of 3, 2 and 4 show
                ' 3, then 3+2 = 5, then 5+4 = 9.
                If ctr2 = vcols(rs3.Fields("pno1").Value) Then
                    ctr3 = ctr3 + Temp_qty
                Else
                    ctr3 = 0
                    ctr2 = vcols(rs3.Fields("pno1").Value)
                End If
                Temp_qty = rs3.Fields("quantity").Value + rs3.Fields("freequantity").Value + rs3.Fields("repqty").Value
                ' Only the current line's quantity is tested: whole values are written
                ' unformatted, fractional ones with one decimal.
                If Temp_qty <> Int(Temp_qty) Then
                    myform.MSHFlexGrid1.set_TextMatrix(rowpos, ctr2 - 1, Format(Temp_qty + ctr3, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(rowpos, ctr2 - 1, Temp_qty + ctr3)
                End If
                ' Per-column grand total of all quantity kinds across every invoice, printed in
                ' the totals row.
                totv(ctr2) = totv(ctr2) + Temp_qty
                ' The amount uses only billed quantity times rate, so free and replacement
                ' quantities add to the product cells but not to AMT.
                tm = tm + rs3.Fields("quantity").Value * rs3.Fields("rate").Value
                rs3.MoveNext()
            End While

			If Not IsNothing(rs3) Then
				If rs3.State = ADODB.ObjectStateEnum.adStateOpen Then
					rs3.Close()
				End If
				rs3 = Nothing
			End If
            myform.MSHFlexGrid1.set_TextMatrix(rowpos, 4, Format(tm, "########0.00"))
            tot = tot + tm
            ' This leaves one empty row after the last invoice written.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			rowpos = rowpos + 1
			rs2.MoveNext()
		End While
		If Not IsNothing(rs1) Then
			If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then
				rs1.Close()
			End If
			rs1 = Nothing
		End If
        ctr = rs2.RecordCount

		If Not IsNothing(rs2) Then
			If rs2.State = ADODB.ObjectStateEnum.adStateOpen Then
				rs2.Close()
			End If
			rs2 = Nothing
		End If
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		' After n invoices rowpos is n+1, the empty row; moving to n+2 leaves that row blank above
		' the totals, e.g. 3 invoices put totals on row 5.
		rowpos = rowpos + 1
        vcol = 6
        pcntr = 0
        ' Row and Col must be set first because CellBackColor colours the current cell; product
        ' totals start at column 6 (grid index 5).
        While vcol <= count1
            myform.MSHFlexGrid1.Row = rowpos
            myform.MSHFlexGrid1.Col = vcol - 1
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowpos, vcol - 1, Format(totv(vcol), "########0.0"))
            vcol = vcol + 1
        End While
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Row = rowpos
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' The label sits in the date column, and the grand amount is shown with one decimal,
        ' unlike the two used on invoice rows.
        myform.MSHFlexGrid1.set_TextMatrix(rowpos, 1, "Total : ")
        myform.MSHFlexGrid1.Row = rowpos
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(rowpos, 4, Format(tot, "########0.0"))

        myform.MSHFlexGrid1.Row = rowpos
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(rowpos, 4, Format(tot, "########0.0"))
        ' Logs the window title and at most the first 200 characters of the caption, which carries
        ' the date range.
        WriteUserlog((myform.Text), Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess((processno))
        db.Close()
		rs1 = Nothing
		rs2 = Nothing
		Rs11 = Nothing
		rs3 = Nothing
		GC.Collect()
	End Sub
End Class
