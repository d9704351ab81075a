' Builds the monthly MSR-wise and ASM-wise sale reports by first collecting the user's choices and
' then handing them to the report routines. Each entry function resolves a date range, opens the
' SK_FrmCusparty picker with a list query, and reads the selected rows from its grids into a
' comma-separated list of numbers. The dates and selections are then pushed as a new entry onto
' the DispRecord stack before the report routine runs. cdt1, cdt2 and retval11 are not declared
' here, so they are shared state that the date dialog and the callers also see.
Imports VB = Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports System.Math
Imports stdole
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' The stack count comes back through the returned ListDictionary under key "1" because
    ''' DispStack is passed ByVal. The DispRecord array comes back under key "2".
    ''' </summary>
    Function MsrSaleReportMonthly_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any statement that raises an error is skipped and execution carries on with the next
        ' line, so nothing here stops on a failed query or grid read.
        On Error Resume Next
        Dim PmsErrObj As New clsPmsErrorLog
        Dim con As New ADODB.Connection, rssqlmain As ADODB.Recordset
        con.Open(constring)
        myform.MSHFlexGrid1.Rows = 0 : myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        ' The shared dates start from the caller's values. Either the company year or the date
        ' dialog may then replace them.
        cdt1 = cddt1 : cdt2 = cddt2
        Dim tmpdt11 As Date
        If UseReportDateUniv = False Then
            rssqlmain = New ADODB.Recordset
            Dim str1 As String, str3 As String
            str3 = "SELECT yearfrom, yearto,prefix From company"
            rssqlmain.Open(str3, con, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date that shows as bare midnight counts as unset. If either bound is unset, the
            ' range falls back to the company's yearfrom and yearto columns.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rssqlmain.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rssqlmain.Fields("yearto").Value
                cdt1.AddDays(1)
                tmpdt11 = rssqlmain.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rssqlmain.Close()
            Dim iChoice As Short
            ' In this branch the date dialog is always shown. A return of 5 closes the connection
            ' and ends the function with no report and no returned dictionary.
            If Sk_CallDateDialog(constring, 0) = 5 Then con.Close() : Exit Function
        Else
            ' When the universal report date is in use, the dialog is shown only if a bound is
            ' still unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                Dim iChoice As Short
                If Sk_CallDateDialog(constring, 0) = 5 Then con.Close() : Exit Function
            End If
        End If
        Dim ReprtHdr4 As String
        ' The headers take whatever the shared dates hold after the dialog, formatted as
        ' month/day/four-digit year.
        ReprtHdr4 = Format(cdt1, "MM/dd/yyyy")
        Dim ReprtHdr5 As String
        ReprtHdr5 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2
        Dim selstr1 As String = "|SL|SALE,TRANSFEROUT" ' 1 flag refers Level
        Dim Lvl As String = "1", Lvlwisitm As String = "3000" ' item level on which we wise data of item if combitem then used 1
        Dim ReprtHdr12 As String = "SELECT SALE TYPE", lbltext As String = "MSR NAME,NO", strs1 As String = "SELECT msrname,msrno from msr"
        Dim ReprtHdr13 As String = "3000,1000", IgnoreFieldName As String = "", SetFormCaption As String = "Select Invoice  Type / MSR Wise Report", SetFormTop = 0, SetFormLeft = 0, TblName210 As String = ""
        ' Opens the picker with the SALE and TRANSFEROUT choices in its first grid and the msr
        ' table's name and number in its second grid.
        Call SK_LoadCusparty(selstr1, 1, ReprtHdr12, Lvlwisitm, Lvl, 1, con, 0, "", "", strs1, 0, lbltext, ReprtHdr13, Lvl, 1, con, IgnoreFieldName, 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, SetFormCaption, "", "", False)
        ' If the picker was rejected, the function closes the connection and leaves.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then con.Close() : Exit Function
        Dim Str1Qty As Integer
        ' Because And binds tighter than Or, this tests for both of the first grid's rows holding
        ' 1 or both holding 0, and either case gives code 3. If only row 1 holds 1 the code is 1,
        ' and if only row 2 holds 1 it is 2. For example, row 1 = 0 and row 2 = 1 gives 2.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
            Str1Qty = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                Str1Qty = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                Str1Qty = 2
            End If
        End If

        Dim tmpctr As Integer
        Dim i As Object
        Dim tmpctr1 As Integer
        Dim tmpstr2 As String
        tmpctr1 = 0
        ' A grid with a single row has no data rows to choose from, so the function exits with no
        ' report.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then con.Close() : Exit Function
        ' Joins column 3 of every row whose column 1 is 1. For example, flagged rows holding 7 and
        ' 12 give "7,12".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                If tmpstr2 = "" Then
                    tmpstr2 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                Else
                    tmpstr2 = tmpstr2 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                End If
                tmpctr = tmpctr + 1
                tmpctr1 = tmpctr1 + 1
            End If
        Next i
        ' If no row was flagged, every row's column 3 is joined instead, so the report covers all
        ' MSRs.
        If tmpctr1 = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If tmpstr2 = "" Then
                    tmpstr2 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                Else
                    tmpstr2 = tmpstr2 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                End If
                tmpctr = tmpctr + 1
            Next i
        End If
        con.Close()



        DispStack = DispStack + 1
        ' The stack slots mirror the report call below: title with legend, form, connection
        ' string, header dates, raw dates, sale-type code and MSR list.
        DispRecord(DispStack, 0) = "Monthly Msr Wise Product Wise Sale Report|PMS|" & RptLegend
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = ReprtHdr4
        DispRecord(DispStack, 4) = ReprtHdr5
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(Str1Qty)
        DispRecord(DispStack, 8) = tmpstr2

        ' The report routine receives the formatted header dates, the raw dates, the sale-type
        ' code (1, 2 or 3) and the joined MSR numbers.
        MsrSaleReportMonthly(myform, constring, ReprtHdr4, ReprtHdr5, cdt1, cdt2, Str1Qty, tmpstr2, LoginOperator, RptMenuPath, RptLegend, letterformat)
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
    ''' <summary>
    ''' Follows the same date and picker flow as the MSR version. It has one ASM list and no
    ''' sale-type choice, so its stack entry has slots 0 to 7 with the ASM list in slot 7.
    ''' </summary>
    Function AsmSaleReportMonthly_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim PmsErrObj As New clsPmsErrorLog
        Dim con As New ADODB.Connection, rssqlmain As ADODB.Recordset
        con.Open(constring)
        myform.MSHFlexGrid1.Rows = 0 : myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        cdt1 = cddt1 : cdt2 = cddt2
        Dim tmpdt11 As Date
        If UseReportDateUniv = False Then
            rssqlmain = New ADODB.Recordset
            Dim str1 As String, str3 As String
            str3 = "SELECT yearfrom, yearto,prefix From company"
            rssqlmain.Open(str3, con, ADODB.CursorTypeEnum.adOpenStatic)
            ' Unset bounds are replaced by the company year, as in the MSR version.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rssqlmain.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rssqlmain.Fields("yearto").Value
                cdt1.AddDays(1)
                tmpdt11 = rssqlmain.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rssqlmain.Close()
            Dim iChoice As Short
            ' A dialog result of 5 ends the function with no report.
            If Sk_CallDateDialog(constring, 0) = 5 Then con.Close() : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                Dim iChoice As Short
                If Sk_CallDateDialog(constring, 0) = 5 Then con.Close() : Exit Function
            End If
        End If
        Dim ReprtHdr4 As String
        ReprtHdr4 = Format(cdt1, "MM/dd/yyyy")
        Dim ReprtHdr5 As String
        ReprtHdr5 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2
        Dim strs1 As String = "select asmname,asmno from asm ORDER BY asmname", ReprtHdr13 As String = "1"
        Dim lbltext As String = "ASM NAME,NO", ReprtHdr12 As String = "3000,1000"
        Dim IgnoreFieldName As String = "", SetFormCaption As String = "Select ASM Name", SetFormTop = 0, SetFormLeft = 0, TblName210 As String = ""
        ' Here the ASM query is the picker's only list and it fills MSHFlexGrid1, which is why the
        ' selection is read from that grid rather than MSHFlexGrid2.
        Call SK_LoadCusparty(strs1, 0, lbltext, ReprtHdr12, ReprtHdr13, 1, con, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, SetFormCaption, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then con.Close() : Exit Function
        Dim i As Object, tmpctr As Integer
        Dim tmpctr1 As Integer
        Dim tmpstr1 As String
        tmpctr1 = 0
        ' A picker showing only its header row yields nothing to report.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then con.Close() : Exit Function
        ' Flagged rows contribute their column 3 value to the comma-separated ASM list.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                If tmpstr1 = "" Then
                    tmpstr1 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    tmpstr1 = tmpstr1 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                tmpctr = tmpctr + 1
                tmpctr1 = tmpctr1 + 1
            End If
        Next i
        ' With nothing flagged, all listed ASMs are included.
        If tmpctr1 = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If tmpstr1 = "" Then
                    tmpstr1 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    tmpstr1 = tmpstr1 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                tmpctr = tmpctr + 1
            Next i
        End If
        con.Close()
        DispStack = DispStack + 1
        ' The title carries the "|PMS|" marker and the caller's legend, in the same format as the
        ' MSR entry.
        DispRecord(DispStack, 0) = "Monthly ASM Wise Product Wise Sale Report|PMS|" & RptLegend
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = ReprtHdr4
        DispRecord(DispStack, 4) = ReprtHdr5
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = tmpstr1

        ' Unlike the MSR call, no sale-type code is passed; only the dates and the ASM list go to
        ' the report routine.
        AsmSaleReportMonthly(myform, constring, ReprtHdr4, ReprtHdr5, cdt1, cdt2, tmpstr1, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' The result is a fresh dictionary with the updated stack count under "1" and the stack
        ' array under "2".
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
End Class
