' Builds a check-list report in a grid on the caller's form, showing records that have no matching
' activity in each period of a date range. CheckListMgt opens one ADO connection and picks one of
' four blocks by p_Selection: staff without targets, districts without targets, parties without
' inventory, or parties without sharing. Each block walks the range period by period, using
' ReturnDate to get each period's bounds, and runs its query through OpenCheckListDateRange with
' those bounds as text parameters. For each period that returns rows, the block writes a month
' label and one name per row. At the end it closes the progress window and the connection and
' writes a user-log entry.
Partial Public Class PmsMGTReportNet4
    Sub CheckListMgt(ByVal myform As Object, ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Selection As Object, ByVal P_TPROD1 As String, ByVal Loginoperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim errstring As New clsPmsErrorLog
        'create the conn object and open the connection
        Dim conn As New ADODB.Connection
        ' One connection serves every query in the method and stays open until the end, so
        ' OpenCheckListDateRange must be given this open object.
        conn.Open(constring)
        P_TPROD1 = ""
        Dim ndt1 As Date     'for temporary assigning of start date
        Dim ndt2 As Date     'for temporary assigning of end date
        Dim numdays As Long     'numbers of days between two dates

        Dim startdt As Date      'start date of the report
        Dim enddt As Date        'final date to end loop
        Dim datacounter As Integer   'countes the number of records per row
        'create the recordset object and open the queries
        Dim rs As New ADODB.Recordset
        ' The title uses cdt1 and cdt2 as passed in. It has to be set here because the period
        ' loops later overwrite both with each period's bounds.
        myform.Label3.Font = New Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.Size, FontStyle.Bold)
        myform.Text = "Check List Report"
        myform.Label3.Text = "Check List Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' Rows is kept at datacounter + 2 throughout: it starts at 3 with datacounter 1, and every
        ' later step adds the same amount to both. Row 0 is the fixed header.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_cols(1)
        myform.MSHFlexGrid1.fixedrows = 1
        myform.MSHFlexGrid1.set_ColWidth(0, 5000)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "CHECK LIST MANAGEMENT")

        ' startdt and enddt hold the requested range unchanged, so each selection block can reset
        ' sdtS and edtE and walk the whole range again.
        startdt = cdt1
        enddt = cdt2
        Dim sdtS As Date
        Dim edtE As Date
        sdtS = startdt
        edtE = enddt
        ' datacounter is the index of the last grid row written, so each new text goes at
        ' datacounter after it is increased.
        datacounter = 1
        Dim nocheck As Integer

        'fr opening screen
        Dim wait As String
        ' The progress window appears only when letterformat is 0.
        If letterformat = 0 Then
            Dim p_title As String
            p_title = "CheckList Management From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            wait = pmsSetProcess("Please Wait !!! Preparing Report.....", p_title)
        End If
        ''by sp
        If p_Selection = 1 Then
            ' The section heading goes into the next row, and its cell is coloured yellow by
            ' selecting that row and column before setting CellBackColor.
            datacounter = datacounter + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.row = datacounter
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(datacounter, 0, "TARGET NOT GIVEN TO MSR : ")
            ' Each pass handles one period, and the loop stops once sdtS reaches or passes edtE.
            While sdtS < edtE
                If nocheck = 0 Then
                    ReturnDate(sdtS, ndt1, ndt2)
                    ' Example: if ReturnDate gives ndt1 = 1 Jan and ndt2 = 31 Jan, DateDiff in
                    ' days is 30, so sdtS moves forward 31 days, which is one day past the
                    ' period's length.
                    numdays = DateDiff("d", ndt1, ndt2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    sdtS = sdtS.AddDays(numdays + 1)
                    ' cdt1 now holds the period start, which is used only for the "MMM yyyy:"
                    ' label below.
                    cdt1 = ndt1
                    cdt2 = ndt2
                End If
                rs = Nothing
                rs = New ADODB.Recordset

                ' Lists staff whose msrno has no target row with targetmonth in the period.
                rs = OpenCheckListDateRange(conn, "select * from msr where msrno not  in (select target.msrno from target where (targetmonth between ? and ?))", Format(ndt1, "MM/dd/yyyy"), Format(ndt2, "MM/dd/yyyy"))

                ' A period whose query returns no rows, or whose recordset did not open, adds
                ' nothing to the grid, not even its month label.
                If rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso rs.RecordCount > 0 Then
                    ' Adding 2 leaves one blank row before the month label. For example, with the
                    ' heading at row 2, the label lands at row 4 and the names start at row 5.
                    datacounter = datacounter + 2
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                    myform.MSHFlexGrid1.set_TextMatrix(datacounter, 0, Format(cdt1, "MMM yyyy") & ":")
                    rs.MoveFirst()
                    Dim intstartrec As Integer
                    Dim numdaysnewcycle As Integer
                    Dim startdtdaysnewcycle As Date
                    intstartrec = rs.RecordCount
                    ' Each record adds one grid row holding its name field.
                    While Not rs.EOF
                        datacounter = datacounter + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(datacounter, 0, rs.Fields("msrname").Value.ToString)
                        rs.MoveNext()
                        numdaysnewcycle = DateDiff("d", ndt1, ndt2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                        startdtdaysnewcycle = sdtS.AddDays(numdaysnewcycle)
                        startdtdaysnewcycle = startdtdaysnewcycle.AddDays(1)

                    End While

                End If
                ' The recordset is closed and released every period, because the next pass
                ' replaces it with a fresh one.
                If Not IsNothing(rs) Then
                    If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                        rs.Close()
                    End If
                    rs = Nothing
                End If
            End While
        End If
        ' Resetting the walk variables here lets the next block start again from the beginning of
        ' the range.
        sdtS = startdt
        edtE = enddt

        ''by section
        If p_Selection = 2 Then
            datacounter = datacounter + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.row = datacounter
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(datacounter, 0, "TARGET NOT GIVEN TO HQtr : ")
            While sdtS < edtE
                If nocheck = 0 Then
                    ReturnDate(sdtS, ndt1, ndt2)
                    numdays = DateDiff("d", ndt1, ndt2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    sdtS = sdtS.AddDays(numdays + 1)
                    cdt1 = ndt1
                    cdt2 = ndt2
                End If
                rs = Nothing
                rs = New ADODB.Recordset

                ' Lists districts whose districtno has no target row with targetmonth in the
                ' period.
                rs = OpenCheckListDateRange(conn, "select * from district where districtno not in (select target.districtno from target where (targetmonth between ? and ?))", Format(ndt1, "MM/dd/yyyy"), Format(ndt2, "MM/dd/yyyy"))

                If rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso rs.RecordCount > 0 Then
                    datacounter = datacounter + 2
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                    myform.MSHFlexGrid1.set_TextMatrix(datacounter, 0, Format(cdt1, "MMM yyyy") & ":")
                    rs.MoveFirst()
                    Dim intstartrec As Integer
                    Dim numdaysnewcycle As Integer
                    Dim startdtdaysnewcycle As Date
                    intstartrec = rs.RecordCount
                    While Not rs.EOF
                        datacounter = datacounter + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(datacounter, 0, rs.Fields("districtname").Value.ToString)
                        rs.MoveNext()
                        numdaysnewcycle = DateDiff("d", ndt1, ndt2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                        startdtdaysnewcycle = sdtS.AddDays(numdaysnewcycle)
                        startdtdaysnewcycle = startdtdaysnewcycle.AddDays(1)
                    End While

                End If
                If Not IsNothing(rs) Then
                    If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                        rs.Close()
                    End If
                    rs = Nothing
                End If
            End While
        End If
        sdtS = startdt
        edtE = enddt

        ' This block lists party names of accounttype 1 that have no inventory dated in the
        ' period, under their own heading.
        If p_Selection = 3 Then
            datacounter = datacounter + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.row = datacounter
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(datacounter, 0, "INVENTORY FOR PARTY:")
            While sdtS < edtE
                If nocheck = 0 Then
                    ReturnDate(sdtS, Nothing, Nothing)
                    ReturnDate(sdtS, ndt1, ndt2)
                    numdays = DateDiff("d", ndt1, ndt2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    sdtS = sdtS.AddDays(numdays + 1)
                    cdt1 = ndt1
                    cdt2 = ndt2
                End If
                rs = Nothing
                rs = New ADODB.Recordset

                ' Lists party accounts of accounttype 1 that have no inventory entry dated within
                ' the period.
                rs = OpenCheckListDateRange(conn, "select * from PARTY where (PCODE not in (select INVENTORY.pcode from inventory where (dateofinventory between ? and ?)) and accounttype=1)", Format(ndt1, "MM/dd/yyyy"), Format(ndt2, "MM/dd/yyyy"))

                If rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso rs.RecordCount > 0 Then
                    datacounter = datacounter + 2
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                    myform.MSHFlexGrid1.set_TextMatrix(datacounter, 0, Format(cdt1, "MMM yyyy") & ":")
                    rs.MoveFirst()
                    While Not rs.EOF
                        datacounter = datacounter + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(datacounter, 0, rs.Fields("pname").Value)
                        rs.MoveNext()
                        Dim numdaysnewcycle As Integer
                        Dim startdtdaysnewcycle As Date
                        numdaysnewcycle = DateDiff("d", ndt1, ndt2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                        startdtdaysnewcycle = sdtS.AddDays(numdaysnewcycle)
                        startdtdaysnewcycle = startdtdaysnewcycle.AddDays(1)
                    End While

                End If
                If Not IsNothing(rs) Then
                    If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                        rs.Close()
                    End If
                    rs = Nothing
                End If
            End While
        End If
        sdtS = startdt
        edtE = enddt

        ' This block lists party names of accounttype 1 that have no partyshare entry dated in the
        ' period.
        If p_Selection = 4 Then

            datacounter = datacounter + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.row = datacounter
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(datacounter, 0, "SHARING FOR PARTY:")
            While sdtS < edtE
                If nocheck = 0 Then
                    ReturnDate(sdtS, ndt1, ndt2)
                    numdays = DateDiff("d", ndt1, ndt2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    sdtS = sdtS.AddDays(numdays + 1)
                    cdt1 = ndt1
                    cdt2 = ndt2
                End If
                rs = Nothing
                rs = New ADODB.Recordset

                ' Lists party accounts of accounttype 1 that have no partyshare entry dated within
                ' the period.
                rs = OpenCheckListDateRange(conn, "select * from PARTY where (PCODE not in (select partyshare.pcode from partyshare where (sdate between ? and ?)) and accounttype=1)", Format(ndt1, "MM/dd/yyyy"), Format(ndt2, "MM/dd/yyyy"))

                If rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso rs.RecordCount > 0 Then
                    datacounter = datacounter + 2
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                    myform.MSHFlexGrid1.set_TextMatrix(datacounter, 0, Format(cdt1, "MMM yyyy") & ":")
                    rs.MoveFirst()
                    Dim intstartrec As Integer
                    Dim numdaysnewcycle As Integer
                    Dim startdtdaysnewcycle As Date
                    intstartrec = rs.RecordCount
                    While Not rs.EOF
                        datacounter = datacounter + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(datacounter, 0, rs.Fields("pname").Value)
                        rs.MoveNext()
                        numdaysnewcycle = DateDiff("d", ndt1, ndt2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                        startdtdaysnewcycle = sdtS.AddDays(numdaysnewcycle)
                        startdtdaysnewcycle = startdtdaysnewcycle.AddDays(1)
                    End While

                End If
                If Not IsNothing(rs) Then
                    If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                        rs.Close()
                    End If
                    rs = Nothing
                End If
            End While
        End If

        ' The progress window is closed whether or not any block ran.
        Call pmsCloseProcess(wait) 'close the progress bar
        ' The log entry records the form title and at most the first 200 characters of the title
        ' label, which still shows the full requested range.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, Loginoperator)


        ' The connection opened at the start is closed here, after every block has finished with
        ' it.
        conn.Close()
        rs = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Runs a query with exactly two date placeholders on the given open connection and returns the
    ''' resulting recordset. Both values are bound as Unicode text input parameters, in the same
    ''' order as the ? markers in the SQL.
    ''' </summary>
    Private Function OpenCheckListDateRange(ByVal conn As ADODB.Connection, ByVal sql As String, ByVal dt1 As String, ByVal dt2 As String) As ADODB.Recordset
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = conn
        cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        cmd.CommandText = sql
        ' ADO rejects a variable-length parameter of size 0, so an empty date string is still
        ' sized 1. The dates go in as text, so the database has to accept their MM/dd/yyyy
        ' format.
        cmd.Parameters.Append(cmd.CreateParameter("pdt1", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(Len(dt1), 1), dt1))
        cmd.Parameters.Append(cmd.CreateParameter("pdt2", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(Len(dt2), 1), dt2))
        Dim result As New ADODB.Recordset
        ' A static cursor is used so that RecordCount holds the real row count, which the caller's
        ' > 0 check depends on. It also allows MoveFirst before the rows are read.
        result.Open(cmd, Type.Missing, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Return result
    End Function
End Class
