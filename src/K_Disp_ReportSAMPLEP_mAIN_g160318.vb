' Collects a date range and a set of parties for the sale versus sample report, then pushes these
' choices onto a display stack and calls K_Disp_ReportSAMPLEP_g160318. Dates come from the
' arguments or, when they are unset, from the company year range and Sk_CallDateDialog. Parties
' are offered through Sk_LoadCusparty and read back from the SK_FrmCusparty grid. The class-level
' fields ADOStrcnn, cdt1 and cdt2 are set here before those calls.
#Region "Imports"

Imports System.Data.OleDb
Imports ADODB
Imports System.Math
Imports VB = Microsoft.VisualBasic

#End Region

Partial Public Class PmsMGTReportNet4

#Region "SALE VS SAMPLE"

    Public Sub K_Disp_ReportSAMPLEP_mAIN_g160318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByRef DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any statement that fails is skipped and the routine carries on, so later steps can run
        ' with unset values.
        On Error Resume Next
        Dim cn As New ADODB.Connection, rs As ADODB.Recordset, strcrpt As Object
        Dim frmdate, todate As Object

        ADOStrcnn = constring
        cn.Open(constring)
        ' From here on the routine formats and passes on the class-level cdt1 and cdt2, not the
        ' parameters.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            strcrpt = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(strcrpt, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Comparing a Date with "12:00:00 AM" matches the default Date value, so an unset date
            ' falls back to the company yearfrom and yearto.
            If VB.IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or VB.IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim pubYrFrom As Date = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
            cdt1 = cddt1
            cdt2 = cddt2
            End If

            rs.Close()
            ' On this branch the date dialog is always shown, whereas the other branch shows it
            ' only for unset dates.
            Call Sk_CallDateDialog(constring, 0)
        Else

            If VB.IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or VB.IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                Call Sk_CallDateDialog(constring, 0)

            End If
        End If
        ' Month comes first, so the 3rd of April becomes "04/03/..." with the year after it.
        frmdate = VB.Format(cdt1, "MM/dd/yyyy")
        todate = VB.Format(cdt2, "MM/dd/yyyy")

        ' Both parameters are ByVal, so these assignments change only this call's copies.
        cddt1 = cdt1
        cddt2 = cdt2

        ' Lists each party with accounttype 30 once, sorted by name.
        strcrpt = "select distinct(party.pname),party.pcode from party where accounttype=30 ORDER BY PARTY.PNAME"
        Dim Cust As Object = "SELECT PARTY NAME, NO"


        Dim strformat As Object = "1,1"
        ' Both strsize and strformat hold two comma-separated values, one for each heading in
        ' Cust.
        Dim strsize As Object = "3000,2000"
        Call Sk_LoadCusparty(strcrpt, 0, Cust, strsize, strformat, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' If the user rejects the dialog, the connection is closed and no report is run.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Sub
        End If
        Dim Count_Check, c, CustList, i As Object
        Count_Check = 0
        ' A grid with one row has only its header, so there are no parties to choose from.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Sub
        End If

        ' Column 1 holds 1 for a ticked row. Ticked rows with column 3 values A and B give
        ' CustList "A,B".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                If CustList = "" Then
                    CustList = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    CustList = CustList & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If

                c = c + 1
                Count_Check = Count_Check + 1
            End If

        Next

        ' When nothing is ticked, every row in the grid is used.
        If Count_Check = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If CustList = "" Then
                    CustList = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    CustList = CustList & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If

                c = c + 1
            Next
        End If


        If CustList = "" Then
            cn.Close()
            Exit Sub
        End If

        cn.Close()
        ' DispStack is ByRef, so the caller sees the new top slot, which gets eight entries in
        ' columns 0 to 7.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SALE VS SAMPLE REPORT STATE WISE"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(frmdate)
        DispRecord(DispStack, 4) = CStr(todate)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(CustList)

        K_Disp_ReportSAMPLEP_g160318(myform, constring, frmdate, todate, cdt1, cdt2, CustList, LoginOperator, RptMenuPath, RptLegend, 0)

    End Sub

#End Region

End Class
