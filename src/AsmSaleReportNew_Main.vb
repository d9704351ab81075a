' Gathers the inputs for a comparison-of-sale report by ASM and then runs it. It settles the
' report period in cdt1 and cdt2, which are not local, falling back to the company's yearfrom and
' yearto when the passed dates are unusable, and then calls Sk_CallDateDialog. Sk_LoadCusparty
' then shows a picker whose two grids supply the chosen ASM numbers and a report mode. The choices
' are pushed as one entry onto the DispRecord stack before AsmSaleReportNew runs, and the depth
' and array come back in a ListDictionary.
Imports ADODB

Partial Public Class PmsMGTReportNet4

    Public Function AsmSaleReportNew_Main(ByVal Form11 As Object, _
    ByVal constring As String, _
    ByVal UseReportDateUniv As Object, _
    ByVal cddt1 As Date, _
    ByVal cddt2 As Date, _
    ByVal DispStack As Object, _
    ByVal DispRecord(,) As Object, _
    ByVal LoginOperator As String, _
    Optional ByVal RptMenuPath As String = "", _
    Optional ByVal RptLegend As String = "", _
    Optional ByVal letterformat As Integer = 0) As Object
        ' Any failing statement, such as the connection open or the company query, is skipped
        ' silently, so later checks such as IsDate are what stop the run.
        On Error Resume Next

        Dim clsPmsErrorLog1 As New clsPmsErrorLog
        Dim cn1 As New ADODB.Connection
        Dim rs76 As ADODB.Recordset
        Dim cmd1 As Object
        Dim cmd2 As Object
        Dim savecdt1 As Object
        Dim savecdt2 As Object
        Dim MHc As Object
        Dim i As Object
        Dim ag1 As Object
        Dim scounter As Object
        Dim ctr As Object

        cn1.Open(constring)

        cdt1 = cddt1
        cdt2 = cddt2


        If UseReportDateUniv = False Then

            rs76 = New ADODB.Recordset
            cmd1 = "SELECT yearfrom, yearto,prefix From company"

            rs76.Open(cmd1, cn1, ADODB.CursorTypeEnum.adOpenStatic)


            ' A date counts as unset when it is not a date or equals "12:00:00 AM", a bare
            ' midnight value; then the company's yearfrom and yearto bound the report.
            If IsDate(cdt1) = False Or _
            cdt1 = "12:00:00 AM" Or _
            IsDate(cdt2) = False Or _
            cdt2 = "12:00:00 AM" Then

                cdt1 = rs76.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs76.Fields("yearto").Value
                cdt1.AddDays(1)

                h_cdt1 = rs76.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If


            rs76.Close()

            ' On this path the dialog runs whether or not the dates were replaced; with the
            ' universal report date it runs only when a date is unset.
            Sk_CallDateDialog(constring, 0)
        Else
            If IsDate(cdt1) = False Or _
cdt1 = "12:00:00 AM" Or _
IsDate(cdt2) = False Or _
cdt2 = "12:00:00 AM" Then
                Sk_CallDateDialog(constring, 0)
            End If
        End If

        ' Fixed month/day/year text copies, stored in the entry and passed to the report alongside
        ' the raw dates.
        savecdt1 = Format(cdt1, "MM/dd/yyyy")
        savecdt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' Returns Nothing when a date is still invalid after the dialog, before any picker is
        ' shown.
        If IsDate(cdt1) = False Then

            cn1.Close()
            Exit Function
        End If

        If IsDate(cdt2) = False Then
            cn1.Close()
            Exit Function
        End If

        cmd1 = "|SL|Distribution, TransferOut"
        cmd2 = "SELECT TYPE"

        ' Opens the picker over the SL types Distribution and TransferOut and every ASM by name
        ' with its number; its grids are read below, after the connection closes.
        Call Sk_LoadCusparty(cmd1, 1, cmd2, "2000", "1", 2, cn1, 0, "", "", "select asmname,asmno from asm order by asmname", 0, "ASMNAME,ASMNO", "2500,1200", "1,1", _
            1, cn1, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", _
            0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        cn1.Close()

        ' A checked reject box ends the function with no report and a Nothing result; a first grid
        ' with only its header row does the same.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            End If

            MHc = 0

            ' Column 1 holds 1 for a ticked ASM and column 3 its number; ticked numbers are joined
            ' with commas, e.g. rows ticked for 12 and 40 give "12,40".
            For i = 1 To (SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If ag1 = "" Then
                        ag1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        ag1 = ag1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    scounter = scounter + 1
                    MHc = MHc + 1
                End If
            Next i

            ' With nothing ticked, every ASM row is used, so the report covers all ASMs rather
            ' than none.
            If MHc = 0 Then
                For i = 1 To (SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
                    If ag1 = "" Then
                        ag1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        ag1 = ag1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    scounter = scounter + 1
                Next i
            End If

            ' The first grid's two flags choose the mode: only row 1 ticked gives 1, only row 2
            ' gives 2, both or neither give 3.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    ctr = 3
                Else
                    ctr = 1
                End If
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    ctr = 2
                Else
                    ctr = 3
                End If
            End If


            ' DispStack is passed by value, so the new depth reaches the caller only through the
            ' returned dictionary; slot 0 holds the title tag and slots 1 to 8 mostly the
            ' arguments given to AsmSaleReportNew.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Comparison Of Sale Report Of MSR ," & "|PMS|" & 3
            DispRecord(DispStack, 1) = Form11
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = CStr(savecdt1)
            DispRecord(DispStack, 6) = CStr(savecdt2)
            DispRecord(DispStack, 7) = CStr(ag1)
            DispRecord(DispStack, 8) = CStr(ctr)
            Call AsmSaleReportNew(Form11, constring, cdt1, cdt2, savecdt1, savecdt2, ag1, ctr, LoginOperator)


            ' Key "1" carries the updated depth and key "2" the record array.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11

        End If

    End Function

End Class
