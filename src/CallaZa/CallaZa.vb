' Builds the all-area monthly product-wise sale comparison. It clears the target form's grid and
' captions, settles the report period, asks the user to pick invoice types, then calls
' CompProductWiseSaleReportArea_All. The period is held in cdt1 and cdt2, which are not declared
' in this method and are read after the dialogs. On success it stores the run's parameters in
' DispRecord and returns retval11, which holds the incremented stack index and the array; an early
' exit returns Nothing. On Error Resume Next lets failing statements pass silently, so each check
' after a call gates the next step.
Option Strict Off
Option Explicit On
Imports PmsMGTReportNet4
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Namespace Global.CallaZa
Partial Public Class CallaZa

        Public retval11 As New System.Collections.Specialized.ListDictionary

        Public Function CompProductWiseSaleReportArea_All_Main(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String) As Object
        On Error Resume Next
        Dim ClsErrObj As New clsDorlelioErrorLog
        Dim cnt1 As New ADODB.Connection

		cnt1.Open(constring)

		Form11.mshflexgrid1.rows = 0
		Form11.mshflexgrid1.set_cols(0)
		Form11.label3.text = ""
        Form11.text = ""

		cdt1 = cddt1
		cdt2 = cddt2
		Dim P_Date As String
		Dim P_Date1 As String
		Dim Strsql As String


		' When the universal report date is off, the company table's yearfrom and yearto fill in
		' missing dates, and the date dialog is always shown; returning 5 from it aborts the run.
		If UseReportDateUniv = False Then
            ' Company Fyear (From, To) 
            Dim rsty As New ADODB.Recordset
            Strsql = "SELECT yearfrom, yearto,prefix From company"
			rsty.Open(Strsql, cnt1, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date equal to the bare midnight time value counts as unset, the same as a
            ' non-date.
            If Not IsDate(cdt1) = True Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rsty.Fields("yearfrom").Value
                cdt1.AddDays(-1)
				cdt2 = rsty.Fields("yearto").Value
                cdt1.AddDays(1)
				Dim cddtBeforeStart As Date
                cddtBeforeStart = rsty.Fields("yearfrom").Value
                cdt1.AddDays(-1)
			Else
                cdt1 = cddt1
                cdt2 = cddt2
			End If
			rsty.Close()
            If Sk_CallDateDialog(constring, 0) = 5 Then
                GoTo ExitFast11
            End If
		Else
            ' With the universal date on, the dialog appears only when a date is missing.
            If Not IsDate(cdt1) = True Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then

                If Sk_CallDateDialog(constring, 0) = 5 Then
                    GoTo ExitFast11
                End If
            End If
        End If

        ' Both dates become zero-padded month/day/four-digit-year strings, which are stored in
        ' columns 5 and 6 and passed to the report.
        P_Date = Format(cdt1, "MM/dd/yyyy")
        P_Date1 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' Rechecks the dates after the dialogs, since either dialog path may leave them invalid.
        If Not IsDate(cdt1) = True Then
            GoTo ExitFast11
        End If
        If Not IsDate(cdt2) = True Then
            GoTo ExitFast11
        End If

        Dim ABc As String
        Strsql = "|SL|DISTRIBUTION, TRANSFEROUT"
        Dim ywser As String
        ywser = "Select type"
        Dim aac As String
        aac = "2000"
        Dim apon As String
        apon = "1"

        ABc = "Select Invoice Type Report"
        ' Opens the selection form. Column 1 of its grid rows 1 and 2 carries 0/1 flags that are
        ' read below.
        Sk_LoadCusparty(Strsql, 1, ywser, aac, apon, 1, cnt1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ABc, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked Then
			GoTo ExitFast11
		End If

		' A grid with only its header row has no choices, so the run stops.
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
			GoTo ExitFast11
		End If

		If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
			MsgBox("No Selection")
			GoTo ExitFast11
		End If

        Dim AsdType As String


        ' Both flags 1 gives 3, row 1 alone gives 1, and row 2 alone gives 2. The both-0 case has
        ' already exited above.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            AsdType = 3 '"locals"
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                AsdType = 1 '"DORLELIO" '1
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    AsdType = 2 '"PMSF" '2
                End If
            End If
        End If

        ' DispStack is passed ByVal, so the caller sees the increment only through key "1" of
        ' retval11.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Monthly Comparison (All Area),|DORLELIO|" & 3
        DispRecord(DispStack, 1) = Form11
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = P_Date
        DispRecord(DispStack, 6) = P_Date1
        DispRecord(DispStack, 7) = AsdType

        Call CompProductWiseSaleReportArea_All(Form11, constring, cdt1, cdt2, P_Date, P_Date1, AsdType, LoginOperator)
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        ' Closing here means the check under ExitFast11 finds the connection closed and skips a
        ' second Close.
        cnt1.Close()
        CompProductWiseSaleReportArea_All_Main = retval11

ExitFast11:
        If cnt1.State <> ADODB.ObjectStateEnum.adStateClosed Then cnt1.Close()
        Exit Function
    End Function

End Class
End Namespace
