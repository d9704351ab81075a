' Builds the parameters for a monthly territory performance report per head quarter, then runs it.
' The function opens an ADO connection and settles the date range, using the company year bounds
' when the given dates are unusable. It then shows the shared selection form and reads two of its
' grids: the first gives a type choice and the second gives head-quarter numbers. When the
' selection succeeds, it closes the connection, stores the parameters in a new row of `DispRecord`
' and hands them to `TerritoryPerHeadQtr_G140318`. A rejected or empty selection ends at
' `jumpthru`, which closes the connection without running the report.
Partial Public Class PmsMGTReportNet4
    Public Function TerritoryPerHeadQtr_mAIN_G140318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With this in force, any failing call (connection, query, grid read) is passed over and
        ' execution continues on the next line.
        On Error Resume Next
        Dim zdtf, cuspartyQuery, cusqhqtr As String
        Dim defdate As Date
        Dim cnssr1 As ADODB.Connection
        Dim zxtype, cusperiod As String
        Dim TerritoryNameQuery As String
        Dim cusdefaults, cuswidths, cuscaption As Object
        Dim cusparchoice As Object
        cnssr1 = New ADODB.Connection
        ADOStrcnn = constring
        cnssr1.Open(constring)
        cusqhqtr = ""
        cdt1 = cddt1
        cdt2 = cddt2

        Dim zd1 As String
        Dim zd2 As String
        If UseReportDateUniv = False Then
            Dim ssql As String
            Dim cmpnyinfsk_al_al_al As New ADODB.Recordset
            ssql = "SELECT yearfrom, yearto,prefix From company"
            cmpnyinfsk_al_al_al.Open(ssql, cnssr1, 3, -1)
            ' A date that is not valid, or equals bare midnight, counts as unset, so the whole
            ' range is replaced by the company's year bounds. `defdate` is only set in this
            ' branch.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = cmpnyinfsk_al_al_al.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = cmpnyinfsk_al_al_al.Fields("yearto").Value
                cdt1.AddDays(1)
                defdate = cmpnyinfsk_al_al_al.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            cmpnyinfsk_al_al_al.Close()
            Call Sk_CallDateDialog(constring, 0)
        Else

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then Call Sk_CallDateDialog(constring, 0)

        End If
        ' The range is passed on as month-first text as well as in `Date` form, for example month
        ' 4, day 3 gives "04/03/…".
        zd1 = Format(cdt1, "MM/dd/yyyy")
        zd2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        cuspartyQuery = "|SL|SALE, TRANSEROUT"
        zdtf = "select district.districtname,district.districtno from district order by district.districtname"
        zxtype = "SELECT TYPE"
        TerritoryNameQuery = "SELECT HQTR NAME, HQTR NO"
        cusdefaults = "1"
        cusperiod = "1,1"
        cuswidths = "3000"
        cuscaption = "5000,1000"
        ' Configures the selection form with the sale types and with the district list, ordered by
        ' name.
        Call Sk_LoadCusparty(cuspartyQuery, 1, zxtype, cuswidths, cusdefaults, 1, cnssr1, _
        0, "", "", zdtf, 0, TerritoryNameQuery, cuscaption, cusperiod, 1, cnssr1, "", 0, "", "", "", 0, Nothing, "", _
        0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo jumpthru
        Else
            ' `And` binds tighter than `Or`, so this tests whether rows 1 and 2 are both ticked or
            ' both clear, giving choice 3. Otherwise it gives 1 or 2 for whichever single row is
            ' ticked.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
                cusparchoice = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                cusparchoice = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                cusparchoice = 2
            End If

            Dim numofcusparties As Object
            Dim z As Object
            Dim s_findtypeno As Integer
            numofcusparties = 0
            ' Only the header row exists, so there is nothing to choose from and the report is
            ' skipped.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                GoTo jumpthru
            End If
            ' Column 3 of each ticked row is joined with commas, so ticked rows holding 12 and 15
            ' give "12,15".
            For z = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(z, 1) = 1 Then
                    If cusqhqtr = "" Then
                        cusqhqtr = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(z, 3)
                    Else
                        cusqhqtr = cusqhqtr & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(z, 3)
                    End If
                    s_findtypeno = s_findtypeno + 1
                    numofcusparties = numofcusparties + 1
                End If

            Next
            ' No ticked row means every row's number is used.
            If numofcusparties = 0 Then
                For z = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If cusqhqtr = "" Then
                        cusqhqtr = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(z, 3)
                    Else
                        cusqhqtr = cusqhqtr & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(z, 3)
                    End If
                    s_findtypeno = s_findtypeno + 1

                Next
            End If

            If cusqhqtr = "" Then GoTo jumpthru
        End If
        ' The report takes the connection string rather than this connection, so it is closed here
        ' before the report runs.
        cnssr1.Close()
        ' `DispRecord` is an array, so the row written here is seen by the caller. The raised
        ' `DispStack` is local, because the argument is passed `ByVal`.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Monthly Territory Performance Analysis Of Head Qtr"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = zd1
        DispRecord(DispStack, 4) = zd2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = cusqhqtr
        DispRecord(DispStack, 8) = CStr(cusparchoice)
        Call TerritoryPerHeadQtr_G140318(myform, constring, zd1, zd2, cdt1, cdt2, cusparchoice, cusqhqtr, defdate, LoginOperator, RptMenuPath, RptLegend, letterformat)
        Exit Function
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next
' Reached on reject or on an empty selection. It only closes the connection.
jumpthru:
        cnssr1.Close()
    End Function
End Class
