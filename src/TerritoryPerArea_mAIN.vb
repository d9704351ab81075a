' Prepares the monthly territory performance report by area. It settles the report date range,
' shows a selection dialog for invoice type and areas, turns the user's ticks into a type code and
' a comma-separated area list, and passes these to TerritoryPerArea. The chosen parameters are
' also pushed as a new row of the DispRecord stack. The stack depth and the array come back in a
' ListDictionary under keys "1" and "2". The dates travel through the shared cdt1 and cdt2 fields,
' which are set before the date dialog is called and read back after it.
Imports System.Collections.Specialized

Partial Public Class PmsMGTReportNet4
    '-----------MONTHLY TERRITORY PERFORMANCE ANALYSIS OF AREA-----------------

  Public Function TerritoryPerArea_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' A failing statement is skipped rather than aborting, so checks such as the IsDate tests
        ' and the empty area list are what stop the report.
        On Error Resume Next

        Dim errlog As clsPmsErrorLog
        errlog = New clsPmsErrorLog

        Dim con As New ADODB.Connection

        con.Open(constring)

        myform.Label3.Text = ""
        myform.Text = ""
        Dim strsql As String
        Dim datefrom As Date

        ' The caller's dates are copied into the shared fields first, so the tests below see them.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rs As ADODB.Recordset

            rs = New ADODB.Recordset

            strsql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(strsql, con, 3, -1)


            ' A Date holding only midnight, which is the default for an unset Date, counts as
            ' missing, so the company's yearfrom and yearto bounds are used instead.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then

                cdt1 = rs("yearfrom").Value
                cdt1.AddDays(-1)

                cdt2 = rs("yearto").Value
                cdt1.AddDays(1)
                datefrom = rs("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2

            End If

            rs.Close()
            ' A result of 5 from the date dialog leaves without producing the report.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then GoTo exitFunc
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then GoTo exitFunc
            End If
        End If

        Dim DateFrom2 As String
        Dim DateTo2 As String
        ' These formatted strings are stored in the stack row and passed to the report alongside
        ' the raw dates.
        DateFrom2 = Format(cdt1, "MM/dd/yyyy")
        DateTo2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If IsDate(cdt1) = False Then GoTo exitFunc
        If IsDate(cdt2) = False Then GoTo exitFunc

        '----------------------------------------------------------
        Dim cuspart As String
        Dim Caption As String
        Const areasql As String = "select area.areaname,area.areano from area order by areaname"

        Caption = "Select Invoice Type / Area Wise Report"

        ' Opens the selection form with a fixed invoice-type list and the area list from areasql;
        ' its two grids are read back below.
        Sk_ModCusparty.Sk_LoadCusparty("|SL|SALE, TRANSEROUT", 1, "SELECT TYPE", _
        "3000", "1", _
        1, con, _
        0, _
        "", "", areasql, _
        0, _
        "AREA NAME, AREA NO", _
         "5000,1000", "1,1", _
         1, con, _
         "", _
         0, _
         "", "", "", _
         0, Nothing, "", _
         0, "", "", "", _
         0, Nothing, "", _
         0, 0, _
         0, 0, 0, 0, _
         0, False, Caption, "", "", False)
        '-----------------------------------------
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo exitFunc
        End If
        Dim countInv As Integer

        ' Rows 1 and 2 of the first grid hold the two invoice-type ticks. Both or neither ticked
        ' gives code 3, only row 1 gives 1, and only row 2 gives 2.
        If ((SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1) And _
            (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1)) Or _
            ((SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0) And _
            (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0)) Then
            cuspart = 3

        Else
            If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1) Then
                cuspart = 1
            Else
                If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Then cuspart = 2
            End If

        End If

        Dim i As Object
        Dim cnCount As Integer
        Dim cnArea As String
        cnCount = 0
        ' A grid with only its header row has no areas to report on.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            GoTo exitFunc
        End If

        ' Column 3 of each ticked row is joined with commas; for example, ticked rows holding 7
        ' and 12 give "7,12".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                If cnArea = "" Then cnArea = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3) Else cnArea = cnArea & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                countInv = countInv + 1
                cnCount = cnCount + 1
            End If
        Next
        ' When nothing is ticked, every area row is taken, so an empty selection means all areas.
        If cnCount = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If cnArea = "" Then cnArea = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3) Else cnArea = cnArea & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                countInv = countInv + 1
            Next
        End If

        If cnArea = "" Then
            GoTo exitFunc
        End If

        con.Close()
        ' DispStack is passed by value, so the new depth reaches the caller only through the
        ' returned dictionary. The DispRecord array object itself is shared with the caller.
        DispStack = DispStack + 1
        ' Slot 0 holds the title tagged with "|PMS|" and "5". Slots 1 to 8 hold the form, the
        ' connection string, both date forms, the type code and the area list.
        DispRecord(DispStack, 0) = "Monthly Territory Performance Analysis Of Area" & "|PMS|" & "5"
        DispRecord(DispStack, 1) = myform

        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = DateFrom2
        DispRecord(DispStack, 4) = DateTo2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)

        DispRecord(DispStack, 7) = cuspart
        DispRecord(DispStack, 8) = cnArea
        TerritoryPerArea(myform, constring, DateFrom2, DateTo2, cdt1, cdt2, cuspart, cnArea, LoginOperator, RptMenuPath, RptLegend, letterformat)

        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

' Each cancel or empty-selection path lands here, closing the connection and returning no
' dictionary.
exitFunc:
        con.Close()
        Exit Function

    End Function
End Class
