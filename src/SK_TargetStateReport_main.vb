' Builds a state-wise target report: it settles the reporting date range, lets the user pick from
' the states that have targets in that range, records the choices on a display stack and then
' hands off to SK_TargetStateReport to produce the report. The range comes from the caller's dates
' or from the company table's year range, and a date dialog can cancel the run, as can the state
' picker. Each early exit closes the connection and returns Nothing; a completed run returns a
' dictionary holding the new stack depth and the stack array.
Partial Public Class PmsMGTReportNet4
    Public Function SK_TargetStateReport_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' Errors are ignored and execution moves on to the next statement, so a failed query or
        ' control access leaves the later steps running on whatever values they already hold.
        On Error Resume Next
        Dim ErrFile As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim cfdate As Date
        Dim cFld As String
        Dim cWidth As String
        Dim i As Object
        Dim Sqlclause As String
        Dim State As String
        Dim vno As Integer
        Dim rs As ADODB.Recordset
        ' When the flag is False, blank dates default to the yearfrom and yearto values read from
        ' the company table, and the date dialog runs every time.
        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            Sqlclause = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(Sqlclause, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date equal to CDate("12:00:00 AM") is the default, unset Date value, so this test
            ' treats it as missing.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                cfdate = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A return value of 5 from the date dialog is taken as cancellation.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If

        Else
            ' In this branch the dialog opens only when a date is missing.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                'check the date
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If

        Dim fdatefr As String
        Dim fdateto As String
        ' The dates are formatted month-first because they are embedded between # delimiters as
        ' date literals in the SQL below.
        fdatefr = Format(cdt1, "MM/dd/yyyy")
        fdateto = Format(cdt2, "MM/dd/yyyy")
        Dim targetno As Integer
        Dim ch As Integer
        cddt1 = cdt1
        cddt2 = cdt2
        ' Only states reached from targets whose targetmonth falls in the range are offered, by
        ' joining through District and Area. Each state appears once, sorted by name.
        Sqlclause = "Select Distinct State.Statename As State,state.stateno From target,State,Area,District Where target.Districtno = " & "District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And target.targetmonth Between #" & fdatefr & "# And #" & fdateto & "# Order By State.Statename"
        cFld = "SELECT STATE,NO"
        cWidth = "3000,1000"
        Dim grdClause As String
        Dim strReportName As String = "Select State Wise Report"
        Call Sk_LoadCusparty(Sqlclause, 0, cFld, cWidth, grdClause, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, strReportName, "", "", False)
        ' A checked reject box means the user cancelled the picker.
        If Sk_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If
        ' A grid with a single row holds only its header, so there is nothing to choose from.
        If Sk_FrmCusparty.mshflexgrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If
        ' Rows whose column 1 reads 1 are ticked, and their column 3 values are joined with
        ' commas. For example, ticked values 4 and 7 give a State of "4,7" and a vno of 2.
        For i = 1 To Sk_FrmCusparty.mshflexgrid1.Rows - 1
            If Sk_FrmCusparty.mshflexgrid1.TextMatrix(i, 1) = 1 Then
                If State = "" Then
                    State = Sk_FrmCusparty.mshflexgrid1.TextMatrix(i, 3)
                Else
                    State = State & "," & Sk_FrmCusparty.mshflexgrid1.TextMatrix(i, 3)
                End If

                ch = ch + 1
                vno = vno + 1
            End If
        Next
        ' If nothing was ticked, every listed row is taken instead.
        If vno = 0 Then
            For i = 1 To Sk_FrmCusparty.mshflexgrid1.Rows - 1
                If State = "" Then
                    State = Sk_FrmCusparty.mshflexgrid1.TextMatrix(i, 3)
                Else
                    State = State & "," & Sk_FrmCusparty.mshflexgrid1.TextMatrix(i, 3)
                End If

                ch = ch + 1
                vno = vno + 1
            Next
        End If
        If State = "" Then
            MsgBox("Data Not Available...!!!")
            cn.Close()
            Exit Function
        End If
        cn.Close()
        ''Write at the last
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Target State Report" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = fdatefr
        DispRecord(DispStack, 4) = fdateto
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(targetno)
        DispRecord(DispStack, 8) = State
        DispRecord(DispStack, 9) = CStr(vno)
        SK_TargetStateReport(myform, constring, fdatefr, fdateto, cdt1, cdt2, targetno, State, vno, LoginOperator, RptMenuPath, RptLegend, 0) 'Load Report
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
End Class
