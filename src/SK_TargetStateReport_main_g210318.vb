' Builds the inputs for a state-wise target report and hands them to the report routine. It
' settles a date range in the class-level fields cdt1 and cdt2, either from the company table's
' yearfrom and yearto or from the caller, and may open a date dialog. It then shows the distinct
' states that have target entries in that range in the SK_FrmCusparty selection grid and joins the
' chosen grid values into a comma list. Finally it pushes the parameters onto the caller's
' DispRecord stack and calls SK_TargetStateReport_g210318.
Option Strict Off
Option Explicit On

Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsMGTReportNet4
    
    Public Sub SK_TargetStateReport_main_g210318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByRef DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
'UPGRADE_WARNING: Entire body of SK_TargetStateReport_main_g210318 is wrapped in On Error Resume Next. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="E9E157F7-EF0E-4A34-A90B-2A787AE8AB95"'
On Error Resume Next
        Dim i As Object
        Dim cnt, cntparty As Integer
        Dim cityno As String
        Dim adocn As New ADODB.Connection
        Dim query As String
		Dim cdt As Date
		Dim psDate1, psDate2 As String
		Dim fieldlist, fieldtitle, fieldwidth As String
		Dim psPrty As String
        ADOStrcnn = constring
        ' Each exit path after this point closes adocn before leaving.
        adocn.Open(constring)
        ' Later steps read the class-level cdt1 and cdt2, not the parameters, so the range is
        ' copied into them first.
        cdt1 = cddt1
        cdt2 = cddt2
		'CR-238 Start
		If UseReportDateUniv = False Then
            Dim RecGetDate As New ADODB.Recordset
            query = "SELECT yearfrom, yearto,prefix From company"
            RecGetDate.Open(query, adocn, ADODB.CursorTypeEnum.adOpenStatic)

            ' A Date that was never set compares equal to the time-only value 12:00:00 AM, so this
            ' test treats an unset start or end as a missing range.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then

                ' With no usable range from the caller, the range falls back to the company's
                ' yearfrom and yearto.
                cdt1 = RecGetDate.Fields("yearfrom").Value
                cdt1.AddDays(- 1)
                cdt2 = RecGetDate.Fields("yearto").Value
                cdt1.AddDays(1)
                cdt = RecGetDate.Fields("yearfrom").Value
                cdt1.AddDays(- 1)

            Else

                cdt1 = cddt1
                cdt2 = cddt2
            End If

            RecGetDate.Close()

            ' In this branch the date dialog opens whether or not the range came from the company
            ' table.
            Call Sk_CallDateDialog(constring, 0)
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then

                Call Sk_CallDateDialog(constring, 0)
            End If
        End If
        'CR-238 End

        psDate1 = Format(cdt1, "MM/dd/yyyy")
        ' The dates are written as MM/dd/yyyy because the query embeds them between # delimiters
        ' as date literals.
        psDate2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        'CR-433 Item wise range list state wise filter should show the state regions based on the district's following (target Entry) province/district mapping
        'CR-328 jit 13965 Add Stateno into select list because state wize area boundry drawing is not coming properly

        query = "Select Distinct State.Statename As State,state.stateno From target,State,Area,District " &
                "Where target.Districtno = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And target.targetmonth Between #" & psDate1 & "# And #" & psDate2 & "# " &
                "Order By State.Statename"

        fieldlist = "SELECT STATE,NO"
        fieldtitle = "3000,1000"
        fieldwidth = "1,1"
        ' Shows the state list in a selection grid titled "Select The Range". The checks and loops
        ' below read the user's choices back from SK_FrmCusparty.
        Call Sk_LoadCusparty(query, 0, fieldlist, fieldtitle, fieldwidth, 1, adocn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

		' A ticked reject box means the user cancelled, so no report is built.
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			adocn.Close()
			Exit Sub
		End If

		' A grid with only one row holds no data rows, so there is nothing to report.
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
			adocn.Close()
			Exit Sub
		End If

		' A row counts as chosen when column 1 holds 1, and column 3 gives its value. For example,
		' chosen rows with 4 and 7 in column 3 give cityno "4,7" and cnt 2.
		For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
			If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
				If cityno = "" Then
					cityno = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
				Else
					cityno = cityno & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
				End If
				cntparty = cntparty + 1
				cnt = cnt + 1
			End If
		Next

		'CR-266 When no item(s) is selected but user press the OK button (without selecting any item),it is required that all selected options are to be reported by default.

		If cnt = 0 Then
			' When nothing is ticked, every data row is taken, so the report covers all listed
			' states.
			For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If cityno = "" Then
					cityno = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
				Else
					cityno = cityno & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
				End If
				cntparty = cntparty + 1
				cnt = cnt + 1
			Next
		End If

		'end CR-266

        'pmsmgtreport10 check
        If cityno = "" Then
            adocn.Close()
            Exit Sub
        End If

		' The connection and the selection form are closed before the report runs.
		adocn.Close()
		SK_FrmCusparty.Close()
		If adocn.State = ADODB.ObjectStateEnum.adStateOpen Then
			adocn.Close()
		End If

		' DispStack is ByRef, so the caller sees the new top. Slots 0 to 9 of that row keep this
		' run's parameters.
		DispStack = DispStack + 1
		DispRecord(DispStack, 0) = "Party Performance"
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = psDate1
		DispRecord(DispStack, 4) = psDate2
		DispRecord(DispStack, 5) = CStr(cdt1)
		DispRecord(DispStack, 6) = CStr(cdt2)

		DispRecord(DispStack, 7) = cityno
		DispRecord(DispStack, 8) = psPrty
		DispRecord(DispStack, 9) = CStr(cnt)

		SK_TargetStateReport_g210318(myform, constring, psDate1, psDate2, cdt1, cdt2, psPrty, cityno, cnt, LoginOperator, RptMenuPath, RptLegend, 0)

		Exit Sub
		MsgBox(Err.Description & " " & Err.Number)
		Resume Next
	End Sub

End Class
