Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class PmsMGTReportNet4
	''' <summary>
	''' Builds a per-district monthly grid of quantity and amount for the districts in P_TPROD1.
	''' Each district gets a yellow heading row, one row for each product with activity in the
	''' period and a bold district total row, and a yellow grand total row comes at the end. qtype 1
	''' reads sale invoices, 2 reads transfer-out invoices, and any other value adds both. Any error
	''' shows its message and jumps to ErrHandler, which closes the open recordsets, the connection
	''' and the progress window.
	''' </summary>
	Public Sub CompProductWiseSaleReportDistrict(ByVal myform As Object, ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal h_cdt1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		
		On Error GoTo ErrHandler
		
		Dim olog As New clsPmsErrorLog
		Dim SSQL As String
		Dim stitle As String
		Dim SSQL1 As String
		Dim SSQL2 As String
		Dim SSQL3 As String
		Dim Tpno As String
		Dim cnt As Object
		Dim tmp_var_cnt As Object
		Dim cnt4 As Object
		Dim colcnt2 As Object
		Dim colcnt As Object
		Dim colcnt1 As Object
		Dim crow As Object
		Dim col_id As Object
		Dim spcial As Object
		Dim spcialrate As Object
		Dim ssql11 As Object
		Dim jj As Double
		Dim aa As Double
		Dim bb As Double
		Dim x As Object
		Dim no_invoice_of_cust As Object
		Dim srate5 As Object
		Dim scus2 As Object
		Dim amt5 As Object
		Dim disc_amt5 As Object
		Dim amt11 As Object
		Dim tot_pg As Object
		Dim ler As Object
		Dim Cuscd As String
		Dim Cusnm As String
		Dim amt, disc_amt As Double
		Dim tot_qty As Double
		Dim tot_amt As Double
		Dim cnt1 As Double
		Dim tmp_var_cnt1 As Double
		Dim tmp_var_ctr As Double
		Dim sname As String
		Dim bigsum As Double
		Dim p As Integer
		Dim Taxp As Double
		Dim disc_per, disc_amt11, disc_amt1 As Double
		Dim taxp11 As Double
		Dim qty_rec As Double
		Dim qty_rec11, sumqty As Double
		Dim aedate As Date
		Dim discp As Double
		Dim newamt()() As Double
		Dim grandamt() As Double
		Dim ContactName As String
		Dim ContactName1 As String
		Dim SSQL4 As String
		Dim pname As String
		Dim pcode As String
		Dim qty_recd As Double
		Dim total_recd As Double
		Dim total_recd1 As Double
		Dim totqty As Double
		Dim totamt As Double
		Dim grandtotqty As Double
		Dim grandtotamt As Double
		Dim tmptot As Double
		Dim gg As Double
		Dim qty_recd_ord As Object
		Dim amt_recd_ord As Object
		Dim frgridcurrowind As Integer
		Dim qty_recd1 As Double
		Dim total_recd2 As Double
		Dim pd As Object
		Dim pr As Object
		Dim reportpath As String
		Dim ff As Object
		Dim cl As Object
		Dim f As Object
		Dim rf As Object
		Dim cf As Object
		Dim cu As Object
		Dim ef As Object
		Dim text1orderform As Object
		Dim text1orderrate As Object
		Dim word1 As Object
		Dim word2 As Object
		Dim word3 As Object
		Dim word4 As Object
		Dim word5 As Object
		Dim lstrSQL As String
		Dim ff1 As Object
		Dim tmp_cnt As Object
		Dim pcode_lr As String
		Dim disc_pc As Double
		Dim poppord As String
		Dim adoCon_my As New ADODB.Connection
		adoCon_my.Open(constring)
		Dim lCount As Integer
		Dim Lcol, Lrow As Integer
		Dim gblProductNo As Integer
		Dim count As Object
		Dim rowcount1 As Object
		Dim addit As Object
		Dim upper As Object
		Dim first1 As Object
		Dim rowcount As Object
		Dim sp As Object
		Dim first As Object
		Dim msgc As Object
		Dim srate, sratetax As Object
		Dim dname As String
		Dim dcode As String
		' monqty holds the running district totals by grid column, for quantity and amount alike,
		' and TGmonqty holds the grand totals. Since the column index cannot pass 300, the range
		' can cover at most 149 months.
		Dim monqty(300) As Double
		Dim monamt(100) As Double
		Dim TGmonqty(300) As Double
		Dim TGmonamt() As Double
		Dim grndmonqty() As Double
		Dim grndmonamt() As Double
		Dim monqty1, monamt1 As Double
		Dim Xcnt As Integer
		Dim xcol As Integer
		Dim SQTT, SamT As Double
		Dim rsmyrec As New ADODB.Recordset
		Dim rsmy_qty As New ADODB.Recordset
		Dim Totpg As Object
		Dim tot_pg1 As Object
		Dim tot_amt1 As Double
		Dim sbase As Double
		Dim dcol As Integer
		Dim esp As String
		Dim sname2 As String
		Dim STRDISPATCHTO As String
		Dim AMTRECD1, AMTRECD2 As Object
		Dim pageH As Integer
		Dim PrgId As Integer
		Dim ssql7 As String
		Dim ssql10 As String
		Dim SQLSTRING As String
		Dim TGAMT As Double
		Dim spr As Double
		Dim strlevel As String
		Dim strMessage As String
		Dim STRMSG1, STRMSG, STRMSG2 As String
		Dim rsmygrp As New ADODB.Recordset
		Dim strTitle As String
		Dim lReportSize As Long
		Dim lStartTime, lEndTime As Double
		Dim iMaxColumn As Long
		
		
		' lCol counts columns while the headings are laid out; after the heading loop it is reused
		' as the row index.
		myform.MSHFlexGrid1.set_Cols(2)
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
		myform.Text = "Monthly Past Budget Analysis Of HQtr"
		myform.Label3.Text = "Monthly Past Budget Analysis Of HQtr From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		
		
		myform.MSHFlexGrid1.set_TextMatrix(0, lCol, "P NO")
		myform.MSHFlexGrid1.set_ColWidth(lCol, 800)
		myform.MSHFlexGrid1.set_ColAlignment(lCol, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(lCol, 1)
		
		
		lCol = lCol + 1
		myform.MSHFlexGrid1.set_TextMatrix(0, lCol, " HQtr / PRODUCT")
		myform.MSHFlexGrid1.set_ColWidth(lCol, 2600) ' 1400
		myform.MSHFlexGrid1.set_ColAlignment(lCol, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(lCol, 1)
		
		
		lCol = lCol + 1
		' Starting at the first of cdt1's month gives that month its own columns even when cdt1
		' falls mid-month; 15 January to 10 March gives January, February and March, so the grid
		' ends with 8 columns.
		aedate = DateSerial(Year(cdt1), Month(cdt1), 1)
		Do While aedate <= cdt2
			' Each month adds one quantity column and one amount column, so the grid grows by two.
			myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 2)
			myform.MSHFlexGrid1.set_TextMatrix(0, lCol, Format(aedate, "MMM yy") & "(QTY)")
			myform.MSHFlexGrid1.set_ColWidth(lCol, 1500)
			myform.MSHFlexGrid1.set_ColAlignment(lCol, 7)
			myform.MSHFlexGrid1.set_ColAlignmentFixed(lCol, 7)
			
			
			lCol = lCol + 1
			
			'Amt(MsHflexgrid)
			myform.MSHFlexGrid1.set_TextMatrix(0, lCol, "AMT")
			myform.MSHFlexGrid1.set_ColWidth(lCol, 1500)
			myform.MSHFlexGrid1.set_ColAlignment(lCol, 7)
			myform.MSHFlexGrid1.set_ColAlignmentFixed(lCol, 7)
			
			
			lCol = lCol + 1
			aedate = DateAdd("M", 1, aedate)
			lCount = lCount + 1
		Loop 
		
		' The form is shown before any data rows exist, and rows are then added one at a time.
		myform.Show()
		' From here lCol is the current grid row; each new row increments it before use, so the
		' first district heading lands on row 2.
		lCol = 1
		
		' P_TPROD1 is placed into the IN list as it stands, so it must hold comma-separated
		' district numbers.
		lstrSQL = "select district.districtname,district.districtno from district WHERE DISTRICT.DISTRICTNO IN(" & P_TPROD1 & ") order by district.districtname"
		
		rsmygrp = Nothing
		rsmygrp = New ADODB.Recordset
		' Cursor type 3 is a static cursor, which lets RecordCount report the real number of
		' districts.
		rsmygrp.Open(lstrSQL, adoCon_my, 3)
		
		If rsmygrp.RecordCount > 0 Then
			
			rsmygrp.MoveFirst()
			
			iMaxColumn = rsmygrp.RecordCount
			
			Do While Not rsmygrp.EOF  'Ds MasterTable.RowCount-1
				
				'Report Suspension
				If letterformat = 0 Then
					gblProductNo = rsmygrp.AbsolutePosition
					
					lReportSize = gblProductNo
					
					strTitle = "Monthly Past Budget Analysis Of HQtr From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
					
					If Val(lReportSize) = 1 Then
						PrgId = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", strTitle)
					Else
						If pmsProcessStatus(PrgId, "") = True Then
							If rsmygrp.State = 1 Then rsmygrp.Close()
							adoCon_my.Close()
							Exit Sub
						End If
					End If
					
					strMessage = "Gathering Information....."
					
				End If
				
				' Adds the district heading row, with the district name in column 1 on a yellow
				' cell.
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				lCol = lCol + 1
				myform.MSHFlexGrid1.Row = lCol
				myform.MSHFlexGrid1.Col = 1
				myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
				myform.MSHFlexGrid1.set_TextMatrix(lCol, 1, rsmygrp.Fields("DISTRICTNAME").Value)
				dcode = rsmygrp.Fields("DISTRICTNO").Value
				
				' Only products with at least one invoice line for a party in this district
				' between P_Dt1 and P_Dt2 are listed. The two single-source queries sort by
				' product name; the combined query uses UNION, which lists a product found in both
				' sources once, and has no ORDER BY.
				If qtype = 1 Then
					lstrSQL = "select distinct product.pname,product.pno1 from (((product left join saledetail on saledetail.pno1=product.pno1)left join sale on sale.invno=saledetail.invno)left join party on party.pcode=sale.pcode) where party.partydistrict in(" & dcode & ") and sale.invdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# order by product.pname"
				Else
					If qtype = 2 Then
						lstrSQL = "select distinct product.pname,product.pno1 from (((product left join TRANSFEROUTdetail on TRANSFEROUTdetail.pno1=product.pno1)left join TRANSFEROUT on TRANSFEROUT.invno=TRANSFEROUTdetail.invno)left join party on party.pcode=TRANSFEROUT.pcode) where party.partydistrict in(" & dcode & ") and TRANSFEROUT.invdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# order by product.pname"
					Else
						lstrSQL = "select distinct product.pname,product.pno1 from (((product left join saledetail on saledetail.pno1=product.pno1)left join sale on sale.invno=saledetail.invno)left join party on party.pcode=sale.pcode) where party.partydistrict in(" & dcode & ") and sale.invdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# "
						lstrSQL = lstrSQL & " union select distinct product.pname,product.pno1 from (((product left join TRANSFEROUTdetail on TRANSFEROUTdetail.pno1=product.pno1)left join TRANSFEROUT on TRANSFEROUT.invno=TRANSFEROUTdetail.invno)left join party on party.pcode=TRANSFEROUT.pcode) where party.partydistrict in(" & dcode & ") and TRANSFEROUT.invdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# "
					End If
				End If
				
				rsmyrec = Nothing
				rsmyrec = New ADODB.Recordset
				rsmyrec.Open(lstrSQL, adoCon_my, 3)
				
				If rsmyrec.RecordCount > 0 Then
					
					Do While Not rsmyrec.EOF
						
						myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
						lCol = lCol + 1
						myform.MSHFlexGrid1.set_TextMatrix(lCol, 0, rsmyrec.Fields("PNO1").Value)
						myform.MSHFlexGrid1.set_TextMatrix(lCol, 1, rsmyrec.Fields("pname").Value)
						' lCount goes back to 2, the first month's quantity column, for each
						' product row.
						lCount = 2
						aedate = DateSerial(Year(cdt1), Month(cdt1), 1)
						Do While aedate <= cdt2
							If qtype = 1 Then 'sale
								' A line counts when its invoice month, compared as YYMM digits,
								' equals aedate's month and the invoice also falls between P_Dt1
								' and P_Dt2. The first and last months therefore cover only the
								' part of the range inside them; January 2024 compares as 2401.
								lstrSQL = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE party.partydistrict in(" & dcode & ") AND Val(Format(SALE.INVDATE, 'YYMM'))=Val(Format('" & aedate & "', 'YYMM')) AND SALEDETAIL.PNO1=" & rsmyrec.Fields("PNO1").Value & " AND SALE.INVDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "#"
								
							ElseIf qtype = 2 Then
								lstrSQL = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE party.partydistrict in(" & dcode & ") AND Val(Format(TRANSFEROUT.INVDATE, 'YYMM'))=Val(Format('" & aedate & "', 'YYMM')) AND TRANSFEROUTDETAIL.PNO1=" & rsmyrec.Fields("PNO1").Value & " AND TRANSFEROUT.INVDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "#"
							Else
								SSQL1 = "SELECT  SUM(saledetail.quantity) AS QTY1, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE party.partydistrict in(" & dcode & ") AND Val(Format(SALE.INVDATE, 'YYMM'))=Val(Format('" & aedate & "', 'YYMM')) AND SALEDETAIL.PNO1=" & rsmyrec.Fields("PNO1").Value & " AND SALE.INVDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "#"
								
								SSQL2 = "SELECT  SUM(TRANSFEROUTdetail.quantity) AS QTY1, SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE party.partydistrict in(" & dcode & ") AND Val(Format(TRANSFEROUT.INVDATE, 'YYMM'))=Val(Format('" & aedate & "', 'YYMM')) AND TRANSFEROUTDETAIL.PNO1=" & rsmyrec.Fields("PNO1").Value & " AND TRANSFEROUT.INVDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "#"
								
								' UNION ALL keeps both rows even when the sale and transfer-out
								' sums are identical, so the outer SUM adds them together.
								lstrSQL = "SELECT SUM(QTY1) AS QTY, SUM(AMT1) AS AMT FROM(" & SSQL1 & " UNION ALL " & SSQL2 & ")"
							End If
							rsmy_qty = Nothing
							rsmy_qty = New ADODB.Recordset
							rsmy_qty.Open(lstrSQL, adoCon_my, 3)
							
							monqty1 = 0
							monamt1 = 0
							
							' A month with no lines returns NULL sums; only QTY is tested, and
							' when it is NULL both values are taken as 0.
							If IsDBNull(rsmy_qty.Fields("QTY").Value) = False Then
								monqty1 = rsmy_qty.Fields("QTY").Value
								monamt1 = rsmy_qty.Fields("AMT").Value
							Else
								monqty1 = 0
								monamt1 = 0
							End If
							
							' The quantity adds into monqty at its own column index and the amount
							' at the next index, for example 2 and 3 for the first month, so the
							' district total row can read them back by column.
							monqty(lCount) = monqty(lCount) + monqty1
							
							myform.MSHFlexGrid1.set_TextMatrix(lCol, lCount, Format(monqty1, "#######0.0"))
							
							lCount = lCount + 1
							monqty(lCount) = monqty(lCount) + monamt1
							myform.MSHFlexGrid1.set_TextMatrix(lCol, lCount, Format(monamt1, "#######0.00"))
							
							lCount = lCount + 1
							
							If Not IsNothing(rsmy_qty) Then
								If rsmy_qty.State = 1 Then rsmy_qty.Close()
								
								rsmy_qty = Nothing
							End If
							
							' Adding one month keeps aedate on the first of each month, in step
							' with the heading loop, so each value lands under its own heading.
							aedate = DateAdd("M", 1, aedate)
						Loop 
						rsmyrec.MoveNext()
					Loop 
				End If
				If Not IsNothing(rsmyrec) Then
					If rsmyrec.State = 1 Then rsmyrec.Close()
					
					rsmyrec = Nothing
				End If
				
				'distict total
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				' District total row: each column's sum is written in bold, added into TGmonqty
				' and then cleared, so the next district starts from zero.
				lCol = lCol + 1
				lCount = 2
				myform.MSHFlexGrid1.Row = lCol
				myform.MSHFlexGrid1.Col = 1
				myform.MSHFlexGrid1.CellFontBold = True
				myform.MSHFlexGrid1.set_TextMatrix(lCol, 1, "HQtr TOTAL :")
				
				aedate = DateSerial(Year(cdt1), Month(cdt1), 1)
				Do While aedate <= cdt2
					myform.MSHFlexGrid1.Row = lCol
					myform.MSHFlexGrid1.Col = lCount
					myform.MSHFlexGrid1.CellFontBold = True
					myform.MSHFlexGrid1.set_TextMatrix(lCol, lCount, Format(monqty(lCount), "#######0.00"))
					
					TGmonqty(lCount) = TGmonqty(lCount) + monqty(lCount)
					monqty(lCount) = 0
					lCount = lCount + 1
					
					
					myform.MSHFlexGrid1.Row = lCol
					myform.MSHFlexGrid1.Col = lCount
					myform.MSHFlexGrid1.CellFontBold = True
					myform.MSHFlexGrid1.set_TextMatrix(lCol, lCount, Format(monqty(lCount), "#######0.00"))
					TGmonqty(lCount) = TGmonqty(lCount) + monqty(lCount)
					monqty(lCount) = 0
					lCount = lCount + 1
					aedate = DateAdd("M", 1, aedate)
				Loop 
				
				' A blank row separates one district from the next.
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				lCol = lCol + 1
				
				lCount = 0
				rsmygrp.MoveNext()
			Loop 
			
			If Not IsNothing(rsmygrp) Then
				If rsmygrp.State = 1 Then rsmygrp.Close()
				
				rsmygrp = Nothing
			End If
			
			' Grand total row across all districts; each TGmonqty slot is cleared as it is
			' written.
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			lCol = lCol + 1
			lCount = 2
			myform.MSHFlexGrid1.Row = lCol
			myform.MSHFlexGrid1.Col = 1
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.set_TextMatrix(lCol, 1, "GRAND TOTAL :")
			aedate = DateSerial(Year(cdt1), Month(cdt1), 1)
			Do While aedate <= cdt2
				myform.MSHFlexGrid1.Row = lCol
				myform.MSHFlexGrid1.Col = lCount
				myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
				myform.MSHFlexGrid1.set_TextMatrix(lCol, lCount, Format(TGmonqty(lCount), "#######0.0"))
				
				TGmonqty(lCount) = 0
				lCount = lCount + 1
				myform.MSHFlexGrid1.Row = lCol
				myform.MSHFlexGrid1.Col = lCount
				myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
				myform.MSHFlexGrid1.set_TextMatrix(lCol, lCount, Format(TGmonqty(lCount), "#######0.00"))
				TGmonqty(lCount) = 0
				lCount = lCount + 1
				aedate = DateAdd("M", 1, aedate)
			Loop 
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			lCol = lCol + 1
			' Freezes the heading row.
			myform.MSHFlexGrid1.Fixedrows = 1
			
		End If
		
		
		' Closes the progress window opened for the first district; PrgId stays 0 when
		' letterformat is not 0.
		Call SK_ModGlobal.pmsCloseProcess(PrgId)
		
		' Logs the report title and at most the first 200 characters of its period label against
		' the operator.
		Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
		
		adoCon_my.Close()
		
		rsmyrec = Nothing
		rsmy_qty = Nothing
		rsmygrp = Nothing
		GC.Collect()
		Exit Sub
		
' Reached on any error: the message is shown, and then any recordset, the connection and the
' progress window still open are closed.
ErrHandler:
		MsgBox(Err.Description)
		If Not IsNothing(rsmy_qty) AndAlso rsmy_qty.State = 1 Then rsmy_qty.Close()
		If Not IsNothing(rsmyrec) AndAlso rsmyrec.State = 1 Then rsmyrec.Close()
		If Not IsNothing(rsmygrp) AndAlso rsmygrp.State = 1 Then rsmygrp.Close()
		If adoCon_my.State = 1 Then adoCon_my.Close()
		Call SK_ModGlobal.pmsCloseProcess(PrgId)
		
	End Sub
End Class
