' Runs a state-wise target report by settling the report period, letting the user pick states with
' targets in that period, recording the choice on a display stack and passing it on to the report
' routine. The period comes from the passed dates, the company year or a date dialog. It is held
' in cdt1 and cdt2 and copied back into the date parameters. States are picked through
' Sk_LoadCusparty and the SK_FrmCusparty grid, where a 1 in column 1 marks a ticked row and column
' 3 supplies the value gathered into the state list.
Partial Public Class PmsMGTReportNet4

    Public Sub SK_TargetStateReport_main_g190318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByRef DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim sall, dtfrom, dtto, st, sta, stano, cntr, ccntr, jal, cstate, ContID, RepDate, ths, v, vv, i, k, cItem, SK_j As Object
        Dim rsm As ADODB.Recordset
        ' With Resume Next, any step that fails is skipped and the routine carries on with the
        ' next line.
        On Error Resume Next

        Dim Cnt As New ADODB.Connection
        ADOStrcnn = constring
        Cnt.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2
        ' Without the universal report date, the company's yearfrom and yearto replace any missing
        ' or midnight-only dates, and then the date dialog is shown.
        If UseReportDateUniv = False Then
            rsm = New ADODB.Recordset
            st = "SELECT yearfrom, yearto,prefix From company"
            rsm.Open(st, Cnt, 3)
            ' A Date left at its default holds only midnight, so matching "12:00:00 AM" treats
            ' such a date as not given.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsm.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsm.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rsm.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsm.Close()
            Sk_CallDateDialog(constring, 0)
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then Sk_CallDateDialog(constring, 0)
        End If
        ' Month-first text is used because the query below puts these values between # delimiters.
        dtfrom = Format(cdt1, "MM/dd/yyyy")
        dtto = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        st = "Select Distinct State.Statename As State,state.stateno From target,State,Area,District Where target.Districtno = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And target.targetmonth Between #" & dtfrom & "# And #" & dtto & "# Order By State.Statename"
        sall = "SELECT STATE,NO"
        stano = "3000,1000"
        ' Shows distinct states that have targets inside the period, with column widths 3000 and
        ' 1000.
        Sk_LoadCusparty((st), 0, (sall), (stano), "1,1", 1, Cnt, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' If the reject box is checked, the routine goes on even when the grid has only its header
        ' row. Otherwise an empty grid ends it.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Cnt.Close() : Exit Sub
        End If
        cstate = ""
        v = ""
        vv = 0
        cItem = 0

        ' Ticked rows are joined with commas, so ticked rows holding 5 and 9 give "5,9" with vv =
        ' 2.
        For SK_j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(SK_j, 1) = 1 Then
                If cstate = "" Then
                    cstate = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(SK_j, 3)
                Else
                    cstate = cstate & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(SK_j, 3)
                End If
                v = v + 1
                vv = vv + 1
            End If
        Next
        ' If nothing is ticked, every row is taken.
        If vv = 0 Then 'if no one selected
            For SK_j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If cstate = "" Then
                    cstate = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(SK_j, 3)
                Else
                    cstate = cstate & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(SK_j, 3)
                End If
                v = v + 1
                vv = vv + 1
            Next
        End If
        If cstate = "" Then 'if no one selected
            Cnt.Close()
            Exit Sub
        End If

        Cnt.Close()

        ' DispRecord must have room at index DispStack + 1 for columns 0 to 8.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Party Performance"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(dtfrom)
        DispRecord(DispStack, 4) = CStr(dtto)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(cstate)
        DispRecord(DispStack, 8) = CStr(vv)

        SK_TargetStateReport_g190318(myform, constring, CStr(dtfrom), CStr(dtto), cdt1, cdt2, ths, cstate, vv, LoginOperator, RptMenuPath, RptLegend, 0)
        Exit Sub
UNDONE:
        MsgBox(Err.Description & Space(1) & CStr(Err.Number))
        Resume Next
    End Sub

End Class
