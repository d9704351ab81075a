' Gathers the inputs for a state-wise sample report and hands them to SK_StatewiseSampReport. It
' settles the date range, lists the months it spans, and lets the user pick states from those with
' samples in that range. The chosen parameters are also stored in DispRecord at row DispStack + 1.
' DispStack and DispRecord are returned in a ListDictionary under keys "1" and "2". Every early
' exit closes the connection and returns before the report is called.
Partial Public Class PmsMGTReportNet4

Function SK_StatewiseSampReport_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        On Error Resume Next
Dim clserrlog As New clsPmsErrorLog
Dim cn As New ADODB.Connection
ADOStrcnn = constring
cn.Open(constring)
cdt1 = cddt1
cdt2 = cddt2

Dim rstrep As ADODB.Recordset
Dim sql, recordSource, oldyear As String
Dim strcdt1, strcdt2
Dim maxdate, mindate As Date
' When UseReportDateUniv is False, the company year bounds fill in a missing or midnight-only
' date, and the date dialog is then always shown. A dialog result of 5 aborts.
If UseReportDateUniv = False Then
    rstrep = New ADODB.Recordset
    sql = "SELECT yearfrom, yearto,prefix From company"
    rstrep.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
    If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
        cdt1 = rstrep.Fields("yearfrom").Value
        Dim CDT1ADD As String
        cdt1.AddDays(-1)
        cdt2 = rstrep.Fields("yearto").Value
        cdt1.AddDays(1)
        Dim oldyear1 As Date
        oldyear1 = rstrep.Fields("yearfrom").Value
        cdt1.AddDays(-1)
    Else
        cdt1 = cddt1
        cdt2 = cddt2
    End If
    rstrep.Close()

    If Sk_CallDateDialog(constring, 0) = 5 Then
        cn.Close()
        Exit Function
    End If
Else
    ' Otherwise the dialog appears only when either date is missing or holds only midnight.
    If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
        If Sk_CallDateDialog(constring, 0) = 5 Then
            cn.Close()
            Exit Function
        End If
    End If
End If
strcdt1 = Format(cdt1, "MM/dd/yyyy")
strcdt2 = Format(cdt2, "MM/dd/yyyy")
cddt1 = cdt1
cddt2 = cdt2

Dim CDT3, CDT4, LOGINDB, TDATETO, COLWIDTH, Headqtr, SHOWCNF, SHOWRES As String
Dim FMONTH
Dim CNF, DD, DD1 As Date
Dim CDT5, CDT6 As Date
Dim I, J, K, L, M As Integer
Dim cntr As Double
' Counts the calendar months touched by the range, starting at the first of cdt1's month. For
' example, 15 Mar to 10 May steps through 1 Mar, 1 Apr and 1 May, giving cntr = 3, and stops at 1
' Jun.
CDT5 = DateSerial(Year(cdt1), Month(cdt1), 1)
CDT6 = cdt2
Do While CDT5 <= CDT6
    CDT5 = DateAdd("m", 1, CDT5)
    cntr = cntr + 1
Loop
Dim staff
ReDim staff(cntr - 1)

I = 0
CDT5 = DateSerial(Year(cdt1), Month(cdt1), 1)
CDT6 = cdt2
While CDT5 <= CDT6
    ' staff gets display labels such as "Mar 24". FMONTH builds a quoted list such as
    ' 'Mar24','Apr24' that must match the Format(Invdate,'MMMyy') text in the query below.
    staff(I) = Format(CDT5, "MMM yy")
    If FMONTH = "" Then
        FMONTH = "'" & Format(CDT5, "MMMyy") & "'"
    Else
        FMONTH = FMONTH & ",'" & Format(CDT5, "MMMyy") & "'"
    End If
    I = I + 1
    CDT5 = DateAdd("m", 1, CDT5)
End While

' Samples reach their state through headqtr to district, district to area, and area to state.
sql = "Select Distinct State.Statename As STATE,STATE.STATENO From Sample,District,Area,State Where Sample.headqtr = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Format(Sample.Invdate,'MMMyy') In (" & FMONTH & ")"
LOGINDB = "SELECT STATE NAME, NO"

TDATETO = "1,1"
COLWIDTH = "3000,2000"

Call Sk_LoadCusparty(sql, 0, LOGINDB, COLWIDTH, TDATETO, 1, cn, 0, "", "Use Date Period", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
' The reject checkbox cancels the report.
If SK_FrmCusparty.cbCheckReject.Checked = True Then cn.Close() : SK_FrmCusparty.Close() : Exit Function
Dim hqcodes As String
Dim cc1 As Integer
cc1 = 0
If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : SK_FrmCusparty.Close() : Exit Function
For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
    ' A value of 1 in column 1 marks a ticked row, and column 2 holds the state number used for
    ' the filter.
    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 1) = 1 Then
        If Headqtr = "" Then
            Headqtr = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2) & "'"
        Else
            Headqtr = Headqtr & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2) & "'"
        End If
        J = J + 1
        cc1 = cc1 + 1
    End If
Next I
' When nothing is ticked, every listed state is used.
If cc1 = 0 Then
    For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
        If Headqtr = "" Then
            Headqtr = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2) & "'"
        Else
            Headqtr = Headqtr & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2) & "'"
        End If
        J = J + 1
    Next I
End If

Dim vinc As Double
' The Check1 state passes through to the report as vinc, set to 1 or 0.
If SK_FrmCusparty.Check1.Checked = True Then
    vinc = 1
Else
    vinc = 0
End If
If Headqtr = "" Then cn.Close() : SK_FrmCusparty.Close() : Exit Function
cn.Close()
SK_FrmCusparty.Close()
If cn.State = 1 Then
    cn.Close()
End If

' The slot order here mirrors the argument order of the report call below. Slot 0 carries the
' title tag.
DispStack = DispStack + 1
DispRecord(DispStack, 0) = "STATE WISE SAMPLE REPORT|PMS|" & 5
DispRecord(DispStack, 1) = myform
DispRecord(DispStack, 2) = constring
DispRecord(DispStack, 3) = CStr(strcdt1)
DispRecord(DispStack, 4) = CStr(strcdt2)
DispRecord(DispStack, 5) = CStr(cdt1)
DispRecord(DispStack, 6) = CStr(cdt2)
DispRecord(DispStack, 7) = Headqtr
DispRecord(DispStack, 8) = CStr(FMONTH)
DispRecord(DispStack, 9) = CStr(vinc)
DispRecord(DispStack, 10) = staff
DispRecord(DispStack, 11) = CStr(cntr)

Call SK_StatewiseSampReport(myform, constring, strcdt1, strcdt2, cdt1, cdt2, Headqtr, FMONTH, vinc, staff, cntr, LoginOperator, RptMenuPath, RptLegend, 0)


' Returns the updated stack so the caller keeps the stored report parameters.
retval11 = New System.Collections.Specialized.ListDictionary
retval11.Add("1", DispStack)
retval11.Add("2", DispRecord)

SK_StatewiseSampReport_mAIN = retval11
End Function


End Class
