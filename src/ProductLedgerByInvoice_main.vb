' Builds and runs the product ledger by invoice report. It first settles a date range, either from
' the arguments or from the company table's year limits, and a date dialog can cancel the run.
' Next it asks the user to choose among SALE and TRANSFEROUT and turns the ticks into a type code.
' Finally it pushes the run's parameters onto the display stack, calls ProductLedgerByInvoice, and
' returns the stack through the shared retval11 dictionary.
Partial Public Class PmsMGTReportNet4

    Function ProductLedgerByInvoice_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, _
    ByVal cddt1 As Date, ByVal cddt2 As Date, _
    ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any failure, such as the connection open or a missing field, is skipped and the next
        ' statement runs, so later values can keep their defaults.
        On Error Resume Next

        Dim erlog As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        cn.Open(constring)

        myform.Label3.Text = "" : myform.Text = ""

        cdt1 = cddt1 : cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            Dim StrCheck As String = "SELECT yearfrom, yearto,prefix From company"


            rs.Open(StrCheck, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' An unset Date reads as midnight of the default day, so comparing with "12:00:00 AM"
            ' treats it as empty.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or _
            cdt2 = "12:00:00 AM" Then
                ' The one-day subtraction and addition cancel out, so cdt1 ends equal to yearfrom.
                cdt1 = rs.Fields!YearFrom.Value
                cdt1 = cdt1.AddDays(-1)
                cdt2 = rs.Fields!YearTo.Value
                cdt1 = cdt1.AddDays(1)

                Dim dt1 As Date : dt1 = rs.Fields!YearFrom.Value
                dt1 = cdt1.AddDays(-1)

            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If


            rs.Close()
            ' A dialog result of 5 ends the run before the report, closing the connection first.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or _
             cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If


        Dim dt1x As String = Format(cdt1, "MM/dd/yyyy")
        Dim dt2x As String = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1 : cddt2 = cdt2

        Dim inputlist As String = "|SL|SALE,TRANSFEROUT"
        Dim ctrlid As String = "3000"
        Dim ctrlstatus As String = "1"
        Dim msg As String = "SELECT TYPE"
        Dim reportname As String = "Select Invoice Type Report"

        Call Sk_LoadCusparty(inputlist, 1, msg, ctrlid, ctrlstatus, 1, cn, _
                              0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", _
                              0, 0, 0, 0, 0, 0, 0, False, reportname, "", "", False)
        ' When the reject box is ticked, the type mapping is skipped and ty1 stays 0, but the
        ' report still runs.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            GoTo nxp1
        End If
        Dim ty1 As Long

        ' A single row is only the header, so there is nothing to read.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then : cn.Close() : Exit Function : End If

        ' Column 1 of grid rows 1 and 2 holds 1 or 0. Both or neither ticked gives 3, only row 1
        ' gives 1, and only row 2 gives 2.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) _
        Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            ty1 = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                ty1 = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    ty1 = 2
                End If
            End If
        End If
        cn.Close()

nxp1:
        ' Slots 0 to 7 of the new frame hold the title tag, form, connection string, date strings,
        ' dates and type.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = reportname & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = dt1x
        DispRecord(DispStack, 4) = dt2x
        DispRecord(DispStack, 5) = cdt1
        DispRecord(DispStack, 6) = cdt2
        DispRecord(DispStack, 7) = ty1


        Call ProductLedgerByInvoice(myform, constring, dt1x, dt2x, cdt1, cdt2, ty1, LoginOperator, RptMenuPath, RptLegend, 0)
        ' The caller reads the new stack depth under key "1" and the record array under key "2".
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11


    End Function
End Class
