' Runs a sale and transfer-out report for a chosen period. It sets the period in the shared cdt1
' and cdt2 values from the arguments, the company year or a date dialog, and lists every state
' with Sale or Transferout invoices in that period in the selection form. It turns the user's
' picks into a report type, a comma-separated list and a result option, and pushes them onto the
' caller's display stack. It then calls SK_Saletypeutstandings and returns the updated stack and
' records. Every exit after the connection opens closes it first.
Partial Public Class PmsMGTReportNet4

    Function SK_Saletypeutstandings_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' With this in force, any failing statement is skipped and execution goes on to the next
        ' line, so failed queries or grid reads do not stop the function.
        On Error Resume Next

        Dim ctr As Object

        Dim achk As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)

        ' Clears the caller's grid, label and caption before the new report fills them.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)

        myform.Label3.Text = ""

        myform.Text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        ' When the universal report date is off, a missing date or a bare midnight value on either
        ' end falls back to the company's yearfrom and yearto.
        If UseReportDateUniv = False Then
            Dim rscom As New ADODB.Recordset
            Dim strsqlcom As String
            strsqlcom = "SELECT yearfrom, yearto,prefix From company"
            rscom.Open(strsqlcom, cn, ADODB.CursorTypeEnum.adOpenStatic)

            Dim ycust As Date
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                cdt1 = rscom("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rscom("yearto").Value
                cdt1.AddDays(1)
                ycust = rscom("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rscom.Close()
            ' A dialog result of 5 ends the report with no output.
            If SK_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then

                If SK_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function

            End If
        End If

        ' Dates go into the SQL as month/day/year between # delimiters, the Jet/Access date
        ' literal form.
        Dim cdtfr As String = Format(cdt1, "MM/dd/yyyy")
        Dim cdtto As String = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        Dim IncludeGroup As String = "|SL|SALE, TRANSEROUT"
        Dim CPcode As String = "Select Distinct State.Statename As State,STATE.STATENO From Sale ,Party,District,Area,State Where Sale.Pcode = Party.Pcode " & _
        "And Party.Partydistrict = District.Districtno " & _
        "And District.Areano = Area.Areano " & _
        "And Area.Stateno = State.Stateno " & _
        "And Sale.Invdate Between #" & cdtfr & "# " & _
        "And #" & cdtto & "#"

        Dim CPcode2 As String = "Select Distinct State.Statename As State,STATE.STATENO From Transferout ,Party,District,Area,State Where Transferout.Pcode = Party.Pcode " & _
        "And Party.Partydistrict = District.Districtno " & _
        "And District.Areano = Area.Areano " & _
        "And Area.Stateno = State.Stateno " & _
        "And Transferout.Invdate Between #" & cdtfr & "# " & _
        "And #" & cdtto & "#"

        Dim strsql As String
        ' UNION drops states found in both Sale and Transferout, so each state appears once,
        ' sorted by name.
        strsql = CPcode & " Union " & CPcode2 & " Order By State ASC"

        Dim Gridstring As String = "SELECT TYPE"
        Dim Gridstring2 As String = "HQtr NAME, HQtr NO"
        Dim Gridstring3 As String = "1"
        Dim fildx As String = "1,1"
        Dim fildw As String = "3000"
        Dim fildst As String = "5000,1000"
        Dim CurFields As String = "|SL|SUMMARY,DETAIL"
        Dim ReportTitle As String = "Select Invoice Type / HQtr Wise Report"

        ' Opens the selection form with three grids: invoice types from IncludeGroup, the state
        ' list from strsql, and the two options in CurFields. The code below reads the user's
        ' picks from that form.
        SK_LoadCusparty(IncludeGroup, 1, Gridstring, fildw, Gridstring3, 1, cn, 0, "", "", strsql, 0, Gridstring2, fildst, fildx, 1, cn, CurFields, 1, Gridstring, fildw, Gridstring3, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ReportTitle, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If

        Dim ReportTypeNo As Integer
        ' Ticking both type rows or neither gives type 3. Ticking only row 1 gives 1, and only row
        ' 2 gives 2.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            ReportTypeNo = 3

        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                ReportTypeNo = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                ReportTypeNo = 2
            End If
        End If

        Dim mlistStr As String
        Dim mlistnoWhere As Integer

        Dim nostatex As Integer = 0

        ' A grid of one row holds only the header, so no state matched the period.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            cn.Close()
            Exit Function
        End If

        ' Joins column 3 of the ticked rows. For example, rows holding 4, 7 and 9 with rows 1 and
        ' 3 ticked give "4,9" and mlistnoWhere 2.
        For ctr = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ctr, 1) = 1 Then
                If mlistStr = "" Then
                    mlistStr = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ctr, 3)
                Else
                    mlistStr = mlistStr & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ctr, 3)
                End If
                mlistnoWhere = mlistnoWhere + 1
                nostatex = nostatex + 1
            End If
        Next

        ' With nothing ticked, every listed row is used instead.
        If nostatex = 0 Then
            For ctr = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If mlistStr = "" Then
                    mlistStr = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ctr, 3)
                Else
                    mlistStr = mlistStr & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ctr, 3)
                End If
                mlistnoWhere = mlistnoWhere + 1
            Next
        End If

        Dim Resultpur As Integer
        ' Resultpur stays 0 if neither option row is ticked.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            Resultpur = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
            Resultpur = 2
        End If

        If mlistStr = "" Then
            cn.Close()
            Exit Function

        End If
        cn.Close()

        ' Saves the report's inputs in slots 0 to 9 of a new stack entry, so the report can be
        ' rebuilt from DispRecord later.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "State Wise Sale / Transferout|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring

        DispRecord(DispStack, 3) = cdtfr
        DispRecord(DispStack, 4) = cdtto
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(ReportTypeNo)
        DispRecord(DispStack, 8) = mlistStr
        DispRecord(DispStack, 9) = CStr(Resultpur)

        SK_Saletypeutstandings(myform, constring, cdtfr, cdtto, cdt1, cdt2, ReportTypeNo, mlistStr, Resultpur, LoginOperator, RptMenuPath, RptLegend, 0)
        ' The caller gets the new stack depth under key "1" and the record array under key "2".
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function

End Class
