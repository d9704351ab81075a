' Collects a date range and a set of ASM codes, then runs the ASM-wise product sales report and
' returns the report-navigation state. It opens an ADO connection and clears the form. It settles
' the dates from the company year or a date dialog. It shows an ASM picker through Sk_LoadCusparty
' and reads the ticks back from SK_FrmCusparty's grid. It then records the run in DispRecord and
' calls SalesAnalysisAsmProduct.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsMGTReportNet4
	
#Region "Report Pending ASM Wise - 1  - 06 - Today's Sales Analysis ASM wise (To Month Value) (REP_NAME-F10-ASM)"

    Function SalesAnalysisAsmProduct_Main(ByVal myform As Object, ByVal constring As String, _
                                                    ByVal UseReportDateUniv As Object, _
                                                    ByVal cddt1 As Date, _
                                                    ByVal cddt2 As Date, _
                                                    ByVal DispStack As Object, _
                                                    ByVal DispRecord As Object(,), _
                                                    ByVal LoginOperator As String, _
                                                    Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", _
                                                    Optional ByVal letterformat As Integer = 0)

        ' Any failing statement, including the connection Open or a field read, is skipped and
        ' execution continues with the next line.
        On Error Resume Next
        Dim i As Object
        Dim objcommon As New clsPmsErrorLog
        Dim con1 As New ADODB.Connection
        con1.Open(constring)
        ' The grid and captions are cleared before any early exit, so a cancelled run leaves the
        ' form empty.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.Label3.Text = ""
        myform.Text = ""

        Dim rssys As ADODB.Recordset
        Dim strsql, frdate, todate As String
        cdt1 = cddt1
        cdt2 = cddt2
        ' Without the universal report date, an unset range is replaced by the company table's
        ' yearfrom and yearto. The date dialog is then shown in every case.
        If UseReportDateUniv = False Then
            rssys = New ADODB.Recordset
            strsql = "SELECT yearfrom, yearto,prefix From company"
            rssys.Open(strsql, con1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A date equal to "12:00:00 AM" has no date part, so it is treated the same as a
            ' missing date.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = CType(rssys.Fields("yearfrom").Value, DateTime)
                cdt1.AddDays(-1)
                cdt2 = CType(rssys.Fields("yearto").Value, DateTime)
                cdt1.AddDays(1)
                Dim cdtvoucherstartdate As Date = CType(rssys.Fields("yearfrom").Value, DateTime)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2

            End If
            rssys.Close()
            If Sk_CallDateDialog(constring, 0) = 5 Then con1.Close() : Exit Function
        Else
            ' With the universal date, the dialog appears only when either date is missing or has
            ' no date part.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then con1.Close() : Exit Function
            End If
        End If

        ' Month-first strings are what is passed on to the report and stored for navigation.
        frdate = Format(cdt1, "MM/dd/yyyy")
        todate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        If Not IsDate(cdt1) Then
            con1.Close()
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            con1.Close()
            Exit Function
        End If
        Dim strsqlstr, lbcap, colwidstr, colalign, banner As String
        strsqlstr = "select asmname,asmno from asm order by asmname"
        lbcap = "ASM NAME,ASM NO"
        colwidstr = "2500,1200"
        colalign = "1,1"
        banner = "Select ASM Wise Report"
        ' Lists every ASM sorted by name in a selectable grid with name and number columns.
        Sk_LoadCusparty(strsqlstr, 0, lbcap, colwidstr, colalign, 1, con1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, banner, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then con1.Close() : Exit Function
        Dim strasmcode As String
        ' One row means the grid holds only its header, so there is no ASM to report on.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            con1.Close()
            Exit Function
        End If
        Dim i1, slno As Integer
        i1 = 0
        ' Column 1 holds 1 for a ticked row and column 3 holds the code. For example, ticked codes
        ' 4 and 9 give "4,9".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If strasmcode = "" Then
                    strasmcode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    strasmcode = strasmcode & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                slno = slno + 1
                i1 = i1 + 1
            End If
        Next
        ' If nothing is ticked, every listed code is used, so an empty selection means all ASMs.
        If i1 = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If strasmcode = "" Then
                    strasmcode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    strasmcode = strasmcode & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                slno = slno + 1
            Next
        End If
        ' Each DispRecord row stores the title, form, connection string, both date strings, both
        ' dates and the code list, so the report can be rerun when stepping back and forth.
        DispStack = DispStack + 1  ' for back & forth through reports
        DispRecord(DispStack, 0) = "Product Wise Overall Performance" & "|PMS|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = frdate
        DispRecord(DispStack, 4) = todate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = strasmcode


        SalesAnalysisAsmProduct(myform, constring, frdate, todate, cdt1, cdt2, strasmcode, LoginOperator, RptMenuPath, RptLegend)
        ' The caller receives the stack index under key "1" and the record array under key "2".
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        con1.Close()
        Return retval11
    End Function
#End Region


End Class
