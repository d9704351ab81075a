' Prepares and launches the area-wise sale versus sample report. It settles the date range from
' the arguments, the company year or the date dialog, using the shared cdt1/cdt2. It then lists
' every month the range touches and offers the operator the areas with sales or samples in those
' months. The choices are pushed onto the display stack and passed to
' SK_AreawiseSaleVsSampleReport_g160318.
Imports System.Windows.Forms
Imports ADODB
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Drawing.Printing

Partial Public Class PmsMGTReportNet4

    Public Sub SK_AreawiseSaleVsSampleReport_mAIN_g160318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, _
    ByRef DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and execution continues with the next one.
        On Error Resume Next
        Dim cn As New Connection, fdt1 As String, fdt2 As String, sdt1 As String, sdt2 As String, sqlstring As String
        Dim mdt1 As Date, mdt2 As Date, smdt1 As Date, smdt2 As Date
        Dim ff As Object, i As Object, j As Object, str1 As String

        Dim arrays() As Object, strs As Object, k As Object, str As Object, strXcd As Object, StrXName As Object
        Dim SelectedAreas As String, Isel As Object, ConcatenatedMonthList As String

        ADOStrcnn = constring
        cn.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2
        Dim tdt As Date

        If Not UseReportDateUniv Then
            Dim Rs1 As New Recordset
            str1 = "SELECT yearfrom, yearto,prefix From company"
            Rs1.Open(str1, cn, CursorTypeEnum.adOpenStatic)
            ' A missing date, or one holding only midnight, makes both ends fall back to the
            ' company's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = Rs1("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = Rs1("yearto").Value
                cdt1.AddDays(1)
                tdt = Rs1("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Rs1.Close()
            ' In this branch the date dialog is called whether or not the dates came from the
            ' company table.
            Call Sk_CallDateDialog(constring, 0)
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                Call Sk_CallDateDialog(constring, 0)
            End If
        End If

        fdt1 = Format(cdt1, "MM/dd/yyyy")
        fdt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        '..... Compute Array Size

        ff = DateSerial(Year(cdt1), Month(cdt1), 1)
        smdt2 = cdt2
        ' This counts the months from the first of cdt1's month through cdt2. For example, 15 Jan
        ' to 10 Mar visits 1 Jan, 1 Feb and 1 Mar, stopping at 1 Apr, so i = 3.
        Do While Not ff > smdt2
            ff = DateAdd("m", 1, ff)
            i = i + 1
        Loop

        ' The array holds one display label per month, at indexes 0 to i-1.
        ReDim arrays(i - 1)
        k = 0
        ff = DateSerial(Year(cdt1), Month(cdt1), 1)
        smdt2 = cdt2
        Do While Not ff > smdt2
            ' Labels use "MMM yy", such as "Jan 18". The quoted SQL list uses "MMMyy", such as
            ' 'Jan18', to match Format(Invdate,'MMMyy') in the queries. Whole months are matched,
            ' not the exact day range.
            arrays(k) = Format(ff, "MMM yy")

            If str = "" Then
                str = "'" + Format(ff, "MMMyy") + "'"
            Else
                str = str + ",'" + Format(ff, "MMMyy") + "'"
            End If

            k = k + 1
            ff = DateAdd("m", 1, ff)

        Loop


        Dim Sqlarea1 As String, Sqlarea2 As String

        ' Sales reach an area through the party's district, and samples through their headqtr
        ' district. The Union removes duplicate names and sorts them.
        Sqlarea1 = "Select Distinct Area.Areaname As Area From District,Sale,Party,Area Where Sale.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano  And Format(Sale.Invdate,'MMMyy') In (" + str + ")"
        Sqlarea2 = "Select Distinct Area.Areaname As Area From District,Sample,Area Where Sample.headqtr = District.Districtno And District.Areano = Area.Areano And Format(Sample.Invdate,'MMMyy') In (" + str + ")"

        sqlstring = "" & Sqlarea1 & " Union " & Sqlarea2 & " Order By Area"

        Dim StrHeading As String, StrColWidth As String, StrWhichCol As String

        StrHeading = StrHeading & "SELECT AREA NAME, NO"
        StrColWidth = StrColWidth & "1,1"
        StrWhichCol = StrWhichCol & "3000,2000"
        Sk_LoadCusparty(sqlstring, 0, StrHeading, StrWhichCol, StrColWidth, 1, cn, 0, "", "Use Conversion Factor", "", 0, "", "", "", 0, Nothing, "", _
                        0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' Ticking reject in the picker abandons the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo reject
        End If

        Dim checkallcode As Object
        checkallcode = 0

        ' A single row is only the grid header, so there are no areas to report.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Sub
        End If

        ' Column 1 holds 1 for ticked rows and column 2 holds the area name. Quotes are doubled
        ' for SQL, so O'Neil becomes 'O''Neil'.
        For k = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 1) = 1 Then
                If SelectedAreas = "" Then
                    SelectedAreas = "'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 2), "'", "''") + "'"
                Else
                    SelectedAreas = SelectedAreas + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 2), "'", "''") + "'"
                End If

                Isel = Isel + 1
                checkallcode = checkallcode + 1

            End If
        Next

        ' When no row is ticked, every listed area is used.
        If checkallcode = 0 Then
            For k = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SelectedAreas = "" Then
                    SelectedAreas = "'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 2), "'", "''") + "'"
                Else
                    SelectedAreas = SelectedAreas + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 2), "'", "''") + "'"
                End If

                Isel = Isel + 1

            Next
        End If

        Dim ByValue As Object

        ' The Check1 state is passed to the report as 1 or 0.
        If SK_FrmCusparty.Check1.Checked = True Then
            ByValue = 1
        Else
            ByValue = 0
        End If

        If SelectedAreas = "" Then
            cn.Close()
            Exit Sub
        End If
        cn.Close()
        ' A new stack entry records the title, form, connection, formatted dates, raw dates, area
        ' list and month list in columns 0 to 8.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SALE VS SAMPLE REPORT AREA WISE"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = fdt1
        DispRecord(DispStack, 4) = fdt2
        DispRecord(DispStack, 5) = cdt1
        DispRecord(DispStack, 6) = cdt2
        DispRecord(DispStack, 7) = SelectedAreas
        DispRecord(DispStack, 8) = str


SP:
        ' i is passed as the month count, so it matches the length of arrays.
        SK_AreawiseSaleVsSampleReport_g160318(myform, constring, fdt1, fdt2, cdt1, cdt2, SelectedAreas, _
                                             str, ByValue, arrays, i, LoginOperator, RptMenuPath, RptLegend, 0)
        Exit Sub
ErrDesc:
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next


' The connection opened at the start is closed before leaving.
reject:
        cn.Close()
        Exit Sub
    End Sub

End Class
