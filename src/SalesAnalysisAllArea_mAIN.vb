' Builds the sales-analysis-for-all-areas report after collecting its date range and invoice-type
' choice. The function opens a connection and settles the dates from the passed values, the
' company year bounds or a date dialog. It then asks through a selection form which of two types
' to include. It pushes these choices as a new entry on the display stack array, calls
' SalesAnalysisAllArea to produce the report, and returns the stack counter and array in a
' dictionary. The shared cdt1, cdt2, ADOStrcnn and retval11 carry values between these steps.
Partial Public Class PmsMGTReportNet4

    Function SalesAnalysisAllArea_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Apart from a failed connection or company query, errors do not stop this function; a
        ' failing step is skipped and the following lines still run.
        On Error Resume Next
        Dim n As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim rs As ADODB.Recordset
        ADOStrcnn = constring

        ' The grid and captions are cleared before any exit, so a run that stops early leaves the
        ' form blank.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 0
        myform.Label3.Text = ""
        myform.Text = ""


        ' Clearing first means the check below reflects only the Open call.
        Err.Clear()
        cn.Open(constring)
        If Err.Number <> 0 Then Exit Function

        cdt1 = cddt1
        cdt2 = cddt2

        Dim cycleyearstart As Date
        Dim SQL, fromdate, todate As String
        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            SQL = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(SQL, cn, ADODB.CursorTypeEnum.adOpenStatic)
            If Err.Number <> 0 Then cn.Close() : Exit Function

            ' A Date compared with "12:00:00 AM" matches an unset Date, so missing or default
            ' dates fall back to the company yearfrom and yearto columns.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-(1))
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                cycleyearstart = rs.Fields("yearfrom").Value
                cdt1.AddDays(-(1))
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()


            ' On this path the date dialog is always shown; a return of 5 closes the connection
            ' and ends the run.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function

        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If


        ' Month comes first, then day, then a four-digit year; these strings go to the report and
        ' the stack entry.
        fromdate = Format(cdt1, "MM/dd/yyyy")
        todate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        If IsDate(cdt1) = False Then cn.Close() : Exit Function
        If IsDate(cdt2) = False Then cn.Close() : Exit Function

        Dim x, chk, catnum, cname, DispSelCusPartyOut, filter As String
        x = "|SL|SALE, TRANSEROUT"
        filter = "1"
        catnum = "SELECT TYPE"
        cname = "3000"
        DispSelCusPartyOut = "Select Invoice Type Report"
        Call Sk_LoadCusparty(x, 1, catnum, cname, filter, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, DispSelCusPartyOut, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        Else
            ' Both rows ticked or both unticked gives chk 3, only row 1 gives 1, only row 2 gives
            ' 2.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
                chk = 3
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    chk = 1
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                        chk = 2
                    End If
                End If
            End If
            cn.Close()
            ' DispStack is passed by value, so the raised counter reaches the caller only through
            ' dictionary entry "1".
            DispStack += 1
            DispRecord(DispStack, 0) = "Sales Analysis For All Area" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = fromdate
            DispRecord(DispStack, 4) = todate
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = chk
            Call SalesAnalysisAllArea(myform, constring, fromdate, todate, cdt1, cdt2, chk, LoginOperator, RptMenuPath, RptLegend, letterformat)
            ' Entry "1" holds the stack counter and "2" the array; the early exits return no
            ' dictionary.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)

            retval11.Add("2", DispRecord)
            Return retval11
        End If

    End Function


End Class
