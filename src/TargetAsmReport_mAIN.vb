' Collects the parameters for a target report and then runs it. A date range comes from the caller
' or from the company year range, and a date dialog can end the run early. A selection dialog then
' shows ASMs that have targets in that range, and the checked rows of its two grids become comma
' lists. Those values are pushed onto the caller's display stack before TargetAsmReport runs. The
' stack depth and the stack array are returned in a ListDictionary.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Collections.Specialized
Partial Public Class PmsMGTReportNet4

    Public Function TargetAsmReport_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the run carries on, so bad grid text or a failed
        ' query does not stop the function.
        On Error Resume Next
        Dim strsql2 As String
        Dim errLog As New clsPmsErrorLog
        Dim cn As New Connection
        Dim a, b As String
        Dim flag As Integer
        Dim TotAmt As Double
        Dim cntasm As Integer
        Dim lstMsr As String
        Dim lstAsm As String
        Dim fromDate As Date
        cn.Open(constring)
        myform.label3.text = "" : myform.text = ""
        Dim rs As New Recordset
ReportDate:
        Dim rsSet As Recordset
        ' cdt1 and cdt2 are not declared in this method, so the values set here stay available
        ' outside this call.
        cdt1 = cddt1 : cdt2 = cddt2
        If UseReportDateUniv = False Then
            rsSet = New Recordset
            strsql2 = "SELECT yearfrom, yearto,prefix From company"
            rsSet.Open(strsql2, cn, CursorTypeEnum.adOpenStatic)
            ' A date equal to midnight counts as unset, so either bound missing makes the
            ' company's yearfrom and yearto the range.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsSet.Fields("yearfrom").Value : cdt1.AddDays(-1) : cdt2 = rsSet.Fields("yearto").Value : cdt1.AddDays(1)
                fromDate = rsSet.Fields("yearfrom").Value : cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If
            ' When SK_CallDateDialog returns 5, the connection is closed and the function returns
            ' without a report.
            rsSet.Close() : If SK_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If SK_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If
        ' The MM/dd/yyyy strings go between # delimiters in the SQL date literals. cddt1 and cddt2
        ' are ByVal, so the caller never sees these writes.
        a = VB.Format(cdt1, "MM/dd/yyyy") : b = VB.Format(cdt2, "MM/dd/yyyy") : cddt1 = cdt1 : cddt2 = cdt2
        strsql2 = "SELECT DISTINCT ASM.ASMNAME, ASM.ASMNO FROM (msr INNER JOIN target ON [target].msrNO=MSR.MSRNO) INNER JOIN ASM ON MSR.ASMNO=ASM.ASMNO" & " WHERE targetmonth between # " & a & "# and # " & b & "#  ORDER BY ASMNAME"
        Dim fld, wdth, colformat, wherecls, Title1, Title2, Title3, gridtitle As String
        ' The second query lists each target month in the range once, sorted by year and then
        ' month, for example Jan-24 before Feb-24.
        fld = "ASM NAME, MRNO" : wdth = "3000,800" : colformat = "1,1" : wherecls = "SELECT DISTINCT format([target].targetmonth,'MMM-yy') AS tmonth, format([target].targetmonth,'yy') AS ye, format([target].targetmonth,'MM') AS mo FROM target where targetmonth between # " & a & "# and # " & b & "#  GROUP BY targetmonth ORDER BY format([target].targetmonth,'yy'), format([target].targetmonth,'MM'), format([target].targetmonth,'MMM-yy')" : Title1 = "MONTH" : Title2 = "3000" : Title3 = "1" : gridtitle = "Select ASM / Month Wise Report"
        SK_LoadCusparty(strsql2, 0, fld, wdth, colformat, 1, cn, 0, "", "", wherecls, 0, Title1, Title2, Title3, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, gridtitle, "", "", False)
        Dim k As Object
        ' A checked reject box jumps to altreport, so the function ends and returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked Then cn.Close() : GoTo altreport
        flag = 0
        ' A grid with only its header row has nothing to choose from, so nothing is reported.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Function
        For k = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' A 1 in column 1 marks a checked row. Column 3 of each checked row is appended, so
            ' checked rows holding A1 and A7 give "A1,A7".
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(k), 1)) = 1 Then
                If lstAsm = "" Then lstAsm = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(k), 3) Else lstAsm = lstAsm & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(k), 3)
                cntasm = cntasm + 1
                flag = flag + 1
            End If
        Next
        ' When no row is checked, every row in the grid is used.
        If flag = 0 Then
            For k = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If lstAsm = "" Then lstAsm = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(k), 3) Else lstAsm = lstAsm & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(k), 3)
                cntasm = cntasm + 1
            Next
        End If
        flag = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then cn.Close() : Exit Function
        For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CInt(k), 1)) = 1 Then
                ' Values from the second grid are wrapped in single quotes, for example 'M1','M2'.
                If lstMsr = "" Then lstMsr = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CInt(k), 2) & "'" Else lstMsr = lstMsr & ",'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CInt(k), 2) & "'"
                cntasm = cntasm + 1
                flag = flag + 1
            End If
        Next
        If flag = 0 Then
            For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If lstMsr = "" Then lstMsr = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CInt(k), 2) & "'" Else lstMsr = lstMsr & ",'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CInt(k), 2) & "'"
                cntasm = cntasm + 1
            Next
        End If
        If lstAsm = "" Then
            cn.Close()
            Exit Function
        End If
        cn.Close()
        ' DispStack is ByVal, so the new depth reaches the caller only through key "1" of the
        ' result. The DispRecord array itself is the caller's array, so the row written here is
        ' visible to the caller.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Product Wise ASM Wise Target Report|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform : DispRecord(DispStack, 2) = constring : DispRecord(DispStack, 3) = a : DispRecord(DispStack, 4) = b
        DispRecord(DispStack, 5) = CStr(cdt1) : DispRecord(DispStack, 6) = CStr(cdt2) : DispRecord(DispStack, 7) = CStr(TotAmt) : DispRecord(DispStack, 8) = lstAsm : DispRecord(DispStack, 9) = lstMsr
        TargetAsmReport(myform, constring, a, b, cdt1, cdt2, TotAmt, lstAsm, lstMsr, LoginOperator, RptMenuPath, RptLegend, letterformat)
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
altreport:
    End Function
End Class
