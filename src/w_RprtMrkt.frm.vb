Option Strict Off
Imports ADODB
Partial Public Class PmsMGTReportNet4

	''' <summary>
	''' Builds a product-by-MSR target report in the passed form's MSHFlexGrid. It first reads the
	''' distinct target months to lay out the header: a quantity column and an AMT column per month,
	''' then TOTAL QTY and TOTAL AMT. It then walks each MSR, and for each MSR walks its products,
	''' running one sum query per product and month. X is the column cursor and j the row cursor.
	''' TotalQty holds the current product's row totals, TotalAmt holds per-column sums for the
	''' current MSR, and TotalQtyMSR holds grand sums. rstarget stays open throughout and is rewound
	''' for every product, so its month order must match the header order.
	''' </summary>
	Sub TargetMsrReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal M_ONTH As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		' Each failing statement is skipped and execution continues with the next one, so a failed
		' query or grid call leaves cells unwritten instead of stopping the report.
		On Error Resume Next
		Dim aErrLog As New clsPmsErrorLog
		Dim cnproductms As ADODB.Connection
		cnproductms = New ADODB.Connection
		ADOStrcnn = constring

		cnproductms.Open(constring)

		' Index 0 accumulates the current product's quantity across months, and index 1 its
		' amount; both are reset after each product row.
		Dim TotalQty((2)) As Double
		Dim s As String

		Dim X, j As Integer
		Dim i As Long
		Dim mProcessno As Integer
		Dim rsproduct As ADODB.Recordset
		Dim rsmr As ADODB.Recordset
		Dim rsMSRDETAIL As ADODB.Recordset
		Dim rstarget As ADODB.Recordset

		rsproduct = New ADODB.Recordset
		rsmr = New ADODB.Recordset
		rsMSRDETAIL = New ADODB.Recordset
		rstarget = New ADODB.Recordset

		' The grid starts with two columns, and each month adds two more, as do the totals; for
		' example, three months give 2+6+2 = 10 columns, and X finishes at 10.
		myform.MSHFlexGrid1.set_Cols(2)
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
		Dim frm As Object = myform
		myform.Text = "Monthly Past Budget Analysis Of HQtr"
		myform.Label3.Text = "Monthly Past Budget Analysis Of HQtr From : " & Format(cdt1, "MMM. yyyy") & " To " & Format(cdt2, "MMM. yyyy")

		'Using the recordset for filling the column of grid
		s = "SELECT DISTINCT format([target].targetmonth,'MMM-yy') AS tmonth, format([target].targetmonth,'yy') AS ye, format([target].targetmonth,'MM') AS mo FROM target where FORMAT(targetmonth,'MMM-yy') in (" & M_ONTH & ") AND [TARGET].MSRNO IN (" & P_TPROD1 & ") GROUP BY targetmonth ORDER BY format([target].targetmonth,'yy'), format([target].targetmonth,'MM'), format([target].targetmonth,'MMM-yy')"
		rstarget = Nothing
		rstarget = New ADODB.Recordset
		' A static cursor is used so that RecordCount is available and MoveFirst can rewind this
		' recordset for every product later on.
		rstarget.Open(s, cnproductms, ADODB.CursorTypeEnum.adOpenStatic, , -1)

		' X is still at its default of 0 here, so this writes the first column.
		myform.MSHFlexGrid1.set_TextMatrix(0, X, "P NO")
		myform.MSHFlexGrid1.set_ColWidth(X, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(X, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(X, 1)

		X = X + 1
		myform.MSHFlexGrid1.set_TextMatrix(0, X, "MSR / PRODUCT")
		myform.MSHFlexGrid1.set_ColWidth(X, 2500)
		myform.MSHFlexGrid1.set_ColAlignment(X, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(X, 1)

		X = X + 1
		If rstarget.RecordCount > 0 Then
			rstarget.MoveFirst()
		End If
		Do While Not rstarget.EOF
			myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 2)
			myform.MSHFlexGrid1.set_TextMatrix(0, X, rstarget.Fields("tmonth").Value)
			myform.MSHFlexGrid1.set_ColWidth(X, 1500)
			myform.MSHFlexGrid1.set_ColAlignment(X, 7)
			myform.MSHFlexGrid1.set_ColAlignmentFixed(X, 7)

			X = X + 1

			myform.MSHFlexGrid1.set_TextMatrix(0, X, "AMT")
			myform.MSHFlexGrid1.set_ColWidth(X, 1500)
			myform.MSHFlexGrid1.set_ColAlignment(X, 7)
			myform.MSHFlexGrid1.set_ColAlignmentFixed(X, 7)

			X = X + 1
			rstarget.MoveNext()
			j = j + 1
		Loop
		myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 2)
		myform.MSHFlexGrid1.set_TextMatrix(0, X, "TOTAL QTY")
		myform.MSHFlexGrid1.set_ColWidth(X, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(X, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(X, 7)

		X = X + 1

		myform.MSHFlexGrid1.set_TextMatrix(0, X, "TOTAL AMT")
		myform.MSHFlexGrid1.set_ColWidth(X, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(X, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(X, 7)

		X = X + 1

		' Sized from the final column count, with one slot per grid column (plus one spare),
		' indexed by the same X used when writing cells.
		Dim TotalAmt((X)) As Double

		' Never reset, so after all MSRs it holds the column sums across every MSR for the grand
		' total row.
		Dim TotalQtyMSR((X)) As Double

		myform.Show()
		j = 0

		myform.Text = "Product Wise Msr Wise Target Report"
		myform.Label3.Text = "Product Wise Msr Wise Target Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

		s = "SELECT DISTINCT msr.msrname, msr.msrno FROM msr RIGHT JOIN target ON [target].msrNO=msr.msrno where FORMAT(targetmonth,'MMM-yy') in (" & M_ONTH & ") and target.msrno in(" & P_TPROD1 & ") ORDER BY MSRNAME"
		rsmr = Nothing
		rsmr = New ADODB.Recordset
		rsmr.Open(s, cnproductms, ADODB.CursorTypeEnum.adOpenStatic, , -1)
		If rsmr.RecordCount > 0 Then
			rsmr.MoveFirst()
		End If

		i = rsmr.RecordCount
		' Leaves row 1 blank under the header; MSR blocks start from row 2.
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		j = j + 1


		Do While Not rsmr.EOF
			' The progress dialog is used only when letterformat is 0. The first MSR
			' (AbsolutePosition 1) creates it, and later MSRs poll it; when pmsProcessStatus
			' returns True, the recordsets and connection are closed and the Sub returns early.
			If letterformat = 0 Then
				Dim counter As String

				counter = CStr(rsmr.AbsolutePosition)
				Dim nData As Long

				nData = counter

				Dim ctl As String

				ctl = "MSR TARGET REPORT FROM : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

				If Val(nData) = 1 Then
					mProcessno = pmsSetProcess("Please Wait !!! Preparing Report.....", ctl)
				Else
					If pmsProcessStatus(mProcessno, "") Then
						rstarget.Close()
						rsmr.Close()
						cnproductms.Close()
						Return
					End If
				End If


				ctl = "Gathering Information....."

			End If
			' Lists only the products that have target detail for this MSR in the selected months,
			' ordered by product name.
			s = "SELECT DISTINCT product.pno1, product.pname FROM product INNER JOIN (targetdetail INNER JOIN target ON targetdetail.targetno = target.targetno) ON product.pno1 = targetdetail.pno  where FORMAT(targetmonth,'MMM-yy') in (" & M_ONTH & ") and target.msrno in(" & rsmr.Fields("MSRNO").Value & ") ORDER BY pname"
			rsproduct = Nothing
			rsproduct = New ADODB.Recordset
			rsproduct.Open(s, cnproductms, ADODB.CursorTypeEnum.adOpenStatic, , -1)
			X = 0
			' The yellow MSR name row is written only when the MSR has products, so MSRs without
			' products leave no trace in the grid.
			If rsproduct.RecordCount > 0 Then
				rsproduct.MoveFirst()
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				j = j + 1
				myform.MSHFlexGrid1.Row = j
				myform.MSHFlexGrid1.Col = 1
				myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
				myform.MSHFlexGrid1.set_TextMatrix(j, 1, rsmr.Fields("msrname").Value)

				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				j = j + 1
			End If
			Do While Not rsproduct.EOF
				X = 0
				myform.MSHFlexGrid1.set_TextMatrix(j, X, rsproduct.Fields("pno1").Value)
				X = X + 1

				myform.MSHFlexGrid1.set_TextMatrix(j, X, rsproduct.Fields("pname").Value)

				X = X + 1
				' Rewinding keeps each product's cells aligned with the month header columns,
				' which were written in this same order.
				If rstarget.RecordCount > 0 Then
					rstarget.MoveFirst()
				End If

				Do While Not rstarget.EOF
					' SUM returns null when no detail rows match, which is why both fields are
					' tested with IsDBNull and 0 or 0.00 is written instead.
					s = "SELECT sum (targetdetail.quantity) AS qty, sum(targetdetail.amount) AS amt FROM targetdetail LEFT JOIN target ON [target].targetno=targetdetail.targetno where targetDETAIL.pno in (" & rsproduct.Fields("pno1").Value & ") and target.msrno in (" & rsmr.Fields("msrno").Value & ") and FORMAT(target.targetmonth,'MMM-yy') in ('" & rstarget.Fields("tmonth").Value & "')"
					rsMSRDETAIL = Nothing
					rsMSRDETAIL = New ADODB.Recordset
					rsMSRDETAIL.Open(s, cnproductms, ADODB.CursorTypeEnum.adOpenStatic, , -1)

					If Not IsDBNull(rsMSRDETAIL.Fields("qty").Value) Then

						myform.MSHFlexGrid1.set_TextMatrix(j, X, Format(rsMSRDETAIL.Fields("qty").Value, "######0.0"))

						TotalQty(0) = TotalQty(0) + rsMSRDETAIL.Fields("qty").Value

						' Adds the quantity into this month's quantity column sum for the MSR. For
						' example, quantities of 5 in one month and 3 in another make TotalQty(0)
						' 8 for the TOTAL QTY cell.
						TotalAmt(X) = TotalAmt(X) + rsMSRDETAIL.Fields("qty").Value
					Else
						myform.MSHFlexGrid1.set_TextMatrix(j, X, 0)

					End If

					X = X + 1
					If Not IsDBNull(rsMSRDETAIL.Fields("AMT").Value) Then

						myform.MSHFlexGrid1.set_TextMatrix(j, X, Format(rsMSRDETAIL.Fields("amt").Value, "#########0.00"))

						TotalQty(1) = TotalQty(1) + rsMSRDETAIL.Fields("amt").Value

						TotalAmt(X) = TotalAmt(X) + rsMSRDETAIL.Fields("AMT").Value
					Else
						myform.MSHFlexGrid1.set_TextMatrix(j, X, "0.00")

					End If
					X = X + 1
					If Not IsNothing(rsMSRDETAIL) Then
						If rsMSRDETAIL.State = 1 Then
							rsMSRDETAIL.Close()
						End If
						rsMSRDETAIL = Nothing
					End If
					rstarget.MoveNext()
				Loop
				' After the month loop, X points at the TOTAL QTY column. The product's row totals
				' are added into the MSR column sums, and then each total is cleared for the next
				' product.
				TotalAmt(X) = TotalAmt(X) + TotalQty(0)
				myform.MSHFlexGrid1.set_TextMatrix(j, X, Format(TotalQty(0), "########0.00"))

				X = X + 1
				TotalQty(0) = 0
				TotalAmt(X) = TotalAmt(X) + TotalQty(1)

				myform.MSHFlexGrid1.set_TextMatrix(j, X, Format(TotalQty(1), "########0.00"))
				X = X + 1
				TotalQty(1) = 0
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				j = j + 1
				rsproduct.MoveNext()
			Loop

			'Finds the column total for msr..............................................
			If rsproduct.RecordCount > 0 Then
				X = 0
				myform.MSHFlexGrid1.set_TextMatrix(j, 1, "MSR TOTAL")
				For X = 2 To myform.MSHFlexGrid1.get_Cols - 1
					myform.MSHFlexGrid1.set_TextMatrix(j, X, Format(TotalAmt(X), "######0.00"))
					TotalQtyMSR(X) = TotalQtyMSR(X) + TotalAmt(X)
					TotalAmt(X) = 0
				Next X
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				j = j + 1

			End If
			If Not IsNothing(rsproduct) Then
				If rsproduct.State = 1 Then
					rsproduct.Close()
				End If
				rsproduct = Nothing
			End If
			rsmr.MoveNext()
		Loop


		' The grand total is added only with two or more MSRs; with a single MSR its MSR TOTAL row
		' already shows the same figures.
		If rsmr.RecordCount > 1 Then
			X = 0
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			j = j + 1
			myform.MSHFlexGrid1.Row = j
			myform.MSHFlexGrid1.Col = 1

			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.set_TextMatrix(j, 1, "GRAND TOTAL : ")

			For X = 2 To myform.MSHFlexGrid1.get_Cols - 1
				myform.MSHFlexGrid1.Row = j
				myform.MSHFlexGrid1.Col = X

				myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

				myform.MSHFlexGrid1.set_TextMatrix(j, X, Format(TotalQtyMSR(X), "######0.00"))
			Next X
			j = j + 1

		End If

		If Not IsNothing(rstarget) Then
			If rstarget.State = 1 Then
				rstarget.Close()
			End If
			rstarget = Nothing
		End If
		If Not IsNothing(rsmr) Then
			If rsmr.State = 1 Then
				rsmr.Close()
			End If
			rsmr = Nothing
		End If


		' mProcessno stays 0 when letterformat is nonzero, because no dialog was created.
		pmsCloseProcess(mProcessno)

		' Logs the report title and at most the first 200 characters of its caption.
		WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

		frm = Nothing
		cnproductms.Close()

		rstarget = Nothing
		rsproduct = Nothing
		rsmr = Nothing
		rsMSRDETAIL = Nothing

		GC.Collect()
	End Sub
End Class
