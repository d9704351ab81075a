' Builds the monthly MSR party sharing report by settling a date range, asking the user for a
' grouping, pushing the run onto a display stack and handing everything to SK_MSRShareReport. The
' dates are kept in the shared cdt1 and cdt2 rather than in locals. The ADODB connection is closed
' on every exit path after it opens. The caller gets a ListDictionary with the updated stack, or
' Nothing when the user cancels.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4

    Public Function SK_MSRShareReport_Main(ByVal myform As Object, ByVal constring As String, _
                              ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, _
                              ByVal DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String, _
                              Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", _
                              Optional ByVal letterformat As Integer = 0)

        ' With Resume Next, a failing step such as the connection open or the company query does
        ' not stop the function; execution carries on with the next statement.
        On Error Resume Next
        Dim Sk_ErrorLog As New clsPmsErrorLog

            'to open connection 

            Dim cn As New ADODB.Connection
            cn.Open(constring) 'to open connection

            cdt1 = cddt1
            cdt2 = cddt2
            'sub report date 

            If UseReportDateUniv = False Then
                Dim rsReport = New Recordset
                Dim compyear As Date

                Dim stt = "SELECT yearfrom, yearto,prefix From company" 'read range year to year from
                rsReport.Open(stt, cn, CursorTypeEnum.adOpenStatic)

                ' An unset Date compares equal to "12:00:00 AM", so a missing start or end date
                ' falls back to the company's yearfrom and yearto.
                If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                    cdt1 = rsReport.Fields("yearfrom").Value
                    cdt1.AddDays(-1) 'for new method to datefilter
                    cdt2 = rsReport.Fields("yearto").Value
                    cdt1.AddDays(1) 'for new method to datefilter
                    compyear = rsReport.Fields("yearfrom").Value
                    cdt1.AddDays(-1) 'for new method to datefilter
                Else
                    cdt1 = cddt1
                    cdt2 = cddt2
                End If
                rsReport.Close()
                ' On this path the date dialog runs even when valid dates were passed, and a
                ' return of 5 ends the run with no report.
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            Else '' here date should come from dispstk;s back colum
                ' Here the dialog appears only when a date is missing.
                If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                    If Sk_CallDateDialog(constring, 0) = 5 Then
                        cn.Close()
                        Exit Function
                    End If
                End If
            End If
            Dim rddt1, rddt2
            ' The month/day/year text copies are passed to the report alongside the raw Date
            ' values.
            rddt1 = Format(cdt1, "MM/dd/yyyy")
            rddt2 = Format(cdt2, "MM/dd/yyyy")
            cddt1 = cdt1
            cddt2 = cdt2

        ' The range picker offers two groupings, Head Quarter Wise and M.S.R. Wise, over the range
        ' 1 to 3000.
        Dim searchrange, fromrange, torange, searchstring
        'selecting values to get from the their
        searchrange = "|SL|Head Quarter Wise,M.S.R. Wise"
        fromrange = "1"
        torange = "3000"
        searchstring = "SELECT  TYPE"

        'code to call customerparty starting
        Call Sk_LoadCusparty(searchrange, 1, searchstring, torange, fromrange, 2, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        'code to call customerparty ending

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If
        Dim reporttype ' declaration of the order
        ' Cell (1,1) of the picker grid holds the choice, so a value of 1 gives report type 1 and
        ' any other value gives type 2.
        If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
            reporttype = 1
        Else
            reporttype = 2

        End If

        cn.Close() 'to close connection

        ' The new entry goes one above the current top, and columns 0 to 7 hold the title, form,
        ' connection string, text dates, raw dates and report type.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "MONTHLY MSR PARTY SHARING REPORT" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(rddt1)
        DispRecord(DispStack, 4) = CStr(rddt2)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(reporttype)

        Call SK_MSRShareReport(myform, constring, rddt1, rddt2, cdt1, cdt2, reporttype, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' Key "1" carries the new depth, because DispStack is passed by value and the caller sees
        ' the increment only through this result.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function

End Class
