' Gathers a date range and an invoice-type choice, runs the overall-versus-product contribution
' report and returns an updated display stack. Caller dates are used when set; otherwise the
' company table's year bounds are used, and a date dialog is shown. A selection form then supplies
' the type code and a flag. A connection is opened first and closed on cancel paths and before the
' report call.
Imports System.Collections.Specialized

Partial Public Class PmsMGTReportNet4

    Public Function ContributionOverallVsProduct_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object,
                                                           ByVal cddt1 As Date, ByVal cddt2 As Date,
                                                           ByVal DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String,
                                                           Optional ByVal RptMenuPath As String = "",
                    Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = False) ' 0 for false 1 for true)
        ' On Error Resume Next makes any failing step, such as an empty company recordset, be
        ' skipped while execution continues with the values already set.
        On Error Resume Next
        Dim tmpref As String
        Dim Sql As String
        Dim errlog As New clsPmsErrorLog

        Dim mi_conn As ADODB.Connection
        mi_conn = New ADODB.Connection
        mi_conn.Open(constring)

        myform.Label3.Text = ""
        myform.Text = ""
        ' cdt1 and cdt2 are not declared in this method; they hold the working range used by every
        ' later step.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim sngl_dt1 As Date, temp_d1, temp_d2 As String
        If UseReportDateUniv = False Then
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            Sql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(Sql, mi_conn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date counts as unset when it equals a time-only midnight, which is Date's default
            ' value; the company year bounds then replace both dates.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                sngl_dt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 stops the run: the connection is closed and Nothing is
            ' returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                mi_conn.Close()
                Exit Function
            End If
        Else
            ' When UseReportDateUniv is set, the company table is not read and the dialog is shown
            ' only if a date is unset.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    mi_conn.Close()
                    Exit Function
                End If
            End If
        End If
        ' Dates are formatted month first, so 31 March 2024 becomes "03/31/2024"; these strings go
        ' both to the report and to the stack entry.
        temp_d1 = Format(cdt1, "MM/dd/yyyy")
        temp_d2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            Exit Function
        End If


        Dim ct0 As String
        Dim sql2 As String
        ct0 = "|SL|SALE, TRANSEROUT"
        sql2 = "SELECT TYPE"
        Dim itn As String
        Dim surtn As String
        Dim tyrtn As String
        itn = "1"
        surtn = "3000"
        tyrtn = "Select Invoice Type Report"
        Call Sk_LoadCusparty(ct0, 1, sql2, surtn, itn, 1, mi_conn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, tyrtn, "", "", False)
        ' After the selection form returns, its state is read from SK_FrmCusparty; a ticked reject
        ' box ends the run without a report.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            mi_conn.Close()
            Exit Function
        End If
        ' Column 1 of grid rows 1 and 2 holds the two ticks: both ticked or both clear gives 3,
        ' only row 1 gives 1, only row 2 gives 2.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or
        (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            tmpref = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            tmpref = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            tmpref = 2
        End If


        Dim inp2 As String
        If SK_FrmCusparty.Check1.Checked = True Then
            inp2 = 1
        Else
            inp2 = 0
        End If
        mi_conn.Close()
        ' DispStack is passed by value, so the caller sees the new depth only through the returned
        ' dictionary.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Contribution Analysis Overall Vs. Product" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = temp_d1
        DispRecord(DispStack, 4) = temp_d2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = tmpref
        DispRecord(DispStack, 8) = inp2
        Call ContributionOverallVsProduct(myform, constring, temp_d1, temp_d2, cdt1, cdt2, tmpref, inp2, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' Key "1" holds the new stack depth and key "2" the record array.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
End Class
