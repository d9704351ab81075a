' Two entry points prepare state-wise reports. Each one opens an ADO connection, settles the
' report date range, shows the shared selection form listing states, and joins the ticked rows
' into comma-separated lists. Each then stores the run's arguments in a new DispRecord row and
' calls the matching report routine with those same values. It returns a ListDictionary with the
' raised DispStack under key "1" and DispRecord under "2". DispStack arrives by value, so callers
' must read the new depth from that dictionary, not from their own variable.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Returns Nothing on every early exit, because the function ends without a Return and Object
    ''' defaults to Nothing. It collects both state numbers and state names.
    ''' </summary>
    Public Function AreaProdCompReport_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' A failing statement is skipped and the next one runs, so exits depend only on the
        ' explicit checks below; nothing here tests whether cn.Open succeeded.
        On Error Resume Next

        Dim Print_Renamed As String
        Dim last_Renamed As String
        Dim update1 As String
        Dim Field_Renamed As String
        Dim PmsErr As New clsPmsErrorLog

        Dim cn As ADODB.Connection
        cn = New ADODB.Connection
        cn.Open(constring)
        ' Clears the target form's grid, label and caption so no earlier output stays visible
        ' while the prompts are open.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        Dim finqty As Integer
        Dim cusstr As String = ""
        Dim fcust As String = ""
        Dim unqno As Integer
        Dim finrec As Integer
        Dim RSCUST As New ADODB.Recordset
        cdt1 = cddt1
        cdt2 = cddt2
        ' With universal report dates off, the company row supplies the year bounds whenever
        ' either incoming date is missing. The date dialog is then shown in both branches.
        If UseReportDateUniv = False Then
            Dim year1 As String
            Dim newdate1 As Date
            year1 = "SELECT yearfrom, yearto,prefix From company"
            RSCUST.Open(year1, cn, CursorTypeEnum.adOpenStatic)
            ' A Date compared with "12:00:00 AM" matches the default Date value, so an unset date
            ' counts as missing here.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = RSCUST.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = RSCUST.Fields("yearto").Value
                cdt1.AddDays(1)
                newdate1 = RSCUST.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            RSCUST.Close()
            ' A dialog result of 5 abandons the report after closing the connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With universal report dates on, the dialog opens only when a date is missing.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        Dim d1 As Object
        Dim d2 As Object
        ' d1 and d2 are month-first text forms of the range; for example, 1 April 2023 gives
        ' "04/01/2023". The Date values cdt1 and cdt2 travel alongside them.
        d1 = Format(cdt1, "MM/dd/yyyy")
        d2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        If IsDate(cdt1) = False Then
            cn.Close()
            Exit Function
        End If
        If IsDate(cdt2) = False Then
            cn.Close()
            Exit Function
        End If

        ' The state rows, ordered by name, fill the selection form. Field, Print and last describe
        ' its two columns as comma-separated pairs.
        update1 = "SELECT [state].statename,[state].stateno FROM [state] ORDER BY [state].statename"

        Field_Renamed = "STATE, STATE NO"
        Print_Renamed = "1,1"
        last_Renamed = "5000,1000"

        Dim seltitle As String
        seltitle = "Select State Wise Report"

        ' Opens the shared selection form, with every unused filter argument left empty, zero or
        ' Nothing.
        Sk_LoadCusparty(update1, 0, Field_Renamed, last_Renamed, Print_Renamed, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, seltitle, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If

        finrec = 0
        ' A row count of 1 means only the header row exists, so no states were listed.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If

        ' Column 1 holds 1 for a ticked row. Column 3 texts are joined into cusstr and column 2
        ' texts into fcust in the same row order, so the two lists stay aligned. For example,
        ' ticks on rows 2 and 5 with column 3 values 7 and 12 give cusstr "7,12".
        For finqty = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(finqty, 1) = 1 Then
                If cusstr = "" Then
                    cusstr = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(finqty, 3)
                Else
                    cusstr = cusstr & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(finqty, 3)
                End If
                If fcust = "" Then
                    fcust = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(finqty, 2)

                Else
                    fcust = fcust & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(finqty, 2)
                End If
                unqno = unqno + 1
                finrec = finrec + 1
            End If
        Next
        ' When nothing is ticked, every listed state is taken instead of ending the report.
        If finrec = 0 Then
            For finqty = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If cusstr = "" Then
                    cusstr = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(finqty, 3)
                Else
                    cusstr = cusstr & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(finqty, 3)
                End If
                If fcust = "" Then
                    fcust = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(finqty, 2)
                Else
                    fcust = fcust & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(finqty, 2)
                End If
                unqno = unqno + 1
            Next
        End If


        ' The list can still be empty if all column 3 cells are blank.
        If cusstr = "" Then
            cn.Close()
            Exit Function
        End If

        ' The connection is closed before the report runs; the report routine receives constring
        ' and opens its own access.
        cn.Close()
        SK_FrmCusparty.Close()

        If cn.State = 1 Then cn.Close()
        ' DispStack is raised first, then that row is filled. Slot 0 holds the title with "|PMS|"
        ' and 5, and slots 1 to 8 follow the argument order of AreaProdCompReport. Keep both in
        ' step when changing either.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Monthly Past Budget Analysis Of Head Qtr" & "|PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = d1
        DispRecord(DispStack, 4) = d2
        DispRecord(DispStack, 5) = cdt1
        DispRecord(DispStack, 6) = cdt2
        DispRecord(DispStack, 7) = cusstr
        DispRecord(DispStack, 8) = fcust
        Call AreaProdCompReport(myform, constring, d1, d2, cdt1, cdt2, cusstr, fcust, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' Packs the updated stack depth and array for the caller, since DispStack was passed by
        ' value.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function

    ''' <summary>
    ''' The state comparison variant collects only state numbers. It also checks the connection and
    ''' recordset state, and closes the selection form on every exit after showing it.
    ''' </summary>
    Public Function StateProdCompReport_mAING_270218(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        On Error Resume Next

        Dim Print_Renamed As Object
        Dim last_Renamed As Object
        Dim update1 As Object
        Dim Field_Renamed As Object
        Dim rss As ADODB.Recordset
        Dim newdate1 As Date
        Dim cnt_sel As Object
        Dim checkflag As Object
        Dim statestr As Object
        Dim PmsErr As New clsPmsErrorLog
        Dim cn As ADODB.Connection
        cn = New ADODB.Connection

        cn.Open(constring)
        ' A connection that fails to open ends the function, returning Nothing.
        If cn.State <> 1 Then Exit Function
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim year1 As Object
            rss = New ADODB.Recordset
            year1 = "SELECT yearfrom, yearto,prefix From company"
            rss.Open(year1, cn, CursorTypeEnum.adOpenStatic)
            ' Without an open company recordset there are no year bounds to fall back on, so the
            ' function stops.
            If rss.State <> 1 Then
                cn.Close()
                Exit Function
            End If
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rss.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rss.Fields("yearto").Value
                cdt1.AddDays(1)
                newdate1 = rss.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rss.Close()
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        Dim d1 As Object
        Dim d2 As Object
        d1 = Format(cdt1, "MM/dd/yyyy")
        d2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2


        update1 = "SELECT [state].statename,[state].stateno FROM [state] ORDER BY [state].statename"

        Field_Renamed = "SELECT STATE, STATE NO"
        Print_Renamed = "1,1"
        last_Renamed = "5000,1000"

        Sk_LoadCusparty(update1, 0, Field_Renamed, last_Renamed, Print_Renamed, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            SK_FrmCusparty.Close()
            Exit Function
        End If


        ' cnt_sel counts ticked rows and decides whether the all-states fallback below applies.
        cnt_sel = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            SK_FrmCusparty.Close()
            Exit Function
        End If
        statestr = ""
        For checkflag = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' Only column 3 is gathered here. For example, ticked rows with values 3 and 8 give
            ' statestr "3,8".
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(checkflag, 1) = 1 Then
                If statestr = "" Then
                    statestr = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(checkflag, 3)
                Else
                    statestr = statestr & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(checkflag, 3)
                End If
                cnt_sel = cnt_sel + 1
            End If
        Next

        ' With no ticks, every listed state number is used.
        If cnt_sel = 0 Then
            For checkflag = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If statestr = "" Then
                    statestr = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(checkflag, 3)
                Else
                    statestr = statestr & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(checkflag, 3)
                End If
            Next
        End If

        If statestr = "" Then
            cn.Close()
            SK_FrmCusparty.Close()
            Exit Function
        End If

        cn.Close()
        SK_FrmCusparty.Close()
        ' Slots 1 to 7 follow the argument order of StateProdCompReport, with statestr before
        ' constring. This layout differs from the first function's.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Sales Report Of State Comparison" & "|PMS" & "|" & 6
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = statestr
        DispRecord(DispStack, 3) = constring
        DispRecord(DispStack, 4) = d1
        DispRecord(DispStack, 5) = d2
        DispRecord(DispStack, 6) = cdt1
        DispRecord(DispStack, 7) = cdt2
        Call StateProdCompReport(myform, statestr, constring, d1, d2, cdt1, cdt2, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' Returns the raised stack depth and the array, as in the first function.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function

End Class
