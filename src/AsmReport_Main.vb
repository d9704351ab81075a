' Collects a date range and a set of ASM entries from the user, runs the ASM-wise sale report for
' them and pushes a record of the run onto a display stack. The dates come from the arguments, or
' from the company table when the arguments are unset and UseReportDateUniv is False. A date
' dialog can still end the run. A picker grid filled from the asm table supplies the selection,
' which is joined into one comma-separated string and passed with the dates to AsmReport.
Imports ADODB
Partial Public Class PmsMGTReportNet4

    Public Function AsmReport_Main(ByVal myform As Object, constring As String, UseReportDateUniv As Object, _
                             ByVal cddt1 As Date, ByVal cddt2 As Date, DispStack As Object, DispRecord As Object, _
                             ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional letterformat As Integer = 0)

        ' Errors are ignored from here on, so a failed open or query lets the method carry on to
        ' the next statement.
        On Error Resume Next

        Dim clsPmsErrorLog1 As New clsPmsErrorLog
        Dim k As Object
        Dim msql As String
        Dim CmnCon1 As New ADODB.Connection
        CmnCon1.Open(constring)
        ' Clears the caller's grid and caption so output from an earlier report is not left
        ' showing.
        myform.mshflexgrid1.rows = 0  ''avoid previous grid
        myform.mshflexgrid1.set_cols(0)  ''avoid previous grid
        myform.label3.text = ""
        myform.text = ""

        Dim YearFromDate As Date
        Dim FrmFromDate As String
        Dim FrmToDate As String
        Dim cmnrs1 As Recordset
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            cmnrs1 = New Recordset
            msql = "SELECT yearfrom, yearto,prefix From company"
            cmnrs1.Open(msql, CmnCon1, CursorTypeEnum.adOpenStatic)
            ' An unset Date converts to midnight of its default day, which is what the "12:00:00
            ' AM" comparison matches. Unset arguments therefore fall back to the company's
            ' yearfrom and yearto.
            If ((Not IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or ((Not IsDate(cdt2)) Or cdt2 = "12:00:00 AM")) Then
                cdt1 = cmnrs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = cmnrs1.Fields("yearto").Value
                cdt1.AddDays(1)
                YearFromDate = cmnrs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            cmnrs1.Close()
            ' A return of 5 from the date dialog closes the connection and ends the function with
            ' no result, the same as on the other branch.
            If Sk_CallDateDialog(constring, 0) = 5 Then CmnCon1.Close() : Exit Function
        Else
            If ((Not IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or ((Not IsDate(cdt2)) Or cdt2 = "12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then CmnCon1.Close() : Exit Function
            End If
        End If
        ' AsmReport and the stored display record both receive these fixed MM/dd/yyyy strings.
        FrmFromDate = Format(cdt1, "MM/dd/yyyy")
        FrmToDate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2


        Dim ASMname As String
        msql = "select asmname,asmno from asm ORDER BY ASMNAME"
        Dim DefaultValue As String
        Dim ColumnWidthList As String
        Dim TableColHead1 As String
        Dim RepName As String
        DefaultValue = "1"
        ColumnWidthList = "3000,1000"
        TableColHead1 = "ASM NAME,NO"
        RepName = "SELECT ASM Wise Report"
        Sk_LoadCusparty(msql, 0, TableColHead1, ColumnWidthList, DefaultValue, 1, CmnCon1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, RepName, "", "", False)
        ' When the picker is rejected, the run stops before anything is pushed onto the display
        ' stack.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            CmnCon1.Close()
            Exit Function
        Else
            Dim UserSelect As String
            UserSelect = 0
            Dim SelectedNo As String

            ' A grid holding only its header row has nothing to choose, so the run ends.
            If SK_FrmCusparty.MshFlexGrid1.Rows = 1 Then
                CmnCon1.Close()
                Exit Function
            End If
            ' Rows whose column 1 reads 1 count as ticked, and their column 3 text is joined with
            ' commas. For example, ticked rows holding A and B give "A,B".
            For k = 1 To SK_FrmCusparty.MshFlexGrid1.Rows - 1
                If SK_FrmCusparty.MshFlexGrid1.TextMatrix(k, 1) = 1 Then
                    If ASMname = "" Then
                        ASMname = SK_FrmCusparty.MshFlexGrid1.TextMatrix(k, 3)
                    Else
                        ASMname = ASMname & "," & _
                        SK_FrmCusparty.MshFlexGrid1.TextMatrix(k, 3)
                    End If
                    SelectedNo = SelectedNo + 1
                    UserSelect = UserSelect + 1
                End If
            Next k
            ' With nothing ticked, every row is used, so an empty selection means all entries.
            If UserSelect = 0 Then
                For k = 1 To SK_FrmCusparty.MshFlexGrid1.Rows - 1
                    If ASMname = "" Then
                        ASMname = SK_FrmCusparty.MshFlexGrid1.TextMatrix(k, 3)
                    Else
                        ASMname = ASMname & "," & _
                        SK_FrmCusparty.MshFlexGrid1.TextMatrix(k, 3)
                    End If
                    SelectedNo = SelectedNo + 1
                Next k
            End If
            CmnCon1.Close()

            ' DispStack is passed ByVal, so the caller sees the new stack position only through
            ' the returned dictionary under key "1". DispRecord is returned under key "2".
            DispStack = DispStack + 1
            ' Slot 0 labels the run, slots 1 to 6 keep the form, connection string and dates, and
            ' slot 7 keeps the joined selection.
            DispRecord(DispStack, 0) = "Bill Wise ASM Wise Sale Report|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = FrmFromDate
            DispRecord(DispStack, 4) = FrmToDate
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = ASMname

            AsmReport(myform, constring, FrmFromDate, FrmToDate, cdt1, cdt2, ASMname, LoginOperator, RptMenuPath, RptLegend, letterformat)

            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            AsmReport_Main = retval11
            Exit Function
        End If
    End Function
End Class
