' Gathers the date range and the user's sale-type and MSR choices for the product-wise MSR
' performance report, then runs it through SalesAnalysisMsrProduct. The range comes from the
' caller or, when unset, from the company's yearfrom/yearto, and Sk_CallDateDialog may then ask
' for it. Sk_LoadCusparty shows SK_FrmCusparty, whose check box and two grids are read back once
' it returns. The request is also pushed onto the DispStack/DispRecord display stack. Every early
' exit returns k, an unassigned Object, so callers get Nothing instead of the ListDictionary.
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' DispStack arrives ByVal, so its increased value reaches the caller only through key "1" of
    ''' the returned ListDictionary.
    ''' </summary>
    Function SalesAnalysisMsrProduct_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Apart from opening the connection and reading the company dates, a failing step carries
        ' on with the next line instead of stopping, so later steps can run on unset values.
        On Error Resume Next
        Dim k, m As Object
        Dim xlsmsg As New clsPmsErrorLog
        Dim Conn As New ADODB.Connection
        Dim pcholdreport As Integer
        Dim rsobj As ADODB.Recordset
        Dim strsql As String
        Conn.Open(constring)
        If Err.Number <> 0 Then Return k

        ' The form is blanked before any dialog opens, so a cancelled run leaves it empty.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""

        myform.Text = ""

        ' cdt1 and cdt2 are declared outside this function and hold the working range that is
        ' formatted and stored below.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            rsobj = New ADODB.Recordset
            strsql = "SELECT yearfrom, yearto,prefix From company"
            Err.Clear()
            rsobj.Open(strsql, Conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If Err.Number <> 0 Then Conn.Close() : Return k
            ' A date that fails IsDate or equals a bare midnight value counts as unset, and the
            ' company's financial year takes its place.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsobj.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsobj.Fields("yearto").Value
                cdt1.AddDays(1)

                Dim dcdfrom As Date = rsobj.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsobj.Close()
            ' On this branch the date dialog always opens, and a result of 5 ends the run.
            If Sk_CallDateDialog(constring, 0) = 5 Then Conn.Close() : Return k
        Else

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then Conn.Close() : Return k
            End If
        End If
        Dim dt1, dt2 As String
        ' Fixed month/day/year text does not depend on the regional date format.
        dt1 = Format(cdt1, "MM/dd/yyyy")
        dt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim hniall As String
        ' Supplies the sale-type choices for the selection dialog.
        hniall = "|SL|SALE,TRANSFEROUT"
        Dim defalutqty As String
        Dim defalutamt As String
        Dim prodreportval As String
        Dim rptheaderval As String
        Dim msrnameval As String
        Dim colsizemsr As String
        Dim erCaptions As String

        defalutqty = "1"
        defalutamt = "3000"
        prodreportval = "SELECT SALE TYPE"

        msrnameval = "SELECT msrname,msrno from msr ORDER BY msrname"

        rptheaderval = "MSR NAME,NO."

        colsizemsr = "3000,1000"

        erCaptions = "Select Invoice Type / MSR Wise Report"

        ' Opens the selection dialog with the sale-type list and the MSR query, shown as name and
        ' number columns 3000 and 1000 wide.
        Sk_LoadCusparty(hniall, 1, prodreportval, defalutamt, defalutqty, 1, Conn, 0, "", "", msrnameval, 0, rptheaderval, colsizemsr, defalutqty, 1, Conn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, erCaptions, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Conn.Close()
            Return k

        ElseIf (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
            pcholdreport = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            pcholdreport = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            pcholdreport = 2
        End If
        Dim ii As Integer
        Dim rejewhere As String
        Dim msrnonewwhere As Integer
        ii = 0

        ' One row is only the header, so there are no MSRs to choose from.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            Conn.Close()
            Return k
        End If


        ' Column 1 is the tick flag and column 3 is the value collected. For example, ticked rows
        ' holding 12 and 15 give "12,15".
        For m = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(m, 1) = 1 Then
                If rejewhere = "" Then
                    rejewhere = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(m, 3)
                Else
                    rejewhere = rejewhere & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(m, 3)
                End If
                msrnonewwhere = msrnonewwhere + 1
                ii = ii + 1
            End If
        Next
        ' When nothing is ticked, every row is taken, so the report covers all listed MSRs.
        If ii = 0 Then
            For m = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If rejewhere = "" Then
                    rejewhere = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(m, 3)
                Else
                    rejewhere = rejewhere & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(m, 3)
                End If
                msrnonewwhere = msrnonewwhere + 1
            Next
        End If

        Conn.Close()
        ' The new entry stores the title with its |PMS|5 tag, the form, the connection string,
        ' both date forms, the report choice and the MSR list.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Product Wise Overall Performance" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = dt1
        DispRecord(DispStack, 4) = dt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(pcholdreport)
        DispRecord(DispStack, 8) = rejewhere
        SalesAnalysisMsrProduct(myform, constring, dt1, dt2, cdt1, cdt2, pcholdreport, rejewhere, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' retval11 is declared outside this function. Key "1" carries the new stack depth and key
        ' "2" the record table.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
End Class
