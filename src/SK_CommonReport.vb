' Builds a headquarters-by-party inventory report into the grid of the passed form, using an ADODB
' connection opened from the given connection string. Two passes over the date range first count
' and then define the reporting periods. A month with a fyeardetail row uses that row's bounds,
' and any other month is a whole calendar month. The count sizes every per-period array. For each
' headquarters in the $-separated list, the parties of its district are listed, and for each party
' and period seven amounts are queried or derived and written as seven grid columns. Headquarters
' subtotals and grand totals are kept in parallel arrays, written as summary rows, and the run
' ends with a user-log entry.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class PmsMGTReportNet4
	
	''' <summary>
	''' P_HQ holds headquarters (district) names joined by "$". P_RTYPE picks the primary-sale
	''' source for both the party list and the PRY SALE column: 1 for sales, 2 for transfers out, 3
	''' for both. cdt1 and cdt2 set the range. p_Dt1 and p_Dt2 are overwritten before they are read,
	''' so their passed values are unused. Any letterformat other than 0 suppresses the progress
	''' window.
	''' </summary>
	Public Sub SK_CommonReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_HQ As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		
		' Errors are resumed, so a failing query or grid call does not stop the report: the
		' statement is skipped and the run goes on rather than raising an exception to the caller.
		On Error Resume Next
		
		Dim cnt As Object
		
		Dim errLog As New clsPmsErrorLog
		
		Dim P_CON As New ADODB.Connection
		' This one connection serves every query in the sub. It is closed at the end, or early
		' when the progress window reports cancellation.
		P_CON.Open(constring)
		
		Dim pb_cnt As Integer
		
		' p_Shought holds each period's label, p_period its first day and p_period1 its last day,
		' all at the same index. They are sized from the counting pass and filled by the second
		' pass.
		Dim p_Shought() As Object
		Dim p_period() As Date
		Dim p_period1() As Date
		Dim p_Partycode As String
		Dim p_hdrname As String
		Dim p_Col As Integer
		
		Dim nf As Date
		Dim Rfdate As Date
		Dim Rtodate As Date
		
		Dim p_Frtdatefrom As String
		Dim p_Frtdateto As String
		
		Dim p_SpFdate, p_SpTodate As Date
		
		Dim P_FMonth As String
		Dim p_Month As String
		Dim FMonth2 As String
		
		Dim p_arr1 As Integer
		
		Dim p_Rcd1, p_RFCnt, p_MnthIdx As String
		
		Dim P_perd As Double
		
		Dim G_NCol As Integer
		Dim LCnt As Integer
		Dim tot_row As Integer
		
		Dim p_HQArr() As Object
		
		Dim P_cnt As Double
		
		Dim p_SlQry As String
		Dim p_TrQry As String
		Dim p_CrQry As String
		Dim p_InvQry As String
		Dim p_Qrycmd As String
		
		Dim WkFdate As String
		Dim WkTdate As String
		
		Dim p_PtyRcnt As String
		Dim p_PtyCnt As String
		Dim p_HQFlg As String
		
		Dim PrySaleAmt As Double
		Dim SaleAmt As Double
		Dim TrfAmt As Double
		Dim CrdAmt As Double
		Dim SecSaleAmt As Double
		
		' The per-period sum arrays are indexed like p_Shought. HQ_* are reset for each
		' headquarters and feed its HQtr TOTAL row, while gTot* run across all headquarters for
		' the GRAND TOTAL row.
		Dim HQ_OpInv() As Double
		
		Dim OpInvAmt As Double
		Dim ClInvAmt As Double
		Dim SecCdtAmt As Double
		Dim CollAmt As Double
		
		Dim HQ_PrySale() As Double
		Dim HQ_CurInv() As Double
		Dim HQ_SecSale() As Double
		Dim HQ_Credit() As Double
		Dim HQ_SecCdt() As Double
		Dim gTotOpInv() As Double
		Dim gTotPrySale() As Double
		Dim gTotCurInv() As Double
		Dim gTotSecSale() As Double
		Dim gTotCredit() As Double
		Dim gTotSecCdt() As Double
		Dim HQ_Coll() As Double
		Dim gTotColl() As Double
		
		Dim Stat As String
		
		Dim RcdRow As Long
		Dim RcdCol As Long
		
		Dim rs_Ichk As New ADODB.Recordset
		Dim rs_Compname As New ADODB.Recordset
		
		With myform
			.Text = "HQtr / Party Wise Inventory Report"
			.Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString(), CSng(.Label3.Font.size), System.Drawing.FontStyle.Bold)
			' The heading shows the requested range. The periods built below may widen that range
			' to whole periods, and only the progress-window title shows the widened dates.
			.Label3.Text = "HQtr/Party Wise Inventory Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
			
			' This first pass only counts the periods in the range, so that the per-period arrays
			' can be sized before any data is read. When fyeardetail has a row for the month, the
			' cursor jumps forward to that row's todate, so a period spanning many days counts once.
			' Days of the month after that todate keep the cursor where it is and walk on.
			p_SpFdate = cdt1
			p_SpTodate = cdt2
			Do Until p_SpFdate > p_SpTodate
				p_Month = Format(p_SpFdate, "MMM yy")
				rs_Ichk = Nothing
				rs_Ichk = New ADODB.Recordset
				' Months are matched on their "MMM yy" text, so a fyeardetail row is found only
				' when its month column formats to the same label as the cursor date.
				rs_Ichk.Open("Select * From fyeardetail Where Format(month,'MMM yy') = '" & p_Month & "'", P_CON, ADODB.CursorTypeEnum.adOpenStatic)
				p_Rcd1 = rs_Ichk.RecordCount
				If p_Rcd1 > 0 Then
					FMonth2 = Format(rs_Ichk.Fields("month").Value, "MMM yy")
					If rs_Ichk.Fields("todate").Value > p_SpFdate Then p_SpFdate = rs_Ichk.Fields("todate").Value
				Else
					FMonth2 = Format(p_SpFdate, "MMM yy")
				End If
				If Not IsNothing(rs_Ichk) Then
					If rs_Ichk.State = 1 Then
						rs_Ichk.Close()
					End If
					rs_Ichk = Nothing
				End If
				' A period is counted only when the month label differs from the previous one, so
				' after the first day, every further day of a month without a fyeardetail row
				' compares equal and adds nothing. P_FMonth starts empty, so the first day always
				' counts.
				If UCase(FMonth2) <> UCase(P_FMonth) Then
					P_FMonth = FMonth2
					rs_Ichk = Nothing
					rs_Ichk = New ADODB.Recordset
					rs_Ichk.Open("Select * From fyeardetail Where Format(month,'MMM yy') = '" & P_FMonth & "'", P_CON, ADODB.CursorTypeEnum.adOpenStatic)
					p_RFCnt = rs_Ichk.RecordCount
					If p_RFCnt > 0 Then
						p_SpFdate = CDate(Format(rs_Ichk.Fields("todate").Value, "dd/MM/yyyy"))
					End If
					P_perd = Val(P_perd) + 1
					If Not IsNothing(rs_Ichk) Then
						If rs_Ichk.State = 1 Then
							rs_Ichk.Close()
						End If
						rs_Ichk = Nothing
					End If
				End If
				p_SpFdate = DateAdd("d", 1, p_SpFdate)
			Loop
			
			' Label state from the counting pass is cleared so the filling pass starts its own
			' month comparison afresh.
			FMonth2 = ""
			P_FMonth = ""
			p_Month = ""
			
			' The filling pass starts on the first day of cdt1's calendar month: the cursor steps
			' back until its month label changes, then moves one day forward. For a start on day
			' 15, it steps back to the last day of the prior month and returns to day 1.
			p_SpFdate = cdt1
			WkFdate = Format(p_SpFdate, "MMM yy")
			WkTdate = WkFdate
			Do While WkFdate = WkTdate
				p_SpFdate = DateAdd("d", -1, p_SpFdate)
				WkFdate = Format(p_SpFdate, "MMM yy")
			Loop
			p_SpFdate = DateAdd("d", 1, p_SpFdate)
			p_SpTodate = cdt2
			
			' Valid indexes run from 0 to P_perd - 1, one slot per counted period, filled in order
			' through p_MnthIdx.
			ReDim p_Shought(P_perd - 1)
			ReDim p_period(P_perd - 1)
			ReDim p_period1(P_perd - 1)
			
			p_MnthIdx = 0
			Do Until p_SpFdate > p_SpTodate
				p_Month = Format(p_SpFdate, "MMM yy")
				rs_Ichk = Nothing
				rs_Ichk = New ADODB.Recordset
				rs_Ichk.Open("Select * From fyeardetail Where Format(month,'MMM yy') = '" & p_Month & "'", P_CON, ADODB.CursorTypeEnum.adOpenStatic)
				p_Rcd1 = rs_Ichk.RecordCount
				If p_Rcd1 > 0 Then
					FMonth2 = Format(rs_Ichk.Fields("month").Value, "MMM yy")
					If rs_Ichk.Fields("todate").Value > p_SpFdate Then p_SpFdate = rs_Ichk.Fields("todate").Value
				Else
					FMonth2 = Format(p_SpFdate, "MMM yy")
				End If
				If Not IsNothing(rs_Ichk) Then
					If rs_Ichk.State = 1 Then
						rs_Ichk.Close()
					End If
					rs_Ichk = Nothing
				End If
				If UCase(FMonth2) <> UCase(P_FMonth) Then
					P_FMonth = FMonth2
					' When the month has a fyeardetail row, the new period's label comes from that
					' row's month column.
					p_Shought(p_MnthIdx) = FMonth2
					rs_Ichk = Nothing
					rs_Ichk = New ADODB.Recordset
					rs_Ichk.Open("Select * From fyeardetail Where Format(month,'MMM yy') = '" & P_FMonth & "'", P_CON, ADODB.CursorTypeEnum.adOpenStatic)
					p_RFCnt = rs_Ichk.RecordCount
					If p_RFCnt > 0 Then
						' With a fyeardetail row, the period's bounds are its fdate and todate,
						' and the cursor jumps to todate so days inside the period are not visited
						' again.
						p_period(p_MnthIdx) = rs_Ichk.Fields("fdate").Value
						p_period1(p_MnthIdx) = rs_Ichk.Fields("todate").Value
						p_SpFdate = rs_Ichk.Fields("todate").Value
					Else
						' Without a row the period is the calendar month: the cursor walks forward
						' until the label changes, then steps back one day. A period starting on
						' day 1 of a 30-day month therefore ends on day 30.
						p_period(p_MnthIdx) = p_SpFdate
						WkFdate = Format(p_SpFdate, "MMM yy")
						WkTdate = WkFdate
						Do While WkFdate = WkTdate
							p_SpFdate = DateAdd("d", 1, p_SpFdate)
							WkFdate = Format(p_SpFdate, "MMM yy")
						Loop
						p_SpFdate = DateAdd("d", -1, p_SpFdate)
						p_period1(p_MnthIdx) = p_SpFdate
					End If
					If Not IsNothing(rs_Ichk) Then
						If rs_Ichk.State = 1 Then
							rs_Ichk.Close()
						End If
						rs_Ichk = Nothing
					End If
					p_MnthIdx = p_MnthIdx + 1
				End If
				p_SpFdate = DateAdd("d", 1, p_SpFdate)
			Loop
			
			' The report range is widened to the first period's start and the last period's end.
			' p_Dt1 and p_Dt2 are rebuilt in month-first form because the party queries place them
			' inside #...# date literals, which read month first.
			p_arr1 = LBound(p_period, 1)
			cdt1 = p_period(p_arr1)
			p_arr1 = UBound(p_period1, 1)
			cdt2 = p_period1(p_arr1)
			
			p_Dt1 = Format(cdt1, "MM/dd/yyyy")
			p_Dt2 = Format(cdt2, "MM/dd/yyyy")
			
			' The form is shown before the grid is filled.
			.Show()
			
			' Row 0 is the header and row 1 stays blank. Data rows are appended after it by
			' growing Rows.
			.MSHFlexGrid1.Rows = 2
			.MSHFlexGrid1.set_Cols(1)
			.MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / PARTY")
			.MSHFlexGrid1.set_ColWidth(0, 3000)
			.MSHFlexGrid1.set_ColAlignmentFixed(2)
			.MSHFlexGrid1.set_ColAlignment(0, 1)
			
			' Each period gets seven columns in a fixed order, and only the first header carries
			' the period label. The amount for period k and column m (0 to 6) sits at column 1 +
			' 7k + m. The party fill and both total loops rely on writing in this same order.
			' Alignment 7 right-aligns the amount columns.
			For P_perd = LBound(p_Shought, 1) To UBound(p_Shought, 1)
				G_NCol = .MSHFlexGrid1.get_Cols()
				.MSHFlexGrid1.set_Cols(G_NCol + 1)
				.MSHFlexGrid1.set_TextMatrix(0, G_NCol, "OP INV " & p_Shought(P_perd))
				.MSHFlexGrid1.set_ColWidth(G_NCol, 1500)
				.MSHFlexGrid1.set_ColAlignment(G_NCol, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(G_NCol, 7)
				
				G_NCol = .MSHFlexGrid1.get_Cols()
				.MSHFlexGrid1.set_Cols(G_NCol + 1)
				.MSHFlexGrid1.set_TextMatrix(0, G_NCol, "PRY SALE")
				.MSHFlexGrid1.set_ColWidth(G_NCol, 1500)
				.MSHFlexGrid1.set_ColAlignment(G_NCol, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(G_NCol, 7)
				
				G_NCol = .MSHFlexGrid1.get_Cols()
				.MSHFlexGrid1.set_Cols(G_NCol + 1)
				.MSHFlexGrid1.set_TextMatrix(0, G_NCol, "CURR INV")
				.MSHFlexGrid1.set_ColWidth(G_NCol, 1500)
				.MSHFlexGrid1.set_ColAlignment(G_NCol, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(G_NCol, 7)
				
				G_NCol = .MSHFlexGrid1.get_Cols()
				.MSHFlexGrid1.set_Cols(G_NCol + 1)
				.MSHFlexGrid1.set_TextMatrix(0, G_NCol, "SEC SALE")
				.MSHFlexGrid1.set_ColWidth(G_NCol, 1500)
				.MSHFlexGrid1.set_ColAlignment(G_NCol, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(G_NCol, 7)
				
				G_NCol = .MSHFlexGrid1.get_Cols()
				.MSHFlexGrid1.set_Cols(G_NCol + 1)
				.MSHFlexGrid1.set_TextMatrix(0, G_NCol, "CREDIT NOTE")
				.MSHFlexGrid1.set_ColWidth(G_NCol, 1500)
				.MSHFlexGrid1.set_ColAlignment(G_NCol, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(G_NCol, 7)
				
				G_NCol = .MSHFlexGrid1.get_Cols()
				.MSHFlexGrid1.set_Cols(G_NCol + 1)
				.MSHFlexGrid1.set_TextMatrix(0, G_NCol, "SEC-CDT")
				.MSHFlexGrid1.set_ColWidth(G_NCol, 1500)
				.MSHFlexGrid1.set_ColAlignment(G_NCol, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(G_NCol, 7)
				
				G_NCol = .MSHFlexGrid1.get_Cols()
				.MSHFlexGrid1.set_Cols(G_NCol + 1)
				.MSHFlexGrid1.set_TextMatrix(0, G_NCol, "COLL")
				.MSHFlexGrid1.set_ColWidth(G_NCol, 1500)
				.MSHFlexGrid1.set_ColAlignment(G_NCol, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(G_NCol, 7)
			Next
			
			' The sum arrays get one slot per period, with the same upper bound as p_Shought.
			p_arr1 = UBound(p_Shought, 1)
			ReDim HQ_OpInv(p_arr1)
			ReDim HQ_PrySale(p_arr1)
			ReDim HQ_CurInv(p_arr1)
			ReDim HQ_SecSale(p_arr1)
			ReDim HQ_Credit(p_arr1)
			ReDim HQ_SecCdt(p_arr1)
			ReDim HQ_Coll(p_arr1)
			ReDim gTotOpInv(p_arr1)
			ReDim gTotPrySale(p_arr1)
			ReDim gTotCurInv(p_arr1)
			ReDim gTotSecSale(p_arr1)
			ReDim gTotCredit(p_arr1)
			ReDim gTotSecCdt(p_arr1)
			ReDim gTotColl(p_arr1)
			p_arr1 = 0
			
			p_HQArr = Split(P_HQ, "$")
			RcdRow = UBound(p_HQArr, 1)
			
			For cnt = LBound(p_HQArr, 1) To UBound(p_HQArr, 1)
				LCnt = cnt
				' The progress window is opened for the first headquarters (Split counts from 0).
				' For the others the status is polled, and a True result ends the sub before the
				' grid is finished and before the log is written.
				If letterformat = 0 Then
					RcdCol = LCnt + 1
					p_hdrname = "HQtr/Party Wise Inventory Report From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
					If Val(RcdCol) = 1 Then
						pb_cnt = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", p_hdrname)
					Else
						If SK_ModGlobal.pmsProcessStatus(pb_cnt, "") Then
							P_CON.Close()
							Exit Sub
						End If
					End If
					Stat = "Gathering Information....."
				End If
				
				' P_cnt counts the headquarters processed, whether or not they list any party. It
				' decides below whether a grand-total row is written.
				P_cnt = Val(P_cnt) + 1
				' p_PtyCnt counts this headquarters' parties. p_HQFlg stays 0 until the
				' headquarters name row has been added.
				p_PtyCnt = 0
				p_HQFlg = 0
				
				' Subtotals are cleared for each headquarters; the grand totals are not.
				For p_arr1 = LBound(HQ_OpInv, 1) To UBound(HQ_OpInv, 1)
					HQ_OpInv(p_arr1) = 0
					HQ_PrySale(p_arr1) = 0
					HQ_CurInv(p_arr1) = 0
					HQ_SecSale(p_arr1) = 0
					HQ_Credit(p_arr1) = 0
					HQ_SecCdt(p_arr1) = 0
					HQ_Coll(p_arr1) = 0
				Next
				
				' Each query lists the distinct parties whose trimmed district name equals this
				' headquarters and that have rows of one kind in the range. Single quotes in the
				' name are doubled so it stays inside the SQL literal. The inventory query has no
				' date filter, so a party with any inventory row in the district is listed.
				p_SlQry = "Select Distinct Party.Pname As Party, Party.Pcode As Pcode From sale INNER Join  (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On sale.pcode = Party.Pcode Where Ltrim(Rtrim(District.Districtname)) = '" & Replace(p_HQArr(cnt), "'", "''") & "' And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
				p_TrQry = "Select Distinct Party.Pname As Party, Party.Pcode As Pcode From Transferout INNER Join  (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Transferout.pcode = Party.Pcode Where Ltrim(Rtrim(District.Districtname)) = '" & Replace(p_HQArr(cnt), "'", "''") & "' And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
				p_CrQry = "Select Distinct Party.Pname As Party, Party.Pcode As Pcode From Credit INNER Join  (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Credit.pcode = Party.Pcode Where Ltrim(Rtrim(District.Districtname)) = '" & Replace(p_HQArr(cnt), "'", "''") & "' And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
				p_InvQry = "Select Distinct Party.Pname As Party, Party.Pcode As Pcode From Inventory INNER Join  (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Inventory.pcode = Party.Pcode Where Ltrim(Rtrim(District.Districtname)) = '" & Replace(p_HQArr(cnt), "'", "''") & "'"
				
				' P_RTYPE 1 lists parties with sales and 2 those with transfers out; 3 takes both.
				' Each is combined with the credit and inventory parties, UNION drops duplicate
				' name/code pairs, and the list is sorted by name. No other value assigns the
				' query.
				If P_RTYPE = 1 Then
					p_Qrycmd = p_SlQry & " UNION " & p_CrQry & " UNION " & p_InvQry & " Order By Party"
				End If
				If P_RTYPE = 2 Then
					p_Qrycmd = p_TrQry & " UNION " & p_CrQry & " UNION " & p_InvQry & " Order By Party"
				End If
				If P_RTYPE = 3 Then
					p_Qrycmd = p_SlQry & " UNION " & p_TrQry & " UNION " & p_CrQry & " UNION " & p_InvQry & " Order By Party"
				End If
				
				rs_Compname = Nothing
				rs_Compname = New ADODB.Recordset
				rs_Compname.Open(p_Qrycmd, P_CON, ADODB.CursorTypeEnum.adOpenStatic)
				p_PtyRcnt = rs_Compname.RecordCount
				If p_PtyRcnt > 0 Then
					Do While Not rs_Compname.EOF
						Dim p_HQName As String
						' The first party of a headquarters adds the headquarters name row, with a
						' yellow cell in column 0. A headquarters whose query returns no parties
						' adds no rows.
						If p_HQFlg = 0 Then
							tot_row = .MSHFlexGrid1.Rows
							.MSHFlexGrid1.Rows = tot_row + 1
							p_HQName = p_HQArr(cnt)
							.MSHFlexGrid1.set_TextMatrix(tot_row, 0, p_HQName)
							p_HQFlg = 5
							.MSHFlexGrid1.Row = tot_row
							.MSHFlexGrid1.Col = 0
							.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
						End If
						tot_row = .MSHFlexGrid1.Rows
						.MSHFlexGrid1.Rows = tot_row + 1
						.MSHFlexGrid1.set_TextMatrix(tot_row, 0, rs_Compname.Fields("Party").Value)
						p_Partycode = rs_Compname.Fields("Pcode").Value
						' p_Col starts at the first amount column and advances through all seven
						' columns of every period along this party's row.
						p_Col = 1
						p_PtyCnt = p_PtyCnt + 1
						
						For P_perd = LBound(p_Shought, 1) To UBound(p_Shought, 1)
							p_Frtdatefrom = Format(p_period(P_perd), "MM/dd/yyyy")
							p_Frtdateto = Format(p_period1(P_perd), "MM/dd/yyyy")
							
							' Opening inventory is the inventory valued in the month before the
							' period's first day, matched by month label. A period starting in
							' some month therefore draws on inventory dated in the previous
							' calendar month.
							nf = DateAdd("m", -1, p_period(P_perd))
							Rfdate = CDate(Format(nf, "MMM yy"))
							
							rs_Ichk = Nothing
							rs_Ichk = New ADODB.Recordset
							rs_Ichk.Open("Select Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From inventorydetail INNER JOIN inventory On inventory.inventoryno = inventorydetail.inventoryno Where Val(Inventory.Pcode) = '" & Replace(p_Partycode, "'", "''") & "' And Format(inventory.dateofinventory,'MMM yy') = '" & Format(nf, "MMM yy") & "'", P_CON, ADODB.CursorTypeEnum.adOpenStatic)
							' Sum yields Null when no rows match, and its string form is empty, so
							' the amount falls back to zero. Otherwise the sum is rounded to two
							' decimals by Format.
							If rs_Ichk.Fields("Amount").Value.ToString() <> "" Then
								OpInvAmt = Format(rs_Ichk.Fields("Amount").Value, "########0.00")
							Else
								OpInvAmt = "0.00"
							End If
							If Not IsNothing(rs_Ichk) Then
								If rs_Ichk.State = 1 Then
									rs_Ichk.Close()
								End If
								rs_Ichk = Nothing
							End If
							
							' PRY SALE depends on P_RTYPE. Type 1 uses sale lines and type 2
							' transfer-out lines, each as quantity times rate less the line
							' discount. Type 3 queries both separately and adds them.
							If P_RTYPE = 1 Then
								rs_Ichk = Nothing
								rs_Ichk = New ADODB.Recordset
								rs_Ichk.Open("Select Sum((Saledetail.quantity * Saledetail.rate) - Saledetail.discount) As Amount From Saledetail INNER JOIN sale On sale.invno = Saledetail.invno Where Val(Sale.Pcode) = '" & Replace(p_Partycode, "'", "''") & "' And sale.invdate Between #" & p_Frtdatefrom & "# And #" & p_Frtdateto & "#", P_CON, ADODB.CursorTypeEnum.adOpenStatic)
								If rs_Ichk.Fields("Amount").Value.ToString() <> "" Then
									PrySaleAmt = Format(rs_Ichk.Fields("Amount").Value, "########0.00")
								Else
									PrySaleAmt = "0.00"
								End If
								If Not IsNothing(rs_Ichk) Then
									If rs_Ichk.State = 1 Then
										rs_Ichk.Close()
									End If
									rs_Ichk = Nothing
								End If
							ElseIf P_RTYPE = 2 Then
								rs_Ichk = Nothing
								rs_Ichk = New ADODB.Recordset
								rs_Ichk.Open("Select Sum((transferoutdetail.quantity * transferoutdetail.rate) - Transferoutdetail.discount) As Amount From transferoutdetail INNER JOIN transferout On transferout.invno = transferoutdetail.invno Where Val(Transferout.Pcode) = '" & Replace(p_Partycode, "'", "''") & "' And transferout.invdate Between #" & p_Frtdatefrom & "# And #" & p_Frtdateto & "#", P_CON, ADODB.CursorTypeEnum.adOpenStatic)
								If rs_Ichk.Fields("Amount").Value.ToString() <> "" Then
									PrySaleAmt = Format(rs_Ichk.Fields("Amount").Value, "########0.00")
								Else
									PrySaleAmt = "0.00"
								End If
								If Not IsNothing(rs_Ichk) Then
									If rs_Ichk.State = 1 Then
										rs_Ichk.Close()
									End If
									rs_Ichk = Nothing
								End If
							ElseIf P_RTYPE = 3 Then
								rs_Ichk = Nothing
								rs_Ichk = New ADODB.Recordset
								rs_Ichk.Open("Select Sum((Saledetail.quantity * Saledetail.rate) - Saledetail.discount) As Amount From Saledetail INNER JOIN sale On sale.invno = Saledetail.invno Where Val(Sale.Pcode) = '" & Replace(p_Partycode, "'", "''") & "' And sale.invdate Between #" & p_Frtdatefrom & "# And #" & p_Frtdateto & "#", P_CON, ADODB.CursorTypeEnum.adOpenStatic)
								If rs_Ichk.Fields("Amount").Value.ToString() <> "" Then
									SaleAmt = Format(rs_Ichk.Fields("Amount").Value, "########0.00")
								Else
									SaleAmt = "0.00"
								End If
								If Not IsNothing(rs_Ichk) Then
									If rs_Ichk.State = 1 Then
										rs_Ichk.Close()
									End If
									rs_Ichk = Nothing
								End If
								
								rs_Ichk = Nothing
								rs_Ichk = New ADODB.Recordset
								rs_Ichk.Open("Select Sum((transferoutdetail.quantity * transferoutdetail.rate) - Transferoutdetail.discount) As Amount From transferoutdetail INNER JOIN transferout On transferout.invno = transferoutdetail.invno Where Val(Transferout.Pcode) = '" & Replace(p_Partycode, "'", "''") & "' And transferout.invdate Between #" & p_Frtdatefrom & "# And #" & p_Frtdateto & "#", P_CON, ADODB.CursorTypeEnum.adOpenStatic)
								If rs_Ichk.Fields("Amount").Value.ToString() <> "" Then
									TrfAmt = Format(rs_Ichk.Fields("Amount").Value, "########0.00")
								Else
									TrfAmt = "0.00"
								End If
								If Not IsNothing(rs_Ichk) Then
									If rs_Ichk.State = 1 Then
										rs_Ichk.Close()
									End If
									rs_Ichk = Nothing
								End If
								
								PrySaleAmt = Val(SaleAmt) + Val(TrfAmt)
							End If
							
							Rtodate = CDate(Format(p_period(P_perd), "MMM yy"))
							
							' Closing inventory is the inventory valued in the month of the
							' period's first day. For calendar-month periods this is the same
							' month the next period reads as its opening.
							rs_Ichk = Nothing
							rs_Ichk = New ADODB.Recordset
							rs_Ichk.Open("Select Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From inventorydetail INNER JOIN inventory On inventory.inventoryno = inventorydetail.inventoryno Where Val(Inventory.Pcode) = '" & Replace(p_Partycode, "'", "''") & "' And Format(inventory.dateofinventory,'MMM yy') = '" & Format(p_period(P_perd), "MMM yy") & "'", P_CON, ADODB.CursorTypeEnum.adOpenStatic)
							If rs_Ichk.Fields("Amount").Value.ToString() <> "" Then
								ClInvAmt = Format(rs_Ichk.Fields("Amount").Value, "########0.00")
							Else
								ClInvAmt = "0.00"
							End If
							If Not IsNothing(rs_Ichk) Then
								If rs_Ichk.State = 1 Then
									rs_Ichk.Close()
								End If
								rs_Ichk = Nothing
							End If
							
							' Credit notes and collections are summed over the period's own
							' fdate-to-todate range.
							rs_Ichk = Nothing
							rs_Ichk = New ADODB.Recordset
							rs_Ichk.Open("Select Sum(creditdetail.amount) As Amount From creditdetail INNER JOIN credit on credit.creditno = creditdetail.creditno Where Val(Credit.Pcode) = '" & Replace(p_Partycode, "'", "''") & "' And credit.creditdate Between #" & p_Frtdatefrom & "# And #" & p_Frtdateto & "#", P_CON, ADODB.CursorTypeEnum.adOpenStatic)
							If rs_Ichk.Fields("Amount").Value.ToString() <> "" Then
								CrdAmt = Format(rs_Ichk.Fields("Amount").Value, "########0.00")
							Else
								CrdAmt = "0.00"
							End If
							If Not IsNothing(rs_Ichk) Then
								If rs_Ichk.State = 1 Then
									rs_Ichk.Close()
								End If
								rs_Ichk = Nothing
							End If
							
							rs_Ichk = Nothing
							rs_Ichk = New ADODB.Recordset
							rs_Ichk.Open("Select Sum(Moneydetail.Cramount) As Amount From Moneydetail Where Val(Moneydetail.Pcode) = '" & Replace(p_Partycode, "'", "''") & "' And Moneydetail.mdate Between #" & p_Frtdatefrom & "# And #" & p_Frtdateto & "#", P_CON, ADODB.CursorTypeEnum.adOpenStatic)
							If rs_Ichk.Fields("Amount").Value.ToString() <> "" Then
								CollAmt = Format(rs_Ichk.Fields("Amount").Value, "########0.00")
							Else
								CollAmt = "0.00"
							End If
							If Not IsNothing(rs_Ichk) Then
								If rs_Ichk.State = 1 Then
									rs_Ichk.Close()
								End If
								rs_Ichk = Nothing
							End If
							
							' Secondary sale is derived, not queried: opening plus primary minus
							' closing, and SEC-CDT then deducts credit notes. With opening 1000,
							' primary 500 and closing 300, SEC SALE is 1200, and a credit of 200
							' leaves SEC-CDT at 1000.
							SecSaleAmt = Val(OpInvAmt) + Val(PrySaleAmt) - Val(ClInvAmt)
							SecCdtAmt = Val(SecSaleAmt) - Val(CrdAmt)
							
							.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(OpInvAmt), "########0.00"))
							p_Col = p_Col + 1
							.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(PrySaleAmt), "########0.00"))
							p_Col = p_Col + 1
							.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(ClInvAmt), "########0.00"))
							p_Col = p_Col + 1
							.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(SecSaleAmt), "########0.00"))
							p_Col = p_Col + 1
							.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(CrdAmt), "########0.00"))
							p_Col = p_Col + 1
							.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(SecCdtAmt), "########0.00"))
							p_Col = p_Col + 1
							.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(CollAmt), "########0.00"))
							p_Col = p_Col + 1
							
							' Each amount is added to both the headquarters subtotal and the grand
							' total for the same period.
							HQ_OpInv(P_perd) = Val(HQ_OpInv(P_perd)) + Val(OpInvAmt)
							gTotOpInv(P_perd) = Val(gTotOpInv(P_perd)) + Val(OpInvAmt)
							HQ_PrySale(P_perd) = Val(HQ_PrySale(P_perd)) + Val(PrySaleAmt)
							gTotPrySale(P_perd) = Val(gTotPrySale(P_perd)) + Val(PrySaleAmt)
							HQ_CurInv(P_perd) = Val(HQ_CurInv(P_perd)) + Val(ClInvAmt)
							gTotCurInv(P_perd) = Val(gTotCurInv(P_perd)) + Val(ClInvAmt)
							HQ_SecSale(P_perd) = Val(HQ_SecSale(P_perd)) + Val(SecSaleAmt)
							gTotSecSale(P_perd) = Val(gTotSecSale(P_perd)) + Val(SecSaleAmt)
							HQ_Credit(P_perd) = Val(HQ_Credit(P_perd)) + Val(CrdAmt)
							gTotCredit(P_perd) = Val(gTotCredit(P_perd)) + Val(CrdAmt)
							HQ_SecCdt(P_perd) = Val(HQ_SecCdt(P_perd)) + Val(SecCdtAmt)
							gTotSecCdt(P_perd) = Val(gTotSecCdt(P_perd)) + Val(SecCdtAmt)
							HQ_Coll(P_perd) = Val(HQ_Coll(P_perd)) + Val(CollAmt)
							gTotColl(P_perd) = Val(gTotColl(P_perd)) + Val(CollAmt)
							
							' The amounts are zeroed so nothing carries into the next period or
							' party.
							OpInvAmt = 0
							PrySaleAmt = 0
							ClInvAmt = 0
							SecSaleAmt = 0
							CrdAmt = 0
							SecCdtAmt = 0
							CollAmt = 0
						Next
						rs_Compname.MoveNext()
					Loop
					
					' The HQtr TOTAL row is written only when the headquarters has more than one
					' party, so a single party gets no subtotal row. Its cells are bold and follow
					' the same seven-column order per period.
					If Val(p_PtyCnt) > 1 Then
						p_Col = 1
						tot_row = .MSHFlexGrid1.Rows
						.MSHFlexGrid1.Rows = tot_row + 1
						myform.MSHFlexGrid1.Row = tot_row
						myform.MSHFlexGrid1.Col = 0
						myform.MSHFlexGrid1.CellFontBold = True
						.MSHFlexGrid1.set_TextMatrix(tot_row, 0, "HQtr TOTAL")
						For P_perd = LBound(p_Shought, 1) To UBound(p_Shought, 1)
							myform.MSHFlexGrid1.Row = tot_row
							myform.MSHFlexGrid1.Col = p_Col
							myform.MSHFlexGrid1.CellFontBold = True
							.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(HQ_OpInv(P_perd)), "########0.00"))
							p_Col = p_Col + 1
							myform.MSHFlexGrid1.Row = tot_row
							myform.MSHFlexGrid1.Col = p_Col
							myform.MSHFlexGrid1.CellFontBold = True
							.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(HQ_PrySale(P_perd)), "########0.00"))
							p_Col = p_Col + 1
							myform.MSHFlexGrid1.Row = tot_row
							myform.MSHFlexGrid1.Col = p_Col
							myform.MSHFlexGrid1.CellFontBold = True
							.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(HQ_CurInv(P_perd)), "########0.00"))
							p_Col = p_Col + 1
							myform.MSHFlexGrid1.Row = tot_row
							myform.MSHFlexGrid1.Col = p_Col
							myform.MSHFlexGrid1.CellFontBold = True
							.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(HQ_SecSale(P_perd)), "########0.00"))
							p_Col = p_Col + 1
							myform.MSHFlexGrid1.Row = tot_row
							myform.MSHFlexGrid1.Col = p_Col
							myform.MSHFlexGrid1.CellFontBold = True
							.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(HQ_Credit(P_perd)), "########0.00"))
							p_Col = p_Col + 1
							myform.MSHFlexGrid1.Row = tot_row
							myform.MSHFlexGrid1.Col = p_Col
							myform.MSHFlexGrid1.CellFontBold = True
							.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(HQ_SecCdt(P_perd)), "########0.00"))
							p_Col = p_Col + 1
							myform.MSHFlexGrid1.Row = tot_row
							myform.MSHFlexGrid1.Col = p_Col
							myform.MSHFlexGrid1.CellFontBold = True
							.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(HQ_Coll(P_perd)), "########0.00"))
							p_Col = p_Col + 1
						Next
					End If
					
					' A blank row follows each headquarters that listed at least one party.
					If Val(p_PtyCnt) > 0 Then
						tot_row = .MSHFlexGrid1.Rows
						.MSHFlexGrid1.Rows = tot_row + 1
					End If
				End If
				If Not IsNothing(rs_Compname) Then
					If rs_Compname.State = 1 Then
						rs_Compname.Close()
					End If
					rs_Compname = Nothing
				End If
			Next cnt
			
			' The grand total appears only when more than one headquarters was processed,
			' including those with no parties. Two headquarters of which only one lists parties
			' still get a GRAND TOTAL, and it repeats that one's figures.
			If Val(P_cnt) > 1 Then
				p_Col = 1
				tot_row = .MSHFlexGrid1.Rows
				.MSHFlexGrid1.Rows = tot_row + 1
				myform.MSHFlexGrid1.Row = tot_row
				myform.MSHFlexGrid1.Col = 0
				myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
				.MSHFlexGrid1.set_TextMatrix(tot_row, 0, "GRAND TOTAL : ")
				For P_perd = LBound(p_Shought, 1) To UBound(p_Shought, 1)
					myform.MSHFlexGrid1.Row = tot_row
					myform.MSHFlexGrid1.Col = p_Col
					myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(gTotOpInv(P_perd)), "########0.00"))
					p_Col = p_Col + 1
					myform.MSHFlexGrid1.Row = tot_row
					myform.MSHFlexGrid1.Col = p_Col
					myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(gTotPrySale(P_perd)), "########0.00"))
					p_Col = p_Col + 1
					myform.MSHFlexGrid1.Row = tot_row
					myform.MSHFlexGrid1.Col = p_Col
					myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(gTotCurInv(P_perd)), "########0.00"))
					p_Col = p_Col + 1
					myform.MSHFlexGrid1.Row = tot_row
					myform.MSHFlexGrid1.Col = p_Col
					myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(gTotSecSale(P_perd)), "########0.00"))
					p_Col = p_Col + 1
					myform.MSHFlexGrid1.Row = tot_row
					myform.MSHFlexGrid1.Col = p_Col
					myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(gTotCredit(P_perd)), "########0.00"))
					p_Col = p_Col + 1
					myform.MSHFlexGrid1.Row = tot_row
					myform.MSHFlexGrid1.Col = p_Col
					myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(gTotSecCdt(P_perd)), "########0.00"))
					p_Col = p_Col + 1
					myform.MSHFlexGrid1.Row = tot_row
					myform.MSHFlexGrid1.Col = p_Col
					myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(tot_row, p_Col, Format(Val(gTotColl(P_perd)), "########0.00"))
					p_Col = p_Col + 1
				Next
			End If
			
			' A trailing blank row is added. Row 0 is then kept fixed as the header, the grid is
			' given at least two columns, and the first data cell is selected.
			tot_row = .MSHFlexGrid1.Rows
			.MSHFlexGrid1.Rows = tot_row + 1
			If .MSHFlexGrid1.Rows > 1 Then
				.MSHFlexGrid1.FixedRows = 1
			Else
				.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
			End If
			.MSHFlexGrid1.FixedRows = 1
			If .MSHFlexGrid1.get_Cols() > 1 Then
			Else
				.MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols() + 1)
			End If
			.MSHFlexGrid1.Row = 1
			.MSHFlexGrid1.Col = 1
		End With
		
		' This is reached only when the loop was not cancelled. The handle comes from
		' pmsSetProcess and stays 0 when letterformat is not 0.
		SK_ModGlobal.pmsCloseProcess(pb_cnt)
		' The log entry takes the form caption and at most the first 200 characters of the heading
		' text.
		SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
		
		P_CON.Close()
		rs_Ichk = Nothing
		rs_Compname = Nothing
		GC.Collect()
	End Sub
End Class
