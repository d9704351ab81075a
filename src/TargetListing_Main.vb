' Picks one of four target-comparison reports, records it on a display stack and runs it. When no
' report number is passed, Sk_LoadCusparty fills a selection dialog, and the first grid row whose
' column 1 holds 1 chooses the report. A rejected dialog ends the call with no result. The chosen
' report gets one new DispRecord row holding its title, form, connection string, dates and
' selection values, and then its AR_ routine is called. The updated stack count and array come
' back in a ListDictionary under keys "1" and "2".
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4
    Function TargetListing_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional ByVal arptname As Integer = 0) As Object
        ' Errors are suppressed, so a failing statement, such as the connection open or a grid
        ' read, is skipped and the method runs on.
        On Error Resume Next

        Dim loopcntr As Object
        Dim clsError As New clsPmsErrorLog ' Create instance of class
        Dim cn As New ADODB.Connection

        ' The connection is used only by the selection dialog and is closed on both exit paths.
        cn.Open(constring)

        Dim cusparty As String
        Dim cusval1, cusval2, tmpsql, smsgString, cusmarg3, cusmarg4 As String
        Dim rptname As Integer

        ' A nonzero arptname skips the dialog and is used directly as the report number.
        If arptname = 0 Then
            cusparty = "|SL|MSR, MSR-ASM WISE,ASM,RSM"
            tmpsql = "SELECT TYPE"
            cusmarg3 = "3000"
            cusmarg4 = "1"

            smsgString = "MSR / ASM / RSM Wise Report"

            Call Sk_LoadCusparty(cusparty, 1, tmpsql, cusmarg3, cusmarg4, 2, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, smsgString, "", "", False)
            ' Checking the reject box ends the method before any stack entry is made, so the
            ' function returns Nothing.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                cn.Close()
                Exit Function
            End If

            ' Rows are tested top-down, so if several rows hold 1 the lowest row wins. If none
            ' does, rptname stays 0, no report runs and the stack comes back unchanged.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                rptname = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                rptname = 2
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
                rptname = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then
                rptname = 4
            End If
        Else
            rptname = arptname
        End If


        ' cdt1 and cdt2 are not declared in this method; they take the period dates before the
        ' stack entry and the report call read them.
        cdt1 = cddt1
        cdt2 = cddt2

        If rptname = 1 Then
            ' DispStack is passed ByVal, so the incremented count reaches the caller only through
            ' the returned dictionary. For an incoming 4, the entry is written to row 5 and key
            ' "1" holds 5.
            DispStack = DispStack + 1
            ' Column 0 joins the title, "PMS" and 3 with pipes. cusval1, cusval2 and loopcntr are
            ' never assigned here, so columns 5 to 7 hold their default values.
            DispRecord(DispStack, 0) = "Monthly Comparison For All HQtr" & "|" & "PMS" & "|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = cusval1
            DispRecord(DispStack, 6) = cusval2
            DispRecord(DispStack, 7) = CStr(loopcntr)
            Call AR_MSRHQRTargetDetails(myform, constring, cdt1, cdt2, cusval1, cusval2, LoginOperator)
        ElseIf rptname = 2 Then
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Monthly Comparison ASM Wise MSR Target" & "|" & "PMS" & "|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = cusval1
            DispRecord(DispStack, 6) = cusval2
            DispRecord(DispStack, 7) = CStr(loopcntr)
            Call AR_ASMWISEMSRTARGET(myform, constring, cdt1, cdt2, cusval1, cusval2, LoginOperator)
        ElseIf rptname = 3 Then
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Monthly Comparison ASM Area Target" & "|" & "PMS" & "|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = cusval1
            DispRecord(DispStack, 6) = cusval2
            DispRecord(DispStack, 7) = CStr(loopcntr)
            Call AR_ASMAREATargetDetails(myform, constring, cdt1, cdt2, cusval1, cusval2, LoginOperator)
        ElseIf rptname = 4 Then
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Monthly Comparison RSM State Target" & "|" & "PMS" & "|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = cusval1
            DispRecord(DispStack, 6) = cusval2
            DispRecord(DispStack, 7) = CStr(loopcntr)
            Call AR_RSMSTATETargetDetails(myform, constring, cdt1, cdt2, cusval1, cusval2, LoginOperator)
        End If

        ' A new dictionary is built on each call, so adding both keys cannot collide. DispRecord
        ' is an array, so the row writes above already land in the caller's array.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        cn.Close()
        TargetListing_Main = retval11

    End Function

End Class
