' Prepares and starts the head quarter performance report. It opens an ADO connection and settles
' the reporting period, either from the company year range or from a date dialog. It then shows a
' party selection form whose grids give a grouping choice and a comma list of party codes. After
' closing the connection it adds an entry to the caller's display stack, calls
' SK_HQRPerformanceReport, and returns the stack and records in a ListDictionary. Each early exit
' closes the connection and returns Nothing.
Imports ADODB

Partial Public Class PmsMGTReportNet4

#Region "Head Qtr Performance Report"
    Public Function SK_HQRPerformanceReport_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any failing statement below is skipped silently, so a failed open or query lets the
        ' function go on with whatever values were already set.
        On Error Resume Next

        Dim Errlog As clsPmsErrorLog = New clsPmsErrorLog
        Dim mdbconn As ADODB.Connection = New ADODB.Connection
        Dim rs As ADODB.Recordset


        Dim Catsql As String
        Dim caldate1, caldate2, fdate, tdate As Object
        Dim Sql1, cfield, cfield1, cdrange, cvalue, cparty, cqty(), csno() As Object
        Dim cotable, cdist, cdist1, cgrradio, cbroker As Object
        Dim CtCount, cntr As Object
        Dim BrkCount, retrive As Object


        ADOStrcnn = constring
        mdbconn.Open(constring)


        ' cdt1 and cdt2 hold the working period. A value equal to "12:00:00 AM" is treated the
        ' same as a missing date.
        cdt1 = cddt1 : cdt2 = cddt2

        If UseReportDateUniv = False Then

            rs = New ADODB.Recordset

            Sql1 = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(Sql1, mdbconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' When either date is missing, the company's yearfrom and yearto become the period.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then

                cdt1 = rs("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs("yearto").Value
                cdt1.AddDays(1)

                h_cdt1 = rs("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If

            rs.Close()

            ' A dialog result of 5 is treated as cancel, so the function ends without running the
            ' report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                mdbconn.Close()
                Exit Function
            End If

        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    mdbconn.Close()
                    Exit Function
                End If
            End If
        End If

        ' These MM/dd/yyyy strings go both to the report call and into the display record.
        fdate = Format(cdt1, "MM/dd/yyyy")
        tdate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1 : cddt2 = cdt2


        caldate1 = cdt1 : caldate2 = cdt2


        ' Steps one month at a time from the start date while it is not past the end. For example,
        ' a period from the 15th of a month to the 10th of the second month after it yields two
        ' labels, because the third step lands on the 15th, which is past the end. cntr ends as
        ' that count.
        Do Until caldate1 > caldate2

            If Catsql = "" Then
                Catsql = Format(caldate1, "MMM yy")
            Else
                Catsql = Catsql & "," & Format(caldate1, "MMM yy")
            End If

            caldate1 = DateAdd("M", 1, caldate1)
            cntr = cntr + 1

        Loop
        ReDim cqty(cntr), csno(cntr)


        'For Work AReas
        Catsql = "Select DISTRICTNAME,DISTRICTNO From DISTRICT order By DISTRICTNAME"
        cdist = "SELECT DISTRICTNAME, DISTRICT NO"
        cdist1 = "3000,1000"
        cvalue = "|SL|SALE,TRANSFEROUT"
        cdrange = "3000"
        cfield1 = "1"


        cotable = "SELECT TYPE"

        ' Shows the party selection form with the district query and range settings. The checks
        ' below read the form's controls after it closes.
        Sk_LoadCusparty(cvalue, 1, cotable, cdrange, cfield1, 1, mdbconn, 0, "", "", Catsql, 0, cdist, cdist1, cbroker, 1, mdbconn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A ticked reject box means the user cancelled the selection.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            mdbconn.Close()
            Exit Function
        End If


        ' Column 1 of rows 1 and 2 holds flags. If both are set or both are clear, cgrradio is 3.
        ' If only row 1 is set it is 1, and if only row 2 is set it is 2.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            cgrradio = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                cgrradio = 1

            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                cgrradio = 2

            End If
        End If


        retrive = 0


        ' A grid holding only its header row has no parties to choose from.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            mdbconn.Close()
            Exit Function
        End If
        ' Joins column 3 of every ticked row (column 1 equal to 1) into a comma list, and retrive
        ' counts those rows.
        For CtCount = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CtCount, 1) = 1 Then

                If cparty = "" Then
                    cparty = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CtCount, 3)
                Else
                    cparty = cparty & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CtCount, 3)
                End If
                BrkCount = BrkCount + 1
                retrive = retrive + 1
            End If
        Next

        ' If no row is ticked, every row is taken instead, so retrive becomes the number of data
        ' rows.
        If retrive = 0 Then
            For CtCount = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                If cparty = "" Then
                    cparty = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CtCount, 3)
                Else
                    cparty = cparty & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CtCount, 3)
                End If
                BrkCount = BrkCount + 1
                retrive = retrive + 1
            Next
        End If

        If cparty = "" Then
            mdbconn.Close()
            Exit Function
        End If


        ' The connection is closed before the report runs, and the report receives only the
        ' connection string.
        mdbconn.Close()


        ' Adds one entry: slot 0 holds a title built with PPhead and ReportSerial, followed by the
        ' form, connection string, formatted and raw dates, parties and cfield.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Head Qtr Performance|" & PPhead & "|" & ReportSerial
        DispRecord(DispStack, 1) = myform

        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(fdate)
        DispRecord(DispStack, 4) = CStr(tdate)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(cparty)
        DispRecord(DispStack, 8) = CStr(cfield)


        SK_HQRPerformanceReport(myform, constring, CStr(fdate), CStr(tdate), cdt1, cdt2, cgrradio, cparty, retrive, LoginOperator, RptMenuPath, RptLegend, 0)

        ' DispStack is passed ByVal, so the increased stack index reaches the caller only through
        ' key "1", with the record array under key "2".
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Return retval11

    End Function




#End Region


End Class
