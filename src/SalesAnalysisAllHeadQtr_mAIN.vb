' Collects a report date range, asks which invoice types to include, records the choices on a
' display stack, then runs the all-headquarters sales analysis. The dates come from the caller,
' from the company financial year, or from the date dialog, and they are kept in the class-level
' cdt1 and cdt2. On Error Resume Next means any failing step is skipped silently, and the function
' carries on.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4

	Function SalesAnalysisAllHeadQtr_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		'UPGRADE_ISSUE: Control MSHFlexGrid1.Rows has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="FF1B146E-3EF8-4D3C-ABA1-0A520133CAA7"'
		On Error Resume Next
        Dim n As New clsPmsErrorLog
		Dim db As New ADODB.Connection
		db.Open(constring)
		myform.MSHFlexGrid1.Rows = 0
		myform.MSHFlexGrid1.set_Cols(0)
		'UPGRADE_ISSUE: Control Label3.Text has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="FF1B146E-3EF8-4D3C-ABA1-0A520133CAA7"'
		myform.Label3.Text = ""
		'UPGRADE_ISSUE: Control Text has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="FF1B146E-3EF8-4D3C-ABA1-0A520133CAA7"'
		myform.Text = ""
		
		cdt1 = cddt1
		cdt2 = cddt2
		If UseReportDateUniv = False Then
			Dim rs As New ADODB.Recordset
			Dim MRS As String
			Dim yearStart As Date
			MRS = "SELECT yearfrom, yearto,prefix From company"
			rs.Open(MRS, db, CursorTypeEnum.adOpenStatic)
            ' A date equal to midnight is the unset Date value, so in that case the company's
            ' yearfrom and yearto are used instead.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then

                cdt1 = CDate(rs.Fields.Item("yearfrom").Value)
				cdt1.AddDays(-1)
				cdt2 = CDate(rs.Fields.Item("yearto").Value)
				cdt1.AddDays(+1)

                yearStart = CDate(rs.Fields.Item("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
			End If
			rs.Close()
			' In this branch the date dialog always opens, and a return of 5 cancels the report
			' after the connection is closed.
			If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then db.Close() : Exit Function
		Else
            ' When report dates are preferred, the dialog opens only if either date is unset.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then db.Close() : Exit Function

            End If
		End If
        Dim prdt1, prdt2 As String
		' Month-first strings are used for the report call and for the stack entry.
		prdt1 = Format(cdt1, "MM/dd/yyyy")
		prdt2 = Format(cdt2, "MM/dd/yyyy")
		
        cddt1 = cdt1 : cddt2 = cdt2
		
        If IsDate(cdt1) = False Then db.Close() : Exit Function
        If IsDate(cdt2) = False Then db.Close() : Exit Function


        Dim adocommand As String
		Dim source As String
		Dim field As String
		Dim need As String
        ' Opens the party-selection form, captioned "Select Invoice Type Report", so the user can
        ' pick invoice types.
        source = "|SL|SALE, TRANSEROUT"
        need = "1"
        field = "SELECT TYPE"
        adocommand = "3000"
        SK_ModCusparty.Sk_LoadCusparty(source, 1, field, adocommand, need, 1, db, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Report", "", "", False)

        ' The reject checkbox cancels the whole report.
        If SK_FrmCusparty.cbCheckReject.Checked Then db.Close() : Exit Function
        Dim Updated As Integer
        ' Column 1 of rows 1 and 2 holds the two type flags, and And binds before Or. Both set or
        ' both clear gives 3, row 1 alone (1,0) gives 1, and row 2 alone gives 2. Any other values
        ' leave Updated at 0.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
            Updated = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            Updated = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            Updated = 2
        End If
        db.Close()
        'UPGRADE_ISSUE: Unable to unload a control on another form. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="C103D2A4-7030-4B56-9849-2EA9FD9DEAD1"'
        SK_FrmCusparty.Close()

        ' State 1 is adStateOpen, so this only closes a connection that is still open.
        If db.State = 1 Then
            db.Close()
        End If
		
		' Pushes an entry whose column 0 holds the caption tagged "|PMS|5". Columns 1 to 7 hold
		' exactly the arguments passed to SalesAnalysisAllHeadQtr below.
		DispStack = DispStack + 1
		DispRecord(DispStack, 0) = "Sales Analysis For All HQtr|PMS|" & 5
		DispRecord(DispStack, 1) = (myform)
		DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = prdt1
        DispRecord(DispStack, 4) = prdt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(Updated)

        SalesAnalysisAllHeadQtr(myform, constring, prdt1, prdt2, cdt1, cdt2, Updated, LoginOperator, RptMenuPath, RptLegend, letterformat)

		' DispStack and DispRecord are ByVal, so the caller must read the updated stack from keys
		' "1" and "2" of this dictionary.
		retval11 = New System.Collections.Specialized.ListDictionary
		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)
		SalesAnalysisAllHeadQtr_mAIN = retval11

	End Function

End Class
