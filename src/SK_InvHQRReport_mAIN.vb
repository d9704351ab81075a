' Opens a database connection, settles the report date range, shows a selection dialog for invoice
' type, headquarters and layout, and turns the ticked choices into arguments for SK_InvHQRReport.
' Without UseReportDateUniv, the company table's year bounds fill in missing dates and the date
' dialog always runs; with it, the dialog runs only when a date is missing. After the dialog
' closes, its three grids are read and the choices are recorded in DispRecord at row DispStack+1.
' The report then runs, and DispStack and DispRecord come back in a ListDictionary under keys "1"
' and "2".
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Collections.Specialized
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsMGTReportNet4
	
	Public Function SK_InvHQRReport_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		' With On Error Resume Next, a failing query or grid read does not stop the method; it
		' goes on with whatever values were left unset.
		On Error Resume Next
		
		Dim mydb As New clsPmsErrorLog
		Dim mydb1 As New ADODB.Connection
		mydb1.Open(constring)
		
		' Clears the target form's grid, label and caption before the report fills them.
		myform.MSHFlexGrid1.Rows = 0
		myform.MSHFlexGrid1.set_Cols(0)
		myform.Label3.Text = ""
		myform.Text = ""
		cdt1 = cddt1
		cdt2 = cddt2
		
		If Not UseReportDateUniv Then
			Dim rs As New ADODB.Recordset
			Dim s As String
			s = "SELECT yearfrom, yearto,prefix From company"
			rs.Open(s, mydb1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
			' A date equal to midnight of the default day counts as missing, so a default Date
			' argument falls back to the company's yearfrom and yearto.
			If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
				cdt1 = CDate(rs.Fields("yearfrom").Value)
				cdt1.AddDays(-1)
				cdt2 = CDate(rs.Fields("yearto").Value)
				cdt1.AddDays(1)
				Dim myYearFrom As Date
				myYearFrom = CDate(rs.Fields("yearfrom").Value)
				cdt1.AddDays(-1)
				
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			rs.Close()
			
			' A result of 5 from the date dialog closes the connection and leaves without running
			' the report, so the function returns Nothing.
			If Sk_CallDateDialog(constring, 0) = 5 Then
				mydb1.Close()
				Exit Function
			End If
			
		Else
			If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
				If Sk_CallDateDialog(constring, 0) = 5 Then
					mydb1.Close()
					Exit Function
				End If
			End If
			
		End If
		
		Dim datefrom, dateto As String
		' Month-first strings for the report; cdt1 and cdt2 keep the Date values.
		datefrom = Format(cdt1, "MM/dd/yyyy")
		dateto = Format(cdt2, "MM/dd/yyyy")
		
		
		cddt1 = cdt1
		cddt2 = cdt2
		Dim myselect, TargetGroup, Target, myfield, mygroup, sObject, jointype As String
		' The text after "|SL|" gives the rows of the first and third choice lists; the district
		' query fills the second list with name and number columns.
		myselect = "|SL|SALE, TRANSFEROUT"
		sObject = "select district.districtname,district.districtno from district order by district.districtname"
		Target = "SELECT TYPE"
		myfield = "HQtr NAME, HQtr NO"
		jointype = "1"
		TargetGroup = "1,1"
		mygroup = "3000"
		Dim myfield_width As String
		myfield_width = "5000,1000"
		Dim myTitle As String
		myTitle = "Select Invoice Type / HQtr Wise Report"
		
		SK_LoadCusparty(myselect, 1, Target, mygroup, jointype, 1, mydb1, 0, "", "", sObject, 0, myfield, myfield_width, TargetGroup, 1, mydb1, "|SL|HQtr WISE,COMBINED", 1, Target, mygroup, jointype, 2, mydb1, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, myTitle, "", "", False)
		
		Dim Grid1Row, Grid2Row As Integer
		Dim GridRow As Object
		Dim myReportGroup As String
		Dim GridArr() As Object
		Dim GridArr1() As Object
		' A ticked reject box on the dialog ends the method before anything is read.
		If (SK_FrmCusparty.cbCheckReject.Checked) = True Then
			mydb1.Close()
			Exit Function
		End If
		Grid2Row = SK_FrmCusparty.MSHFlexGrid2.Rows
		ReDim GridArr(Grid2Row)
		ReDim GridArr1(Grid2Row)
		
		' Column 1 holds 1 for a ticked row: both types ticked or neither gives 3, only SALE gives
		' 1, only TRANSFEROUT gives 2.
		If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
			Grid1Row = 3
		Else
			If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
				Grid1Row = 1
			Else
				If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
					Grid1Row = 2
				End If
			End If
		End If
		Dim selectedvalues As Integer = 0
		' A grid with only its header row has no headquarters to choose from.
		If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
			mydb1.Close()
			Exit Function
		Else
			' Both arrays are indexed by grid row, so unticked rows leave Nothing gaps; column-3
			' values x and y of two ticked rows give myReportGroup "x,y".
			For GridRow = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
				If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(GridRow, 1) = 1 Then
					GridArr(GridRow) = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(GridRow, 3)
					GridArr1(GridRow) = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(GridRow, 2)
					If myReportGroup = "" Then
						myReportGroup = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(GridRow, 3)
					Else
						myReportGroup = myReportGroup & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(GridRow, 3)
					End If
					Grid2Row = Grid2Row + 1
					selectedvalues = selectedvalues + 1
					
				End If
			Next 
		End If
		
		' With nothing ticked, every headquarters row is taken.
		If selectedvalues = 0 Then
			For GridRow = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
				GridArr(GridRow) = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(GridRow, 3)
				GridArr1(GridRow) = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(GridRow, 2)
				If myReportGroup = "" Then
					myReportGroup = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(GridRow, 3)
				Else
					myReportGroup = myReportGroup & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(GridRow, 3)
				End If
				Grid2Row = Grid2Row + 1
				
			Next
		End If
		Dim Grid3Row As String
		' If neither layout row is ticked, Grid3Row stays empty.
		If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
			Grid3Row = "HQtr Wise"
		Else
			If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
				Grid3Row = "Combined"
			End If
			
		End If
		
		If myReportGroup = "" Then
			mydb1.Close()
			Exit Function
		End If
		
		mydb1.Close()
		' The new row stores the title, form, connection string, dates and selections, enough to
		' run the same report again.
		DispStack = DispStack + 1
		DispRecord(DispStack, 0) = "Monthly Past Budget Analysis Of HQtr" & "|PMS|" & 5
		DispRecord(DispStack, 1) = myform
		
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = datefrom
		DispRecord(DispStack, 4) = dateto
		DispRecord(DispStack, 5) = CStr(cdt1)
		DispRecord(DispStack, 6) = CStr(cdt2)
		DispRecord(DispStack, 7) = CStr(Grid1Row)
		DispRecord(DispStack, 8) = myReportGroup
		DispRecord(DispStack, 9) = Grid3Row
		DispRecord(DispStack, 10) = GridArr
		DispRecord(DispStack, 11) = GridArr1
		
		SK_InvHQRReport(myform, constring, datefrom, dateto, cdt1, cdt2, Grid1Row, myReportGroup, Grid3Row, GridArr, GridArr1, LoginOperator, RptMenuPath, RptLegend, 0)
		
		retval11 = New System.Collections.Specialized.ListDictionary
		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)
		Return retval11
		
	End Function
	
End Class
