' Prepares and launches the MSR, ASM and RSM overall analysis by DSM. It settles the reporting
' date range and shows a selection form for sale type, DSM and calculation basis. It then turns
' the ticked choices into plain parameters and hands them to SalesAnalysisRsm. Before the report
' runs, the same parameters are stored as a new row of DispRecord so the run can be repeated
' later. The stack counter and record come back in a ListDictionary under keys "1" and "2", and
' every early exit closes the ADODB connection first.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsMGTReportNet4
	Function SalesAnalysisRsm_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		' A failing statement is skipped and execution goes on, so a missing company or parameter
		' row leaves the affected values as they were instead of stopping the report.
		On Error Resume Next
		
		Dim EL As New clsPmsErrorLog
		Dim cn As New ADODB.Connection
		Dim rsu As ADODB.Recordset
		Dim dt1str As String
		Dim dt2str As String
		Dim i As Object
		Dim saletypetag As Integer
		Dim splax As String
		Dim sondispquery As String
		Dim validrows As Integer
		Dim PercentLess As Integer
		Dim NoOfSaletypeConsidered As Integer
		Dim rowtemp As Integer
		Dim sqltext As String
		Dim FirstDateOfMonth As Date
		
		cn.Open(constring)
		
		' The output form is cleared before any exit point, so abandoning the report leaves a
		' blank grid, label and caption rather than stale results.
		myform.MSHFlexGrid1.Rows = 0
		myform.MSHFlexGrid1.set_Cols(0)
		myform.Label3.Text = ""
		myform.Text = ""
		
		cdt1 = cddt1
		cdt2 = cddt2
		
		
		'validating date
		If UseReportDateUniv = False Then
			
			rsu = New ADODB.Recordset
			
			sqltext = "SELECT yearfrom, yearto,prefix From company"
			rsu.Open(sqltext, cn, ADODB.CursorTypeEnum.adOpenStatic,  , -1)
			
			' A date still equal to the default midnight value counts as unset. In that case both
			' dates are replaced by the company's yearfrom and yearto; otherwise the passed dates
			' are kept.
			If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
				
				'UPGRADE_WARNING: Couldn't resolve default property of object rsu().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				cdt1 = CDate(rsu.Fields("yearfrom").Value)
				cdt1.AddDays(- 1)
				
				'UPGRADE_WARNING: Couldn't resolve default property of object rsu().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				cdt2 = CDate(rsu.Fields("yearto").Value)
				cdt1.AddDays(1)
				
				
				FirstDateOfMonth = CDate(rsu.Fields("yearfrom").Value)
				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			rsu.Close()
			
			' The date dialog is shown even when dates were filled in. A result of 5 abandons the
			' report with no output.
			If Sk_CallDateDialog(constring, 0) = 5 Then
				cn.Close()
				Exit Function
			End If
		Else
			' When the universal report date is in use, the dialog appears only if either date is
			' unset.
			If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
				If Sk_CallDateDialog(constring, 0) = 5 Then
					cn.Close()
					Exit Function
				End If
			End If
		End If
		'end of validating date
		
		
		dt1str = Format(cdt1, "MM/dd/yyyy")
		' The month-first strings go to the report alongside the Date values and are also stored
		' in DispRecord.
		dt2str = Format(cdt2, "MM/dd/yyyy")
		
		cddt1 = cdt1
		cddt2 = cdt2
		
		
		'Calling all the Users defined report functions in the SK_modCusParty.
		'to load all the commercial info in the Popucurrforms.
		
		'the calling from here is static fo parties, rest indirect.
		
		''CRITERIA SELECTION CRITERIA SELECTION**********************************************************************************************************************************
		Dim curr_form As String
		''***************************************************************************************************************************************************************************
		curr_form = "|SL|SALE,TRANSFEROUT"
		
		rsu = New ADODB.Recordset
		sqltext = "select reportlessdis from parameter"
		
		rsu.Open(sqltext, cn, ADODB.CursorTypeEnum.adOpenStatic,  , -1)
		
		' The percentage box is prefilled from the parameter table before the selection form
		' opens, so the user starts from that value.
		Sk_FrmCusparty.Text1.Text = Format(rsu.Fields("reportlessdis").Value, "########0.00#")
		
		Call Sk_LoadCusparty(curr_form, 1, "SELECT SALE TYPE", "3000", "1", 1, cn, 0, "% Less For Sales Figure", "", "SELECT dsmname,dsmno from dsm ORDER BY dsmname", 0, "DSM NAME,NO.", "3000,1000", "1", 1, cn, "|SL|ON GROSS,ON SALE,ON SALE-DIS", 1, "SELECT TYPE", "3000", "1", 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type / DSM Wise Report", "", "", False)
		
		' Ticking reject on the selection form ends the report here.
		If Sk_FrmCusparty.cbCheckReject.Checked Then cn.Close() : Exit Function
		
		' Ticking both sale type rows, or neither, gives 3. Ticking only row 1 gives 1, and only
		' row 2 gives 2.
		If Sk_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And Sk_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or Sk_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And Sk_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
			saletypetag = 3
		ElseIf Sk_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then 
			saletypetag = 1
		ElseIf Sk_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then 
			saletypetag = 2
		End If
		
		rowtemp = 0
		' A grid with only its header row has nothing to choose, so the report stops.
		If Sk_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
			cn.Close()
			Exit Function
		End If
		'UPGRADE_WARNING: Couldn't resolve default property of object i. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		For i = 1 To Sk_FrmCusparty.MSHFlexGrid2.Rows - 1
			' Column 3 of each ticked row is joined with commas. For example, ticked rows holding
			' 4 and 9 give "4,9".
			If Sk_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
				If splax = "" Then 
					splax = Sk_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
				Else
					splax = splax & "," & Sk_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
				End If
				validrows = validrows + 1
				rowtemp = rowtemp + 1
			End If
		Next i
		
		' If no row is ticked, every row's value is used, so an empty choice means all.
		If rowtemp = 0 Then
			For i = 1 To Sk_FrmCusparty.MSHFlexGrid2.Rows - 1
				If splax = "" Then 
					splax = Sk_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
				Else
					splax = splax & "," & Sk_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
				End If
				validrows = validrows + 1
			Next i
		End If
		
		sondispquery = 0 
		
		' The first ticked row of the third grid decides the value 1, 2 or 3; if none is ticked it
		' stays 0.
		If Sk_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
			sondispquery = 1
		ElseIf Sk_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then 
			sondispquery = 2
		ElseIf Sk_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then 
			sondispquery = 3
		End If
		
		' The text is read as a decimal and stored in an Integer, so "12.75" becomes 13.
		PercentLess = Val(Sk_FrmCusparty.Text1.Text)
		NoOfSaletypeConsidered = 1
		NoOfSaletypeConsidered = PercentLess
		
		cn.Close()
		
		''' manipulating(storing) the chosen prints for further use
		DispStack = DispStack + 1
		' Columns 0 to 10 of the new stack row hold the title tag, form, connection string, both
		' date strings, both dates, sale type tag, joined codes, calculation choice and
		' percentage.
		DispRecord(DispStack, 0) = "MSR, ASM & RSM Wise Overall Analysis By DSM" & "|" & "PMS" & "|" & CStr(5)
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = dt1str
		DispRecord(DispStack, 4) = dt2str
		DispRecord(DispStack, 5) = CStr(cdt1)
		DispRecord(DispStack, 6) = CStr(cdt2)
		DispRecord(DispStack, 7) = CStr(saletypetag)
		DispRecord(DispStack, 8) = splax
		DispRecord(DispStack, 9) = sondispquery
		DispRecord(DispStack, 10) = CStr(NoOfSaletypeConsidered)
		
		Call SalesAnalysisRsm(myform, constring, dt1str, dt2str, cdt1, cdt2, saletypetag, splax, sondispquery, NoOfSaletypeConsidered, LoginOperator, RptMenuPath, RptLegend, 0)
		' The caller gets the incremented stack count and the record back through this dictionary.
		retval11 = New System.Collections.Specialized.ListDictionary
		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)
		Return retval11
	End Function
End Class
