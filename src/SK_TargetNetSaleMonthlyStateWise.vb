Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsMGTReportNet4
	
	''' <summary>
	''' Fills myform.MSHFlexGrid1 with a State, Area, headquarters tree. Each district row has a
	''' target column and a net-sale column for every month label in P_GMonth, then a row-total
	''' pair. P_TPROD1 is a comma list of state numbers for an IN (...) clause. P_Pmnth holds the
	''' same months as quoted 'MMM yy' labels for IN (...), while each P_GMonth element is one such
	''' label without quotes. P_RTYPE picks the sales source: 1 for sales invoices, 2 for transfers
	''' out, 3 for both.
	''' </summary>
	Public Sub SK_TargetNetSaleMonthlyStateWise(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal stype As Integer, ByVal Qtyvalue As Boolean, ByVal P_Pmnth As String, ByVal P_GMonth() As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		' Errors do not stop the report: a failing statement is skipped and the loops continue
		' with whatever values are already in place.
		On Error Resume Next
		Dim pmslog As New clsPmsErrorLog
		Dim cnt As New ADODB.Connection
		cnt.Open(constring)
		myform.MSHFlexGrid1.Rows = 0
		myform.MSHFlexGrid1.set_Cols(0)

		Dim R1 As Date
		Dim R2 As Date
		Dim J As Integer
		Dim k As Integer
		Dim CntRow As Integer
		Dim RecPos As Integer
		Dim FLAG_STATE As Integer
		Dim J_STATE As Integer
		Dim J_AREA As Integer
		Dim LSTATE As Integer
		Dim FLAG_NEW As Integer
		Dim J_ROW As Integer
		Dim N_LEFT As Integer
		Dim J_TOTAL As Integer
		Dim J_LEFT As String
		Dim LTradename As String
		Dim STRPRG As String
		Dim PPP As String
		Dim SK_AREA_LEFT As String
		Dim STR_SALEDIST As String
		Dim STR_SALEDIST1 As String
		Dim STR_SALEDIST2 As String
		Dim STR_SALEDIST3 As String
		Dim STRDIST As String
		Dim SK_DISTRICT_LEFT As String
		Dim CREDIT_SALE As String
		Dim J_RIGHT As Integer
		Dim L_TGT As Double
		Dim L_NETSALE As Double
		Dim VAL_SALE As Double
		Dim L_SALE As Double
		Dim L_SALE1 As Double
		Dim L_NET As Double
		Dim VAL_CREDIT As Double
		Dim FlagSet As Integer
		Dim RsState As New ADODB.Recordset
		Dim RsTGT As New ADODB.Recordset
		Dim RsDistrictList As New ADODB.Recordset
		Dim RsAreaList As New ADODB.Recordset

		' letterformat 0 shows the form while it fills; any other value keeps it hidden.
		If letterformat = 0 Then
			myform.Show()
		Else
			myform.Hide()
		End If
		myform.Label3.Font = New System.Drawing.Font((myform.Label3.Font.name).ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
		myform.Label3.Text = "State Wise Monthly Target / Net Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		myform.Text = "State Wise Monthly Target / Net Sale"

		Dim TGT() As Object
		Dim NETSALE() As Object
		Dim STATE_TGT() As Object
		Dim STATE_NET() As Object
		Dim AREA_TGT() As Object
		Dim AREA_NET() As Object

		R1 = cdt1
		R2 = cdt2
		myform.MSHFlexGrid1.Clear()
		' Row 0 is the header and row 1 stays blank, because every later row is appended at index
		' Rows.
		myform.MSHFlexGrid1.Rows = 2
		myform.MSHFlexGrid1.set_Cols(1)
		myform.MSHFlexGrid1.set_TextMatrix(0, 0, "STATE / AREA / HQtr")
		myform.MSHFlexGrid1.set_ColWidth(0, 3000)
		myform.MSHFlexGrid1.set_ColAlignment(0, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

		' Each month adds a column pair at the end. For three months that gives columns 1-2, 3-4
		' and 5-6, and the totals pair added below lands at 7-8.
		For N_LEFT = LBound(P_GMonth) To UBound(P_GMonth)
			J = myform.MSHFlexGrid1.get_Cols
			myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 2)
			myform.MSHFlexGrid1.set_TextMatrix(0, J, "TGT (" & UCase(P_GMonth(N_LEFT)) & ")")
			myform.MSHFlexGrid1.set_ColWidth(J, 1800)
			myform.MSHFlexGrid1.set_ColAlignmentFixed(J, 7)
			myform.MSHFlexGrid1.set_ColAlignment(J, 7)
			myform.MSHFlexGrid1.set_TextMatrix(0, J + 1, "NET SALE")
			myform.MSHFlexGrid1.set_ColWidth(J + 1, 1600)
			myform.MSHFlexGrid1.set_ColAlignmentFixed(J + 1, 7)
		Next N_LEFT

		J = myform.MSHFlexGrid1.get_Cols
		myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 2)
		myform.MSHFlexGrid1.set_TextMatrix(0, J, "TGT (T)")
		' J > 3 needs at least two months. With a single month the totals pair would only repeat
		' it, so it is narrowed to width 1.
		If J > 3 Then
			myform.MSHFlexGrid1.set_ColWidth(J, 1600)
		Else
			myform.MSHFlexGrid1.set_ColWidth(J, 1)
		End If
		myform.MSHFlexGrid1.set_ColAlignmentFixed(J, 7)
		myform.MSHFlexGrid1.set_ColAlignment(J, 7)
		myform.MSHFlexGrid1.set_TextMatrix(0, J + 1, "NET SALE(T)")
		If J > 3 Then
			myform.MSHFlexGrid1.set_ColWidth(J + 1, 1600)
		Else
			myform.MSHFlexGrid1.set_ColWidth(J + 1, 1)
		End If
		myform.MSHFlexGrid1.set_ColAlignmentFixed(J + 1, 7)
		myform.MSHFlexGrid1.set_ColAlignment(J + 1, 7)

		' J_LEFT is the top index of the accumulator arrays. With more than one month it is one
		' past the last month (months 0-2 give slots 0-3), and that extra slot collects the
		' row-total pair. With a single month it is 0.
		If UBound(P_GMonth) > 0 Then
			J_LEFT = UBound(P_GMonth) + 1
		Else
			J_LEFT = UBound(P_GMonth)
		End If

		ReDim NETSALE(CInt(J_LEFT))
		ReDim TGT(CInt(J_LEFT))
		ReDim AREA_NET(CInt(J_LEFT))
		ReDim AREA_TGT(CInt(J_LEFT))
		ReDim STATE_NET(CInt(J_LEFT))
		ReDim STATE_TGT(CInt(J_LEFT))

		' All six arrays start at zero. TGT and NETSALE run over the whole report, STATE_ arrays
		' over one state, and AREA_ arrays over one area.
		For k = 0 To CInt(J_LEFT)
			NETSALE(k) = 0
			TGT(k) = 0
			AREA_NET(k) = 0
			AREA_TGT(k) = 0
			STATE_NET(k) = 0
			STATE_TGT(k) = 0
		Next k

		' States are taken in name order, and each one becomes a block of area and district rows.
		LTradename = "SELECT STATE.* FROM STATE WHERE STATE.STATENO IN (" & P_TPROD1 & ") ORDER BY STATENAME"

		RsState = Nothing
		RsState = New ADODB.Recordset
		RsState.Open(LTradename, cnt, ADODB.CursorTypeEnum.adOpenStatic)
		Do While Not RsState.EOF
			' Progress is polled once per state. The first state opens the window, and a True from
			' pmsProcessStatus on any later state closes the state recordset and the connection,
			' then leaves without the log entry or the grid finishing steps.
			RecPos = RsState.AbsolutePosition
			CntRow = RecPos
			STRPRG = "State Wise Monthly Target/Net Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
			If Val(CntRow) = 1 Then
				FlagSet = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", STRPRG)
			Else
				If SK_ModGlobal.pmsProcessStatus(FlagSet, "") Then
					If RsState.State = 1 Then RsState.Close()
					cnt.Close()
					Exit Sub
				End If
			End If
			PPP = "Gathering Information....."
			' FLAG_STATE and FLAG_NEW hold back the state and area heading rows until the first
			' district row under them, so a state or area with no district gets no heading.
			' J_STATE counts areas written in this state, and J_AREA counts districts in the
			' current area.
			FLAG_STATE = 5
			J_STATE = 0
			J_AREA = 0
			For N_LEFT = LBound(AREA_NET) To UBound(AREA_NET)
				AREA_NET(N_LEFT) = 0
				AREA_TGT(N_LEFT) = 0
				STATE_NET(N_LEFT) = 0
				STATE_TGT(N_LEFT) = 0
			Next N_LEFT
			RsTGT = Nothing
			RsTGT = New ADODB.Recordset
			' The state's number is read back by its name, and an empty value maps to 0.
			RsTGT.Open("Select * From State Where Statename = '" & Replace(RsState.Fields("STATENAME").Value & "", "'", "''") & "'", cnt, ADODB.CursorTypeEnum.adOpenStatic)
			If RsTGT.Fields("Stateno").Value.ToString <> "" Then
				LSTATE = CInt(RsTGT.Fields("Stateno").Value)
			Else
				LSTATE = 0
			End If
			If IsNothing(RsTGT) = False Then
				If RsTGT.State = 1 Then RsTGT.Close()
				RsTGT = Nothing
			End If
			RsAreaList = Nothing
			RsAreaList = New ADODB.Recordset
			' Areas of this state are visited in the order the Area table returns them, and the
			' area accumulators are cleared for each one.
			RsAreaList.Open("Select * From Area Where Val(Stateno) = '" & LSTATE & "'", cnt, ADODB.CursorTypeEnum.adOpenStatic)
			Do While Not RsAreaList.EOF
				FLAG_NEW = 5
				J_AREA = 0
				SK_AREA_LEFT = RsAreaList.Fields("Areano").Value
				For N_LEFT = LBound(AREA_NET) To UBound(AREA_NET)
					AREA_NET(N_LEFT) = 0
					AREA_TGT(N_LEFT) = 0
				Next N_LEFT

				' A district is listed for the area if, in any chosen month, it has a target or,
				' depending on P_RTYPE, sales, transfers out or credit notes. Union drops
				' duplicates, so a district with both a target and sales appears once. Months
				' match as 'MMM yy' text, so P_Pmnth labels must use that form.
				STR_SALEDIST = "Select Distinct District.Districtname As Districtname, District.Districtno As Districtno From Target,District Where Target.Districtno = District.Districtno And Val(District.Areano) = '" & Replace(SK_AREA_LEFT, "'", "''") & "' And Format(Target.Targetmonth,'MMM yy') In (" & P_Pmnth & ")"
				STR_SALEDIST1 = "Select Distinct District.Districtname As Districtname, District.Districtno As Districtno From Sale,Party,District Where Sale.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And Val(District.Areano) = '" & Replace(SK_AREA_LEFT, "'", "''") & "' And Format(Sale.Invdate,'MMM yy') In (" & P_Pmnth & ")"
				STR_SALEDIST2 = "Select Distinct District.Districtname As Districtname, District.Districtno As Districtno From Transferout,Party,District Where Transferout.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And Val(District.Areano) = '" & Replace(SK_AREA_LEFT, "'", "''") & "' And Format(Transferout.Invdate,'MMM yy') In (" & P_Pmnth & ")"
				STR_SALEDIST3 = "Select Distinct District.Districtname As Districtname, District.Districtno As Districtno From Credit,Party,District Where Credit.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And Val(District.Areano) = '" & Replace(SK_AREA_LEFT, "'", "''") & "' And Format(Credit.Creditdate,'MMM yy') In (" & P_Pmnth & ")"
				If P_RTYPE = 1 Then ' SALE
					STRDIST = STR_SALEDIST & " Union " & STR_SALEDIST1 & " Union " & STR_SALEDIST3 & " Order By Districtname"
				ElseIf P_RTYPE = 2 Then ' Transfer
					STRDIST = STR_SALEDIST & " Union " & STR_SALEDIST2 & " Union " & STR_SALEDIST3 & " Order By Districtname"
				ElseIf P_RTYPE = 3 Then ' BOTH
					STRDIST = STR_SALEDIST & " Union " & STR_SALEDIST1 & " Union " & STR_SALEDIST2 & " Union " & STR_SALEDIST3 & " Order By Districtname"
				End If
				RsDistrictList = Nothing
				RsDistrictList = New ADODB.Recordset
				RsDistrictList.Open(STRDIST, cnt, ADODB.CursorTypeEnum.adOpenStatic)
				Do While Not RsDistrictList.EOF
					SK_DISTRICT_LEFT = RsDistrictList.Fields("Districtno").Value
					' The state heading row is coloured yellow and counted in J_TOTAL.
					If FLAG_STATE > 0 Then
						J_ROW = myform.MSHFlexGrid1.Rows
						myform.MSHFlexGrid1.Rows = J_ROW + 1
						myform.MSHFlexGrid1.set_TextMatrix(J_ROW, 0, "STATE : " & RsState.Fields("STATENAME").Value)
						myform.MSHFlexGrid1.Row = J_ROW
						myform.MSHFlexGrid1.Col = 0
						myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
						FLAG_STATE = 0
						J_TOTAL = J_TOTAL + 1
					End If
					' The area heading row is bold and counted in J_STATE.
					If FLAG_NEW > 0 Then
						J_ROW = myform.MSHFlexGrid1.Rows
						myform.MSHFlexGrid1.Rows = J_ROW + 1
						myform.MSHFlexGrid1.set_TextMatrix(J_ROW, 0, "AREA : " & RsAreaList.Fields("Areaname").Value)
						myform.MSHFlexGrid1.Row = J_ROW
						myform.MSHFlexGrid1.Col = 0
						myform.MSHFlexGrid1.CellFontBold = True
						FLAG_NEW = 0
						J_STATE = J_STATE + 1
					End If
					J_ROW = myform.MSHFlexGrid1.Rows
					myform.MSHFlexGrid1.Rows = J_ROW + 1
					myform.MSHFlexGrid1.set_TextMatrix(J_ROW, 0, RsDistrictList.Fields("Districtname").Value)
					J_RIGHT = 1
					L_TGT = 0
					L_NETSALE = 0
					' For each month, the target cell is the sum of quantity × rate over target
					' lines for this district and month label; a NULL sum is written as 0.00.
					For N_LEFT = LBound(P_GMonth) To UBound(P_GMonth)
						RsTGT = Nothing
						RsTGT = New ADODB.Recordset
						' Each lookup opens a fresh Recordset and closes it right after reading,
						' because the same variable is reused for every query.
						RsTGT.Open("Select Sum(Targetdetail.Quantity * Targetdetail.rate) As Amount From Target INNER JOIN Targetdetail On Target.Targetno = Targetdetail.targetno Where Target.Districtno = (" & Val(SK_DISTRICT_LEFT) & ") And FOrmat(Target.targetmonth,'MMM yy') = '" & Replace(P_GMonth(N_LEFT) & "", "'", "''") & "'", cnt, ADODB.CursorTypeEnum.adOpenStatic)
						If Not IsDBNull(RsTGT.Fields("Amount").Value) Then
							myform.MSHFlexGrid1.set_TextMatrix(J_ROW, J_RIGHT, Format(RsTGT.Fields("Amount").Value, "########0.00"))
						Else
							myform.MSHFlexGrid1.set_TextMatrix(J_ROW, J_RIGHT, "0.00")
						End If
						If IsNothing(RsTGT) = False Then
							If RsTGT.State = 1 Then RsTGT.Close()
							RsTGT = Nothing
						End If
						' Each target is read back from the grid text and added to the row, area,
						' state and report slot for that month, so all totals add the two-decimal
						' values shown.
						L_TGT = Val(L_TGT) + Val(myform.MSHFlexGrid1.get_TextMatrix(J_ROW, J_RIGHT))
						TGT(N_LEFT) = Val(TGT(N_LEFT)) + Val(myform.MSHFlexGrid1.get_TextMatrix(J_ROW, J_RIGHT))
						STATE_TGT(N_LEFT) = Val(STATE_TGT(N_LEFT)) + Val(myform.MSHFlexGrid1.get_TextMatrix(J_ROW, J_RIGHT))
						AREA_TGT(N_LEFT) = Val(AREA_TGT(N_LEFT)) + Val(myform.MSHFlexGrid1.get_TextMatrix(J_ROW, J_RIGHT))
						' Net sale per month is the selected sales total minus credit notes, with
						' lines summed as quantity × rate − discount and amount − discount. For
						' example, P_RTYPE 3 with sales 10000.00, transfers 2000.00 and credits
						' 500.00 gives 11500.00.
						If P_RTYPE = 1 Then
							RsTGT = Nothing
							RsTGT = New ADODB.Recordset
							RsTGT.Open("Select Sum(Saledetail.Quantity * Saledetail.rate - Saledetail.Discount) As Amount From Sale,Saledetail,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(SK_DISTRICT_LEFT) & ") And FOrmat(Sale.Invdate,'MMM yy') = '" & Replace(P_GMonth(N_LEFT) & "", "'", "''") & "'", cnt, ADODB.CursorTypeEnum.adOpenStatic)
							If Not IsDBNull(RsTGT.Fields("Amount").Value) Then
								' Format returns two-decimal text, which is converted back into
								' the Double, so the sale is rounded before it is used.
								VAL_SALE = Format(RsTGT.Fields("Amount").Value, "########0.00")
							Else
								VAL_SALE = "0.00"
							End If
							If IsNothing(RsTGT) = False Then
								If RsTGT.State = 1 Then RsTGT.Close()
								RsTGT = Nothing
							End If
						ElseIf P_RTYPE = 2 Then
							RsTGT = Nothing
							RsTGT = New ADODB.Recordset
							RsTGT.Open("Select Sum(Transferoutdetail.Quantity * Transferoutdetail.rate - Transferoutdetail.Discount) As Amount From Transferout,Transferoutdetail,Party Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(SK_DISTRICT_LEFT) & ") And FOrmat(Transferout.Invdate,'MMM yy') = '" & Replace(P_GMonth(N_LEFT) & "", "'", "''") & "'", cnt, ADODB.CursorTypeEnum.adOpenStatic)
							If Not IsDBNull(RsTGT.Fields("Amount").Value) Then
								VAL_SALE = Format(RsTGT.Fields("Amount").Value, "########0.00")
							Else
								VAL_SALE = "0.00"
							End If
							If IsNothing(RsTGT) = False Then
								If RsTGT.State = 1 Then RsTGT.Close()
								RsTGT = Nothing
							End If
						ElseIf P_RTYPE = 3 Then
							RsTGT = Nothing
							RsTGT = New ADODB.Recordset
							RsTGT.Open("Select Sum(Saledetail.Quantity * Saledetail.rate - Saledetail.Discount) As Amount From Sale,Saledetail,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(SK_DISTRICT_LEFT) & ") And FOrmat(Sale.Invdate,'MMM yy') = '" & Replace(P_GMonth(N_LEFT) & "", "'", "''") & "'", cnt, ADODB.CursorTypeEnum.adOpenStatic)
							If Not IsDBNull(RsTGT.Fields("Amount").Value) Then
								L_SALE = Format(RsTGT.Fields("Amount").Value, "########0.00")
							Else
								L_SALE = "0.00"
							End If
							If IsNothing(RsTGT) = False Then
								If RsTGT.State = 1 Then RsTGT.Close()
								RsTGT = Nothing
							End If
							' BY TRANSFER
							RsTGT = Nothing
							RsTGT = New ADODB.Recordset
							RsTGT.Open("Select Sum(Transferoutdetail.Quantity * Transferoutdetail.rate - Transferoutdetail.Discount) As Amount From Transferout,Transferoutdetail,Party Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(SK_DISTRICT_LEFT) & ") And FOrmat(Transferout.Invdate,'MMM yy') = '" & Replace(P_GMonth(N_LEFT) & "", "'", "''") & "'", cnt, ADODB.CursorTypeEnum.adOpenStatic)
							If Not IsDBNull(RsTGT.Fields("Amount").Value) Then
								L_SALE1 = Format(RsTGT.Fields("Amount").Value, "########0.00")
							Else
								L_SALE1 = "0.00"
							End If
							If IsNothing(RsTGT) = False Then
								If RsTGT.State = 1 Then RsTGT.Close()
								RsTGT = Nothing
							End If
							VAL_SALE = Val(L_SALE) + Val(L_SALE1)
						End If
						'' BY CREDIT NOTE

						CREDIT_SALE = "P"
						RsTGT = Nothing
						RsTGT = New ADODB.Recordset
						RsTGT.Open("Select Sum(Creditdetail.Amount - Creditdetail.Discount) As Amount From Credit,Creditdetail,Party Where Credit.Creditno = Creditdetail.Creditno And Credit.Pcode  = Party.Pcode And Party.Partydistrict = (" & Val(SK_DISTRICT_LEFT) & ") And FOrmat(Credit.Creditdate,'MMM yy') = '" & Replace(P_GMonth(N_LEFT) & "", "'", "''") & "'", cnt, ADODB.CursorTypeEnum.adOpenStatic)
						If Not IsDBNull(RsTGT.Fields("Amount").Value) Then
							VAL_CREDIT = Format(RsTGT.Fields("Amount").Value, "########0.00")
						Else
							VAL_CREDIT = "0.00"
						End If
						If IsNothing(RsTGT) = False Then
							If RsTGT.State = 1 Then RsTGT.Close()
							RsTGT = Nothing
						End If

						L_NET = Val(VAL_SALE) - Val(VAL_CREDIT)

						myform.MSHFlexGrid1.set_TextMatrix(J_ROW, J_RIGHT + 1, Format(Val(L_NET), "########0.00"))
						L_NETSALE = Val(L_NETSALE) + Val(myform.MSHFlexGrid1.get_TextMatrix(J_ROW, J_RIGHT + 1))
						NETSALE(N_LEFT) = Val(NETSALE(N_LEFT)) + Val(myform.MSHFlexGrid1.get_TextMatrix(J_ROW, J_RIGHT + 1))
						STATE_NET(N_LEFT) = Val(STATE_NET(N_LEFT)) + Val(myform.MSHFlexGrid1.get_TextMatrix(J_ROW, J_RIGHT + 1))
						AREA_NET(N_LEFT) = Val(AREA_NET(N_LEFT)) + Val(myform.MSHFlexGrid1.get_TextMatrix(J_ROW, J_RIGHT + 1))
						J_RIGHT = J_RIGHT + 2
					Next N_LEFT
					' After the month loop N_LEFT is one past the last month. With months 0-2, the
					' row totals go to columns 7-8 and are added to slot 3 of each array, which
					' the total rows below read for their last pair.
					myform.MSHFlexGrid1.set_TextMatrix(J_ROW, J_RIGHT, Format(Val(L_TGT), "########0.00"))
					TGT(N_LEFT) = Val(TGT(N_LEFT)) + Val(myform.MSHFlexGrid1.get_TextMatrix(J_ROW, J_RIGHT))
					STATE_TGT(N_LEFT) = Val(STATE_TGT(N_LEFT)) + Val(myform.MSHFlexGrid1.get_TextMatrix(J_ROW, J_RIGHT))
					AREA_TGT(N_LEFT) = Val(AREA_TGT(N_LEFT)) + Val(myform.MSHFlexGrid1.get_TextMatrix(J_ROW, J_RIGHT))
					myform.MSHFlexGrid1.set_TextMatrix(J_ROW, J_RIGHT + 1, Format(Val(L_NETSALE), "########0.00"))
					NETSALE(N_LEFT) = Val(NETSALE(N_LEFT)) + Val(myform.MSHFlexGrid1.get_TextMatrix(J_ROW, J_RIGHT + 1))
					STATE_NET(N_LEFT) = Val(STATE_NET(N_LEFT)) + Val(myform.MSHFlexGrid1.get_TextMatrix(J_ROW, J_RIGHT + 1))
					AREA_NET(N_LEFT) = Val(AREA_NET(N_LEFT)) + Val(myform.MSHFlexGrid1.get_TextMatrix(J_ROW, J_RIGHT + 1))
					J_AREA = J_AREA + 1
					RsDistrictList.MoveNext()
				Loop
				' An area total row, yellow in every cell, is written only when the area had two
				' or more districts. Each cell is made current through row and col first, because
				' the cell colour applies to the current cell.
				If J_AREA > 1 Then
					J_ROW = myform.MSHFlexGrid1.Rows
					myform.MSHFlexGrid1.Rows = J_ROW + 1
					myform.MSHFlexGrid1.row = J_ROW
					myform.MSHFlexGrid1.col = 0
					myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
					myform.MSHFlexGrid1.set_TextMatrix(J_ROW, 0, "AREA TOTAL : ")
					J_RIGHT = 1
					L_TGT = 0
					L_NETSALE = 0
					For N_LEFT = LBound(P_GMonth) To UBound(P_GMonth)
						myform.MSHFlexGrid1.row = J_ROW
						myform.MSHFlexGrid1.col = J_RIGHT
						myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
						myform.MSHFlexGrid1.set_TextMatrix(J_ROW, J_RIGHT, Format(Val(AREA_TGT(N_LEFT)), "########0.00"))
						myform.MSHFlexGrid1.row = J_ROW
						myform.MSHFlexGrid1.col = J_RIGHT + 1
						myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
						myform.MSHFlexGrid1.set_TextMatrix(J_ROW, J_RIGHT + 1, Format(Val(AREA_NET(N_LEFT)), "########0.00"))
						J_RIGHT = J_RIGHT + 2
					Next N_LEFT
					myform.MSHFlexGrid1.row = J_ROW
					myform.MSHFlexGrid1.col = J_RIGHT
					myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
					myform.MSHFlexGrid1.set_TextMatrix(J_ROW, J_RIGHT, Format(Val(AREA_TGT(N_LEFT)), "########0.00"))
					myform.MSHFlexGrid1.row = J_ROW
					myform.MSHFlexGrid1.col = J_RIGHT + 1
					myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
					myform.MSHFlexGrid1.set_TextMatrix(J_ROW, J_RIGHT + 1, Format(Val(AREA_NET(N_LEFT)), "########0.00"))
				End If
				If J_AREA > 0 Then
					J_ROW = myform.MSHFlexGrid1.Rows
					myform.MSHFlexGrid1.Rows = J_ROW
				End If
				If IsNothing(RsDistrictList) = False Then
					If RsDistrictList.State = 1 Then RsDistrictList.Close()
					RsDistrictList = Nothing
				End If
				RsAreaList.MoveNext()
			Loop
			If IsNothing(RsAreaList) = False Then
				If RsAreaList.State = 1 Then RsAreaList.Close()
				RsAreaList = Nothing
			End If
			' A state total row with a bold label appears only when the state had two or more
			' areas printed.
			If J_STATE > 1 Then
				J_ROW = myform.MSHFlexGrid1.Rows
				myform.MSHFlexGrid1.Rows = J_ROW + 1
				myform.MSHFlexGrid1.set_TextMatrix(J_ROW, 0, "STATE TOTAL : ")
				myform.MSHFlexGrid1.Row = J_ROW
				myform.MSHFlexGrid1.Col = 0
				myform.MSHFlexGrid1.CellFontBold = True
				J_RIGHT = 1
				L_TGT = 0
				L_NETSALE = 0
				For N_LEFT = LBound(P_GMonth) To UBound(P_GMonth)
					myform.MSHFlexGrid1.set_TextMatrix(J_ROW, J_RIGHT, Format(Val(STATE_TGT(N_LEFT)), "########0.00"))
					myform.MSHFlexGrid1.set_TextMatrix(J_ROW, J_RIGHT + 1, Format(Val(STATE_NET(N_LEFT)), "########0.00"))
					J_RIGHT = J_RIGHT + 2
				Next N_LEFT
				myform.MSHFlexGrid1.set_TextMatrix(J_ROW, J_RIGHT, Format(Val(STATE_TGT(N_LEFT)), "########0.00"))
				myform.MSHFlexGrid1.set_TextMatrix(J_ROW, J_RIGHT + 1, Format(Val(STATE_NET(N_LEFT)), "########0.00"))
			End If
			If J_STATE > 0 Then
				J_ROW = myform.MSHFlexGrid1.Rows
				myform.MSHFlexGrid1.Rows = J_ROW
			End If
			RsState.MoveNext()
		Loop

		' The report-wide total uses TGT and NETSALE and is written only when two or more states
		' produced rows. Its label reads the same as the per-state one.
		If J_TOTAL > 1 Then
			J_ROW = myform.MSHFlexGrid1.Rows
			myform.MSHFlexGrid1.Rows = J_ROW + 1
			myform.MSHFlexGrid1.set_TextMatrix(J_ROW, 0, "STATE TOTAL : ")
			myform.MSHFlexGrid1.Row = J_ROW
			myform.MSHFlexGrid1.Col = 0
			myform.MSHFlexGrid1.CellFontBold = True
			J_RIGHT = 1
			L_TGT = 0
			L_NETSALE = 0
			For N_LEFT = LBound(P_GMonth) To UBound(P_GMonth)
				myform.MSHFlexGrid1.set_TextMatrix(J_ROW, J_RIGHT, Format(Val(TGT(N_LEFT)), "########0.00"))
				myform.MSHFlexGrid1.set_TextMatrix(J_ROW, J_RIGHT + 1, Format(Val(NETSALE(N_LEFT)), "########0.00"))
				J_RIGHT = J_RIGHT + 2
			Next N_LEFT
			myform.MSHFlexGrid1.set_TextMatrix(J_ROW, J_RIGHT, Format(Val(TGT(N_LEFT)), "########0.00"))
			myform.MSHFlexGrid1.set_TextMatrix(J_ROW, J_RIGHT + 1, Format(Val(NETSALE(N_LEFT)), "########0.00"))
		End If
		' A trailing empty row is appended, and the first row is then fixed as the header.
		J_ROW = myform.MSHFlexGrid1.Rows
		myform.MSHFlexGrid1.Rows = J_ROW + 1
		If myform.MSHFlexGrid1.Rows > 1 Then
			myform.MSHFlexGrid1.FixedRows = 1
		Else
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			myform.MSHFlexGrid1.FixedRows = 1
		End If
		' The log entry gets the caption and the heading cut to 200 characters, then the progress
		' window is closed through FlagSet.
		Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
		Call pmsCloseProcess(FlagSet)
		cnt.Close()
		RsState = Nothing
		RsTGT = Nothing
		RsDistrictList = Nothing
		RsAreaList = Nothing
		' Forces a collection so the released recordset and connection wrappers can be reclaimed
		' now.
		System.GC.Collect()
	End Sub
End Class
