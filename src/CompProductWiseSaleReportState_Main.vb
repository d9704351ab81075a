' Both functions prepare a report run. Each opens an ADO connection, settles the date range in
' cdt1/cdt2, and shows a selection dialog through Sk_LoadCusparty. It then reads the user's ticks
' from SK_FrmCusparty's two grids and passes a choice code and a comma-joined list to a worker
' routine that fills the form. Before the worker runs, each function stores the run's arguments in
' DispRecord at the next DispStack slot. It returns the slot and the array in a ListDictionary
' under keys "1" and "2". If it exits early, it returns Nothing.
Imports ADODB
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds the state-wise run. Its worker is CompProductWiseSaleReportState, and its dialog
    ''' offers two invoice kinds plus the list of states.
    ''' </summary>
    Function CompProductWiseSaleReportState_Main(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' From here on, a failing statement such as a failed Open or a missing field is skipped
        ' and execution continues with the next line.
        On Error Resume Next
        Dim rs As New clsPmsErrorLog : Dim rstemp As Recordset
        Dim co As Connection
        co = New Connection
        co.Open(constring)

        ' Empties the target form's grid, label and caption before the worker fills them again.
        Form11.MSHFlexGrid1.Rows = 0
        Form11.MSHFlexGrid1.set_Cols(0)
        Form11.Label3.text = ""
        Form11.text = ""
        ' cdt1 and cdt2 are not declared in this function. Later steps and the worker read the
        ' working dates from them.
        cdt1 = cddt1 : cdt2 = cddt2

        ' Without the shared report dates, the company table is opened so its yearfrom/yearto can
        ' stand in for unset dates.
        If UseReportDateUniv = False Then
            rstemp = New Recordset
            Dim SqlStr As String : SqlStr = "SELECT yearfrom, yearto,prefix From company"
            Dim tmpyearfrom As Date
            rstemp.Open(SqlStr, co, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' A date counts as unset if it is invalid or equals a bare midnight value, which is
            ' the default for an empty Date. Either unset date makes the company year bounds
            ' replace both dates.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rstemp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rstemp.Fields("yearto").Value
                cdt1.AddDays(1)

                tmpyearfrom = rstemp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rstemp.Close()
            ' In this branch the date dialog is always shown. A result of 5 abandons the run and
            ' closes the connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                co.Close()
                Exit Function
            End If
        Else
            ' With the shared report dates, the dialog appears only when either date is unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    co.Close()
                    Exit Function
                End If
            End If
        End If

        ' Both dates become zero-padded month/day/four-digit-year strings, and the worker receives
        ' them alongside the Date values.
        Dim dt1 As String : dt1 = Format(cdt1, "MM/dd/yyyy")
        Dim dt2 As String : dt2 = Format(cdt2, "MM/dd/yyyy")

        ' The parameters are ByVal, so this copy changes only the local values, not the caller's.
        cddt1 = cdt1 : cddt2 = cdt2

        ' Dates are checked again after the dialog. An invalid date ends the function without a
        ' return value.
        If IsDate(cdt1) = False Then
            co.Close()
            Exit Function
        End If

        If IsDate(cdt2) = False Then
            co.Close()
            Exit Function
        End If

        Dim quer1 As String
        Dim ColumnHead As String
        Dim ColumnSize As String
        Dim HeadAlign As String
        Dim lastfieldname As String : lastfieldname = "Select type"
        Dim firstdesc As String : firstdesc = "2000"
        Dim fulllength As String : fulllength = "1"

        ' The dialog's second list comes from the state table, sorted by name. ColumnSize and
        ' HeadAlign give one width and one alignment per column.
        quer1 = "select statename,stateno from state order by statename"
        ColumnHead = "State Name"
        ColumnSize = "3000,800"
        HeadAlign = "1,1"

        ' The first list is built from the "|SL|DISTRIBUTION, TRANSFEROUT" spec. Later code reads
        ' rows 1 and 2, column 1, of MSHFlexGrid1 as 0/1 ticks for its two entries.
        Sk_LoadCusparty("|SL|DISTRIBUTION, TRANSFEROUT", 1, lastfieldname, firstdesc, fulllength, 1, co, 0, "", "", quer1, 0, ColumnHead, ColumnSize, HeadAlign, 1, co, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type State Wise Report", "", "", False)

        ' A checked cbCheckReject means the dialog was dismissed, so nothing runs and Nothing is
        ' returned.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else
            ' A grid with only one row has no rows 1 and 2 to read, so the run stops.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                co.Close()
                Exit Function
            End If
            ' If neither entry is ticked, a message is shown and no report is produced.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
                MsgBox("No Selection")
            Else

                Dim nchoice As Integer

                ' Choice code: both ticked gives 3, only row 1 gives 1, and only row 2 gives 2.
                If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                    nchoice = 3
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                        nchoice = 1
                    Else
                        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                            nchoice = 2
                        End If
                    End If
                End If

                Dim tmpstring As String, tmpcnt As Integer, z As Object, nrow As Integer
                nrow = 0
                ' Joins column 3 of every row ticked in column 1, with commas and no spaces. For
                ' example, ticked rows holding 4 and 9 give "4,9".
                For z = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(z, 1) = 1 Then
                        If tmpstring = "" Then
                            tmpstring = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(z, 3)
                        Else
                            tmpstring = tmpstring & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(z, 3)
                        End If
                        tmpcnt = tmpcnt + 1
                        nrow = nrow + 1
                    End If
                Next z
                ' When no row is ticked, every row is joined, so an empty selection means all
                ' entries.
                If nrow = 0 Then
                    For z = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        If tmpstring = "" Then
                            tmpstring = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(z, 3)
                        Else
                            tmpstring = tmpstring & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(z, 3)
                        End If
                        tmpcnt = tmpcnt + 1
                    Next z
                End If

                ' Taking the next slot here leaves earlier records intact. The new count reaches
                ' the caller only through the returned dictionary.
                DispStack = DispStack + 1

                ' Slot 0 holds the title tagged with "|PMS|" and 3. Slots 1 to 8 keep everything
                ' needed to call the worker again with the same arguments.
                DispRecord(DispStack, 0) = "Monthly Comparison |PMS|" & 3
                DispRecord(DispStack, 1) = Form11
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(cdt1)
                DispRecord(DispStack, 4) = CStr(cdt2)
                DispRecord(DispStack, 5) = dt1
                DispRecord(DispStack, 6) = dt2
                DispRecord(DispStack, 7) = CStr(nchoice)
                DispRecord(DispStack, 8) = tmpstring

                ' The worker receives both the Date values and their formatted strings, the choice
                ' code and the joined list.
                CompProductWiseSaleReportState(Form11, constring, cdt1, cdt2, dt1, dt2, nchoice, tmpstring, LoginOperator)

                ' retval11 is not declared in this function. A fresh dictionary is built on each
                ' run.
                retval11 = New System.Collections.Specialized.ListDictionary
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                co.Close()
                Return (retval11)
            End If
        End If

    End Function

    ''' <summary>
    ''' Builds the MSR run through the same flow as the function above, with a sale-type list and
    ''' the MSR list, and calls MsrSaleReportNew_kam.
    ''' </summary>
    Function MsrSaleReportNew_Main_kam(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim co As Connection
        co = New Connection
        ADOStrcnn = constring
        co.Open(constring)
        ' Unlike the state-wise run, this function stops at once if the connection fails to open.
        If Err.Number <> 0 Then Exit Function
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rstemp As Recordset
            rstemp = New Recordset

            Dim sqlstr
            Dim tmpyearfrom As Date

            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            rstemp.Open(sqlstr, co, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rstemp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rstemp.Fields("yearto").Value
                cdt1.AddDays(1)

                tmpyearfrom = rstemp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rstemp.Close()
            If Sk_CallDateDialog(constring, 0) = 5 Then
                co.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    co.Close()
                    Exit Function
                End If
            End If
        End If
        ' These variables have no declared type, so each one is an Object.
        Dim dt1, dt2, queryDesc, queryDesc1, quer1, quer2, quer3, ColumnHead, ColumnSize, i, choice
        dt1 = Format(cdt1, "MM/dd/yyyy")
        dt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1 : cddt2 = cdt2


        ' The first list comes from this spec. The second list, from quer3, holds MSRs sorted by
        ' name.
        queryDesc = "|SL|SALE,TRANSFEROUT"
        queryDesc1 = "1"
        quer1 = "3000"
        quer2 = "SELECT SALE TYPE"
        quer3 = " select msrname,msrno from msr ORDER BY MSRNAME "
        ColumnHead = "SELECT NAME,NO"
        ColumnSize = "3000,1000"
        Sk_LoadCusparty(queryDesc, 1, quer2, quer1, queryDesc1, 1, co, 0, "", "", quer3, 0, ColumnHead, ColumnSize, queryDesc1, 1, co, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else
            ' Uses the same mapping as the state-wise run. There is no "No Selection" guard here,
            ' so having neither entry ticked also yields 3.
            If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                choice = 3
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    choice = 1
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                        choice = 2
                    End If
                End If
            End If

            Dim tmpstring, tmpcnt, z
            tmpstring = ""
            tmpcnt = 0
            ' An MSR grid with only one row leaves nothing to choose, so the run ends.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                co.Close()
                Exit Function
            End If
            For z = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(z, 1) = 1 Then
                    If tmpstring = "" Then
                        tmpstring = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(z, 3)
                    Else
                        ' The separator here is a comma followed by a space, so the same picks
                        ' give "4, 9".
                        tmpstring = tmpstring & ", " & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(z, 3)
                    End If
                    i = i + 1
                    tmpcnt = tmpcnt + 1
                End If
            Next z
            ' With nothing ticked, every MSR row is joined.
            If tmpcnt = 0 Then
                For z = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If tmpstring = "" Then
                        tmpstring = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(z, 3)
                    Else
                        tmpstring = tmpstring & ", " & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(z, 3)
                    End If
                    i = i + 1
                Next z
            End If
            ' The connection is closed before the worker runs. The worker is handed constring, not
            ' co.
            co.Close()
            DispStack = DispStack + 1

            DispRecord(DispStack, 0) = "Product Wise Msr Wise Sale Report|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            ' Slots 3 and 4 hold the formatted strings and slots 5 and 6 hold the dates. This is
            ' the reverse of the state-wise record and follows the worker's argument order.
            DispRecord(DispStack, 3) = CStr(dt1)
            DispRecord(DispStack, 4) = CStr(dt2)
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(choice)
            DispRecord(DispStack, 8) = CStr(tmpstring)

            ' Unlike the state-wise worker call, this one also passes RptMenuPath, RptLegend and
            ' letterformat.
            Call MsrSaleReportNew_kam(myform, constring, dt1, dt2, cdt1, cdt2, choice, tmpstring, LoginOperator, RptMenuPath, RptLegend, letterformat)

            ' The result has the same shape as the state-wise run: key "1" is the new slot and key
            ' "2" is the record array.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            Return (retval11)
        End If
    End Function


End Class
