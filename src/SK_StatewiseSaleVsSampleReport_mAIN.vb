' Collects the period and states for a state-wise sale versus sample report, saves those
' parameters and runs the report. The method opens an ADO connection and takes the period from its
' arguments, from the company year row or from a date dialog. It then builds month labels and
' quoted month keys covering that period. It fills a selection form with every state that has
' sales or samples in those months and reads which states were ticked. Finally it closes the
' connection, pushes the parameters onto the DispRecord stack, calls
' SK_StatewiseSaleVsSampleReport and returns the new stack depth with the array.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4

    Function SK_StatewiseSaleVsSampleReport_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim ObjErr As New clsPmsErrorLog
        Dim cn As Connection, rs As ADODB.Recordset, report As String
        cn = New ADODB.Connection
        ADOStrcnn = constring
        cn.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            report = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(report, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A Date compared with "12:00:00 AM" matches the default, unset Date value, so an
            ' unset date counts as missing here and the company year is used instead.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs("yearto").Value
                cdt1.AddDays(1)
                Dim PeriodFrom As Date
                PeriodFrom = rs("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 ends the method after closing the connection, so nothing is
            ' pushed or run.
            If Sk_CallDateDialog(constring) = 5 Then cn.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring) = 5 Then cn.Close() : Exit Function
            End If
        End If
        Dim FromDateText As String, ToDateText As String
        FromDateText = Format(cdt1, "MM/dd/yyyy")
        ToDateText = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If IsDate(cdt1) = False Then Exit Function
        If IsDate(cdt2) = False Then Exit Function
        Dim CDT11 As Date, cdt22 As Date, MonthCount As Double
        ' The count starts from the first of cdt1's month. For a period from mid-March to early
        ' May, the loop steps through 1 Mar, 1 Apr and 1 May, stops at 1 Jun, and leaves
        ' MonthCount at 3.
        CDT11 = DateSerial(Year(cdt1), Month(cdt1), 1)
        cdt22 = cdt2
        Do Until CDT11 > cdt22
            CDT11 = DateAdd("m", 1, CDT11)
            MonthCount = MonthCount + 1
        Loop
        Dim jj As Integer = 0, sm() As String, Count As Integer, SMM_Mmyy As String
        ' The array is sized from MonthCount, so this second loop makes exactly as many passes as
        ' the first.
        ReDim sm(MonthCount - 1)
        CDT11 = DateSerial(Year(cdt1), Month(cdt1), 1)
        cdt22 = cdt2
        jj = 0
        Do Until CDT11 > cdt22
            sm(jj) = Format(CDT11, "MMM yy")
            ' SMM_Mmyy becomes a comma list of quoted MMMyy keys, one per month, ready for the SQL
            ' In clauses below. The sm array gets the matching "MMM yy" labels.
            If SMM_Mmyy = "" Then
                SMM_Mmyy = "'" & Format(CDT11, "MMMyy") & "'"
            Else
                SMM_Mmyy = SMM_Mmyy & "," & "'" & Format(CDT11, "MMMyy") & "'"
            End If
            jj = jj + 1
            CDT11 = DateAdd("m", 1, CDT11)
        Loop
        'Parameter 1
        Dim CompariJ3 As String, CompareSJ3 As String

        ' Sales reach a state through the party's district, then its area, then the state. Only
        ' invoices whose month key is in SMM_Mmyy are counted.
        CompariJ3 = "Select Distinct State.Statename As State From District,Sale,Party,State,Area Where Sale.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Format(Sale.Invdate,'MMMyy') In (" & SMM_Mmyy & ")"

        ' Samples reach a state through their headqtr district, not through a party.
        CompareSJ3 = "Select Distinct State.Statename As State From District,Sample,State,Area Where Sample.headqtr = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Format(Sample.Invdate,'MMMyy') In (" & SMM_Mmyy & ")"

        ' Union removes duplicates, so each state appears once in the sorted list even if it has
        ' both sales and samples.
        report = CompariJ3 & " Union " & CompareSJ3 & " Order By State"
        'Parameter 2
        'This SqlString is for selecting the List for the Third Parameter to the selection List
        Dim SqlString As String, paraWidth As String, paraCond As String
        SqlString = "SELECT AREA NAME, NO"
        paraCond = "1,1"
        paraWidth = "3000,2000"
        Call Sk_LoadCusparty(report, 0, SqlString, paraWidth, paraCond, 1, cn, 0, "", "Use Conversion Factor", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' The reject box on the selection form cancels the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then cn.Close() : Exit Function
        Dim State As String, StateCount As Integer
        StateCount = 0
        ' A grid with only its header row means no state was found for the period.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Function
        For jj = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' Column 1 holds 1 for a ticked row and column 2 holds the state name. The names are
            ' collected into a quoted comma list.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(jj, 1) = 1 Then
                If State = "" Then
                    State = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(jj, 2) & "'"
                Else
                    State = State & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(jj, 2) & "'"
                End If
                Count = Count + 1
                StateCount = StateCount + 1
            End If
        Next
        ' When no row is ticked, every listed state is used.
        If StateCount = 0 Then
            For jj = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If State = "" Then
                    State = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(jj, 2) & "'"
                Else
                    State = State & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(jj, 2) & "'"
                End If
                Count = Count + 1
            Next
        End If
        'Parameter 4
        Dim UseConversion As Double
        ' Check1 is turned into a 1 or 0 flag for the report call.
        If SK_FrmCusparty.Check1.Checked = True Then
            UseConversion = 1
        Else
            UseConversion = 0
        End If
        'this if is added to check if later record has been filled
        If State = "" Then
            'Parameters chosen are invalid, so close these connections
            cn.Close()
            Exit Function
        End If
        cn.Close()       'we pass the connection as a string
        SK_FrmCusparty.Close()
        If cn.State = ObjectStateEnum.adStateOpen Then cn.Close()
        ' DispStack is passed ByVal, so the caller sees the incremented depth only through the
        ' returned dictionary.
        DispStack = DispStack + 1
        ' Slots 1 to 11 hold the same values that are passed to the report call below, stored with
        ' this report's title key.
        DispRecord(DispStack, 0) = "SALE VS SAMPLE REPORT STATE WISE|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = FromDateText
        DispRecord(DispStack, 4) = ToDateText
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = State
        DispRecord(DispStack, 8) = SMM_Mmyy
        DispRecord(DispStack, 9) = CStr(UseConversion)
        DispRecord(DispStack, 10) = sm
        DispRecord(DispStack, 11) = CStr(MonthCount)
        Call SK_StatewiseSaleVsSampleReport(myform, constring, FromDateText, ToDateText, cdt1, cdt2, State, SMM_Mmyy, (UseConversion), sm, MonthCount, LoginOperator, RptMenuPath, RptLegend, 0)
        ' Key "1" carries the stack depth and key "2" the record array.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
        Exit Function
    End Function
End Class
