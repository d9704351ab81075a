' Produces a product-wise sale report by first settling a date range and a type choice, then
' passing both to CompProductWiseSaleReportArea_All_g170318. Dates come from the caller, or from
' the company year when they are not valid, and are confirmed through Sk_CallDateDialog. The
' selection form's grid then maps the checked rows to DispFlg. Module1.cdt1 and Module1.cdt2 are
' shared state that the dialog reads and rewrites. The connection closes on every exit path.
Partial Public Class PmsMGTReportNet4
    Public Sub CompProductWiseSaleReportArea_All_Main_g170318(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As DateTime, ByVal cddt2 As DateTime, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String)
        ' Errors are ignored and execution continues with the next statement.
        On Error Resume Next


        Dim cnnSCr As New ADODB.Connection
        cnnSCr.Open(constring)
        Dim cdt1, cdt2, Ssql, Rsldate1, Rsldate2
        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim RsComp As New ADODB.Recordset
            Ssql = "SELECT yearfrom, yearto,prefix From company"

            RsComp.Open(Ssql, cnnSCr, ADODB.CursorTypeEnum.adOpenStatic)
            ' A value equal to "12:00:00 AM" is treated the same as no date, so the range falls
            ' back to the company's yearfrom and yearto.
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = "12:00:00 AM" Or Not IsDate(Module1.cdt2) Or Module1.cdt2 = "12:00:00 AM" Then
                Module1.cdt1 = RsComp!yearfrom
                Call Module1.cdt1.AddDays(-1)
                Module1.cdt2 = RsComp!yearto
                Call Module1.cdt1.AddDays(+1)
                Module1.h_cdt1 = RsComp!yearfrom
                Call Module1.cdt1.AddDays(-1)
            Else
                Module1.cdt1 = cddt1
                Module1.cdt2 = cddt2
            End If

            RsComp.Close()

            Call Sk_ModGlobal.Sk_CallDateDialog(constring, 0)
        Else        'for Avoiding again dateDialog

            ' When report dates are reused, the dialog opens only if either stored date is unset.
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = "12:00:00 AM" Or Not IsDate(Module1.cdt2) Or Module1.cdt2 = "12:00:00 AM" Then

                Call Sk_ModGlobal.Sk_CallDateDialog(constring, 0)
            End If


        End If
        ' Both dates are formatted as MM/dd/yyyy strings for the report call.
        Rsldate1 = Format$(Module1.cdt1, "MM/dd/yyyy")
        Rsldate2 = Format$(Module1.cdt2, "MM/dd/yyyy")
        cddt1 = Module1.cdt1
        cddt2 = Module1.cdt2
        ' Leaves without a report if the dialog still produced no valid dates.
        If Not IsDate(Module1.cdt1) Then cnnSCr.Close() : Exit Sub
        If Not IsDate(Module1.cdt2) Then cnnSCr.Close() : Exit Sub


        Dim cpname As String, cpname1 As String, srch As String = ""
        Dim DispFlg As Object
        cpname = "|SL|DISTRIBUTION, TRANSFEROUT"
        cpname1 = "Select type"
        Ssql = "2000"
        srch = "1"
        Call Sk_ModCusparty.Sk_LoadCusparty(cpname, 1, cpname1, Ssql, srch, 1, cnnSCr,
         0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0,
         0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)


        ' A checked reject box matches no branch, so no report is run and only the connection is
        ' closed.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
        ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then

            cnnSCr.Close()
            Exit Sub
        ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
            MsgBox("No Selection")
            cnnSCr.Close()
            Exit Sub
        Else
            ' If both rows are checked, DispFlg is 3. If only row 1 is checked, for example 1 and
            ' 0, DispFlg is 1. If only row 2 is checked, DispFlg is 2.
            If (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                DispFlg = 3
            ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                DispFlg = 1
            ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                DispFlg = 2
            End If

            Call CompProductWiseSaleReportArea_All_g170318(Form11, constring, Module1.cdt1, Module1.cdt2, Rsldate1, Rsldate2, DispFlg, LoginOperator)
        End If
        cnnSCr.Close()
    End Sub
End Class
