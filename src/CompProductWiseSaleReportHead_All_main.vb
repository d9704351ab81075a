' Prepares and launches the monthly all-head-quarter comparison sale report. It settles the date
' range from the company year or a date dialog, then has the user pick invoice types on a
' selection form. It then pushes the parameters onto a display stack and calls
' CompProductWiseSaleReportHead_All. The shared fields cdt1 and cdt2 carry the range into that
' call. If either prompt is cancelled, control jumps to No_Rpt and the function returns Nothing.
Imports ADODB
Imports System.Windows.Forms
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4

    Public Function CompProductWiseSaleReportHead_All_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Runtime errors are skipped silently, so later steps still run if a query or form access
        ' fails.
        On Error Resume Next

        Dim myerror As New clsPmsErrorLog
        Dim TmpStr As String
        Dim rstCompany As Recordset
        Dim con As New Connection
        con.Open(constring)
        Dim tmpstr1, tmpstr11, cmpyopendt, CurrPeriod As String
        myform.Label3.Text = ""
        myform.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        ' Without report-wide dates, a missing range (not a date, or left at midnight) is first
        ' filled from the company's yearfrom and yearto.
        If UseReportDateUniv = False Then
            Dim yrfrm1 As Date
            rstCompany = New Recordset
            tmpstr = "SELECT yearfrom, yearto,prefix From company"
            rstCompany.Open(tmpstr, con, CursorTypeEnum.adOpenStatic)
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rstCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rstCompany.Fields("yearto").Value
                cdt1.AddDays(1)
                yrfrm1 = rstCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rstCompany.Close()
            ' A dialog result of 5 abandons the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then GoTo No_Rpt
        Else
            ' With report-wide dates, the dialog opens only when the range is missing.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then GoTo No_Rpt
            End If
        End If

        ' The MM/dd/yyyy strings go to the report as query text, while cdt1 and cdt2 go as dates.
        tmpstr = Format(cdt1, "MM/dd/yyyy")
        tmpstr1 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        CurrPeriod = "|SL|SALE, TRANSEROUT"

        tmpstr11 = "SELECT TYPE"
        cmpyopendt = "2000"
        Sk_LoadCusparty(CurrPeriod, 1, tmpstr11, cmpyopendt, "1", 1, con, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Report", "", "", False)
        ' Rejecting the type selection abandons the report.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            GoTo No_Rpt
        End If
        Dim intType As Integer
        ' And binds tighter than Or here, so both rows ticked or neither gives 3, row 1 alone
        ' gives 1, and row 2 alone gives 2.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            intType = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                intType = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    intType = 2
                End If
            End If
        End If
        con.Close()
        ' Slots 0 to 7 keep the title, form, connection string, date strings, dates and type for
        ' this run.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Monthly Comparison For All Head Quarter|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = tmpstr
        DispRecord(DispStack, 4) = tmpstr1
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(intType)
        CompProductWiseSaleReportHead_All(myform, constring, tmpstr, tmpstr1, cdt1, cdt2, intType, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' The caller gets the new stack pointer under "1" and the record array under "2".
        Me.retval11 = New System.Collections.Specialized.ListDictionary
        Me.retval11.Add("1", DispStack)
        Me.retval11.Add("2", DispRecord)
        Return retval11
No_Rpt:
        ' On the cancelled path the connection is closed only if still open.
        If con.State = ObjectStateEnum.adStateOpen Then con.Close()
    End Function
End Class
