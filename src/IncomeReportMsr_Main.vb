' Runs an income report for a date range and a set of MSR entries picked from a selection grid,
' then records the run on a display stack. The dates come from the caller, from the company year
' bounds, or from the date dialog. The ticked grid rows are joined into a comma-separated list
' that is passed to IncomeReportMsr. The result is a ListDictionary holding the new stack position
' and the record array.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsMGTReportNet4
	

	Function IncomeReportMsr_Main(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		' Any failing step is skipped and execution carries on, so later steps may run with unset
		' values.
		On Error Resume Next
		Dim emptyResult As Object
		Dim rowIndex As Object
		Dim errorLog As New clsPmsErrorLog
        Dim conn As New ADODB.Connection
        Dim sql As String
        Dim fromDateText As String
        Dim msrList As String
        Dim toDateText As String
        Dim gridCaption As String
        Dim columnWidths As String
        Dim columnFlags As String
        Dim msrCount As Integer
        Dim rs As ADODB.Recordset
        Dim selectedCount As Integer
        Dim yearStart As Date
        conn.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then

            rs = New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sql, conn, ADODB.CursorTypeEnum.adOpenStatic)

            ' A date that is not a date, or equals the zero time value, counts as blank; blanks
            ' fall back to the company yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rs.Fields("yearto").Value)
                cdt1.AddDays(1)
                yearStart = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()

            ' Whichever dates were chosen, the dialog is shown on this branch; a result of 5
            ' closes the connection and ends the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                conn.Close()
                Exit Function
            End If
        Else
            ' When UseReportDateUniv is set, the dialog appears only if a date is blank.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    conn.Close()
                    Exit Function
                End If
            End If
        End If

        fromDateText = Format(cdt1, "MM/dd/yyyy")
        toDateText = Format(cdt2, "MM/dd/yyyy")
        ' These are ByVal parameters, so the caller does not see these writes.
        cddt1 = cdt1
        cddt2 = cdt2

        If Not IsDate(cdt1) = True Then
            Exit Function
        End If

        If Not IsDate(cdt2) = True Then
            Exit Function
        End If

        sql = "select msrname,msrno from msr order by msrname"
        gridCaption = "SELECT MSR NAME"
        columnWidths = "3000,800"
        columnFlags = "1,1"
        Call Sk_LoadCusparty(sql, 0, gridCaption, columnWidths, columnFlags, 1, conn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked Then
            conn.Close()
            Exit Function
        End If

        ' A single row is only the header, so there is nothing to pick from.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then conn.Close() : Exit Function
        selectedCount = 0

        ' A row is ticked when column 1 equals 1, and its column 3 text is added to the list. For
        ' example, ticking rows whose column 3 holds 12 and 15 gives "12,15".
        For rowIndex = 1 To (SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowIndex, 1) = 1 Then
                If msrList = "" Then
                    msrList = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowIndex, 3)
                Else
                    msrList = msrList & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowIndex, 3)

                End If
                msrCount = msrCount + 1
                selectedCount = selectedCount + 1
            End If

        Next

        ' If no row is ticked, every data row is taken instead.
        If selectedCount = 0 Then
            For rowIndex = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If msrList = "" Then
                    msrList = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowIndex, 3)
                Else
                    msrList = msrList & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowIndex, 3)

                End If
                msrCount = msrCount + 1
            Next
        End If

        ' DispStack is ByVal, so the caller sees the new position only through the returned
        ' dictionary. DispRecord is an array, so writes to it are shared with the caller.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Overall Analysis Of Party" & "|" & "PMS" & "|" & CStr(3)
        DispRecord(DispStack, 1) = Form11
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = fromDateText
        DispRecord(DispStack, 6) = toDateText
        DispRecord(DispStack, 7) = msrList

        Call IncomeReportMsr(Form11, constring, cdt1, cdt2, fromDateText, toDateText, msrList, LoginOperator)
        ' The caller reads the stack position under key "1" and the record array under key "2".
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        conn.Close()

        IncomeReportMsr_Main = retval11

    End Function
End Class
