' Builds an area-wise sales comparison report for the PMS management reports. The main function
' settles a date range, either taken from the caller or defaulted from the company financial year,
' and shows a date dialog. It then shows a picker for invoice type and area, and turns the ticks
' into a report option and a comma-joined area list. It hands these to
' CompProductWiseSaleReportArea_G270218 and pushes a record onto the display stack so the report
' can be shown again. ReturnDate and SearchFdate fill month and financial-period bounds, and
' SearchFdate writes the shared cdt1/cdt2 fields that the main function also uses.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports MSDataListLib
Imports System.Data.OleDb
Imports MSHierarchicalFlexGridLib
Imports QUASAREL.ACCOUNTSREPORT
Imports QUASAREL.ACCOUNTS


Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Returns a ListDictionary whose key "1" holds the new stack depth and whose key "2" holds
    ''' DispRecord. DispStack is passed ByVal, so the caller sees its increment only through this
    ''' result. It returns Nothing when the user cancels or makes no selection.
    ''' </summary>
    Function CompProductWiseSaleReportArea_Main(ByVal Form11 As Object, _
    ByVal constring As String, ByVal UseReportDateUniv As Object, _
    ByVal cddt1 As Date, _
    ByVal cddt2 As Date, _
    ByVal DispStack As Object, _
    ByVal DispRecord(,) As Object, _
    ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any runtime error here is skipped and execution goes on with the next statement, so a
        ' failed query or grid read does not stop the report flow.
        On Error Resume Next
        Dim ObjPmsError As New clsPmsErrorLog

        Dim dbconn As New ADODB.Connection
        dbconn.Open(constring)
        Form11.mshflexgrid1.rows = 0
        Form11.mshflexgrid1.cols = 0
        Form11.label3.text = ""
        Form11.Text = ""
        ' cdt1 and cdt2 are class-level fields that SearchFdate also writes; this function reads
        ' them from here on instead of its own parameters.
        cdt1 = cddt1
        cdt2 = cddt2
        'use standard date selection check code

        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            Dim q1, Fyear, fr, sr As String
            Dim mt As Date
            q1 = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(q1, dbconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' Comparing with "12:00:00 AM" matches an unset Date, which holds only midnight on the
            ' default day, so a missing range falls back to the company's yearfrom/yearto.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then

                cdt1 = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rs.Fields("yearto").Value)
                cdt1.AddDays(+1)
                mt = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A result of 5 from the date dialog is treated as cancel, so the connection is closed
            ' before leaving.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                dbconn.Close()
                Exit Function
            End If
        Else

            ' With the universal report date on, the dialog appears only when the range is
            ' missing, not every time.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    dbconn.Close()
                    Exit Function
                End If
            End If
            'use standard date selection check code
        End If

        Dim cStartDate As String
        ' The range is also kept as MM/dd/yyyy text, which is passed to the report builder and
        ' stored in the display record.
        cStartDate = VB.Format(cdt1, "MM/dd/yyyy")

        Dim cEndDate As String
        cEndDate = VB.Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        If Not IsDate(cdt1) Then
            dbconn.Close()
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            dbconn.Close()
            Exit Function
        End If

        Dim RptLegend2, RptSubMenuName, RptSubTopicName, RptMearsureUnit, RptQuery, AdditionalControlList As String
        Dim ReportWindowSize, AccountRowSizeString, groupbycolumnno As String

        RptLegend2 = "Select Invoice Type Area Wise Report"
        ' The first grid lists two invoice-type rows, SL and DISTRIBUTION, TRANSFEROUT, and the
        ' second lists the areas from the area table. Both are read back below after the picker
        ' closes.
        Sk_LoadCusparty("|SL|DISTRIBUTION, TRANSFEROUT", 1, "Select type", "2000", "1", 1, dbconn, 0, "", "", "select areaname,areano from area order by areaname", 0, "Area Name", "3000,800", "1,1", 1, dbconn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, RptLegend2, "", "", False)

        If Not (SK_FrmCusparty.cbCheckReject.Checked) Then
            ' A grid with only its header row offers no invoice types to choose from, so nothing
            ' is reported.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                dbconn.Close()
                Exit Function
            End If
            If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
                MsgBox("No Selection")
                dbconn.Close()
                Exit Function
            End If

            Dim ReportOption As Integer
            Dim cjv As Integer = 0
            ' Both types ticked gives option 3, only the first gives 1, and only the second gives
            ' 2. For example, ticks of 0 and 1 in rows 1 and 2 give option 2.
            If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
                ReportOption = 3

            Else
                If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1) Then

                    ReportOption = 1
                Else
                    If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Then

                        ReportOption = 2
                    End If
                End If
            End If
            Dim areanames As String
            Dim cnt As Integer = 0
            Dim rowno As Integer = 0
            Dim y As Object

            ' Joins column 3 of every ticked area row with commas, in grid order. Ticking the
            ' areas in rows 2 and 5 gives "row2value,row5value".
            For y = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(y, 1) = 1 Then
                    If areanames = "" Then
                        areanames = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(y, 3)
                    Else
                        areanames = areanames & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(y, 3)
                    End If
                    cnt = cnt + 1
                    cjv = cjv + 1
                End If

            Next
            ' With no area ticked, every area row is included, so an empty pick means all areas.
            If cjv = 0 Then
                For y = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If areanames = "" Then
                        areanames = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(y, 3)
                    Else
                        areanames = areanames & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(y, 3)
                    End If
                    cnt = cnt + 1
                Next
            End If

            ' Each slot of the new stack entry keeps one input (title, form, connection string,
            ' dates, option, areas), so the same report can be rebuilt later from DispRecord
            ' alone.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Monthly Comparison For Area" & "|" & "PMS|" & 3
            'Form
            DispRecord(DispStack, 1) = Form11
            'Constring
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = cStartDate
            DispRecord(DispStack, 6) = cEndDate
            DispRecord(DispStack, 7) = CStr(ReportOption)
            DispRecord(DispStack, 8) = areanames
            ' The report builder gets the same values that were just stored in the stack entry.
            CompProductWiseSaleReportArea_G270218(Form11, constring, cdt1, cdt2, cStartDate, cEndDate, ReportOption, areanames, LoginOperator)
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            dbconn.Close()
            Return retval11
        Else
            ' If the picker was rejected, only the connection is closed and the function returns
            ' Nothing.
            dbconn.Close()
        End If
    End Function

    ''' <summary>
    ''' Sets startmth and endmth to the first and last day of mth's month, for example
    ''' February 2024 gives 1 February 2024 and 29 February 2024.
    ''' </summary>
    Function ReturnDate(ByVal mth As Date, Optional ByRef startmth As Date = Nothing, Optional ByRef endmth As Date = Nothing)
        On Error Resume Next
        Dim ObjPmsError As New clsPmsErrorLog

        Dim y As String
        y = Month(mth)
        Dim enddate As Double, yr As String
        yr = Year(mth)
        Select Case y
            Case 1
                enddate = 31
            Case 2
                ' This is the Gregorian leap rule. The year is leap when it divides by 4 but not
                ' by 100, or when it divides by 400, so 1900 gives 28 and 2000 gives 29.
                If ((((yr) Mod 100) <> 0) And ((yr) Mod 4) = 0) Or (((yr) Mod 400) = 0) Then
                    enddate = 29
                Else
                    enddate = 28
                End If
            Case 3
                enddate = 31
            Case 4
                enddate = 30
            Case 5
                enddate = 31
            Case 6
                enddate = 30
            Case 7
                enddate = 31
            Case 8
                enddate = 31
            Case 9
                enddate = 30
            Case 10
                enddate = 31
            Case 11
                enddate = 30
            Case 12
                enddate = 31
        End Select
        ' The string month and year are converted back to integers to build both bounds.
        startmth = New Date(CInt(yr), CInt(y), 1)
        endmth = New Date(CInt(yr), CInt(y), CInt(enddate))
    End Function

    ''' <summary>
    ''' Returns 1 and sets cdt1/cdt2 when a fyeardetail row's month matches the target month. It
    ''' returns 0 when no row matches or target is not a date.
    ''' </summary>
    Function SearchFdate(ByVal target, ByVal con)
        On Error Resume Next
        Dim ObjPmsError As New clsPmsErrorLog
        Dim startdate, enddate As Date
        Dim count As Integer = 0
        Dim st As New ADODB.Recordset
        st.Open("select * from fyeardetail", con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        SearchFdate = 0
        If IsDate(target) Then
            If st.EOF Then
            Else
                st.MoveFirst()

            End If
            Do While Not st.EOF
                ' Only month and year are compared, so a target of 15 March matches a row whose
                ' month value is any day in March of that year. The first matching row wins.
                If Format(CDate(target), "MM/yyyy") = Format(st.Fields("month").Value, "MM/yyyy") Then
                    startdate = st.Fields("fdate").Value
                    enddate = st.Fields("todate").Value
                    cdt1 = startdate
                    cdt2 = enddate
                    count = count + 1
                    SearchFdate = count
                    ' The recordset is closed before the early exit because the close at the end
                    ' is skipped on this path.
                    st.Close()
                    Exit Function
                End If
                st.MoveNext()
            Loop
            SearchFdate = count

        End If
        st.Close()
    End Function

End Class
