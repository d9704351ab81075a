Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Drawing.Color

Partial Public Class PmsMGTReportNet4

	''' <summary>
	''' Fills MSHFlexGrid1 with one row per invoice whose party's district lies in the areas listed
	''' in P_TPROD1, dated between p_Dt1 and p_Dt2. It adds one column per product sold in that
	''' range, where each cell holds quantity plus free quantity. The AMT column holds the invoice's
	''' sum of quantity times rate. A yellow totals row follows, and a batch-wise section is
	''' appended when BTYPE is 1.
	''' </summary>
	Public Sub ProductLedgerByInvoiceArea(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal BTYPE As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		'This procedure prepares product wise ledger report , by taking Invoice wise data...
		On Error Resume Next
		Dim myerrorlog As New clsPmsErrorLog
		Dim cn As New ADODB.Connection
		cn.Open(constring)
		Dim ptyp, pc1, pc2, pc3, shno As Integer
		Dim cqty, fqty, grandfqty, grandcqty, grandsum, camt, tamt, gross, netamt, stype As Double
		Dim pname As String
		Dim pqty, famt, codeno, effect, pqty1, famt1, vatf, pqty2, famt2, param1, pqty3, famt3, roff As Double
		Dim mode1, titl As String, i, X1 As Integer, compdt1 As DateTime, compdt2 As DateTime, lastdate As DateTime, fdt1 As DateTime, fdt2 As DateTime, V_BillNo As String
		Dim pnoindex() As String
		Dim totrec As Integer
		Dim vou As Integer
		Dim pindex() As Integer
		Dim sum(), t1 As Double

		Dim RsSaleMain, Rs1, Rs2, Rs3, rsedit As ADODB.Recordset
		RsSaleMain = New ADODB.Recordset
		Rs1 = New ADODB.Recordset
		Rs2 = New ADODB.Recordset
		rsedit = New ADODB.Recordset
		Rs3 = New ADODB.Recordset

		Dim insertqry, srno As Integer
		' A letterformat of 0 shows the form and a progress window; any other value keeps the form
		' hidden and opens no progress window.
		If letterformat = 0 Then
			myform.Show()
		Else
			myform.Hide()
		End If
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
		myform.Text = "Product Wise Ledger By Invoice For HQtr"
		myform.Label3.Text = "Product Wise Ledger By Invoice From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

		' p_Dt1 and p_Dt2 go between # marks, so they must already be month-first Jet date
		' literals. P_TPROD1 is spliced into IN(...) as a comma-separated list such as "12,15".
		' Rs1 lists every product sold in the range, ordered by pno1, and gives one grid column
		' per product.
		mode1 = "select product.* from product where pno1 in (select saledetail.pno1 from saledetail where invno in (select sale.invno from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and pcode in (select party.pcode from party where partydistrict in(select district.districtno from district where areano IN (" & P_TPROD1 & ")))))) order by pno1"
		Rs1 = Nothing
		Rs1 = New ADODB.Recordset
		Rs1.Open(mode1, cn, ADODB.CursorTypeEnum.adOpenStatic)
		titl = "Product Wise Ledger By Invoice From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

		If letterformat = 0 Then
			vou = pmsSetProcess("Please Wait !!! Preparing Report.....", titl)
		End If

		totrec = 0

		shno = 0
		If Rs1.RecordCount > 0 Then
			Rs1.MoveFirst()
		End If
		' The invoices come back in invno order, and each becomes one grid row.
		mode1 = "select sale.* from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and pcode in (select party.pcode from party where partydistrict in(select district.districtno from district where areano IN (" & P_TPROD1 & ")))) order by invno"
		RsSaleMain = Nothing
		RsSaleMain = New ADODB.Recordset
		RsSaleMain.Open(mode1, cn, ADODB.CursorTypeEnum.adOpenStatic)

		'1)create rows
		mode1 = "select count(pno1) as pq from product where pno1 in (select saledetail.pno1 from saledetail where invno in (select sale.invno from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and pcode in (select party.pcode from party where partydistrict in(select district.districtno from district where areano IN (" & P_TPROD1 & "))))))"
		rsedit = Nothing
		rsedit = New ADODB.Recordset
		rsedit.Open(mode1, cn, ADODB.CursorTypeEnum.adOpenStatic)
		grandfqty = rsedit.Fields("pq").Value

		If Not IsNothing(rsedit) Then
			If rsedit.State = ADODB.ObjectStateEnum.adStateOpen Then
				rsedit.Close()
			End If
			rsedit = Nothing
		End If

		mode1 = "select max(pno1) as pq from product where pno1 in (select saledetail.pno1 from saledetail where invno in (select sale.invno from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and pcode in (select party.pcode from party where partydistrict in(select district.districtno from district where areano IN (" & P_TPROD1 & "))))))"
		rsedit = Nothing
		rsedit = New ADODB.Recordset
		rsedit.Open(mode1, cn, ADODB.CursorTypeEnum.adOpenStatic)
		' The arrays are sized from the highest pno1 so that pindex can be indexed directly by
		' pno1; a highest pno1 of 40 gives tamt 45 and arrays 0 to 46.
		tamt = rsedit.Fields("pq").Value + 5
		ReDim pnoindex(tamt + 1)
		ReDim pindex(tamt + 1)
		ReDim sum(tamt + 1)
		For i = 1 To tamt + 1
			sum(i) = 0
		Next

		myform.MSHFlexGrid1.Rows = 2
		' The four fixed columns (INV NO, INV DATE, PARTY NAME, AMT) come first, followed by one
		' column per product.
		myform.MSHFlexGrid1.set_Cols(Rs1.RecordCount + 4)
		myform.MSHFlexGrid1.fixedrows = 1

		' pnoindex slots start at 1 while grid columns start at 0, which is why every grid call
		' uses pc1 - 1.
		pc1 = 1
		pnoindex(pc1) = "INV NO"
		myform.MSHFlexGrid1.set_ColWidth((pc1 - 1), 1500)
		myform.MSHFlexGrid1.set_ColAlignment((pc1 - 1), 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed((pc1 - 1), 1)
		pc1 = pc1 + 1
		pnoindex(pc1) = "INV DATE"
		myform.MSHFlexGrid1.set_ColWidth((pc1 - 1), 1500)
		myform.MSHFlexGrid1.set_ColAlignment((pc1 - 1), 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed((pc1 - 1), 1)
		pc1 = pc1 + 1
		pnoindex(pc1) = "PARTY NAME"
		myform.MSHFlexGrid1.set_ColWidth((pc1 - 1), 3000)
		myform.MSHFlexGrid1.set_ColAlignment((pc1 - 1), 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed((pc1 - 1), 1)
		pc1 = pc1 + 1
		pnoindex(pc1) = "AMT"
		myform.MSHFlexGrid1.set_ColWidth((pc1 - 1), 1500)
		myform.MSHFlexGrid1.set_ColAlignment((pc1 - 1), 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed((pc1 - 1), 7)

		' Product slots begin at 5, which is grid column 4. pindex maps a pno1 to its slot, so if
		' the first product has pno1 17, then pindex(17) = 5 and its cells go in column 4.
		pc1 = pc1 + 1
		While Not Rs1.EOF
			pnoindex(pc1) = LTrim(RTrim(Str(Rs1.Fields("pno1").Value)))
			pindex(Rs1.Fields("pno1").Value) = pc1  'pointers in pind
			myform.MSHFlexGrid1.set_ColWidth((pc1 - 1), 500)
			myform.MSHFlexGrid1.set_ColAlignment((pc1 - 1), 7)
			myform.MSHFlexGrid1.set_ColAlignmentFixed((pc1 - 1), 7)
			pc1 = pc1 + 1
			Rs1.MoveNext()
		End While

		' totrec equals 4 plus the product count, so the header loop writes exactly the used
		' columns.
		totrec = pc1 - 1
		For pc2 = 1 To totrec
			myform.MSHFlexGrid1.set_TextMatrix(0, (pc2 - 1), pnoindex(pc2).ToString)
		Next

		pc3 = totrec
		codeno = 0
		effect = 0
		camt = 0
		pc2 = 1
		If RsSaleMain.RecordCount > 0 Then
			RsSaleMain.MoveFirst()
		End If

		' The invoice count is kept for the totals row.
		shno = RsSaleMain.RecordCount
		While Not RsSaleMain.EOF
			'display invoice wise
			V_BillNo = RsSaleMain.Fields("invno").Value
			param1 = 0
			' An invoice whose type is neither SALE nor TOUT leaves column 0 empty.
			If RsSaleMain.Fields("type").Value = "SALE" Then
				myform.MSHFlexGrid1.set_TextMatrix(pc2, 0, "SALE-" & Trim(RsSaleMain.Fields("invno").Value))
			ElseIf RsSaleMain.Fields("type").Value = "TOUT" Then
				myform.MSHFlexGrid1.set_TextMatrix(pc2, 0, "TOUT-" & Trim(RsSaleMain.Fields("invno").Value))
			End If
			myform.MSHFlexGrid1.set_TextMatrix(pc2, 1, Format(RsSaleMain.Fields.Item("invdate").Value, "dd/MM/yy"))
			' The party code is spliced unquoted into IN(...), so only a numeric pcode matches.
			mode1 = "SELECT PARTY.PNAME FROM PARTY WHERE PARTY.PCODE IN (" & RsSaleMain.Fields("pcode").Value & ")"
			Rs2 = Nothing
			Rs2 = New ADODB.Recordset
			Rs2.Open(mode1, cn, ADODB.CursorTypeEnum.adOpenStatic)
			If Rs2.RecordCount > 0 Then
				myform.MSHFlexGrid1.set_TextMatrix(pc2, 2, Rs2.Fields("pname").Value)
			Else
				myform.MSHFlexGrid1.set_TextMatrix(pc2, 2, "")
			End If
			If Not IsNothing(Rs2) Then
				If Rs2.State = ADODB.ObjectStateEnum.adStateOpen Then
					Rs2.Close()
				End If
				Rs2 = Nothing
			End If
			If Rs1.RecordCount > 0 Then
				Rs1.MoveFirst()
			End If

			' The invoice number is trimmed and its single quotes are doubled so it stays inside
			' the quoted literal. zz1 counts free quantity, while zz2 values only the charged
			' quantity.
			mode1 = "select pno1,sum(quantity+freequantity) as zz1,sum(quantity*rate) as zz2 from saledetail where invno='" & Replace(LTrim(RTrim(V_BillNo)), "'", "''") & "' group by pno1"
			Rs3 = Nothing
			Rs3 = New ADODB.Recordset
			Rs3.Open(mode1, cn, ADODB.CursorTypeEnum.adOpenStatic)
			If Rs3.RecordCount > 0 Then
				rsedit.MoveFirst()
			End If
			cqty = 0
			fqty = 0

			While Not Rs3.EOF
				' fqty is reused here to hold the product's slot, and the cell is written at
				' column fqty - 1.
				fqty = pindex(Rs3.Fields("pno1").Value)
				Dim ab, ac As Double
				If Not IsDBNull(Rs3.Fields("zz1").Value) Then
					ab = Rs3.Fields("zz1").Value
				End If
				If Not IsDBNull(Rs3.Fields("zz2").Value) Then
					ac = Rs3.Fields("zz2").Value
				End If
				' A fractional quantity is shown with one decimal (2.5 gives "2.5"), while a whole
				' number is written as it is.
				If ab <> Int(ab) Then
					myform.MSHFlexGrid1.set_TextMatrix(pc2, fqty - 1, Format(ab, "########0.0"))
				Else
					myform.MSHFlexGrid1.set_TextMatrix(pc2, fqty - 1, ab)
				End If
				' sum() accumulates each product column's total across all invoices, and cqty
				' builds this invoice's AMT.
				sum(fqty) = sum(fqty) + (ab)
				cqty = cqty + (ac)
				Rs3.MoveNext()
			End While

			If Not IsNothing(Rs3) Then
				If Rs3.State = ADODB.ObjectStateEnum.adStateOpen Then
					Rs3.Close()
				End If
				Rs3 = Nothing
			End If
			myform.MSHFlexGrid1.set_TextMatrix(pc2, 3, Format(cqty, "########0.00"))
			grandcqty = grandcqty + cqty

			' The grid grows one row per invoice, so a spare row always exists after the last
			' written row.
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

			pc2 = pc2 + 1
			RsSaleMain.MoveNext()

		End While

		If Not IsNothing(RsSaleMain) Then
			If RsSaleMain.State = ADODB.ObjectStateEnum.adStateOpen Then
				RsSaleMain.Close()
			End If
			RsSaleMain = Nothing
		End If
		' One extra row and the advance of pc2 leave a blank row between the invoices and the
		' totals.
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		pc2 = pc2 + 1

		codeno = 5
		effect = 0
		grandsum = 0
		' This loop walks slots 5 to pc3, which are exactly the product columns. CellBackColor
		' applies to the current Row and Col, so both are set before colouring; only whole-number
		' totals get the yellow background.
		While codeno <= pc3
			If Int(sum(codeno)) <> sum(codeno) Then
				myform.MSHFlexGrid1.set_TextMatrix(pc2, codeno - 1, Format(sum(codeno), "########0.0"))
			Else
				myform.MSHFlexGrid1.Row = pc2
				myform.MSHFlexGrid1.Col = codeno - 1
				myform.MSHFlexGrid1.CellBackColor = Yellow
				myform.MSHFlexGrid1.set_TextMatrix(pc2, codeno - 1, sum(codeno))
			End If
			codeno = codeno + 1
		End While

		myform.MSHFlexGrid1.Row = pc2
		myform.MSHFlexGrid1.Col = 1
		myform.MSHFlexGrid1.CellBackColor = Yellow
		myform.MSHFlexGrid1.set_TextMatrix(pc2, 1, "Total : ")

		myform.MSHFlexGrid1.Row = pc2
		myform.MSHFlexGrid1.Col = 2
		myform.MSHFlexGrid1.CellBackColor = Yellow
		' Column 2 of the totals row shows the number of invoices, not an amount.
		myform.MSHFlexGrid1.set_TextMatrix(pc2, 2, shno)

		myform.MSHFlexGrid1.Row = pc2
		myform.MSHFlexGrid1.Col = 3
		myform.MSHFlexGrid1.CellBackColor = Yellow
		myform.MSHFlexGrid1.set_TextMatrix(pc2, 3, Format(grandcqty, "########0.00"))
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		' BTYPE carries the BATCH WISE DETAIL choice made by the caller. These batch quantities
		' also add repqty, so they can exceed the per-invoice product cells.
		If BTYPE = 1 Then

			'''''''''''''''''''''''''''''Batchwise Opening

			mode1 = "select sum(quantity+freequantity+repqty) as qa1,batchno,pno1 from saledetail where invno in(select sale.invno from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and pcode in (select party.pcode from party where partydistrict in(select district.districtno from district where areano IN (" & P_TPROD1 & "))))) group by pno1,batchno"
			RsSaleMain = Nothing
			RsSaleMain = New ADODB.Recordset
			RsSaleMain.Open(mode1, cn, ADODB.CursorTypeEnum.adOpenStatic)
			If RsSaleMain.RecordCount > 0 Then
				RsSaleMain.MoveFirst()
				' Two rows are added so that a blank row separates the totals from the batch
				' header.
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
				pc2 = pc2 + 2
				myform.MSHFlexGrid1.set_TextMatrix(pc2, 0, "Pno1")
				myform.MSHFlexGrid1.set_TextMatrix(pc2, 1, "Product Name")
				myform.MSHFlexGrid1.set_TextMatrix(pc2, 2, "Batch No")
				myform.MSHFlexGrid1.set_TextMatrix(pc2, 3, "Qty")
				While Not RsSaleMain.EOF
					myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
					pc2 = pc2 + 1
					myform.MSHFlexGrid1.set_TextMatrix(pc2, 0, RsSaleMain.Fields("pno1").Value)
					mode1 = "SELECT PNAME FROM PRODUCT WHERE PNO1 IN(" & RsSaleMain.Fields("pno1").Value & ") "
					Rs2 = Nothing
					Rs2 = New ADODB.Recordset
					Rs2.Open(mode1, cn, ADODB.CursorTypeEnum.adOpenStatic)
					' Each batch row runs a separate query to look up its product name.
					myform.MSHFlexGrid1.set_TextMatrix(pc2, 1, Rs2.Fields.Item("pname").Value)
					If Not IsNothing(Rs2) Then
						If Rs2.State = ADODB.ObjectStateEnum.adStateOpen Then
							Rs2.Close()
						End If
						Rs2 = Nothing
					End If
					myform.MSHFlexGrid1.set_TextMatrix(pc2, 2, RsSaleMain.Fields("batchno").Value)
					myform.MSHFlexGrid1.set_TextMatrix(pc2, 3, RsSaleMain.Fields("qa1").Value)
					RsSaleMain.MoveNext()
				End While
				If Not IsNothing(Rs1) Then
					If Rs1.State = ADODB.ObjectStateEnum.adStateOpen Then
						Rs1.Close()
					End If
					Rs1 = Nothing
				End If
			End If
			''''''''''''''''''''''Batchwise Closing
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			If Not IsNothing(RsSaleMain) Then
				If RsSaleMain.State = ADODB.ObjectStateEnum.adStateOpen Then
					RsSaleMain.Close()
				End If
				RsSaleMain = Nothing
			End If
			' Setting Rows to pc2 + 1 trims the grid to the last written row plus one spare.
			pc2 = pc2 + 1
			myform.MSHFlexGrid1.Rows = pc2 + 1
		End If

		' The log records the form title and at most the first 200 characters of the heading
		' label.
		WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
		pmsCloseProcess(vou)
		cn.Close()
		Rs1 = Nothing
		Rs2 = Nothing
		RsSaleMain = Nothing
		rsedit = Nothing
		Rs3 = Nothing
		GC.Collect()
	End Sub

End Class
