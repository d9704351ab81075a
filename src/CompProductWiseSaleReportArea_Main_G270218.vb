' Collects the date range and user choices for an area-wise product sale report, then passes them
' to CompProductWiseSaleReportArea_G270218. The dates come from the passed values, from the
' company year row, or from the date dialog. A selection form then lets the user tick transaction
' types and areas. Those ticks become a type code and a comma-joined list of grid values. The
' ADODB connection opened at the start is closed at each exit taken after the form is shown.
Imports System.Data.SqlClient
Imports PmsMGTReportNet4.RptMgt_Report
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility.VB6


Partial Public Class PmsMGTReportNet4
    Sub CompProductWiseSaleReportArea_Main_G270218(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Errors are skipped, not raised, so a failed query or missing field leaves the affected
        ' variables as they were and execution continues.
        On Error Resume Next
        Dim SQL As Object
        Dim FDate As Object
        Dim TDate As Object
        Dim ColName As Object
        Dim Y As Object
        Dim omobj1 As Object
        Dim omobj10 As Object
        Dim CTitle As Object
        Dim cb As Object
        Dim WriteStr As Object
        Dim cbF As Object

        Dim db1 As New ADODB.Connection
        db1.Open(constring)

        cdt1 = cddt1
        cdt2 = cddt2

        Dim m10 As ADODB.Recordset
        ' With the universal report date off, the company row's yearfrom/yearto stand in for
        ' missing dates, and the date dialog is shown in either branch.
        If UseReportDateUniv = False Then
            m10 = New ADODB.Recordset
            SQL = "SELECT yearfrom, yearto,prefix From company"
            m10.Open(SQL, db1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A value reading "12:00:00 AM" holds no day part and is treated the same as an
            ' invalid date.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = m10.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = m10.Fields("yearto").Value
                cdt1.AddDays(+1)
                h_cdt1 = m10.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            m10.Close()
            Sk_CallDateDialog(constring, 0)
        Else
            ' With the universal report date on, the dialog appears only when a date is invalid or
            ' time-only.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                Sk_CallDateDialog(constring, 0)
            End If
        End If
        FDate = Format(cdt1, "MM/dd/yyyy")
        TDate = Format(cdt2, "MM/dd/yyyy")
        ' These are ByVal parameters, so the caller never sees these assignments.
        cddt1 = cdt1
        cddt2 = cdt2
        ' Stops when the dialog has still not produced valid dates.
        If Not IsDate(cdt1) Then
            Exit Sub
        End If
        If Not IsDate(cdt2) Then
            Exit Sub
        End If

        Dim txtIndent As Object
        Dim ColWidth As Object
        Dim ColType As Object
        Dim formulaflg As Object
        Dim frmstr As Object

        ' Configures the selection form: one tickable list of the two types, plus an area grid
        ' filled from the area query with widths 3000 and 800.
        ColName = "|SL|DISTRIBUTION, TRANSFEROUT"
        CTitle = "Select type"
        ColWidth = "2000"
        ColType = "1"
        txtIndent = "select areaname,areano from area order by areaname"
        formulaflg = "SELECT Area Name"
        frmstr = "3000,800"
        cb = "1,1"
        Call Sk_LoadCusparty(ColName, 1, CTitle, ColWidth, ColType, 1, db1, 0, "", "", txtIndent, 0, formulaflg, frmstr, cb, 1, db1, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A rejected form or an empty type grid ends the report without output.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then db1.Close() : Exit Sub
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then db1.Close() : Exit Sub
        ' Column 1 of rows 1 and 2 holds the tick for each type: both ticked gives code 3, only
        ' row 1 gives 1, and only row 2 gives 2.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            MsgBox("No Selection")
            db1.Close()
            Exit Sub
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            WriteStr = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            WriteStr = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            WriteStr = 2
        End If
        cbF = 0
        ' Joins column 3 of each ticked area row, so ticked rows holding 4 and 9 give "4,9".
        For Y = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(Y, 1) = 1 Then
                If omobj1 = "" Then
                    omobj1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(Y, 3)
                Else
                    omobj1 = omobj1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(Y, 3)
                End If
                omobj10 = omobj10 + 1
                cbF = cbF + 1
            End If
        Next Y
        ' When no area is ticked, every row's value is joined instead.
        If cbF = 0 Then
            For Y = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If omobj1 = "" Then
                    omobj1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(Y, 3)
                Else
                    omobj1 = omobj1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(Y, 3)
                End If
                omobj10 = omobj10 + 1
            Next Y
        End If
        ' The callee receives the connection string rather than db1.
        CompProductWiseSaleReportArea_G270218(Form11, constring, cdt1, cdt2, FDate, TDate, WriteStr, omobj1, LoginOperator)
        db1.Close()

    End Sub
End Class
