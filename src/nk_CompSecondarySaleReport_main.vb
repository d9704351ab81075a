' Gathers a date range, an invoice type and a company selection, then runs the company-wise
' secondary sale report. The dates come from the arguments, from the company's financial year or
' from Sk_CallDateDialog. Two grids on the Sk_LoadCusparty picker are then read into a tax choice
' and a comma-separated selection list. After that the picker and the connection are closed, the
' arguments are pushed onto DispRecord at a new DispStack level, nk_CompSecondarySaleReport is
' called, and the stack and records are returned in a ListDictionary.
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports PmsMGTReportNet4.Sk_Modmisc
Imports PmsMGTReportNet4.SK_ModGlobal
Imports PmsMGTReportNet4.Sk_ModCusparty
Partial Public Class PmsMGTReportNet4

    Public Function nk_CompSecondarySaleReport_main(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String _
    , Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = Nothing)
        ' Runtime errors do not stop the function; a failing statement is skipped and execution
        ' goes on with the next one.
        On Error Resume Next
        Dim objErrorLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim qry As String
        cn.Open(constring)
        Form11.MSHFlexGrid1.Rows = 0
        Form11.MSHFlexGrid1.set_Cols(0)
        Form11.Label3.Text = ""
        Form11.Text = ""
        ' cdt1 and cdt2 are not declared here and hold the working range; everything below reads
        ' them, not the parameters.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim oldfrom As String
        If UseReportDateUniv = False Then
            Dim rs0 As New ADODB.Recordset
            qry = "SELECT yearfrom, yearto,prefix From company"
            rs0.Open(qry, cn, CursorTypeEnum.adOpenStatic)
            ' A default Date prints as 12:00:00 AM, so it counts as unset and the range falls back
            ' to the company's yearfrom to yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs0.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs0.Fields("yearto").Value
                cdt1.AddDays(1)
                ' oldfrom is filled only on this fallback path; it is passed to the report and
                ' stored in the record.
                oldfrom = rs0.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs0.Close()
            ' In this mode the date dialog is shown even when dates were supplied; a result of 5
            ' ends the function with no report.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            ' Here the dialog appears only when a date is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If
        Dim strdate1 As String
        Dim strdate2 As String
        ' The report gets the dates both as month/day/year text and as Date values.
        strdate1 = Format(cdt1, "MM/dd/yyyy")
        strdate2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then cn.Close() : Exit Function
        If Not IsDate(cdt2) Then cn.Close() : Exit Function
        Dim monthfrom As String
        Dim monthto As String
        ' This is the month before each date, e.g. a start of 15 Apr 2023 gives Mar-23.
        monthfrom = Format(DateAdd("M", -1, cdt1), "MMM-yy")
        monthto = Format(DateAdd("M", -1, cdt2), "MMM-yy")
        qry = "SELECT DISTINCT(party.pname),party.pcode FROM party where accounttype=2 order by pname"
        Dim sform As String
        Dim taxchoice As Integer
        sform = "Select Invoice Type /Company Wise Report "
        ' The picker shows a type list and the company list from the party query; the code below
        ' reads the first from MSHFlexGrid1 and the second from MSHFlexGrid2, where column 1 holds
        ' 1 for a checked row.
        Sk_LoadCusparty("|SL|SALE, TRANSFEROUT", 1, "SELECT TYPE", "3000", "1", 1, cn, 0, "", "", qry, 0, "COMPANY NAME,COMPANY PCODE", "3000,2000", "1,1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, sform, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked Then
            cn.Close()
            Exit Function
        Else
            ' A type grid with only its header row ends here, and the function returns no result.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                cn.Close()
            Else
                ' If both or neither of the first two type rows are checked, the choice is 3. If
                ' only the first is checked it is 1, and if only the second it is 2; e.g. flags 1
                ' and 0 give 1.
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 And CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Or CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 0 And CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 0 Then
                    taxchoice = 3
                Else
                    If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
                        taxchoice = 1
                    ElseIf CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                        taxchoice = 2
                    End If
                End If
                Dim tmparr As Integer
                tmparr = 0
                If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then cn.Close() : Exit Function
                Dim selectparty As String
                Dim partycnt As Integer
                Dim m As Object
                Dim o As Object
                ' Joins column 3 of each checked company row into a comma-separated list and
                ' counts the rows.
                For m = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(m, 1)) = 1 Then
                        If selectparty = "" Then
                            selectparty = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(m, 3)
                        Else
                            selectparty = selectparty & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(m, 3)
                        End If
                        partycnt = partycnt + 1
                        tmparr = tmparr + 1
                    End If
                Next m
                ' With no company checked, every company row is included instead.
                If tmparr = 0 Then
                    For o = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        If selectparty = "" Then
                            selectparty = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(o, 3)
                        Else
                            selectparty = selectparty & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(o, 3)
                        End If
                        partycnt = partycnt + 1
                    Next o
                End If

                ' The picker and connection are closed before the report runs; the report receives
                ' only the connection string.
                SK_FrmCusparty.Close()
                cn.Close()
                If selectparty = "" Then Exit Function

                ' Records the report's title and arguments at the new stack level.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "COMPANY WISE SECONDARY SALE REPORT|PMS|" & 5
                DispRecord(DispStack, 1) = Form11
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = strdate1
                DispRecord(DispStack, 4) = strdate2
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                DispRecord(DispStack, 7) = CStr(taxchoice)
                DispRecord(DispStack, 8) = selectparty
                DispRecord(DispStack, 9) = monthfrom
                DispRecord(DispStack, 10) = oldfrom

                nk_CompSecondarySaleReport(Form11, constring, strdate1, strdate2, cdt1, cdt2, taxchoice, selectparty, monthfrom, oldfrom, LoginOperator)
                ' DispStack is passed by value, so the new level is returned under key 1 and the
                ' record array under key 2.
                retval11 = New System.Collections.Specialized.ListDictionary
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                Return retval11
            End If
        End If
    End Function
End Class
