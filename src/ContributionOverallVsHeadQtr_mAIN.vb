' Builds the parameters for the contribution analysis report comparing the overall figures with
' the head quarter figures, then runs that report. It settles a date range, either from the given
' dates, from the company table's year range, or through Sk_CallDateDialog. It lets the user pick
' from a range list shown on SK_FrmCusparty and turns that pick into a selection code. It pushes
' the settings onto the DispRecord stack and calls ContributionOverallVsHeadQtr. It shares cdt1,
' cdt2, ADOStrcnn and retval11 with other code, because they are not declared in this method.
Partial Public Class PmsMGTReportNet4
    Public Function ContributionOverallVsHeadQtr_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped and the next statement runs, so a failed query or grid read
        ' leaves the earlier values in place instead of stopping the method.
        On Error Resume Next
        Dim n As New clsPmsErrorLog
        Dim connut As New ADODB.Connection
        Dim strsql, yrfrom, yrto, strcus, srange, erange, selquery As String
        Dim retvalst As Integer
        ADOStrcnn = constring
        connut.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2
        ' When UseReportDateUniv is False, missing dates fall back to the company year range and
        ' the date dialog is always shown. When it is True, the dialog appears only if a date is
        ' missing.
        If UseReportDateUniv = False Then
            Dim rsmxdt As New ADODB.Recordset
            ''---Function for getting max date FROM & TO ---Rel11-13-0069 Rel11-09-0042 ---------Tab 1871-------126,127
            strsql = "SELECT yearfrom, yearto,prefix From company"
            rsmxdt.Open(strsql, connut, 3, -1)
            ' An unset Date, whose text form is 12:00:00 AM, counts as missing just like a value
            ' that is not a date.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                cdt1 = rsmxdt.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsmxdt.Fields("yearto").Value
                cdt1.AddDays(+1)
                Dim fromDt As Date = rsmxdt.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsmxdt.Close()

            ' If the dialog returns 5, the method closes the connection and ends without a return
            ' value.
            If (Sk_CallDateDialog(constring, 0) = 5) Then
                connut.Close()
                Exit Function
            End If
        Else ''-- Tab 2235-- Added condition 
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                If (Sk_CallDateDialog(constring, 0) = 5) Then
                    connut.Close()
                    Exit Function
                End If
            End If
        End If
        yrfrom = Format(cdt1, "MM/dd/yyyy")
        yrto = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2
        strcus = "|SL|SALE, TRANSEROUT" 'added task 126 19-09-2011
        selquery = "SELECT TYPE" '--- Tab 2209- order by status,sonumber Changed to type
        srange = "1"
        erange = "3000"
        Call Sk_LoadCusparty(strcus, 1, selquery, erange, srange, 1, connut, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' A checked reject box ends the method before any report runs, so the caller gets Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            connut.Close()
            Exit Function
        End If
        ' Rows 1 and 2 of column 1 hold 0/1 flags. Both set or both clear gives 3. Row 1 alone
        ' gives 1, and row 2 alone gives 2. Any other values leave retvalst at 0.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            retvalst = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            retvalst = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            retvalst = 2
        End If

        connut.Close()
        ' The caller's array must have room for the next slot. Slots 0 to 7 hold the title, form,
        ' connection, formatted and raw dates, and selection code.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Contribution Analysis Overall Vs. Head Qtr.|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = yrfrom
        DispRecord(DispStack, 4) = yrto
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(retvalst)

        ContributionOverallVsHeadQtr(myform, constring, yrfrom, yrto, cdt1, cdt2, retvalst, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' DispStack is passed ByVal, so the caller learns the new depth only from key "1". Key "2"
        ' returns the filled array.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
End Class
