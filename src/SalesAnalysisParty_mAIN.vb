' Builds a headquarters-wise sales analysis: it settles the date range, lets the user pick rows
' from a district list, joins the picked numbers into a comma-separated string and hands
' everything to SalesAnalysisParty. The range lives in the shared cdt1 and cdt2 fields. Each run
' pushes its inputs onto the DispRecord stack and returns the new depth and array under keys "1"
' and "2".
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsMGTReportNet4
    Public Function SalesAnalysisParty_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' With Resume Next, a failing statement such as a database call is skipped and execution
        ' carries on with the next line.
        On Error Resume Next
        Dim myerrorlog As New clsPmsErrorLog
        Dim sqls, query As String
        Dim fdt1, cusparty As String
        Dim fdt2 As String
        Dim i, cus As Integer
        Dim qh1, qh2, qh3, qh4, qh5, qh6 As String
        Dim ch, cch As String
        Dim cusno As String
        Dim mymsgstr As String
        Dim cnt, ccnt As Integer
        Dim yearfromdt As Date

        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' The caller's grid is emptied before any early exit, so a cancelled run leaves it blank.
        myform.mshflexgrid1.rows = 0

        myform.mshflexgrid1.set_cols(0)

        myform.Label3.Text = ""
        myform.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rs11 As New ADODB.Recordset
            sqls = "SELECT yearfrom, yearto,prefix From company"
            rs11.Open(sqls, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' Comparing to "12:00:00 AM" catches a Date still at its default value; then the
            ' company's yearfrom and yearto become the range.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs11.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs11.Fields("yearto").Value

                cdt1.AddDays(1)
                yearfromdt = rs11.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs11.Close()
            ' In this branch the date dialog always shows; a return of 5 closes the connection and
            ' abandons the report.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else

            ' Here the dialog shows only when either date is missing or at its default.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If

        fdt1 = Format(cdt1, "MM/dd/yyyy")
        fdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2


        sqls = "select district.districtname,district.districtno from district order by district.districtname"
        qh1 = "HQtr, HQtr NO"
        ch = "1,1"
        cch = "5000,1000"
        mymsgstr = "Select HQtr Wise Report"

        ' Fills the shared SK_FrmCusparty picker from the district query; its grid and reject box
        ' are read below.
        Call Sk_ModCusparty.Sk_LoadCusparty(sqls, 0, qh1, cch, ch, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, mymsgstr, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        End If
        cnt = 0
        ' One row is only the heading, so there is nothing to report.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_FrmCusparty.Close() : cn.Close() : Exit Function
        ' A row counts as picked when column 1 holds 1, and its column 3 text is joined; column 1
        ' values 1,0,1 with column 3 values 4,7,9 give "4,9".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then

                If cusparty = "" Then
                    cusparty = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    cusparty = cusparty & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                ccnt = ccnt + 1
                cnt = cnt + 1
            End If
        Next i
        ' With nothing picked every row is taken, giving "4,7,9" in the same example.
        If cnt = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If cusparty = "" Then
                    cusparty = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    cusparty = cusparty & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                ccnt = ccnt + 1
            Next i
        End If
        If cusparty = "" Then SK_FrmCusparty.Close() : cn.Close() : Exit Function
        SK_FrmCusparty.Close()


        cn.Close()

        ' DispStack is passed by value, so the new depth reaches the caller only through the
        ' returned dictionary, while the DispRecord array is changed in place.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Sales Analysis For HQtr" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = fdt1
        DispRecord(DispStack, 4) = fdt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = cusparty
        Call SalesAnalysisParty(myform, constring, fdt1, fdt2, cdt1, cdt2, cusparty, LoginOperator, RptMenuPath, RptLegend, letterformat)
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
End Class
