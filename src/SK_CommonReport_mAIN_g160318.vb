' Prepares and starts the HQ/party-wise inventory report. It opens an ADO connection, settles the
' class-level dates cdt1 and cdt2, and shows a selection through SK_LoadCusparty. It then reads
' the choices back from the SK_FrmCusparty grids and joins the chosen codes into one "$"-separated
' string. It also derives a selection style of 1, 2 or 3 and pushes a ten-column entry onto
' DispRecord. Finally it closes the connection and calls SK_CommonReport_g160318 with those
' values.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsMGTReportNet4
    Public Sub SK_CommonReport_mAIN_g160318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByRef DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error below is skipped and execution continues with the next statement, so a
        ' failed query or grid read leaves its variables at their earlier values instead of
        ' stopping the routine.
        On Error Resume Next
        Dim ErrorTable As Object
        Dim j As Object
        Dim sD As Object
        Dim sD1 As Object
        Dim sD2 As Object
        Dim districts As Object
        Dim Activities As Object
        Dim Accounts As Object
        Dim rpttypestr As Object
        Dim Departments As Object
        Dim Status As Object
        Dim Vendors As Object
        Dim Operators As Object
        Dim Jobs As Object
        Dim department As Object
        Dim periodstring As Object
        Dim retrnstring As Object
        Dim CellFormatString4 As Object
        Dim CellFormatString3 As Object
        Dim CellFormatString2 As Object
        Dim CellFormatString1 As Object
        Dim SortQueryString As Object
        Dim DbtCredit As Object
        Dim Direction As Object
        Dim EntityType As Object
        Dim TheCase As Object
        Dim HQTRNAME As Object
        Dim PartyNames As Object
        Dim PartyNos As Object
        Dim index As Object
        Dim ret As Object
        Dim reportstring As Object
        Dim reportheader As Object
        Dim reportfooter As Object

        Dim obj As New clsPmsErrorLog
        Dim rec1 As New ADODB.Connection
        ' The string is kept in class-level ADOStrcnn as well as opening rec1, which stays open
        ' until just before the report call or ExitPoint.
        ADOStrcnn = constring
        rec1.Open(constring)

        ' From here on the code reads and writes the class-level cdt1 and cdt2 rather than the
        ' parameters.
        cdt1 = cddt1 : cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim recsm As New ADODB.Recordset
            sD = "SELECT yearfrom, yearto,prefix From company"
            recsm.Open(sD, rec1, CursorTypeEnum.adOpenStatic)
            ' CType("12:00:00 AM", Date) equals the default Date, so this catches an unset date;
            ' if either date is unset, the whole range comes from the company row's yearfrom and
            ' yearto.
            If IsDate(cdt1) = False Or cdt1 = CType("12:00:00 AM", Date) Or IsDate(cdt2) = False Or cdt2 = CType("12:00:00 AM", Date) Then
                cdt1 = recsm.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = recsm.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim DateYrFrom As Date
                DateYrFrom = recsm.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            recsm.Close()
            ' In this branch the dialog is called whatever the dates are, whereas the other branch
            ' calls it only when a date is unset.
            Sk_CallDateDialog(constring, 0)
        Else
            If IsDate(cdt1) = False Or cdt1 = CType("12:00:00 AM", Date) Or IsDate(cdt2) = False Or cdt2 = CType("12:00:00 AM", Date) Then
                Sk_CallDateDialog(constring, 0)
            End If
        End If
        ' Month comes first, so the 5th of March formats as 03/05 followed by the four-digit year.
        sD1 = Format(cdt1, "MM/dd/yyyy")
        sD2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2

        ' These values only parameterise the SK_LoadCusparty call; the districts query lists
        ' district name and number sorted by name.
        sD = "|SL|SALE, TRANSEROUT"
        districts = "select district.districtname,district.districtno from district order by district.districtname"
        Activities = "SELECT TYPE"
        HQTRNAME = "SELECT HQTR NAME, HQTR NO"
        SortQueryString = "1"
        CellFormatString1 = "1,1"
        CellFormatString2 = "3000"
        CellFormatString3 = "5000,1000"
        SK_LoadCusparty(sD, 1, Activities, CellFormatString2, SortQueryString, 1, rec1, 0, "", "", districts, 0, HQTRNAME, CellFormatString3, CellFormatString1, 1, rec1, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        Dim ArrayOfaa() As Object
        Dim aa() As Object
        Dim bb2() As Object
        Dim tempseclected As Object
        ' A checked reject box skips all reading of the grids and jumps to the labels that only
        ' close the connection.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo PrintingProcedure
        End If
        Dim NumberofRows As Object
        NumberofRows = SK_FrmCusparty.MSHFlexGrid2.Rows
        ReDim aa(NumberofRows)
        ReDim bb2(NumberofRows)
        Dim selectStyle As Object
        ' And binds tighter than Or, so rows 1 and 2 both 1 or both 0 give style 3, while 1 and 0
        ' give 1, and 0 and 1 give 2.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            selectStyle = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                selectStyle = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                selectStyle = 2
            End If
        End If
        Dim cntslctd As Object
        tempseclected = 0
        Dim tempdistrict As Object
        ' Rows counts header row 0, so 1 means there are no data rows.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            GoTo ExitPoint
        End If
        Dim i As Object
        ' A 1 in column 1 marks a row as chosen; if rows with codes A, B and C have A and C
        ' ticked, tempdistrict becomes "A$C".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                ' tempdistrict starts as Nothing, which compares equal to "" here, so the first
                ' code gets no leading "$".
                If tempdistrict = "" Then
                    tempdistrict = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                Else
                    tempdistrict = tempdistrict & "$" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                End If
                cntslctd = cntslctd + 1
                tempseclected = tempseclected + 1
            End If
        Next
        ' With nothing ticked, every row is taken, giving "A$B$C" in the example above.
        If tempseclected = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If tempdistrict = "" Then
                    tempdistrict = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                Else
                    tempdistrict = tempdistrict & "$" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                End If
            Next
        End If
        If tempdistrict = "" Then
            GoTo ExitPoint
        End If


        ' The connection is closed before the report call, which gets only constring.
        rec1.Close()
        ' DispStack is ByRef, so the caller sees the new top; DispRecord needs room for that row
        ' and columns 0 to 9.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Hqr/Party Wise Inventory Report"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(sD1)
        DispRecord(DispStack, 4) = CStr(sD2)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(tempdistrict)
        DispRecord(DispStack, 8) = CStr(selectStyle) : DispRecord(DispStack, 9) = LoginOperator


        SK_CommonReport_g160318(myform, constring, sD1, sD2, cdt1, cdt2, selectStyle, tempdistrict, LoginOperator, RptMenuPath, RptLegend, 0)
        Exit Sub
ErrHand:
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next
PrintingProcedure:
' This point is reached from a checked reject box, a grid with no data rows or an empty code list.
ExitPoint:
        rec1.Close()
    End Sub
End Class
