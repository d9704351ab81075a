' Builds a target report for MSRs over a date range. It first settles the range from the given
' dates, the company year or a date dialog, and keeps it in the shared fields cdt1 and cdt2. It
' then shows a two-grid picker of MSRs and months that have targets in that range, and joins the
' chosen rows into comma-separated lists. Finally it pushes the report parameters onto the
' caller's display stack, runs TargetMsrReport and returns the stack position and record array in
' a ListDictionary.
Imports System.Data.SqlClient
Imports System.Collections.Specialized
Imports Microsoft.VisualBasic
Imports MSDATASRC

Partial Public Class PmsMGTReportNet4

    Public Function TargetMsrReport_mAIN(myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim rowno As Object
        Dim ectr As New clsPmsErrorLog
        Dim rptfname, rptheading, updtwhere, updatepath, SelectionFormula, DocName As String
        Dim SQ, Label, ColWidth, ColAlignment, CustLabelh, CustWidth, CustAlignment As String
        Dim con As New ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim tblid As Long
        Dim dtt As Date
        con.Open(constring)
        myform.label3.text = ""
        myform.text = ""
        ADOStrcnn = constring
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            SQ = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(SQ, con, 3)
            ' A Date compared with "12:00:00 AM" is true only for the empty default date, so unset
            ' dates fall back to the company row's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs!yearfrom
                cdt1.AddDays(-1)
                cdt2 = rs!yearto
                cdt1.AddDays(1)
                dtt = rs!yearfrom
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()


            ' In this branch the date dialog is always shown, seeded with the dates above; a
            ' return of 5 ends the method without a report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                con.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv set, the dialog appears only when a supplied date is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    con.Close()
                    Exit Function
                End If
            End If
        End If

        ' These are US-style literals for the #...# date syntax in the queries below, so 1 April
        ' 2024 becomes "04/01/2024".
        Dim DateIn1 As String = Format(cdt1, "MM/dd/yyyy")
        Dim DateIn2 As String = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1 : cddt2 = cdt2

        ' Lists each MSR with a target month inside the range; its grid columns map to checkbox,
        ' name and msrno.
        SQ = "SELECT DISTINCT msr.msrname, msr.msrno FROM msr RIGHT JOIN target ON [target].msrNO=msr.msrno WHERE targetmonth between # " & DateIn1 & "# and # " & DateIn2 & "#  ORDER BY MSRNAME"
        Label = "MSR NAME, MRNO"
        ColWidth = "3000,800"
        ColAlignment = "1,1"

        Dim SQ1 As String
        ' Month labels in "MMM-yy" form, ordered by two-digit year and then month, feed the second
        ' grid.
        SQ1 = "SELECT DISTINCT format([target].targetmonth,'MMM-yy') AS tmonth, format([target].targetmonth,'yy') AS ye, format([target].targetmonth,'MM') AS mo FROM target where targetmonth between # " & DateIn1 & "# and # " & DateIn2 & "#  GROUP BY targetmonth ORDER BY format([target].targetmonth,'yy'), format([target].targetmonth,'MM'), format([target].targetmonth,'MMM-yy')"
        CustLabelh = "MONTH"
        CustWidth = "3000"
        CustAlignment = "1"
        Dim CustQuery As String
        CustQuery = "Select MSR Name / Month Wise Report"
        Sk_LoadCusparty(SQ, 0, Label, ColWidth, ColAlignment, 1, con, 0, "", "", SQ1, 0, CustLabelh, CustWidth, CustAlignment, 1, con, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, CustQuery, "", "", False)
        ' A rejected picker leaves without building anything.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            con.Close()
            Exit Function
        End If
        Dim selprodno, selcustnos, selGBs, selCBs As String
        Dim ctr, ct, ct1 As Integer
        ct = 0
        ' A grid with one row holds only its header, so there is nothing to report.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            con.Close()
            Exit Function
        End If
        ' A row counts as chosen when column 1 reads 1; its column 3 msrno is appended. With
        ' msrnos 4, 7 and 9 and only 7 ticked, the list is "7".
        For rowno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowno, 1)) = 1 Then
                If selprodno = "" Then
                    selprodno = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowno, 3)
                Else
                    selprodno = selprodno & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowno, 3)
                End If
                selGBs = selGBs + 1
                ct = ct + 1
            End If
        Next 'rowno
        ' When nothing is ticked, every row is used instead, giving "4,7,9" in the example.
        If ct = 0 Then
            For rowno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If selprodno = "" Then
                    selprodno = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowno, 3)
                Else
                    selprodno = selprodno & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowno, 3)
                End If
                selGBs = selGBs + 1
            Next 'rowno
        End If

        ct = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            con.Close()
            Exit Function
        End If
        ' Column 2 values of the month grid are each wrapped in single quotes, as in
        ' "'Jan-24','Feb-24'", ready for an SQL IN list.
        For rowno = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowno, 1)) = 1 Then
                If selcustnos = "" Then
                    selcustnos = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowno, 2) & "'"
                Else
                    selcustnos = selcustnos & ",'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowno, 2) & "'"
                End If
                selGBs = selGBs + 1
                ct = ct + 1
            End If
        Next 'rowno
        ' As with MSRs, no ticked month means all months are taken.
        If ct = 0 Then
            For rowno = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If selcustnos = "" Then
                    selcustnos = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowno, 2) & "'"
                Else
                    selcustnos = selcustnos & ",'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowno, 2) & "'"
                End If
                selGBs = selGBs + 1
            Next 'rowno
        End If

        If selprodno = "" Then
            con.Close()
            Exit Function
        End If
        con.Close()

        ' DispStack is passed by value, so its new position reaches the caller only through entry
        ' "1" of the returned dictionary. The array slots written below are seen directly, because
        ' the array is shared by reference.
        DispStack = DispStack + 1
        ' Slots 1 to 12 hold the same arguments passed to TargetMsrReport below, in the same
        ' order.
        DispRecord(DispStack, 0) = "Product Wise Msr Wise Target Report|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = DateIn1
        DispRecord(DispStack, 4) = DateIn2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(CDbl(0))
        DispRecord(DispStack, 8) = selprodno
        DispRecord(DispStack, 9) = selcustnos
        DispRecord(DispStack, 10) = LoginOperator
        DispRecord(DispStack, 11) = RptMenuPath
        DispRecord(DispStack, 12) = RptLegend

        Call TargetMsrReport(myform, constring, DateIn1, DateIn2, cdt1, cdt2, CDbl(0), selprodno, selcustnos, LoginOperator, RptMenuPath, RptLegend, 0)
        ' retval11 is a class-level field, so it is replaced on every run that gets this far.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function

End Class
