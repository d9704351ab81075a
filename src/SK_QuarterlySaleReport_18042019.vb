' Builds a month-by-district money report (target, sale, credit note, net sale, collection or
' sample) into the grid of a caller-supplied form. It asks the user through the shared selection
' form SK_FrmCusparty which kind of report to build, then which districts and sub-options to use.
' It reads the report period from the company year or a date dialog, and lists each calendar month
' that period touches. For every month and selected district it runs aggregate queries and writes
' the figure into one cell, while parallel arrays gather month totals, periodic subtotals and
' grand totals. A checkbox flips the layout between districts as rows with months as columns and
' the reverse; the finished form is shown and the run is written to the user log.
Option Strict Off
Option Explicit On

Partial Public Class PmsMGTReportNet4

	''' <summary>
	''' The target form comes in as a late-bound Object, so its MSHFlexGrid1, Label3, Text and Show
	''' members are resolved at run time. constring opens the local connection and is also passed to
	''' the date dialog and the user log.
	''' </summary>
	Public Sub SK_QuarterlySaleReport_18042019(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		' With On Error Resume Next every failing statement is skipped and execution moves on to
		' the next one, so a failed query or grid call does not stop the report; later steps just
		' see whatever values were left behind.
		On Error Resume Next
		Dim st, ed As Object
		Dim logger As New clsPmsErrorLog
		Dim district As Object
		Dim rs, datrs As ADODB.Recordset
		Dim cnn As New ADODB.Connection
		Dim tempdt, tdays, sdate As Object
		Dim cnt, rptname As Object
		Dim vcnt, qty As Object
		Dim dst1 As Object
		Dim sql As Object
		Dim distrange As Object
		Dim x As Object
		Dim distname, checkcount As Object
		Dim cprow, tcol, trow As Object
		Dim distrangequery() As Object
		Dim distrangetext() As Object
		Dim monthname() As Object
		Dim cashamount As Object
		Dim cnt1, noofmsr As Object
		Dim noofmonth As Object
		Dim monthstring, monthstring2, monthstring3, twomonthquery As Object
		Dim unionquery, creditquery, collectionquery, samplequery As Object
		Dim checkstatus As Object
		Dim monthrows As Object
		Dim subtotalrows As Object
		Dim grandtotalcol As Object
		Dim billamount, creditamount As Object
		Dim tempmsprate, tempmsprate1 As Object
		Dim ddstrname As Object
		Dim sdash As Object
		Dim n1 As Object
		Dim ii As Object
		Dim icol As Object
		' ADOStrcnn, cdt1, cdt2 and h_cdt1 are not declared in this method, so assigning them
		' changes state that other code in the class can see.
		ADOStrcnn = constring
		cnn.Open(ADOStrcnn)

		' sdate holds the output form from here on; every grid write below goes to
		' sdate.MSHFlexGrid1.
		sdate = myform

		' First selection pass: the "|SL|" list offers the six report kinds in grid rows 1 to 6,
		' in this order, and a ticked row reads 1 in column 1. If the grid is left with only its
		' header row, the report ends and the connection is closed.
		Sk_LoadCusparty(("|SL|TARGET,SALE,CREDIT NOTE,NET SALE,COLLECTION,SAMPLE"), 1, "SELECT", "3000", "1", 2, cnn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
			cnn.Close()
			Exit Sub
		End If
		' vcnt becomes the index of the ticked report kind. The checks run top to bottom, so if
		' several rows are ticked the last one wins: rows 2 and 5 ticked gives vcnt = 5
		' (Collection). If none is ticked, vcnt stays 0 and matches none of the report kinds
		' below.
		vcnt = 0
		If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 Then
			vcnt = 1
		End If
		If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Then
			vcnt = 2
		End If
		If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1)) = 1 Then
			vcnt = 3
		End If
		If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1)) = 1 Then
			vcnt = 4
		End If
		If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(5, 1)) = 1 Then
			vcnt = 5
		End If
		If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(6, 1)) = 1 Then
			vcnt = 6
		End If

		cdt1 = cddt1
		cdt2 = cddt2
		' When the universal report dates are not forced, a missing date (not a date, or a bare
		' midnight value) is replaced by yearfrom and yearto from the company table, and the date
		' dialog is always shown. When the universal dates are in use, the dialog appears only if
		' one of them is missing. In both cases a dialog return of 5 abandons the report.
		If UseReportDateUniv = False Then
			rs = New ADODB.Recordset
			sql = "SELECT yearfrom, yearto,prefix From company"
			rs.Open(sql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, )
			If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
				cdt1 = rs.Fields("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = rs.Fields("yearto").Value
				cdt1.AddDays(+1)
				h_cdt1 = rs.Fields("yearfrom").Value
				cdt1.AddDays(-1)
			Else

				cdt1 = cddt1
				cdt2 = cddt2
			End If
			rs.Close()
			If Sk_CallDateDialog(constring, 0) = 5 Then cnn.Close() : Exit Sub
		Else
			If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
				If Sk_CallDateDialog(constring, 0) = 5 Then cnn.Close() : Exit Sub
			End If
		End If
		st = Format(cdt1, "MM/dd/yyyy")
		ed = Format(cdt2, "MM/dd/yyyy")

		cddt1 = cdt1
		cddt2 = cdt2
		datrs = New ADODB.Recordset
		' Months are counted as whole calendar months. tempdt starts on the first of cdt1's month,
		' and tdays is the last day of cdt2's month (the first of the following month, minus one
		' day). Example: cdt1 = 15 Apr 2019 and cdt2 = 20 Jun 2019 give tempdt = 1 Apr 2019 and
		' tdays = 30 Jun 2019.
		tempdt = DateSerial(Format(cdt1, "yyyy"), Format(cdt1, "MM"), 1)
		st = DateAdd(DateInterval.Month, 1, cdt2)
		tdays = DateSerial(Format((st), "yyyy"), Format((st), "MM"), 1)
		tdays = DateAdd(DateInterval.Day, -1, tdays)
		' This first pass only counts months so that monthname can be sized; for the example above
		' the loop runs for Apr, May and Jun, and noofmonth ends at 3.
		Do While tempdt <= tdays
			monthstring = (Format((tempdt), "MMMM"))
			noofmonth = noofmonth + 1
			tempdt = DateAdd(DateInterval.Month, 1, tempdt)
		Loop
		' monthname is zero-based with one slot per month, and the second pass fills it with "MMM
		' yy" labels such as "Apr 19", "May 19", "Jun 19". These labels are the grid captions and
		' also the values compared with Format(date,'MMM YY') in every amount query, so the two
		' formats must stay in step. Because matching is by month label, amounts cover whole
		' months even when cdt1 or cdt2 falls mid-month.
		ReDim monthname(noofmonth - 1)
		tempdt = DateSerial(Format(cdt1, "yyyy"), Format(cdt1, "MM"), 1)
		icol = 0
		Do While tempdt <= tdays
			monthname(icol) = (Format((tempdt), "MMM yy"))
			icol = icol + 1
			tempdt = DateAdd(DateInterval.Month, 1, tempdt)
		Loop

		st = Format(cdt1, "MM/dd/yyyy")
		ed = Format(cdt2, "MM/dd/yyyy")
		' These queries only feed the district picker. Each returns the distinct district names
		' with activity of one kind between st and ed, with dates written as MM/dd/yyyy inside #
		' delimiters. Sale and Net Sale share unionquery, which merges districts from Sale and
		' Transferout and sorts once at the end of the union.
		twomonthquery = "Select Distinct District.Districtname As Districtname From Sale " & "INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Sale.pcode = Party.Pcode " & "Where Sale.Invdate between #" & st & "# And #" & ed & "#"
		monthstring3 = "Select Distinct District.Districtname As Districtname From Transferout " & "INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Transferout.pcode = Party.Pcode " & "Where Transferout.Invdate between #" & st & "# And #" & ed & "#"
		unionquery = "" & twomonthquery & " UNION " & monthstring3 & " Order by Districtname"

		' Target districts come through the msr linked to each party, so a district is listed when
		' any party of a targeted msr lies in it.
		monthstring2 = "Select Distinct district.districtname As Districtname FROM Target " & "INNER JOIN ((msr INNER JOIN party ON msr.msrno = party.msrno) INNER JOIN district ON party.partydistrict = district.districtno) ON Target.msrno = msr.msrno " & "Where Target.targetmonth between #" & st & "# And #" & ed & "# Order By district.districtname"
		creditquery = "Select Distinct District.Districtname As Districtname From Credit " & "INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Credit.pcode = Party.Pcode " & "Where Credit.Creditdate between #" & st & "# And #" & ed & "# Order By District.Districtname"
		collectionquery = "Select Distinct District.Districtname As Districtname From Moneydetail " & "INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Moneydetail.pcode = Party.Pcode " & "Where Moneydetail.mdate between #" & st & "# And #" & ed & "# Order By District.Districtname"
		samplequery = "Select Distinct District.Districtname As Districtname From Sample " & "INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Sample.pcode = Party.Pcode " & "Where Sample.Invdate between #" & st & "# And #" & ed & "# order By District.Districtname"

		' Each report kind picks its district-list query and the title used for the form caption
		' and the user log.
		If vcnt = 1 Then
			monthrows = monthstring2
			rptname = "Quarterly Target Report"
		End If
		If vcnt = 2 Then
			monthrows = unionquery
			rptname = "Quarterly Sale Report"
		End If
		If vcnt = 3 Then
			monthrows = creditquery
			rptname = "Quarterly Credit Note Report"
		End If
		If vcnt = 4 Then
			monthrows = unionquery
			rptname = "Quarterly Net Sale Report"
		End If
		If vcnt = 5 Then
			monthrows = collectionquery
			rptname = "Quarterly Collection Report"
		End If
		If vcnt = 6 Then
			monthrows = samplequery
			rptname = "Quarterly Sample Report"
		End If
		' For Sale and Net Sale the selection form is reopened with two source choices (row 1
		' DISTRIBUTION, row 2 Transferout). It also shows a district grid filled from monthrows, a
		' text box read below as the subtotal month count, and a layout checkbox.
		If vcnt = 2 Or vcnt = 4 Then ' if sale and net sale
			SK_FrmCusparty.Close()
			Sk_LoadCusparty(("|SL|DISTRIBUTION,Transferout"), 1, "SELECT", "3000", "1", 2, cnn, 0, "No. of Month For Sub Total", "Head Qtr In Row", monthrows, 0, "DISTRICT", "3000", "1", 1, cnn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
			If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
				cnn.Close()
				Exit Sub
			End If
			' checkcount selects the source: 1 = Sale only, 2 = Transferout only, 3 = both added
			' together. With neither ticked it stays 1, so Sale is the default.
			checkcount = 1
			If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 Then
				checkcount = 1
			End If
			If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Then
				checkcount = 2
			End If
			If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 And (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Then
				checkcount = 3
			End If
			dst1 = "0"
			district = ""
			cnt = 0
			' The names in column 2 of ticked districts (column 1 = 1) are joined with "$" as the
			' separator, e.g. "A$B$C", and cnt counts them. If none is ticked, every listed
			' district is taken instead; an empty list ends the report.
			For icol = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
				If (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icol, 1)) = 1 Then
					If district = "" Then
						district = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icol, 2)
					Else
						district = district & "$" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icol, 2)
					End If
					cnt = cnt + 1
				End If
			Next
			If cnt = 0 Then
				For icol = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
					If district = "" Then
						district = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icol, 2)
					Else
						district = district & "$" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icol, 2)
					End If
				Next
			End If

			If district = "" Then
				cnn.Close()
				Exit Sub
			End If
			' qty is the number of months in each subtotal block; it is assigned only when the box
			' holds a number.
			If IsNumeric(SK_FrmCusparty.Text1.Text) Then
				qty = Val(SK_FrmCusparty.Text1.Text)
			End If
			' cashamount is the layout switch: 1 puts head quarters (districts) in rows and months
			' in columns, and 0 puts months in rows and districts in columns. Every grid step
			' below branches on it.
			If SK_FrmCusparty.Check1.Checked Then
				cashamount = 1
			Else
				cashamount = 0
			End If
		Else
			' For Credit Note the form offers four credit kinds, and checkcount is built into a
			' quoted, comma-separated list for the IN clause on Creditdetail.Status. The letters
			' F, B, E and P belong to rows 1 to 4, and sql serves only as a scratch holder for the
			' current letter.
			If vcnt = 3 Then
				SK_FrmCusparty.Close()
				Sk_LoadCusparty(("|SL|SALES RETURN,BREAKAGE,EXPIRY,PRICE DIFF"), 1, "SELECT", "3000", "1", 2, cnn, 0, "No. of Month For Sub Total", "Head Qtr In Row", monthrows, 0, "DISTRICT", "3000", "1", 1, cnn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

				sql = ""
				checkcount = ""
				If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
					sql = "F"
				End If
				If checkcount = "" Then
					checkcount = "'" & sql & "'"
				Else
					checkcount = checkcount & ",'" & sql & "'"
				End If
				If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
					sql = "B"
				End If
				If checkcount = "" Then
					checkcount = "'" & sql & "'"
				Else
					checkcount = checkcount & ",'" & sql & "'"
				End If
				If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
					sql = "E"
				End If
				If checkcount = "" Then
					checkcount = "'" & sql & "'"
				Else
					checkcount = checkcount & ",'" & sql & "'"
				End If
				If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then
					sql = "P"
				End If
				If checkcount = "" Then
					checkcount = "'" & sql & "'"
				Else
					checkcount = checkcount & ",'" & sql & "'"
				End If
				dst1 = "0"
				district = ""
				cnt = 0
				' Districts are gathered the same way as in the Sale branch: ticked names joined
				' by "$", all names if none is ticked, and an empty result ends the report.
				For icol = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
					If (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icol, 1)) = 1 Then
						If district = "" Then
							district = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icol, 2)
						Else
							district = district & "$" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icol, 2)
						End If
						cnt = cnt + 1
					End If
				Next
				If cnt = 0 Then
					For icol = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
						If district = "" Then
							district = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icol, 2)
						Else
							district = district & "$" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icol, 2)
						End If
					Next
				End If
				If district = "" Then
					cnn.Close()
					Exit Sub
				End If
				If IsNumeric(SK_FrmCusparty.Text1.Text) Then
					qty = Val(SK_FrmCusparty.Text1.Text)
				Else
					qty = 0
				End If
				If SK_FrmCusparty.Check1.Checked Then
					cashamount = 1
				Else
					cashamount = 0
				End If
			Else
				' Target, Collection and Sample need no sub-option, so the district list is the
				' first grid on the form and is read from MSHFlexGrid1 rather than MSHFlexGrid2.
				Sk_LoadCusparty(monthrows, 0, "DISTRICT", "3000", "1", 1, cnn, 0, "No. of Month For Sub Total", "Head Qtr In Row", (""), 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
				If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
					cnn.Close()
					Exit Sub
				End If
				dst1 = "0"
				district = ""
				cnt = 0
				For icol = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
					If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icol, 1)) = 1 Then
						If district = "" Then
							district = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icol, 2)
						Else
							district = district & "$" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icol, 2)
						End If
						cnt = cnt + 1
					End If
				Next

				If cnt = 0 Then
					For icol = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
						If district = "" Then
							district = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icol, 2)
						Else
							district = district & "$" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icol, 2)
						End If

					Next
				End If
				' qty falls back to 0 here, which leaves the loop below without any in-loop
				' subtotal blocks.
				If IsNumeric(SK_FrmCusparty.Text1.Text) Then
					qty = Val(SK_FrmCusparty.Text1.Text)
				Else
					qty = 0
				End If
				If SK_FrmCusparty.Check1.Checked Then
					cashamount = 1
				Else
					cashamount = 0
				End If
			End If
		End If

		' distrange holds one name per selected district, and noofmsr is their count.
		' distrangequery (running subtotal) and distrangetext (running grand total) get noofmsr +
		' 1 slots: index i-1 for the district at grid position i, and index noofmsr for the total
		' line. Example: 3 districts use indices 0 to 2, and index 3 holds the total.
		distrange = Split(district, "$")
		noofmsr = UBound(distrange) + 1
		ReDim distrangequery(noofmsr)
		ReDim distrangetext(noofmsr)
		' The output grid is reset to a single header cell before either layout is built; column 0
		' then holds the row captions.
		sdate.MSHFlexGrid1.Rows = 1
		sdate.MSHFlexGrid1.set_cols(1)
		If (Val(cashamount) > 0) Then
			sdate.MSHFlexGrid1.set_TextMatrix(0, 0, "HEAD QTR")
			sdate.MSHFlexGrid1.set_ColWidth(0, 3000)
			sdate.MSHFlexGrid1.set_ColAlignment(0, 1)
			sdate.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
		Else
			sdate.MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH")
			sdate.MSHFlexGrid1.set_ColWidth(0, 2000)
			sdate.MSHFlexGrid1.set_ColAlignment(0, 1)
			sdate.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
		End If
		x = 0
		' Builds the district axis in selection order, one row per district at rows 1..n or one
		' column per district at columns 1..n, and zeroes both accumulators.
		For icol = LBound(distrange) To UBound(distrange)
			distrangequery(x) = 0
			distrangetext(x) = 0
			x = x + 1
			If (Val(cashamount) > 0) Then
				trow = sdate.MSHFlexGrid1.Rows
				sdate.MSHFlexGrid1.Rows = trow + 1
				sdate.MSHFlexGrid1.set_TextMatrix(trow, 0, distrange(icol))
			Else
				tcol = sdate.MSHFlexGrid1.get_cols()
				sdate.MSHFlexGrid1.set_cols(tcol + 1)
				sdate.MSHFlexGrid1.set_TextMatrix(0, tcol, distrange(icol))
				sdate.MSHFlexGrid1.set_ColWidth(tcol, 2000)
				sdate.MSHFlexGrid1.set_ColAlignment(tcol, 7)
				sdate.MSHFlexGrid1.set_ColAlignmentFixed(tcol, 1)
			End If
		Next
		' The total line goes right after the districts, at row n+1 or column n+1. With a single
		' district (trow or tcol equal to 2) its height or width is shrunk to 1, since it would
		' only repeat that district's figures.
		If (Val(cashamount) > 0) Then
			trow = sdate.MSHFlexGrid1.Rows
			sdate.MSHFlexGrid1.Rows = trow + 1
			sdate.MSHFlexGrid1.set_TextMatrix(trow, 0, "GRAND TOTAL")
			If trow <= 2 Then
				sdate.MSHFlexGrid1.RowHeight(trow) = 1
			End If
		Else
			tcol = sdate.MSHFlexGrid1.get_cols()
			sdate.MSHFlexGrid1.set_cols(tcol + 1)
			sdate.MSHFlexGrid1.set_TextMatrix(0, tcol, "TOTAL")
			sdate.MSHFlexGrid1.set_ColAlignment(tcol, 7)
			sdate.MSHFlexGrid1.set_ColAlignmentFixed(tcol, 1)
			If tcol = 2 Then
				sdate.MSHFlexGrid1.set_ColWidth(tcol, 1)
			Else
				sdate.MSHFlexGrid1.set_ColWidth(tcol, 2000)
			End If
		End If
		n1 = 1
		' Main pass, one iteration per month. Each month is added as a new column (rows layout) or
		' a new row (columns layout), and then one cell is filled per district. cnt1 counts the
		' months processed, for the final total.
		For noofmonth = LBound(monthname) To UBound(monthname)
			cnt1 = Val(cnt1) + 1
			If (Val(cashamount) > 0) Then
				tcol = sdate.MSHFlexGrid1.get_cols()
				sdate.MSHFlexGrid1.set_cols(tcol + 1)
				sdate.MSHFlexGrid1.set_TextMatrix(0, tcol, monthname(noofmonth))
				sdate.MSHFlexGrid1.set_ColWidth(tcol) = 1500
				sdate.MSHFlexGrid1.set_ColAlignment(tcol, 7)
				sdate.MSHFlexGrid1.set_ColAlignmentFixed(tcol, 1)
			Else
				trow = sdate.MSHFlexGrid1.Rows
				sdate.MSHFlexGrid1.Rows = trow + 1
				sdate.MSHFlexGrid1.set_TextMatrix(trow, 0, monthname(noofmonth))
			End If
			checkstatus = 0
			' cprow is the number of district cells to fill: all rows or columns except the header
			' and the total line, i.e. n.
			If (Val(cashamount) > 0) Then
				cprow = sdate.MSHFlexGrid1.Rows - 2
			Else
				cprow = sdate.MSHFlexGrid1.get_cols() - 2
			End If
			' Each district's caption is read back from the grid, so grid order decides which slot
			' (icol - 1) in the accumulators belongs to which district.
			For icol = 1 To Val(cprow)
				If (Val(cashamount) > 0) Then
					ddstrname = sdate.MSHFlexGrid1.get_TextMatrix(icol, 0)
				Else
					ddstrname = sdate.MSHFlexGrid1.get_TextMatrix(0, icol)
				End If
				' Looks up the district number by name, doubling single quotes so that names with
				' apostrophes still match. distname is replaced only when a number comes back.
				datrs.Open("Select * From District Where districtname = '" & Replace(ddstrname, "'", "''") & "'", cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, )

				If CStr(datrs.Fields("Districtno").Value) <> "" Then
					distname = datrs.Fields("Districtno").Value
				End If
				datrs.Close()
				' Target sums quantity × rate from Targetdetail for targets of the district's
				' parties in that month label; a null sum becomes "0.00".
				If vcnt = 1 Then
					datrs.Open("SELECT Sum(Targetdetail.quantity * Targetdetail.rate) As Amount FROM (Target INNER JOIN ((msr INNER JOIN party ON msr.msrno = party.msrno) INNER JOIN district ON party.partydistrict = district.districtno) ON Target.msrno = msr.msrno) LEFT JOIN Targetdetail ON Target.targetno = Targetdetail.targetno Where Val(Party.Partydistrict) = '" & distname & "' And Format(Target.Targetmonth,'MMM YY') = '" & monthname(noofmonth) & "'", cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, )
					If datrs.Fields("Amount").Value.ToString <> "" Then
						billamount = Format((datrs.Fields("Amount").Value), "########0.00")
					Else
						billamount = "0.00"
					End If
					datrs.Close()
				Else
					' Sale: checkcount 1 sums Saledetail, 2 sums Transferoutdetail, and 3 runs
					' both and adds them, each line counting as quantity × rate minus discount.
					' Example for 3: sales of 1200.00 plus transfers of 300.50 give 1500.5.
					If vcnt = 2 Then
						If checkcount = 1 Then
							datrs.Open("Select Sum((Saledetail.Quantity * Saledetail.Rate) - Saledetail.discount) As Amount " & "From Saledetail INNER JOIN (Sale INNER JOIN Party On Sale.Pcode = Party.Pcode) On Sale.Invno = Saledetail.Invno " & "Where Val(Party.Partydistrict) = '" & distname & "' And Format(Sale.Invdate,'MMM YY') = '" & monthname(noofmonth) & "'", cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, )
							If datrs.Fields("Amount").Value.ToString <> "" Then
								billamount = Format((datrs.Fields("Amount").Value), "########0.00")
							Else
								billamount = "0.00"
							End If
							datrs.Close()
						Else
							If checkcount = 2 Then
								datrs.Open("Select Sum((Transferoutdetail.Quantity * Transferoutdetail.Rate) - Transferoutdetail.discount) As Amount " & "From Transferoutdetail INNER JOIN (Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode) On Transferout.Invno = Transferoutdetail.Invno " & "Where Val(Party.Partydistrict) = '" & distname & "' And Format(Transferout.Invdate,'MMM YY') = '" & monthname(noofmonth) & "'", cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, )
								If datrs.Fields("Amount").Value.ToString <> "" Then
									billamount = Format((datrs.Fields("Amount").Value), "########0.00")
								Else
									billamount = "0.00"
								End If
								datrs.Close()
							Else
								If checkcount = 3 Then
									datrs.Open("Select Sum((Saledetail.Quantity * Saledetail.Rate) - Saledetail.discount) As Amount " & "From Saledetail INNER JOIN (Sale INNER JOIN Party On Sale.Pcode = Party.Pcode) On Sale.Invno = Saledetail.Invno " & "Where Val(Party.Partydistrict) = '" & distname & "' And Format(Sale.Invdate,'MMM YY') = '" & monthname(noofmonth) & "'", cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, )
									If datrs.Fields("Amount").Value.ToString <> "" Then
										tempmsprate = Format((datrs.Fields("Amount").Value), "########0.00")
									Else
										tempmsprate = "0.00"
									End If
									datrs.Close()
									datrs.Open("Select Sum((Transferoutdetail.Quantity * Transferoutdetail.Rate) - Transferoutdetail.discount) As Amount " & "From Transferoutdetail INNER JOIN (Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode) On Transferout.Invno = Transferoutdetail.Invno " & "Where Val(Party.Partydistrict) = '" & distname & "' And Format(Transferout.Invdate,'MMM YY') = '" & monthname(noofmonth) & "'", cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, )
									If datrs.Fields("Amount").Value.ToString <> "" Then
										tempmsprate1 = Format((datrs.Fields("Amount").Value), "########0.00")
									Else
										tempmsprate1 = "0.00"
									End If
									datrs.Close()
									billamount = Val(tempmsprate) + Val(tempmsprate1)
								End If
							End If
						End If
					Else
						' Credit Note sums amount minus discount from Creditdetail, limited to the
						' status letters gathered earlier.
						If vcnt = 3 Then
							datrs.Open("Select Sum(Creditdetail.AMOUNT - Creditdetail.discount) As Amount From Creditdetail INNER JOIN (Credit INNER JOIN Party On Credit.Pcode = Party.Pcode) On Credit.Creditno = Creditdetail.Creditno Where Val(Party.Partydistrict) = '" & distname & "' And Format(Credit.Creditdate,'MMM YY') = '" & monthname(noofmonth) & "' And Creditdetail.Status in (" & checkcount & ")", cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, )
							If datrs.Fields("Amount").Value.ToString <> "" Then
								billamount = Format((datrs.Fields("Amount").Value), "########0.00")
							Else
								billamount = "0.00"
							End If
							datrs.Close()
						Else
							' Net Sale first computes the same sale figure as the Sale report,
							' then subtracts credit notes with status 'F' for the same district
							' and month. Example: 1500.50 in sales less 200.00 in credits gives
							' 1300.5.
							If vcnt = 4 Then
								If checkcount = 1 Then
									datrs.Open("Select Sum((Saledetail.Quantity * Saledetail.Rate) - Saledetail.discount) As Amount " & "From Saledetail INNER JOIN (Sale INNER JOIN Party On Sale.Pcode = Party.Pcode) On Sale.Invno = Saledetail.Invno " & "Where Val(Party.Partydistrict) = '" & distname & "' And Format(Sale.Invdate,'MMM YY') = '" & monthname(noofmonth) & "'", cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, )
									If datrs.Fields("Amount").Value.ToString <> "" Then
										billamount = Format((datrs.Fields("Amount").Value), "########0.00")
									Else
										billamount = "0.00"
									End If
									datrs.Close()
								Else
									If checkcount = 2 Then
										datrs.Open("Select Sum((Transferoutdetail.Quantity * Transferoutdetail.Rate) - Transferoutdetail.discount) As Amount " & "From Transferoutdetail INNER JOIN (Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode) On Transferout.Invno = Transferoutdetail.Invno " & "Where Val(Party.Partydistrict) = '" & distname & "' And Format(Transferout.Invdate,'MMM YY') = '" & monthname(noofmonth) & "'", cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, )
										If datrs.Fields("Amount").Value.ToString <> "" Then
											billamount = Format((datrs.Fields("Amount").Value), "########0.00")
										Else
											billamount = "0.00"
										End If
										datrs.Close()
									Else
										If checkcount = 3 Then
											datrs.Open("Select Sum((Saledetail.Quantity * Saledetail.Rate) - Saledetail.discount) As Amount " & "From Saledetail INNER JOIN (Sale INNER JOIN Party On Sale.Pcode = Party.Pcode) On Sale.Invno = Saledetail.Invno " & "Where Val(Party.Partydistrict) = '" & distname & "' And Format(Sale.Invdate,'MMM YY') = '" & monthname(noofmonth) & "'", cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, )
											If datrs.Fields("Amount").Value.ToString <> "" Then
												tempmsprate = Format((datrs.Fields("Amount").Value), "########0.00")
											Else
												tempmsprate = "0.00"
											End If
											datrs.Close()
											datrs.Open("Select Sum((Transferoutdetail.Quantity * Transferoutdetail.Rate) - Transferoutdetail.discount) As Amount " & "From Transferoutdetail INNER JOIN (Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode) On Transferout.Invno = Transferoutdetail.Invno " & "Where Val(Party.Partydistrict) = '" & distname & "' And Format(Transferout.Invdate,'MMM YY') = '" & monthname(noofmonth) & "'", cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, )
											If datrs.Fields("Amount").Value.ToString <> "" Then
												tempmsprate1 = Format((datrs.Fields("Amount").Value), "########0.00")
											Else
												tempmsprate1 = "0.00"
											End If
											datrs.Close()
											billamount = Val(tempmsprate) + Val(tempmsprate1)
										End If
									End If
								End If
								datrs.Open("Select Sum(Creditdetail.amount - Creditdetail.discount) As Amount From Creditdetail INNER JOIN (Credit INNER JOIN Party On Credit.Pcode = Party.Pcode) On Credit.Creditno = Creditdetail.Creditno Where Val(Party.Partydistrict) = '" & distname & "' And Format(Credit.Creditdate,'MMM YY') = '" & monthname(noofmonth) & "' And Creditdetail.Status = 'F'", cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, )
								If datrs.Fields("Amount").Value.ToString <> "" Then
									creditamount = Format((datrs.Fields("Amount").Value), "########0.00")
								Else
									creditamount = "0.00"
								End If
								datrs.Close()
								billamount = Val(billamount) - Val(creditamount)
							Else
								' Collection sums Cramount from Moneydetail lines whose Dramount
								' is zero. Sample sums quantity × rate minus discount from
								' Sampledetail.
								If vcnt = 5 Then
									datrs.Open("Select Sum(Moneydetail.Cramount) As Amount From Moneydetail INNER JOIN Party On Moneydetail.Pcode = Party.Pcode Where Val(Party.Partydistrict) = '" & distname & "' And Format(Moneydetail.mdate,'MMM YY') = '" & monthname(noofmonth) & "' And Val(Moneydetail.Dramount) = '0'", cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, )
									If datrs.Fields("Amount").Value.ToString <> "" Then
										billamount = Format((datrs.Fields("Amount").Value), "########0.00")
									Else
										billamount = "0.00"
									End If
									datrs.Close()
								Else
									If vcnt = 6 Then
										datrs.Open("Select Sum((Sampledetail.Quantity * Sampledetail.Rate) - Sampledetail.discount) As Amount From Sampledetail INNER JOIN (Sample INNER JOIN Party On Sample.Pcode = Party.Pcode) On Sample.Invno = Sampledetail.Invno Where Val(Party.Partydistrict) = '" & distname & "' And Format(Sample.Invdate,'MMM YY') = '" & monthname(noofmonth) & "'", cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, )

										If datrs.Fields("Amount").Value.ToString <> "" Then
											billamount = Format((datrs.Fields("Amount").Value), "########0.00")
										Else
											billamount = "0.00"
										End If
										datrs.Close()
									End If
								End If
							End If
						End If
					End If
				End If
				' The amount is written rounded to two decimals and then read back from the cell,
				' so every total is built from the displayed figures: 1234.567 is shown as
				' 1234.57, and 1234.57 is what gets added. Each value feeds the month total
				' (checkstatus), the district's subtotal slot and its grand-total slot. The cell
				' is (district row, month column tcol) in rows layout and (month row trow,
				' district column) in columns layout.
				If Val(cashamount) > 0 Then
					sdate.MSHFlexGrid1.set_TextMatrix(icol, tcol, Format(Val(billamount), "########0.00"))
					checkstatus = Val(checkstatus) + Val(sdate.MSHFlexGrid1.get_TextMatrix(icol, tcol))
					distrangequery(icol - 1) = Val(distrangequery(icol - 1)) + Val(sdate.MSHFlexGrid1.get_TextMatrix(icol, tcol))
					distrangetext(icol - 1) = Val(distrangetext(icol - 1)) + Val(sdate.MSHFlexGrid1.get_TextMatrix(icol, tcol))
				Else
					sdate.MSHFlexGrid1.set_TextMatrix(trow, icol, Format(Val(billamount), "########0.00"))
					checkstatus = Val(checkstatus) + Val(sdate.MSHFlexGrid1.get_TextMatrix(trow, icol))
					distrangequery(icol - 1) = Val(distrangequery(icol - 1)) + Val(sdate.MSHFlexGrid1.get_TextMatrix(trow, icol))
					distrangetext(icol - 1) = Val(distrangetext(icol - 1)) + Val(sdate.MSHFlexGrid1.get_TextMatrix(trow, icol))
				End If
			Next
			' The month total goes into this month's cell on the total line and is also added to
			' the last accumulator slot, so that slot gathers the overall total across months.
			If Val(cashamount) > 0 Then
				grandtotalcol = sdate.MSHFlexGrid1.Rows - 1
				sdate.MSHFlexGrid1.set_TextMatrix(grandtotalcol, tcol, Format(Val(checkstatus), "########0.00"))
				distrangequery(grandtotalcol - 1) = Val(distrangequery(grandtotalcol - 1)) + Val(sdate.MSHFlexGrid1.get_TextMatrix(grandtotalcol, tcol))
				distrangetext(grandtotalcol - 1) = Val(distrangetext(grandtotalcol - 1)) + Val(sdate.MSHFlexGrid1.get_TextMatrix(grandtotalcol, tcol))
			Else
				grandtotalcol = sdate.MSHFlexGrid1.get_cols() - 1
				sdate.MSHFlexGrid1.set_TextMatrix(trow, grandtotalcol, Format(Val(checkstatus), "########0.00"))
				distrangequery(grandtotalcol - 1) = Val(distrangequery(grandtotalcol - 1)) + Val(sdate.MSHFlexGrid1.get_TextMatrix(trow, grandtotalcol))
				distrangetext(grandtotalcol - 1) = Val(distrangetext(grandtotalcol - 1)) + Val(sdate.MSHFlexGrid1.get_TextMatrix(trow, grandtotalcol))
			End If
			monthstring = LCutting(monthname(noofmonth))
			subtotalrows = Val(subtotalrows) + 1
			' Subtotals are added every qty months when qty is above 1. Example: 6 months with qty
			' 3 give "1st Qtr" after the third month and "2nd Qtr" after the sixth. n1 numbers the
			' blocks, and blocks after the third are labelled n1 & "th Qtr".
			If Val(qty) > 1 Then
				If Val(subtotalrows) = Val(qty) Then
					If n1 = 1 Then
						sdash = "1st Qtr"
					End If
					If n1 = 2 Then
						sdash = "2nd Qtr"
					End If
					If n1 = 3 Then
						sdash = "3rd Qtr"
					End If
					If n1 > 3 Then
						sdash = n1 & "th Qtr"
					End If

					' The subtotal becomes an extra column in rows layout, or an extra row
					' followed by a blank spacer row in columns layout, filled from distrangequery
					' including its total slot.
					If (Val(cashamount) > 0) Then
						tcol = sdate.MSHFlexGrid1.get_cols()
						sdate.MSHFlexGrid1.set_cols(tcol + 1)
						sdate.MSHFlexGrid1.set_TextMatrix(0, tcol, sdash)
						sdate.MSHFlexGrid1.set_ColWidth(tcol, 1500)
						sdate.MSHFlexGrid1.set_ColAlignment(tcol, 7)
						sdate.MSHFlexGrid1.set_ColAlignmentFixed(tcol, 1)
						For icol = 1 To sdate.MSHFlexGrid1.Rows - 1
							sdate.MSHFlexGrid1.set_TextMatrix(icol, tcol, Format(Val(distrangequery(icol - 1)), "########0.00"))
						Next
						n1 = n1 + 1
						subtotalrows = 0
					Else
						trow = sdate.MSHFlexGrid1.Rows
						sdate.MSHFlexGrid1.Rows = trow + 1
						sdate.MSHFlexGrid1.set_TextMatrix(trow, 0, sdash)
						For icol = 1 To sdate.MSHFlexGrid1.get_cols() - 1
							sdate.MSHFlexGrid1.set_TextMatrix(trow, icol, Format(Val(distrangequery(icol - 1)), "########0.00"))
						Next
						n1 = n1 + 1
						subtotalrows = 0
						trow = sdate.MSHFlexGrid1.Rows
						sdate.MSHFlexGrid1.Rows = trow + 1
					End If
					' Clearing every subtotal slot, the total slot included, starts the next block
					' from zero; distrangetext is not cleared here because it carries the grand
					' total.
					For ii = LBound(distrangequery) To UBound(distrangequery)
						distrangequery(ii) = 0
					Next
				End If
			End If
		Next
		' A leftover block of two or more months gets its own subtotal after the loop; a single
		' leftover month gets none. Example: 8 months with qty 3 leave 2, shown as "3rd Qtr",
		' while 7 months leave 1, which is not subtotalled. With qty 0 or 1 no block closes inside
		' the loop, so a period of two or more months gets one "1st Qtr" line covering all of it.
		If Val(subtotalrows) > 1 Then
			If n1 = 1 Then
				sdash = "1st Qtr"
			End If
			If n1 = 2 Then
				sdash = "2nd Qtr"
			End If
			If n1 = 3 Then
				sdash = "3rd Qtr"
			End If
			If n1 > 3 Then
				sdash = n1 & "th Qtr"
			End If
			If Val(cashamount) > 0 Then
				tcol = sdate.MSHFlexGrid1.get_cols()
				sdate.MSHFlexGrid1.set_cols(tcol + 1)
				sdate.MSHFlexGrid1.set_TextMatrix(0, tcol, sdash)
				sdate.MSHFlexGrid1.set_ColWidth(tcol, 1500)
				sdate.MSHFlexGrid1.set_ColAlignment(tcol, 7)
				sdate.MSHFlexGrid1.set_ColAlignmentFixed(tcol, 1)
				For icol = 1 To sdate.MSHFlexGrid1.Rows - 1
					sdate.MSHFlexGrid1.set_TextMatrix(icol, tcol, Format(Val(distrangequery(icol - 1)), "########0.00"))
				Next

			Else

				trow = sdate.MSHFlexGrid1.Rows

				sdate.MSHFlexGrid1.Rows = trow + 1
				sdate.MSHFlexGrid1.set_TextMatrix(trow, 0, sdash)
				For icol = 1 To sdate.MSHFlexGrid1.get_cols() - 1

					sdate.MSHFlexGrid1.set_TextMatrix(trow, icol, Format(Val(distrangequery(icol - 1)), "########0.00"))
				Next
				trow = sdate.MSHFlexGrid1.Rows
				sdate.MSHFlexGrid1.Rows = trow + 1
			End If
		End If
		' The final Total column or GRAND TOTAL row, taken from distrangetext, is added only when
		' more than one month was processed; with one month it would equal that month's figures.
		If Val(cnt1) > 1 Then
			If Val(cashamount) > 0 Then
				tcol = sdate.MSHFlexGrid1.get_cols()
				sdate.MSHFlexGrid1.set_cols(tcol + 1)
				sdate.MSHFlexGrid1.set_TextMatrix(0, tcol, "Total")

				sdate.MSHFlexGrid1.set_ColWidth(tcol, 1500)

				sdate.MSHFlexGrid1.set_ColAlignment(tcol, 7)

				sdate.MSHFlexGrid1.set_ColAlignmentFixed(tcol, 1)
				For icol = 1 To sdate.MSHFlexGrid1.Rows - 1

					sdate.MSHFlexGrid1.set_TextMatrix(icol, tcol, Format(Val(distrangetext(icol - 1)), "########0.00"))
				Next
			Else
				trow = sdate.MSHFlexGrid1.Rows
				sdate.MSHFlexGrid1.Rows = trow + 1
				sdate.MSHFlexGrid1.set_TextMatrix(trow, 0, "GRAND TOTAL")

				For icol = 1 To sdate.MSHFlexGrid1.get_cols() - 1
					sdate.MSHFlexGrid1.set_TextMatrix(trow, icol, Format(Val(distrangetext(icol - 1)), "########0.00"))
				Next
			End If
		End If

		' A blank row is appended. In rows layout, RowPosition then moves the GRAND TOTAL row,
		' which was the last row before this append, below the blank one, leaving a gap under the
		' district rows, and one more blank row follows.
		trow = sdate.MSHFlexGrid1.Rows
		sdate.MSHFlexGrid1.Rows = trow + 1
		If Val(cashamount) > 0 Then
			sdate.MSHFlexGrid1.RowPosition(trow - 1) = trow
			trow = sdate.MSHFlexGrid1.Rows
			sdate.MSHFlexGrid1.Rows = trow + 1
		End If

		' FixedRows and FixedCols of 1 need at least one non-fixed row, so a grid with only its
		' header row gets one extra row first.
		If sdate.MSHFlexGrid1.Rows > 1 Then
			sdate.MSHFlexGrid1.FixedRows = 1
			sdate.MSHFlexGrid1.FixedCols = 1
		Else
			sdate.MSHFlexGrid1.Rows = sdate.MSHFlexGrid1.Rows + 1
			sdate.MSHFlexGrid1.FixedRows = 1
			sdate.MSHFlexGrid1.FixedCols = 1
		End If
		' The caption shows the report title and the chosen dates as dd/MM/yy, even though the
		' figures cover whole months.
		sdate.Label3.Text = rptname & " From " & Format((cdt1), "dd/MM/yy") & " To " & Format((cdt2), "dd/MM/yy")
		sdate.Text = rptname
		sdate.Show()
		' The user log records the form title, the first 200 characters of the caption at most,
		' and the operator name.
		WriteUserlog(sdate.Text, Mid(sdate.Label3.Text, 1, 200), constring, LoginOperator)
		sdate = Nothing
		cnn.Close()
	End Sub

End Class
