' Collects the period and selection options for two comparison sales reports, runs the matching
' report routine, and records how to run it again. Each entry method opens an ADODB connection and
' settles the period from its arguments, the company year row or a date dialog. It then fills the
' SK_FrmCusparty selection form through Sk_LoadCusparty and reads that form's grids. The chosen
' districts or areas become a comma list and the type choices become a numeric code. All
' parameters go into a new DispRecord row before the report is called, and the updated DispStack
' and DispRecord come back in a ListDictionary under keys "1" and "2".
Imports ADODB
Imports System.Collections.Specialized
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsMGTReportNet4


	''' <summary>
	''' Entry point for the party comparison by head quarter report. Every early exit returns
	''' Nothing; the exits are a date dialog result of 5, a rejected selection form, a district grid
	''' holding only its header, and an empty district list. Under On Error Resume Next, a failing
	''' statement is skipped and execution carries on with the next one.
	''' </summary>
	Public Function PartyProdCompReport_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		On Error Resume Next
		Dim llllx As New clsPmsErrorLog
		Dim cn As New ADODB.Connection
		Dim rs As ADODB.Recordset
		Dim SQLString, CompanyName As String
		Dim PartyDetailsQueryString As String
		Dim fromdt, todt As Object
		Dim districtstring, prefix, prefname As String
		Dim ReportTypeCode As Integer
		Dim ReportType, reporttypedefaultstring, voucherleads As String
		Dim Districts As String
		ADOStrcnn = constring
		cn.Open(constring)
		Districts = ""
		' cdt1 and cdt2 are not locals, so the working period lives outside this method; cddt1 and
		' cddt2 only seed it.
		cdt1 = cddt1
		cdt2 = cddt2
		Dim startyr As Date
		If UseReportDateUniv = False Then
			rs = New ADODB.Recordset
			SQLString = "SELECT yearfrom, yearto,prefix From company"
			rs.Open(SQLString, cn, CursorTypeEnum.adOpenStatic)
			' The time-only value 12:00:00 AM is also what an unset Date holds, so it counts as
			' missing. When either end is missing, both ends are replaced by the year bounds from
			' the first company row.
			If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
				cdt1 = rs.Fields("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = rs.Fields("yearto").Value
				cdt1.AddDays(1)
				startyr = rs.Fields("yearfrom").Value
				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			rs.Close()
			' In this branch the date dialog is shown whatever the dates were. A result of 5
			' closes the connection and ends the method.
			If Sk_CallDateDialog(constring, 0) = 5 Then
				cn.Close()
				Exit Function
			End If
		Else
			' When report dates are shared, the dialog appears only if an end is missing.
			If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
				If Sk_CallDateDialog(constring, 0) = 5 Then
					cn.Close()
					Exit Function
				End If
			End If
		End If
		' Month-first text forms of the period, stored beside the Date values in the DispRecord
		' row and passed to the report.
		fromdt = Format(cdt1, "MM/dd/yyyy")
		todt = Format(cdt2, "MM/dd/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2
		If IsDate(cdt1) = False Then
			Exit Function
		End If
		If IsDate(cdt2) = False Then
			Exit Function
		End If
		CompanyName = "|SL|SALE, TRANSEROUT"
		districtstring = "select district.districtname,district.districtno from district order by district.districtname"
		PartyDetailsQueryString = "SELECT TYPE"
		prefix = "SELECT HQTR NAME, HQTR NO"
		prefname = "1"
		reporttypedefaultstring = "1,1"
		ReportType = "3000"
		voucherleads = "5000,1000"
		' Loads the selection form with sale voucher types and the district list from
		' districtstring. The grids read below hold the user's choices only after this call
		' returns.
		Sk_LoadCusparty(CompanyName, 1, PartyDetailsQueryString, ReportType, prefname, 1, cn, 0, "% LESS FOR SALE FIGURE", "INCLUDING FREE QUANTITY OR NOT", districtstring, 0, prefix, voucherleads, reporttypedefaultstring, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			cn.Close()
			Exit Function
		End If
		' Rows 1 and 2 of the first grid are the two type flags. Both set or both clear gives code
		' 3. Row 1 alone gives 1, and row 2 alone gives 2; for example, flags 0 and 1 give code 2.
		If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
			ReportTypeCode = 3
		Else
			If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
				ReportTypeCode = 1
			Else
				If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
					ReportTypeCode = 2
				End If
			End If
		End If
		Dim i As Integer
		Dim covercnt, excludecnt As Integer
		Dim chkletter1 As String
		Dim lblhqtr As String
		excludecnt = 0
		' A grid with just its header row offers no districts to report on.
		If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then cn.Close() : Exit Function
		' Builds the list from column 3 of every row ticked in column 1. For example, rows coded
		' 4, 7 and 9 with only 7 and 9 ticked give "7,9".
		For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
			If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
				If Districts = "" Then
					Districts = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
				Else
					Districts = Districts & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
				End If
				covercnt = covercnt + 1
				excludecnt = excludecnt + 1
			End If
		Next
		' With nothing ticked, every district is taken, so the same rows give "4,7,9".
		If excludecnt = 0 Then
			For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
				If Districts = "" Then
					Districts = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
				Else
					Districts = Districts & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
				End If
				covercnt = covercnt + 1
			Next
		End If
		' Val keeps only the leading number, so "12abc" becomes 12 and is then held as the text
		' "12".
		lblhqtr = Val(SK_FrmCusparty.Text1.Text)

		If SK_FrmCusparty.Check1.Checked = True Then
			chkletter1 = 1
		Else
			chkletter1 = 0
		End If
		' The list is still empty only when every picked code in column 3 is blank.
		If Districts = "" Then
			cn.Close()
			Exit Function
		End If
		cn.Close()
		' The selection form is closed only after all of its values have been read.
		Call SK_FrmCusparty.Close()
		If cn.State = 1 Then
			cn.Close()
		End If
		' DispStack is passed by value, so the caller sees the new depth only through key "1" of
		' the result. The array writes below land in the caller's DispRecord directly.
		DispStack = DispStack + 1
		' Column 0 holds the report title tagged with "|PMS|5". Columns 1 to 10 hold the exact
		' arguments handed to PartyProdCompReport, in order.
		DispRecord(DispStack, 0) = "Sales Report By Party Comparison From Head Qtr." & "|PMS|" & 5
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = CStr(fromdt)
		DispRecord(DispStack, 4) = CStr(todt)
		DispRecord(DispStack, 5) = CStr(cdt1)
		DispRecord(DispStack, 6) = CStr(cdt2)
		DispRecord(DispStack, 7) = CStr(ReportTypeCode)
		DispRecord(DispStack, 8) = Districts
		DispRecord(DispStack, 9) = lblhqtr
		DispRecord(DispStack, 10) = chkletter1
		Call PartyProdCompReport(myform, constring, fromdt, todt, cdt1, cdt2, ReportTypeCode, Districts, lblhqtr, chkletter1, LoginOperator, RptMenuPath, RptLegend, letterformat)
		retval11 = New System.Collections.Specialized.ListDictionary
		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)
		Return retval11
	End Function
	''' <summary>
	''' Entry point for the head quarter comparison by area report. It follows the same flow as the
	''' method above, with a third option grid and an area list. It also returns Nothing on each
	''' early exit.
	''' </summary>
	Public Function DistrictProdCompReport_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		On Error Resume Next
		Dim llllx As New clsPmsErrorLog
		Dim cn As New ADODB.Connection
		Dim rs As ADODB.Recordset
		Dim SQLString, CompanyName As String
		Dim AreaQuery As String
		Dim ReportTypeQueryString As String
		Dim ExtrafldQry, defaultstring, reporttypedefaultstring, reporttypeQuery, voucherleads, chkfreeqty, pr As String
		Dim fromdt, todt As String
		Dim ReportTypeCode As Integer
		Dim Areas As String
		Dim startyr As Date
		cn.Open(constring)
		' Clears the target form's grid, label and caption through late binding before any
		' selection is made.
		myform.MSHFlexGrid1.Rows = 0
		myform.MSHFlexGrid1.set_Cols(0)
		myform.Label3.Text = ""
		myform.Text = ""
		Areas = ""
		cdt1 = cddt1
		cdt2 = cddt2
		If UseReportDateUniv = False Then
			rs = New ADODB.Recordset
			SQLString = "SELECT yearfrom, yearto,prefix From company"
			rs.Open(SQLString, cn, CursorTypeEnum.adOpenStatic)
			If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
				cdt1 = rs.Fields("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = rs.Fields("yearto").Value
				cdt1.AddDays(1)
				startyr = rs.Fields("yearfrom").Value
				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			rs.Close()
			If Sk_CallDateDialog(constring, 0) = 5 Then
				cn.Close()
				Exit Function
			End If
		Else
			If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
				If Sk_CallDateDialog(constring, 0) = 5 Then
					cn.Close()
					Exit Function
				End If
			End If
		End If
		fromdt = Format(cdt1, "MM/dd/yyyy")
		todt = Format(cdt2, "MM/dd/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2
		If IsDate(cdt1) = False Then
			Exit Function
		End If
		If IsDate(cdt2) = False Then
			Exit Function
		End If
		CompanyName = "|SL|SALE, TRANSEROUT"
		AreaQuery = "select area.areaname,area.areano from area order by areaname"
		ReportTypeQueryString = "SELECT TYPE"
		ExtrafldQry = "AREA, AREA NO"
		defaultstring = "1"
		reporttypedefaultstring = "1,1"
		reporttypeQuery = "3000"
		voucherleads = "5000,1000"
		chkfreeqty = "INCLUDE FREE QTY,|SL|SHOW AMOUNT COL, LESS CREDIT NOTE"
		pr = "Select Invoice Type / Area Wise Report"
		' In this load the form gets the area list, the free quantity, amount column and credit
		' note choices as extra options, and a second type list.
		Sk_LoadCusparty(CompanyName, 1, ReportTypeQueryString, reporttypeQuery, defaultstring, 1, cn, 0, "% LESS FOR SALE FIGURE", "", AreaQuery, 0, ExtrafldQry, voucherleads, reporttypedefaultstring, 1, cn, chkfreeqty, 1, "SELECT TYPE", "3000", "1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, pr, "", "", False)
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			cn.Close()
			Exit Function
		End If
		If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
			ReportTypeCode = 3
		Else
			If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
				ReportTypeCode = 1
			Else
				If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
					ReportTypeCode = 2
				End If
			End If
		End If
		Dim i
		Dim lblhqtr As Integer
		Dim covercnt, excludecnt As Integer
		Dim letterformat1 As Integer
		Dim chkpacktrans As String
		Dim itemclosebal As Integer
		excludecnt = 0
		If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then cn.Close() : Exit Function
		For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
			If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
				If Areas = "" Then
					Areas = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
				Else
					Areas = Areas & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
				End If
				covercnt = covercnt + 1
				excludecnt = excludecnt + 1
			End If
		Next
		If excludecnt = 0 Then
			For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
				If Areas = "" Then
					Areas = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
				Else
					Areas = Areas & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
				End If
				covercnt = covercnt + 1
			Next
		End If
		If Areas = "" Then
			cn.Close()
			Exit Function
		End If
		letterformat1 = 0
		itemclosebal = 0

		' Row 1 of the third grid sets chkpacktrans to "1" or "0".
		If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
			chkpacktrans = 1
		Else
			chkpacktrans = 0
		End If

		' Row 2 is inverted: ticked gives letterformat1 0, and unticked gives 1.
		If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
			letterformat1 = 0
		Else
			letterformat1 = 1
		End If

		' Row 3 ticked sets itemclosebal to 1; otherwise it stays 0.
		If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
			itemclosebal = 1
		End If

		lblhqtr = Val(SK_FrmCusparty.Text1.Text)
		cn.Close()
		DispStack = DispStack + 1
		' The column order differs from the party report: Areas sits at 7 and the type code at 8.
		' Columns 9 to 12 carry the three option flags and the head quarter number.
		DispRecord(DispStack, 0) = "Sales Report By Head Qtr Comparison From Area" & "|PMS|" & 5
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = fromdt
		DispRecord(DispStack, 4) = todt
		DispRecord(DispStack, 5) = CStr(cdt1)
		DispRecord(DispStack, 6) = CStr(cdt2)
		DispRecord(DispStack, 7) = Areas
		DispRecord(DispStack, 8) = CStr(ReportTypeCode)
		DispRecord(DispStack, 9) = chkpacktrans
		DispRecord(DispStack, 10) = CStr(letterformat1)
		DispRecord(DispStack, 11) = CStr(itemclosebal)
		DispRecord(DispStack, 12) = CStr(lblhqtr)
		' The Date values cdt1 and cdt2 go to the report alongside their text forms. The outer
		' letterformat is passed separately from the grid-derived letterformat1.
		Call DistrictProdCompReport(myform, constring, fromdt, todt, cdt1, cdt2, ReportTypeCode, Areas, chkpacktrans, letterformat1, itemclosebal, lblhqtr, LoginOperator, RptMenuPath, RptLegend, letterformat)
		retval11 = New System.Collections.Specialized.ListDictionary
		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)
		Return retval11
	End Function
End Class
