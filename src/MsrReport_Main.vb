' Produces the bill-wise MSR sale report. It settles a date range from the caller, the company
' year or a date dialog. It then shows a selection form for sale type and MSR and turns the ticks
' into a type code and a comma-joined MSR list. Finally it records these parameters on the
' caller's display stack, runs MsrReport, and returns the stack and records. Errors are suppressed
' throughout by On Error Resume Next, so a failing step does not stop later ones.
Imports adodb
Imports System.Collections.Specialized

Partial Public Class PmsMGTReportNet4
    Function MsrReport_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Int32 = 0)
        On Error Resume Next
        Dim mcon As New clsPmsErrorLog
        Dim msql As String, recusparty As Recordset, con As New Connection, i
        con.Open(constring)
        ' The output grid, label and form caption are cleared up front, so a cancelled run leaves
        ' them empty rather than showing the previous report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        cdt1 = cddt1
        cdt2 = cddt2
        Dim str_cusparty11, str_msr11 As String
        If UseReportDateUniv = False Then
            Dim recco As New adodb.Recordset
            Dim yearfrom As Date
            msql = "SELECT yearfrom, yearto,prefix From company"
            recco.Open(msql, con, CursorTypeEnum.adOpenStatic)
            ' An unset Date equals midnight of the first day, which the string "12:00:00 AM"
            ' converts to, so an unset bound matches this test and the company year bounds are
            ' used instead.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                cdt1 = recco.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = recco.Fields("yearto").Value
                cdt1.AddDays(+1)
                yearfrom = recco.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            recco.Close()
            ' The date dialog is shown on this path whether or not the company year was taken; a
            ' return of 5 ends the function with no result after closing the connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then con.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then con.Close() : Exit Function
            End If
        End If
        ' These MM/dd/yyyy strings are what MsrReport and the stacked record receive as the date
        ' range.
        str_cusparty11 = Format(cdt1, "MM/dd/yyyy")
        str_msr11 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim SupportedParty, list, cust_dist, label As String, CustDist As Integer, ParsedData
        SupportedParty = "|SL| SALE,TRANSFEROUT"
        list = "1"
        cust_dist = "3000"
        label = "SELECT SALE TYPE"
        ' Opens the selection form with the two sale types from SupportedParty and the MSR list
        ' from the msr table sorted by name; its grids are read back below.
        Call Sk_LoadCusparty(SupportedParty, 1, label, cust_dist, list, 1, con, 0, "", "", "select msrname,msrno from msr ORDER BY msrname", 0, "MSR NAME,NO", "3000,1000", "1", 1, con, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type / MSR Wise Report", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            con.Close()
            Exit Function
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                con.Close()
                Exit Function
            End If
            ' Both sale-type rows ticked or both unticked give 3, only the first gives 1, only the
            ' second gives 2; for example ticks 1 and 0 give CustDist = 1.
            If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
                CustDist = 3
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    CustDist = 1
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                        CustDist = 2
                    End If
                End If
            End If


            Dim checkboxselected As Integer, ij As Object, saddr As String, k As Integer
            checkboxselected = 0
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                con.Close()
                Exit Function
            End If
            ' Column 1 holds the tick and column 3 the MSR number; ticks on rows with numbers 12
            ' and 15 give saddr = "12,15".
            For ij = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ij, 1) = 1 Then
                    If saddr = "" Then
                        saddr = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ij, 3)
                    Else
                        saddr = saddr & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ij, 3)
                    End If
                    k = k + 1
                    checkboxselected = checkboxselected + 1

                End If
            Next

            ' With no MSR ticked, every listed MSR number is joined, so an empty choice means all
            ' MSRs.
            If checkboxselected = 0 Then
                For ij = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If saddr = "" Then
                        saddr = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ij, 3)
                    Else
                        saddr = saddr & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ij, 3)
                    End If
                    k = k + 1
                Next
            End If


            con.Close()
            ' A new stack entry stores the report title, form, connection string, dates, type code
            ' and MSR list, so the report can be re-run from these slots later.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Bill Wise MSR Wise Sale Report|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = str_cusparty11
            DispRecord(DispStack, 6) = str_msr11
            DispRecord(DispStack, 7) = CStr(CustDist)
            DispRecord(DispStack, 8) = saddr
            Call MsrReport(myform, constring, str_cusparty11, str_msr11, cdt1, cdt2, CustDist, saddr, LoginOperator, RptMenuPath, RptLegend, letterformat)
            ' The result is keyed "1" for the new stack depth and "2" for the record array,
            ' because the ByVal parameters do not carry these changes back to the caller.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If

    End Function


End Class
