' Three entry points prepare product-wise sale reports: one by RSM, one by DSM, and one for RSM by
' ASM. Each settles a date range, shows a picker of people, collects the chosen values into a
' comma list, pushes a display-stack entry and then calls the matching report builder. They share
' cdt1, cdt2, ADOStrcnn and retval11, which are not declared in these methods, and they read
' results back from the SK_FrmCusparty form that Sk_LoadCusparty fills. The steps run in a fixed
' order: resolve dates, show the date dialog, show the picker, read the ticks, record the stack
' entry, build the report, return the stack. Every early exit returns Nothing.
Option Strict Off
Option Explicit On


Partial Public Class PmsMGTReportNet4

    '===============
    'PRODUCT WISE BY RSM
    '===============
    Public Function RsmSaleReportProd_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failing statement is skipped and the next one runs, so a failed open or query does not
        ' stop the method.
        On Error Resume Next
        '----------
        Dim objErrorLoging As New clsPmsErrorLog

        Dim cnt As ADODB.Connection
        Dim rs1 As ADODB.Recordset
        Dim sqlstring As String
        Dim records As Integer
        Dim cdtfrom1 As String
        Dim cdtto2 As String
        Dim cdtfrom As Date
        Dim I As Object
        '----------
        cnt = New ADODB.Connection
        ' ADOStrcnn, cdt1 and cdt2 live outside this method, so they keep the values set here
        ' after it returns.
        ADOStrcnn = constring
        cnt.Open(ADOStrcnn)
        cdt1 = cddt1
        cdt2 = cddt2
        ' When UseReportDateUniv is False, missing dates fall back to the company year and the
        ' date dialog is always shown. Otherwise the dialog appears only when a date is missing.
        If (UseReportDateUniv = False) Then
            rs1 = New ADODB.Recordset
            sqlstring = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(sqlstring, cnt, ADODB.CursorTypeEnum.adOpenStatic)
            ' Comparing with "12:00:00 AM" converts the string to the default Date (midnight, year
            ' 1), so this test catches a date that was never set.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                ' Both ends are replaced even if only one was missing. An unset cddt2 with a valid
                ' cddt1 still gives the range yearfrom to yearto.
                cdt1 = rs1.Fields("yearfrom").Value
                ''CHANGE 12-12-2012
                cdt1.AddDays(-1)
                ''-------------------
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)
                cdtfrom = rs1.Fields("yearfrom").Value
                ''CHANGE 12-12-2012
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs1.Close()
            ' When the date dialog returns 5, the connection is closed and the method stops before
            ' any picker is shown.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                cnt.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    cnt.Close()
                    Exit Function
                End If
            End If
        End If
        ' The MM/dd/yyyy strings go to the builder and the stack entry, while cdt1 and cdt2 keep
        ' the Date values. Day 5 of month 3 becomes "03/05/" followed by the year.
        cdtfrom1 = Format(cdt1, "MM/dd/yyyy")
        cdtto2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        '--------------
        sqlstring = "select rsmname,rsmno from rsm"
        Dim rsmSearchfield As String
        Dim rsmWidthofcolm As String
        Dim rsmHiddencolm As String
        ' These three strings fill the column settings that Sk_LoadCusparty takes after the query.
        ' Two widths are given, one for each selected column.
        rsmSearchfield = "1"
        rsmWidthofcolm = "3000,1000"
        rsmHiddencolm = "SELECT RSM NAME,NO"

        ' Sk_LoadCusparty gives no result back. What the user chose is read afterwards from
        ' SK_FrmCusparty's checkbox and grid.
        Call Sk_LoadCusparty(sqlstring, 0, rsmHiddencolm, rsmWidthofcolm, rsmSearchfield, 1, cnt, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A checked reject box ends the method with no stack entry and no report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cnt.Close()
            Exit Function
        End If

        Dim cc As Integer
        Dim rstot1009 As String
        Dim cnt10091 As Integer
        Dim pp As Object
        Dim pp1 As Object
        Dim pp2 As Object
        cc = 0
        ' The loops below start at row 1, so a grid with a single row has nothing to pick and the
        ' method stops.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cnt.Close()
            Exit Function
        End If
        ' Column 1 marks a chosen row with 1, and column 3's value is appended with commas.
        ' Ticking rows holding 4 and 9 gives "4,9".
        For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 1) = 1 Then
                If rstot1009 = "" Then
                    rstot1009 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                Else
                    rstot1009 = rstot1009 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                End If
                cnt10091 = cnt10091 + 1
                cc = cc + 1
            End If
        Next
        ' With nothing ticked, every row is taken, so no selection means all. Three unticked rows
        ' holding 4, 7 and 9 give "4,7,9".
        If cc = 0 Then
            For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If rstot1009 = "" Then
                    rstot1009 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                Else
                    rstot1009 = rstot1009 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                End If
                cnt10091 = cnt10091 + 1
            Next
        End If

        cnt.Close()
        ' DispStack is passed ByVal, so the raised depth reaches the caller only through the
        ' returned dictionary.
        DispStack = DispStack + 1
        ' Slot 0 packs title, "PMS" and 5 with "|" separators. Slots 1 to 7 keep the form,
        ' connection string, both date forms and the selection list.
        DispRecord(DispStack, 0) = "Product Wise rsm Wise Sale Report" & "|" & "PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdtfrom1
        DispRecord(DispStack, 4) = cdtto2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = rstot1009

        ' The report is built before the stack is returned, so the caller gets the new entry only
        ' after this call has finished.
        RsmSaleReportProd(myform, constring, cdtfrom1, cdtto2, cdt1, cdt2, rstot1009, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' Key "1" carries the new stack depth and key "2" the display array with the row just
        ' written.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
    '===============

    '===============
    'PRODUCT WISE BY DSM
    Public Function DsmSaleReportProd_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Same flow as the RSM product report, but the picker lists the dsm table, and the stack
        ' title and builder are the DSM ones.
        On Error Resume Next
        '----------
        Dim objErrorLoging As New clsPmsErrorLog

        Dim cnt As ADODB.Connection
        Dim rs1 As ADODB.Recordset
        ' These locals have no type, so under Option Strict Off they are Object and hold whatever
        ' is assigned.
        Dim sqlstring
        Dim records
        Dim cdtfrom1
        Dim cdtto2
        Dim cdtfrom As Date
        Dim I
        '----------
        cnt = New ADODB.Connection
        ADOStrcnn = constring
        cnt.Open(ADOStrcnn)
        cdt1 = cddt1
        cdt2 = cddt2
        If (UseReportDateUniv = False) Then
            rs1 = New ADODB.Recordset
            sqlstring = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(sqlstring, cnt, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs1.Fields("yearfrom").Value
                ''CHANGE 12-12-2012
                cdt1.AddDays(-1)
                ''-------------------
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)
                cdtfrom = rs1.Fields("yearfrom").Value
                ''CHANGE 12-12-2012
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs1.Close()
            ' As in the RSM version, a return of 5 closes the connection and stops before the
            ' picker.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                cnt.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    cnt.Close()
                    Exit Function
                End If
            End If
        End If
        cdtfrom1 = Format(cdt1, "MM/dd/yyyy")
        cdtto2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        '--------------
        sqlstring = "select dsmname,dsmno from dsm"
        Dim rsmSearchfield
        Dim rsmWidthofcolm
        Dim rsmHiddencolm
        rsmSearchfield = "1"
        rsmWidthofcolm = "3000,1000"
        rsmHiddencolm = "SELECT DSM NAME,NO"

        Call Sk_LoadCusparty(sqlstring, 0, rsmHiddencolm, rsmWidthofcolm, rsmSearchfield, 1, cnt, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cnt.Close()
            Exit Function
        End If

        Dim cc
        Dim rstot1009
        Dim cnt10091
        Dim pp
        Dim pp1
        Dim pp2

        cc = 0
        ' Same selection rule as above: ticked rows in column 1 contribute their column 3 value,
        ' and no ticks means every row.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cnt.Close()
            Exit Function
        End If
        For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 1) = 1 Then
                If rstot1009 = "" Then
                    rstot1009 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                Else
                    rstot1009 = rstot1009 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                End If
                cnt10091 = cnt10091 + 1
                cc = cc + 1
            End If
        Next
        If cc = 0 Then
            For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If rstot1009 = "" Then
                    rstot1009 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                Else
                    rstot1009 = rstot1009 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                End If
                cnt10091 = cnt10091 + 1
            Next
        End If

        cnt.Close()
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Product Wise DSM Wise Sale Report" & "|" & "PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        ' The untyped values are turned to strings, so the record holds the same kind of text as
        ' the RSM version.
        DispRecord(DispStack, 3) = CStr(cdtfrom1)
        DispRecord(DispStack, 4) = CStr(cdtto2)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(rstot1009)

        ' DsmSaleReportProd receives the comma list of chosen values along with both date forms.
        DsmSaleReportProd(myform, constring, cdtfrom1, cdtto2, cdt1, cdt2, rstot1009, LoginOperator, RptMenuPath, RptLegend, letterformat)
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
    '===============

    '===============
    'FOR NEW SALE REPORT OF RSM BY ASM
    '===============
    Public Function RsmSaleReportNew_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Unlike the two methods above, this one clears the target form first and closes the
        ' picker form after reading it.
        On Error Resume Next
        '----------
        Dim objErrorLoging As New clsPmsErrorLog

        Dim cnt As New ADODB.connection
        cnt.Open(constring)
        ' Emptying the grid, label and caption on myform means that an early exit leaves a blank
        ' form instead of an earlier report.
        myform.MSHFlexGrid1.Rows = 0  ''BUG FOR BLANK
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        Dim rs1 As ADODB.Recordset
        Dim sqlstring As String
        Dim records As Integer
        Dim cdtfrom1 As String
        Dim cdtto2 As String
        Dim cdtfrom As Date
        Dim I As Object
        '----------
        cdt1 = cddt1
        cdt2 = cddt2
        If (UseReportDateUniv = False) Then
            rs1 = New ADODB.Recordset
            sqlstring = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(sqlstring, cnt, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs1.Fields("yearfrom").Value
                ''CHANGE 12-12-2012
                cdt1.AddDays(-1)
                ''-------------------
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)
                cdtfrom = rs1.Fields("yearfrom").Value
                ''CHANGE 12-12-2012
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs1.Close()
            ' When the dialog returns 5, the method ends here without showing the picker.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    Exit Function
                End If
            End If
        End If
        cdtfrom1 = Format(cdt1, "MM/dd/yyyy")
        cdtto2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        '--------------
        sqlstring = "select rsmname,rsmno from rsm" & " ORDER BY rsmname"
        Dim rsmSearchfield As String
        Dim rsmWidthofcolm As String
        Dim rsmHiddencolm As String
        rsmSearchfield = "1"
        rsmWidthofcolm = "3000,1000"
        rsmHiddencolm = "RSM NAME,NO"
        Dim messageCaption As String

        ' The picker's caption comes from messageCaption instead of the fixed "Select The Range"
        ' text used above.
        messageCaption = "Select RSM Wise Report"
        Call Sk_LoadCusparty(sqlstring, 0, rsmHiddencolm, rsmWidthofcolm, rsmSearchfield, 1, cnt, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, messageCaption, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Exit Function
        End If

        Dim cc As Integer
        Dim rstot1009 As String
        Dim cnt10091 As Integer
        Dim pp As Object
        Dim pp1 As Object
        Dim pp2 As Object

        cc = 0
        ' A single grid row means there is no entry to choose, so nothing is pushed or reported.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If
        For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' Ticked rows (column 1 equal to 1) are joined by their column 3 values. Ticking the
            ' second and third of three rows holding 2, 5 and 8 gives "5,8".
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 1) = 1 Then
                If rstot1009 = "" Then
                    rstot1009 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                Else
                    rstot1009 = rstot1009 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                End If
                cnt10091 = cnt10091 + 1
                cc = cc + 1
            End If
        Next
        ' No ticks falls back to all rows, matching the other two methods.
        If cc = 0 Then
            For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If rstot1009 = "" Then
                    rstot1009 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                Else
                    rstot1009 = rstot1009 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                End If
                cnt10091 = cnt10091 + 1
            Next
        End If

        ' The picker form is closed only after its grid has been read, since the loops above read
        ' from it.
        SK_FrmCusparty.Close()

        cnt.Close()

        DispStack = DispStack + 1
        ' The title differs, but the slot layout of the stack row matches the other two methods.
        DispRecord(DispStack, 0) = "Sale Report Of RSM By ASM" & "|" & "PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdtfrom1
        DispRecord(DispStack, 4) = cdtto2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = rstot1009

        ' RsmSaleReportNew gets the same arguments as the other builders: both date forms, the
        ' selection list and the display options.
        RsmSaleReportNew(myform, constring, cdtfrom1, cdtto2, cdt1, cdt2, rstot1009, LoginOperator, RptMenuPath, RptLegend, letterformat)
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ' The new depth and the array go back in the same two keys as above, so callers can treat
        ' all three methods alike.
        Return retval11

    End Function
    '===============

End Class
