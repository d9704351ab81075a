' Gathers a report period and a set of parties, runs the all-party sales analysis, and records the
' run so it can be found again. Dates come from the arguments or from the company year range, and
' the party list and less-percentage come from the SK_FrmCusparty picker. The picked values are
' written into the next DispRecord row before SalesAnalysisAllParty is called. A ListDictionary
' returns the new stack depth under "1" and the array under "2".
Imports System.Collections.Specialized
Imports System.Data.OleDb
Partial Public Class PmsMGTReportNet4


    Function SalesAnalysisAllParty_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Failing statements are skipped rather than raised, so later steps run with whatever
        ' values were set before the failure.
        On Error Resume Next


        Dim retval As Object
        Dim sqlstmt As Object
        Dim i As Object
        Dim cnstart As Object
        Dim cnto1 As Object
        Dim cnto2 As Object
        Dim strcolheader As Object
        Dim strcolwidth As Object
        Dim strcolsize As Object
        Dim rstSRF As Object 'ADODB.Recordset
        Dim RetrieveString As String
        Dim mensuration As String
        Dim CountRows As Integer
        Dim strsql As Object
        Dim rst As Object 'ADODB.Recordset
        Dim lessfigure As Object
        Dim createcurr As Object
        Dim inTypeMain As Object
        Dim intype1 As Object
        Dim cnt As Integer


        Dim errorLog As New clsPmsErrorLog()
        Dim ctx As New ADODB.Connection

        ADOStrcnn = constring
        ctx.Open(constring)

        Dim yearfromDate As Date
        Dim sJewellerycode As String = ""

        ' cdt1 and cdt2 are not declared here, so the period is kept in state outside this
        ' function, and the fallback below overwrites it.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim yearToDate As Date
        Dim rrook As New ADODB.Recordset
        If Not UseReportDateUniv Then
            sqlstmt = "SELECT yearfrom, yearto,prefix From company"
            rrook.Open(sqlstmt, ctx, ADODB.CursorTypeEnum.adOpenStatic)

            ' When either date is unset (not a date, or bare midnight), the period falls back to
            ' the company yearfrom and yearto values.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then

                cdt1 = rrook.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rrook.Fields("yearto").Value
                cdt1.AddDays(1)
                yearfromDate = rrook.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rrook.Close()
            ' A return of 5 from Sk_CallDateDialog closes the connection and ends the function
            ' without running the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then ctx.Close() : Exit Function
        Else

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then ctx.Close() : Exit Function
            End If

        End If


        ' Formats the dates as month-first strings, so 1 April 2023 becomes "04/01/2023".
        cnstart = Format(cdt1, "MM/dd/yyyy")
        cnto1 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        sqlstmt = "select * from parameter"
        rrook.Open(sqlstmt, ctx, ADODB.CursorTypeEnum.adOpenStatic)
        ' Seeds the less-percentage box from parameter.reportlessdis, so 5 shows as "5.00" and
        ' 2.125 as "2.125".
        SK_FrmCusparty.Text1.Text = Format(rrook.Fields("reportlessdis").Value, "########0.00#")
        sqlstmt = "SELECT party.pname,party.pcode FROM party WHERE party.accounttype=1 ORDER BY pname"
        strcolheader = "SELECT PARTY NAME, NO"
        strcolwidth = "1,1"
        strcolsize = "3000,1000"
        Sk_LoadCusparty(CStr(sqlstmt), 0L, CStr(strcolheader), CStr(strcolsize), CStr(strcolwidth), 1L, ctx, 0L, "% Less For Sale Figure", "All The Party", "", 0L, "", "", "", 0L, Nothing, "", 0L, "", "", "", 0L, Nothing, "", 0L, "", "", "", 0L, Nothing, "", 0L, 0L, 0L, 0L, 0L, 0L, 0L, False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then ctx.Close() : Exit Function
        retval = 0
        ' A grid with only its header row has no parties to report on.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then ctx.Close() : Exit Function
        ' A row counts as ticked when column 1 equals 1, and its column 3 value is added to the
        ' comma list, giving for example "12,15".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then

                If sJewellerycode = "" Then
                    sJewellerycode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    sJewellerycode = sJewellerycode & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                cnt = cnt + 1
                retval = retval + 1

            End If
        Next
        'CHECKING BLANK SELECTION HERE
        If retval = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If sJewellerycode = "" Then
                    sJewellerycode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    sJewellerycode = sJewellerycode & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                cnt = cnt + 1
            Next
        End If

        If SK_FrmCusparty.Check1.Checked = True Then
            createcurr = 1
        Else
            createcurr = 0
        End If
        ' Val reads only a leading number, so "7.5%" gives 7.5 and non-numeric text gives 0.
        lessfigure = Val(SK_FrmCusparty.Text1.Text)
        ctx.Close()


        ' DispStack is passed ByVal, so the caller learns the new depth only through key "1" of
        ' the result. Slots 0 to 9 hold the title, form, connection, formatted dates, raw dates,
        ' less figure, flag and party codes.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Sales Analysis For All Party|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cnstart)
        DispRecord(DispStack, 4) = CStr(cnto1)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(lessfigure)
        DispRecord(DispStack, 8) = CStr(createcurr)
        DispRecord(DispStack, 9) = sJewellerycode

        SalesAnalysisAllParty(myform, constring, CStr(cnstart), CStr(cnto1), cdt1, cdt2, lessfigure, createcurr, sJewellerycode, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' retval11 is not declared here, so each call replaces the dictionary held outside this
        ' function.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function

End Class
