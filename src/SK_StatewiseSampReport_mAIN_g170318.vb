' Collects a date range and a set of states, then passes them to the state-wise sample report
' routine. The dates come from the arguments, from the company year, or from a date dialog. From
' those dates the code builds month labels and a quoted month list, and offers the states that
' have samples in those months in a picker. The chosen states become a quoted list, an entry is
' pushed onto the display stack, and the report is called. The connection opened here is closed on
' each exit after the picker.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Runtime.InteropServices
Partial Public Class PmsMGTReportNet4
    Public Sub SK_StatewiseSampReport_mAIN_g170318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, _
                          ByVal cddt1 As Date, ByVal cddt2 As Date, _
                          ByRef DispStack As Object, ByVal DispRecord(,) As Object, _
                          ByVal LoginOperator As String, _
                          Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", _
                          Optional ByVal letterformat As Integer = 0)

        ' With this in force, a failing step does not stop the method; execution continues on the
        ' next line.
        On Error Resume Next
        Dim datefrom, dateto, monthfrom, monthto, j, k, scriptstr, MonYear, MonLst, SamPartyList, headstr, jk, ml, mlst, custnamelst, onlyactive As Object
        Dim rptenv As ADODB.Connection = New ADODB.Connection
        Dim rs As ADODB.Recordset

        ADOStrcnn = constring

        rptenv.Open(constring)


        cdt1 = cddt1
        cdt2 = cddt2


        ' When the shared report dates are not used, missing or midnight-only dates fall back to
        ' the company's yearfrom and yearto, and the date dialog is called in both cases.
        If UseReportDateUniv = False Then


            rs = New ADODB.Recordset
            scriptstr = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(scriptstr, rptenv, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim finstart As Date
                finstart = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()

            Sk_CallDateDialog(constring, 0)

        Else
            ' Otherwise the dialog is called only when a date is missing or midnight-only.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                Sk_CallDateDialog(constring, 0)

            End If
        End If
        datefrom = Format(cdt1, "MM/dd/yyyy")
        dateto = Format(cdt2, "MM/dd/yyyy")


        cddt1 = cdt1
        cddt2 = cdt2


        ' Counts calendar months touched by the range, starting from the first of cdt1's month;
        ' for 15 Jan to 10 Mar it steps through 1 Jan, 1 Feb and 1 Mar, so j = 3.
        monthfrom = DateSerial(Year(cdt1), Month(cdt1), 1)
        monthto = cdt2


        Do Until CDate(monthfrom) > CDate(monthto)
            monthfrom = DateAdd("m", 1, CDate(monthfrom))
            j = j + 1
        Loop


        ' MonYear gets exactly j slots; the second pass fills them with "MMM yy" labels and builds
        ' mlst as quoted 'MMMyy' items separated by commas.
        ReDim MonYear(j - 1)

        MonLst = 0
        monthfrom = DateSerial(Year(cdt1), Month(cdt1), 1)
        monthto = cdt2
        Do Until CDate(monthfrom) > CDate(monthto)
            MonYear(MonLst) = Format(monthfrom, "MMM yy")
            If mlst = "" Then
                mlst = "'" & Format(monthfrom, "MMMyy") & "'"
            Else
                mlst = mlst & ",'" & Format(monthfrom, "MMMyy") & "'"
            End If
            MonLst = MonLst + 1
            monthfrom = DateAdd("m", 1, CDate(monthfrom))
        Loop
        ' States are matched by formatting Invdate as 'MMMyy' text against mlst, so whole months
        ' count, not the exact day range.
        SamPartyList = "Select Distinct State.Statename As STATE,STATE.STATENO From Sample,District,Area,State Where Sample.headqtr = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Format(Sample.Invdate,'MMMyy') In (" & mlst & ")"
        headstr = "SELECT STATE NAME, NO"

        jk = "1,1"

        ml = "3000,2000"

        Sk_LoadCusparty(SamPartyList, 0, headstr, ml, jk, 1, rptenv, 0, "", "Use Date Period", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then rptenv.Close() : Exit Sub
        Dim selecteditem
        selecteditem = 0
        ' A grid holding only its header row means no states were offered.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then rptenv.Close() : Exit Sub
        ' Rows whose column 1 holds 1 are ticked; their column 2 values are joined as quoted,
        ' comma-separated names, and selecteditem counts them.
        For MonLst = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(MonLst, 1) = 1 Then
                If custnamelst = "" Then
                    custnamelst = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(MonLst, 2) & "'"
                Else
                    custnamelst = custnamelst & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(MonLst, 2) & "'"
                End If
                k = k + 1
                selecteditem = selecteditem + 1
            End If
        Next
        ' If nothing was ticked, every listed state is used.
        If selecteditem = 0 Then
            For MonLst = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If custnamelst = "" Then
                    custnamelst = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(MonLst, 2) & "'"
                Else
                    custnamelst = custnamelst & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(MonLst, 2) & "'"
                End If
                k = k + 1
            Next
        End If
        ' The Check1 tick becomes the onlyactive flag passed to the report.
        If SK_FrmCusparty.Check1.Checked = True Then
            onlyactive = 1
        Else
            onlyactive = 0
        End If
        If custnamelst = "" Then
            rptenv.Close()
            Exit Sub
        End If


        ' The connection is closed before the report runs; the report receives constring and can
        ' connect itself.
        rptenv.Close()

        ' DispStack is advanced before writing, so the new row holds the title, form, connection
        ' string, dates, state list and month list.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SALE VS SAMPLE REPORT STATE WISE"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(datefrom)
        DispRecord(DispStack, 4) = CStr(dateto)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(custnamelst)
        DispRecord(DispStack, 8) = CStr(mlst)


        ' j is passed alongside MonYear as its entry count.
        SK_StatewiseSampReport_g170318(myform, constring, datefrom, dateto, cdt1, cdt2, custnamelst, mlst, onlyactive, MonYear, j, LoginOperator, RptMenuPath, RptLegend, 0)


    End Sub

End Class
