' Builds a product-wise performance report for one RSM in the grid of the passed form: one row per
' product with target, sale, credit and stock quantities, then a yellow total row. It opens one
' ADODB connection and walks the product table in pno1 order. For each product it runs a target
' sum query and three detail queries, and weights each detail row by the msrper share of a
' matching partysharedetail row for that party. Running totals across products are kept in four
' Double variables and written after the loop. The form is shown, the progress process closed and
' a user log written only when the loop runs to its end.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsMGTReportNet4
	
	''' <summary>
	''' rsmn goes through Str and is trimmed into every query, so it must be numeric; cdt1 and cdt2
	''' bound all date filters inclusively through between.
	''' </summary>
	Sub SalesAnalysisRsmProduct(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal rsmn As Object, ByVal loginoperator As String)
		
		' A failing statement is skipped and the next one runs, so a missing row or Null field
		' leaves the receiving variable at its earlier value instead of stopping the report; for
		' example, a product with no target rows keeps vv at the 0 set just before the read.
		On Error Resume Next
		
		Dim objPmsErrorLog As New clsPmsErrorLog
		Dim cn As New ADODB.Connection
		cn.Open(constring)
		
		' Indexes 1 to 6 hold the header captions and index 0 is not used, so the header loop
		' writes pname(row) into column row - 1.
		Dim pname(6) As String
		Dim pcode As Long
		Dim invoice As Integer
		Dim row As Integer
		Dim vv As Integer
		Dim INvQty As Double
		
		Dim product As New ADODB.Recordset
		Dim targetdetail As New ADODB.Recordset
		Dim partysharedetail As New ADODB.Recordset
		Dim saledetail As New ADODB.Recordset
		Dim productlist As New ADODB.Recordset
		Dim sale As New ADODB.Recordset
		Dim credit As New ADODB.Recordset
		Dim inventory As New ADODB.Recordset
		
		'================================================================================
		productlist = Nothing
		productlist = New ADODB.Recordset
		' Checks only that the product table has any rows; with none, the connection is closed and
		' the method returns before the grid or form is touched.
		productlist.Open("select * from product", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		If productlist.RecordCount > 0 Then
			productlist.MoveFirst()
		Else
			productlist.Close()
			cn.Close()
			Exit Sub
		End If
		If IsNothing(productlist) = False Then
			If productlist.State = 1 Then productlist.Close()
			productlist = Nothing
		End If
		
		'================================================================================
		Dim mStartPoint As String
		Dim AllTrim As String
		Dim subtitle1 As String
		Dim CaptionNo As String
		Dim labelText As String
		Dim ProcessId As String
		Dim person As Double
		
		Dim totaltargetQty As Double
		Dim totalsaleQty As Double
		Dim totalCreditQty As Double
		Dim totalinventoryQty As Double
		
		totaltargetQty = 0
		totalsaleQty = 0
		totalCreditQty = 0
		totalinventoryQty = 0
		
		pname(1) = "NO"
		pname(2) = "PRODUCT NAME"
		pname(3) = "TARGET"
		pname(4) = "SALE"
		pname(5) = "CREDIT"
		pname(6) = "STOCK H"
		
		' Rows starts at 3 with data written from row 1, and each product adds one row. Example:
		' with 2 products the data fills rows 1 and 2, row 3 stays empty, the total goes to row 4
		' and Rows ends at 6.
		myform.MSHFlexGrid1.Rows = 3
		myform.MSHFlexGrid1.set_Cols(6)
		myform.MSHFlexGrid1.fixedrows = 1
		For row = 1 To 6
			myform.MSHFlexGrid1.set_TextMatrix(0, row - 1, pname(row))
		Next row
		myform.MSHFlexGrid1.set_ColWidth(0, 600)
		myform.MSHFlexGrid1.set_ColWidth(1, 3000)
		myform.MSHFlexGrid1.set_ColWidth(2, 1200)
		myform.MSHFlexGrid1.set_ColWidth(3, 1200)
		myform.MSHFlexGrid1.set_ColWidth(4, 1200)
		myform.MSHFlexGrid1.set_ColWidth(5, 1200)
		' Columns 0 and 1 (number and name) share one alignment value and the four quantity
		' columns share another, for both header and body cells.
		myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
		myform.MSHFlexGrid1.set_ColAlignment(0, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
		myform.MSHFlexGrid1.set_ColAlignment(1, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
		myform.MSHFlexGrid1.set_ColAlignment(2, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
		myform.MSHFlexGrid1.set_ColAlignment(3, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
		myform.MSHFlexGrid1.set_ColAlignment(4, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
		myform.MSHFlexGrid1.set_ColAlignment(5, 7)
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
		myform.Text = "Product Wise Overall Performance Of RSM"
		' Both dates are shown as dd/MM/yy; this label text, cut to 200 characters, is later
		' written to the user log.
		myform.Label3.Text = "Product Wise Overall Performance  From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		row = 1
		product = Nothing
		product = New ADODB.Recordset
		
		' The order of this recordset sets the order of the grid rows.
		product.Open("select product.*from product order by pno1", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		If product.RecordCount > 0 Then product.MoveFirst()
		
		Do While Not product.EOF
			
			' mStartPoint is never assigned in this method.
			If mStartPoint = 0 Then
				subtitle1 = CStr(product.AbsolutePosition)
				CaptionNo = subtitle1
				
				labelText = "Product Wise Overall Performance of RSM From :" & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
				
				' AbsolutePosition is 1 for the first product, which starts the progress process
				' and keeps its id in ProcessId; each later product passes that id to
				' pmsProcessStatus, and a True result ends the method without showing the form,
				' closing the process or writing the log.
				If Val(CaptionNo) = 1 Then
					ProcessId = pmsSetProcess("Please Wait !!! Preparing Report.....", labelText)
				Else
					If pmsProcessStatus(CInt(ProcessId), "") = True Then
						product.Close()
						cn.Close()
						Exit Sub
					End If
				End If
				AllTrim = "Gathering Information....."
			End If
			'=============================================================================
			
			pcode = product.Fields("pno1").Value
			targetdetail = Nothing
			' The target query sums quantity over targets in the date range whose msr belongs to
			' an asm under rsmn, grouped by pno, so it returns at most one row. Str puts a leading
			' space before a positive number, which LTrim removes: Str(12) gives " 12" and the
			' text becomes rsmno=12.
			targetdetail = New ADODB.Recordset
			
			' Month, day and year are read from the Date itself and become a #M-d-yyyy# literal.
			targetdetail.Open("select sum(quantity) as tqty from targetdetail where targetno in (select target.targetno from target where (targetmonth between #" & cdt1.Month & "-" & cdt1.Day & "-" & cdt1.Year & "# and #" & cdt2.Month & "-" & cdt2.Day & "-" & cdt2.Year & "# and (msrno in(select msr.msrno from msr where asmno in(select asm.asmno from asm where rsmno=" & (LTrim(RTrim(Str(rsmn)))) & "))) and pno=" & (LTrim(RTrim(Str(pcode)))) & ")) group by pno", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			myform.MSHFlexGrid1.set_TextMatrix(row, 0, product.Fields("pno1").Value)
			myform.MSHFlexGrid1.set_TextMatrix(row, 1, product.Fields("pname").Value)
			vv = 0
			' vv is an Integer, so a fractional tqty is rounded before it joins totaltargetQty,
			' while the cell shows the field value itself.
			vv = targetdetail.Fields("tqty").Value
			totaltargetQty = totaltargetQty + vv
			' A sum of zero or less is shown as 0, here and in the sale, credit and stock cells,
			' yet it still goes into the running total: a sum of -2 shows 0 but lowers the total
			' by 2.
			If vv > 0 Then
				myform.MSHFlexGrid1.set_TextMatrix(row, 2, targetdetail.Fields("tqty").Value)
			Else
				
				myform.MSHFlexGrid1.set_TextMatrix(row, 2, 0)
			End If
			If IsNothing(targetdetail) = False Then
				If targetdetail.State = 1 Then targetdetail.Close()
				targetdetail = Nothing
			End If
			
			person = 0
			saledetail = Nothing
			saledetail = New ADODB.Recordset
			
			' Selects this product's sale lines whose invoice date is in the range and whose
			' invoice party appears in partysharedetail for an msr under rsmn, in a partyshare
			' period whose sdate is also in the range.
			saledetail.Open("select saledetail.* from saledetail where invno in (select sale.invno from sale where (invdate between #" & cdt1.Month & "-" & cdt1.Day & "-" & cdt1.Year & "# and #" & cdt2.Month & "-" & cdt2.Day & "-" & cdt2.Year & "#) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in(select msr.msrno from msr where asmno in(select asm.asmno from asm where rsmno=" & (LTrim(RTrim(Str(rsmn)))) & ")) and sno in (select partyshare.sno from partyshare where sdate between #" & cdt1.Month & "-" & cdt1.Day & "-" & cdt1.Year & "# and #" & cdt2.Month & "-" & cdt2.Day & "-" & cdt2.Year & "#) order by [partycode]) and pno1=" & (LTrim(RTrim(Str(pcode)))) & " order by [invdate])", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			If saledetail.RecordCount > 0 Then saledetail.MoveFirst()
			
			Do While Not saledetail.EOF
				sale = Nothing
				sale = New ADODB.Recordset
				
				' The invoice header supplies the party code; the variable invoice holds that
				' party code, not an invoice number.
				sale.Open("select * from sale where invno=" & saledetail.Fields("invno").Value, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
				invoice = sale.Fields("pcode").Value
				partysharedetail = Nothing
				partysharedetail = New ADODB.Recordset
				
				' Finds this party's share rows for msrs under rsmn in share periods within the
				' range.
				partysharedetail.Open("select partysharedetail.* from partysharedetail where msrno in(select msr.msrno from msr where asmno in(select asm.asmno from asm where rsmno= " & (LTrim(RTrim(Str(rsmn)))) & ")) and partycode = " & (LTrim(RTrim(Str(invoice)))) & " and sno in (select partyshare.sno from partyshare where sdate between #" & cdt1.Month & "-" & cdt1.Day & "-" & cdt1.Year & "# and #" & cdt2.Month & "-" & cdt2.Day & "-" & cdt2.Year & "#)", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
				
				' Only the current row of partysharedetail is read, so when several share rows
				' match, the first one's msrper weights the line. Example: msrper 25 and quantity
				' 8 add 2 to person.
				person = person + (((partysharedetail.Fields("msrper").Value) / 100) * saledetail.Fields("quantity").Value)
				' MoveNext comes before the cleanup, so even when a read above fails and is
				' skipped the loop still advances to the next line.
				saledetail.MoveNext()
				If IsNothing(partysharedetail) = False Then
					If partysharedetail.State = 1 Then partysharedetail.Close()
					partysharedetail = Nothing
				End If
				
				If IsNothing(sale) = False Then
					If sale.State = 1 Then sale.Close()
					sale = Nothing
				End If
			Loop
			
			' person holds the weighted sale quantity for this product; it is reset to 0 before
			' the credit lines are summed.
			totalsaleQty = totalsaleQty + person
			If person > 0 Then
				
				myform.MSHFlexGrid1.set_TextMatrix(row, 3, person)
			Else
				
				myform.MSHFlexGrid1.set_TextMatrix(row, 3, 0)
			End If
			'===============================================
			person = 0
			
			saledetail = Nothing
			saledetail = New ADODB.Recordset
			' The saledetail variable is reused for credit lines, with the same party and
			' share-period filters applied to credit and creditdate.
			saledetail.Open("select creditdetail.* from creditdetail where creditno in (select credit.creditno from credit where (creditdate between #" & cdt1.Month & "-" & cdt1.Day & "-" & cdt1.Year & "# and #" & cdt2.Month & "-" & cdt2.Day & "-" & cdt2.Year & "#) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in(select msr.msrno from msr where asmno in (select asm.asmno from asm where rsmno=" & (LTrim(RTrim(Str(rsmn)))) & ")) and sno in (select partyshare.sno from partyshare where sdate between #" & cdt1.Month & "-" & cdt1.Day & "-" & cdt1.Year & "# and #" & cdt2.Month & "-" & cdt2.Day & "-" & cdt2.Year & "#) order by [partycode]) and pno1=" & (LTrim(RTrim(Str(pcode)))) & " order by [creditdate])", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			If saledetail.RecordCount > 0 Then saledetail.MoveFirst()
			
			Do While Not saledetail.EOF
				credit = Nothing
				credit = New ADODB.Recordset
				' The credit header supplies the party code used to find the share row.
				credit.Open("select * from credit where creditno=" & saledetail.Fields("creditno").Value, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
				invoice = credit.Fields("pcode").Value
				
				partysharedetail = Nothing
				partysharedetail = New ADODB.Recordset
				partysharedetail.Open("select partysharedetail.* from partysharedetail where msrno in(select msr.msrno from msr where asmno in(select asm.asmno from asm where rsmno= " & (LTrim(RTrim(Str(rsmn)))) & ")) and partycode = " & (LTrim(RTrim(Str(invoice)))) & " and sno in (select partyshare.sno from partyshare where sdate between #" & cdt1.Month & "-" & cdt1.Day & "-" & cdt1.Year & "# and #" & cdt2.Month & "-" & cdt2.Day & "-" & cdt2.Year & "#)", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
				' Each credit line is weighted by msrper the same way as a sale line.
				person = person + (((partysharedetail.Fields("msrper").Value) / 100) * saledetail.Fields("quantity").Value)
				saledetail.MoveNext()
				If IsNothing(partysharedetail) = False Then
					If partysharedetail.State = 1 Then partysharedetail.Close()
					partysharedetail = Nothing
				End If
				
				If IsNothing(credit) = False Then
					If credit.State = 1 Then credit.Close()
					credit = Nothing
				End If
			Loop
			
			totalCreditQty = totalCreditQty + person
			
			If person > 0 Then
				
				myform.MSHFlexGrid1.set_TextMatrix(row, 4, person)
			Else
				
				myform.MSHFlexGrid1.set_TextMatrix(row, 4, 0)
			End If
			
			'================================
			INvQty = 0
			
			saledetail = Nothing
			saledetail = New ADODB.Recordset
			' The saledetail variable is used a third time, for stock lines filtered by
			' dateofinventory, with the product matched on pno.
			saledetail.Open("select inventorydetail.* from inventorydetail where inventoryno in (select inventory.inventoryno from inventory where (dateofinventory between #" & cdt1.Month & "-" & cdt1.Day & "-" & cdt1.Year & "# and #" & cdt2.Month & "-" & cdt2.Day & "-" & cdt2.Year & "#) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in(select msr.msrno from msr where asmno in(select asm.asmno from asm where rsmno= " & (LTrim(RTrim(Str(rsmn)))) & ")) and sno in (select partyshare.sno from partyshare where sdate between #" & cdt1.Month & "-" & cdt1.Day & "-" & cdt1.Year & "# and #" & cdt2.Month & "-" & cdt2.Day & "-" & cdt2.Year & "#) order by [partycode]) and pno=" & (LTrim(RTrim(Str(pcode)))) & " order by [dateofinventory])", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			
			If saledetail.RecordCount > 0 Then saledetail.MoveFirst()
			Do While Not saledetail.EOF
				inventory = Nothing
				inventory = New ADODB.Recordset
				' The inventory header supplies the party code used to find the share row.
				inventory.Open("select * from inventory where inventoryno=" & saledetail.Fields("inventoryno").Value, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
				invoice = inventory.Fields("pcode").Value
				partysharedetail = Nothing
				partysharedetail = New ADODB.Recordset
				
				partysharedetail.Open("select partysharedetail.* from partysharedetail where msrno in(select msr.msrno from msr where asmno in(select asm.asmno from asm where rsmno= " & (LTrim(RTrim(Str(rsmn)))) & ")) and partycode = " & (LTrim(RTrim(Str(invoice)))) & " and sno in (select partyshare.sno from partyshare where sdate between #" & cdt1.Month & "-" & cdt1.Day & "-" & cdt1.Year & "# and #" & cdt2.Month & "-" & cdt2.Day & "-" & cdt2.Year & "#)", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
				' INvQty is a Double, so the running sum keeps fractions, like person. For
				' example, 50 percent of 3 gives 1.5.
				INvQty = INvQty + (((partysharedetail.Fields("msrper").Value) / 100) * saledetail.Fields("quantity").Value)
				saledetail.MoveNext()
				If IsNothing(partysharedetail) = False Then
					If partysharedetail.State = 1 Then partysharedetail.Close()
					partysharedetail = Nothing
				End If
				
				If IsNothing(inventory) = False Then
					If inventory.State = 1 Then inventory.Close()
					inventory = Nothing
				End If
			Loop
			' saledetail is closed once here, after its third use.
			If IsNothing(saledetail) = False Then
				If saledetail.State = 1 Then saledetail.Close()
				saledetail = Nothing
			End If
			
			totalinventoryQty = totalinventoryQty + INvQty
			
			If INvQty > 0 Then
				
				myform.MSHFlexGrid1.set_TextMatrix(row, 5, INvQty)
			Else
				
				myform.MSHFlexGrid1.set_TextMatrix(row, 5, 0)
			End If
			'================================
			row = row + 1
			' Each product advances row and adds one grid row, so the grid always holds one spare
			' row below the last one written.
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			
			product.MoveNext()
		Loop
		
		'================================================================================================================================
		If IsNothing(product) = False Then
			If product.State = 1 Then product.Close()
			product = Nothing
		End If
		' This extra step leaves one empty row between the last product and the total row.
		row = row + 1
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		' CellBackColor applies to the current cell, so Row and Col are set before each color;
		' only columns 1 to 5 of the total row are colored.
		myform.MSHFlexGrid1.Row = row
		myform.MSHFlexGrid1.Col = 1
		myform.MSHFlexGrid1.CellBackColor = Color.Yellow
		myform.MSHFlexGrid1.set_TextMatrix(row, 1, "Total")
		myform.MSHFlexGrid1.Row = row
		myform.MSHFlexGrid1.Col = 2
		myform.MSHFlexGrid1.CellBackColor = Color.Yellow
		myform.MSHFlexGrid1.set_TextMatrix(row, 2, totaltargetQty)
		
		myform.MSHFlexGrid1.Row = row
		myform.MSHFlexGrid1.Col = 3
		myform.MSHFlexGrid1.CellBackColor = Color.Yellow
		myform.MSHFlexGrid1.set_TextMatrix(row, 3, totalsaleQty)
		
		myform.MSHFlexGrid1.Row = row
		myform.MSHFlexGrid1.Col = 4
		myform.MSHFlexGrid1.CellBackColor = Color.Yellow
		myform.MSHFlexGrid1.set_TextMatrix(row, 4, totalCreditQty)
		
		myform.MSHFlexGrid1.Row = row
		myform.MSHFlexGrid1.Col = 5
		myform.MSHFlexGrid1.CellBackColor = Color.Yellow
		myform.MSHFlexGrid1.set_TextMatrix(row, 5, totalinventoryQty)
		
		
		myform.Show()
		
		' ProcessId is the id kept when the first product was read.
		pmsCloseProcess(CInt(ProcessId))
		' Mid keeps at most the first 200 characters of the label text for the log.
		WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, loginoperator)
		
		'================================================================================================================================
		cn.Close()
		' The references are dropped and GC.Collect requests a collection so the runtime wrappers
		' of the ADODB objects can be released.
		product = Nothing
		targetdetail = Nothing
		saledetail = Nothing
		productlist = Nothing
		sale = Nothing
		credit = Nothing
		inventory = Nothing
		
		GC.Collect()
		
	End Sub
End Class
