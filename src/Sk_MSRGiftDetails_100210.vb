' Collects the settings for an MSR-wise gift details report and passes them to
' Sk_MSRGiftDetails_100210Sub. It first settles the date range, taking it from the caller or, when
' the universal report date is off and the passed dates are unset, from the company year range,
' and then shows the date dialog. A selection form then lists the MSRs with four print options,
' and the chosen rows are joined into comma-separated lists. The method adds a record to the
' caller's display stack and returns a ListDictionary holding the stack depth under "1" and the
' record array under "2".
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4
    Function Sk_MSRGiftDetails_100210(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failed connection or company query ends the report with nothing returned; other errors
        ' are suppressed, so every later step still runs after an earlier one fails.
        On Error Resume Next
        Dim retval1 As Object
        Dim mgtconnection As New clsPmsErrorLog()
        Dim ConnMgt As New ADODB.Connection
        ConnMgt.Open(constring)
        ' State 1 is adStateOpen, so any other state ends the report before the form is touched.
        If ConnMgt.State <> 1 Then Exit Function
        myform.Label3.Text = "" : myform.Text = ""
        ' cdt1 and cdt2 are not declared in this method, so they live outside it, and later steps
        ' read them rather than the parameters.
        cdt1 = cddt1 : cdt2 = cddt2
        Dim strmsrpcode As String = ""
        Dim datefrom1 As Date
        Dim strpsrreport As String = ""
        Dim rptsp1 As Integer, rptsp2 As Integer, rptsp3 As Integer, rptsp4 As Integer
        Dim p
        Dim strMsrcname4 As String = ""
        Dim ckdt1, ckdt2 As String
        Dim custmsrsql, custmsrsql1, prchkcondition, prinperkgs, prmsdoption2, prmsdsql1, prmsdcriteria, prmsdcolumnumber, prmsdreportname As String

        If UseReportDateUniv = False Then
            Dim cs As ADODB.Recordset, s As String
            cs = New ADODB.Recordset
            s = "SELECT yearfrom, yearto,prefix From company"
            cs.Open(s, ConnMgt, ADODB.CursorTypeEnum.adOpenStatic)
            If cs.State <> 1 Then ConnMgt.Close() : Exit Function
            ' An unset Date holds midnight of 1/1/0001, which equals "12:00:00 AM" after
            ' conversion, so a date the caller never filled falls back to the company year range.
            If (Not IsDate(cdt1)) Or cdt1 = ("12:00:00 AM") Or (Not IsDate(cdt2)) Or cdt2 = ("12:00:00 AM") Then
                cdt1 = CDate(cs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(cs.Fields("yearto").Value)
                cdt1.AddDays(1)
                datefrom1 = CDate(cs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If
            cs.Close()
            cs = Nothing
            retval1 = Sk_CallDateDialog(constring, 0)
            ' A dialog result of 5 cancels the report, and the connection is closed first.
            If retval1 = 5 Then ConnMgt.Close() : Exit Function
        Else
            If (Not IsDate(cdt1)) Or cdt1 = ("12:00:00 AM") Or (Not IsDate(cdt2)) Or cdt2 = ("12:00:00 AM") Then
                retval1 = Sk_CallDateDialog(constring, 0)
                If retval1 = 5 Then ConnMgt.Close() : Exit Function
            End If
        End If
        ckdt1 = Format(cdt1, "MM/dd/yyyy") : ckdt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1 : cddt2 = cdt2
        cddt1 = cdt1 : cddt2 = cdt2

        If Not IsDate(cdt1) Then ConnMgt.Close() : Exit Function
        If Not IsDate(cdt2) Then ConnMgt.Close() : Exit Function

        ckdt1 = Format(cdt1, "MM/dd/yyyy")
        ckdt2 = Format(cdt2, "MM/dd/yyyy")

        ' The query lists MSRs by name with number and pcode, and custmsrsql1 gives the matching
        ' column captions for the selection form.
        custmsrsql = "Select msrname,msrno,pcode From msr Order By msrname"
        custmsrsql1 = "MSR NAME,NO,PCODE"
        prchkcondition = "3500,1,1"
        prinperkgs = "1,1,1"
        prmsdoption2 = "MONTHLY BREAK-UP GIFT AMT,ROUNDED AMT FIGURE,PRINT ASM NAME,PRINT HQR NAME"

        prmsdsql1 = "SELECT"
        prmsdcriteria = "3500"
        prmsdcolumnumber = "1"
        prmsdreportname = "Select MSR Wise Report"
        Call Sk_LoadCusParty(custmsrsql, 0, custmsrsql1, prchkcondition, prinperkgs, 1, ConnMgt, 0, "", "", prmsdoption2, 1, prmsdsql1, prmsdcriteria, prmsdcolumnumber, 1, ConnMgt, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, 0, prmsdreportname, "", "", False)
        ' A ticked reject box means the user backed out, and Rows = 1 below means the grid holds
        ' only its header row with no MSRs.
        If SK_FrmCusparty.cbCheckReject.Checked Then ConnMgt.Close() : Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then ConnMgt.Close() : Exit Function
        Dim btch As Integer
        btch = 0
        ' If any row has column 1 set to 1, btch becomes 5 and only ticked rows are used; with
        ' none ticked, btch stays 0 and every row is taken. For example, if rows A and C are
        ' ticked and B is not, the lists hold A and C.
        For p = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            'CHECK BATCH
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(p, 1) = 1 Then
                btch = 5
                Exit For
            End If
        Next p
        For p = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If btch = 0 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(p, 1) = 1 Then
                If strmsrpcode = "" Then strmsrpcode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(p, 2) Else strmsrpcode = strmsrpcode & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(p, 2)
                ' Columns 3 and 4 pass through Val, so "12abc" becomes 12 and text with no leading
                ' number becomes 0, while column 2 is joined as it stands.
                If strpsrreport = "" Then strpsrreport = Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(p, 3)) Else strpsrreport = strpsrreport & "," & Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(p, 3))
                If strMsrcname4 = "" Then strMsrcname4 = Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(p, 4)) Else strMsrcname4 = strMsrcname4 & "," & Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(p, 4))
            End If
        Next p

        ' Rows 1 to 4 of the options grid become the four 0/1 flags rptsp1 to rptsp4, in the same
        ' order as the prmsdoption2 labels.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then rptsp1 = 1 Else rptsp1 = 0
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then rptsp2 = 1 Else rptsp2 = 0
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then rptsp3 = 1 Else rptsp3 = 0
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(4, 1) = 1 Then rptsp4 = 1 Else rptsp4 = 0
        SK_FrmCusparty.Close()

        ' DispStack is passed ByVal, so the caller sees the new depth only through the returned
        ' dictionary. DispRecord is an array, so these writes land in the caller's array.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Sale Expance Detail|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = ckdt1
        DispRecord(DispStack, 4) = ckdt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(btch)
        Call Sk_MSRGiftDetails_100210Sub(myform, constring, ckdt1, ckdt2, cdt1, cdt2, btch, strmsrpcode, strpsrreport, strMsrcname4, LoginOperator, RptMenuPath, RptLegend, letterformat, rptsp1, rptsp2, rptsp3, rptsp4)
        ''now normal report
        retval11.Clear()
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ' The Sub is given the connection string rather than ConnMgt, so closing ConnMgt here does
        ' not depend on the Sub.
        ConnMgt.Close()
        Return retval11
    End Function

End Class
