' Gathers the choices for a target achievement report and then runs it. It settles the reporting
' period from the passed dates, the company year or a date dialog, and builds the list of month
' labels in that period. A district query and the month list go to SK_LoadCusparty. The selections
' left afterwards on the grids of Sk_ModCusparty.SK_FrmCusparty become a letter-format code, a
' flag, a comma list and a quoted list. These are pushed onto the DispRecord stack and passed to
' SK_TargetAchievementReport, and the new stack depth and DispRecord come back in a
' ListDictionary. Any path that ends without running the report returns Nothing.
Imports System.Collections.Specialized
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class PmsMGTReportNet4

    Function SK_TargetAchievementReport_main(ByVal myform As Object, ByVal constring As String, _
    ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, _
    ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", _
    Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Every runtime error below is ignored and control moves to the next statement, so a
        ' failed open or query does not stop the function; later steps run on whatever state is
        ' left.
        On Error Resume Next

        Dim sflag As String
        Dim errlog As New clsPmsErrorLog
        Dim errstr As String
        Dim currentconn As Connection
        currentconn = New Connection
        ' The connection is closed on each exit path below, including the reject path; it is used
        ' only for the company lookup and by SK_LoadCusparty.
        currentconn.Open(constring)
        ' Clears the grid, label and caption on the target form before any selection is made.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        Dim sqlstter As String
        Dim recbysale As Recordset
        Dim CompanyS As Recordset

        Dim prdyear As String
        Dim tthead As String
        Dim ttpltd As String
        Dim sqlstr2 As String
        Dim substr As String
        Dim I As Object
        Dim II, JJ, n, a As Integer
        Dim j As Integer

        Dim datestring3 As String
        Dim RecStock As Recordset
        Dim groupby As String
        Dim headSS As String
        Dim ttheadformula As String
        Dim itemss As String, m As Integer
        Dim i1 As Integer
        Dim sqlstr3 As String
        Dim itemss1 As String
        Dim strint As String
        Dim p As Integer
        Dim cdt1Mnth As Date
        Dim cdt2Mnth As Date
        Dim datestmpMnth As String
        Dim datetmpMnth As String

        Dim datestring As String
        Dim datetmp As String
        Dim companyrecord As Recordset
        Dim wherestr As String
        Dim DookanName As String
        Dim flxrowno As Integer
        Dim repstr As String
        Dim retstr As String
        Dim j2 As Integer
        Dim retval As Integer
        Dim sqlstr As String
        Dim sqldet0 As String
        Dim sqldet1 As String
        Dim sqldet2 As String
        Dim datestr As String
        Dim retstring As String
        Dim rptgrandtotal As Double
        Dim dblrpt As Double
        Dim R As Integer
        Dim R1 As Integer
        Dim RR As Integer
        Dim initflxcolno As Integer
        Dim initflxrowno As Integer
        Dim boolsubtotalgreaterzero As Boolean
        Dim Y As Integer
        Dim datestring1 As String
        Dim datetmp1 As String
        Dim datestring2 As String
        Dim datetmp2 As String
        Dim dtclosing As Date
        Dim letterformfield As Integer
        Dim noofsel3 As Integer

        Dim salename As String
        ' cdt1 and cdt2 carry the period through the rest of the function, including the month
        ' list, the query dates and the display stack.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then

            CompanyS = New Recordset
            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            CompanyS.Open(sqlstr, currentconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' CDate("12:00:00 AM") is midnight on the first day of year 1, the value of an unset
            ' Date, so either date being unset makes the company's yearfrom and yearto the period.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = CompanyS.Fields.Item("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = CompanyS.Fields.Item("yearto").Value
                cdt1.AddDays(1)
                dtclosing = CompanyS.Fields.Item("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2

            End If
            CompanyS.Close()

            ' A return of 5 from the date dialog ends the function with no result; any other value
            ' carries on with the current cdt1 and cdt2.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                currentconn.Close()
                Exit Function

            End If
        Else
            ' On this branch the passed dates are used as they are, and the dialog is shown only
            ' when one of them is unset.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    currentconn.Close()
                    Exit Function

                End If
            End If
        End If
        ' These strings go inside the #...# date literals of selectsql and are also stored on the
        ' display stack.
        datestring1 = Format(cdt1, "MM/dd/yyyy")
        datestring2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        datestmpMnth = ""
        ' Starting from day 1 of cdt1's month means a period that begins mid-month still counts
        ' that month.
        cdt1Mnth = DateSerial(Year(cdt1), Month(cdt1), 1)
        cdt2Mnth = cdt2
        Dim iNoOfMonth As Double
        ' One entry per step of one calendar month from the first day of cdt1's month while it is not past cdt2. For 1 Apr
        ' 2023 to 31 Mar 2024 this gives "Apr 23,May 23,...,Mar 24" and iNoOfMonth = 12.
        While cdt1Mnth <= cdt2Mnth
            If datestmpMnth = "" Then
                datestmpMnth = Format(cdt1Mnth, "MMM yy")
            Else
                datestmpMnth = datestmpMnth & "," & Format(cdt1Mnth, "MMM yy")
            End If
            cdt1Mnth = DateAdd("M", 1, cdt1Mnth)
            iNoOfMonth = iNoOfMonth + 1
        End While
        Dim sm1 As Object
        ' sm1 has room for every month; it is cut to the picked months once they are known.
        ReDim sm1(iNoOfMonth)
        Dim rptgrandtotalF(iNoOfMonth) As Object

        Dim mainhead As String


        Dim selectsql As String
        Dim vartitle As String
        Dim voutypestr As String
        Dim pltvouchertitle As String

        voutypestr = "1"
        pltvouchertitle = "ON SECONDARY SALE"
        ttpltd = "3000"

        ttheadformula = "SELECT TYPE"

        ' Lists each district that has at least one Target row with targetmonth in the period,
        ' once, sorted by name; a period with no targets yields no rows.
        selectsql = "Select Distinct District.Districtname As Hqr,District.DistrictnO From Target INNER JOIN District On Target.Districtno = District.Districtno Where Target.targetmonth Between #" & datestring1 & "# And" _
          & " #" & datestring2 & "#  order by District.Districtname"
        headSS = "HQtr NAME, NO"
        substr = "3000,1000"
        vartitle = "|SL|SALE,TRANSFEROUT"

        mainhead = "Select Invoice Type HQtr Wise Monthly"
        ' SK_LoadCusparty receives the district query, the month labels and the captions. The code
        ' after it reads its choices from the grids of Sk_ModCusparty.SK_FrmCusparty, so this call
        ' must come first.
        SK_LoadCusparty(vartitle, 1, ttheadformula, ttpltd, voutypestr, 1, currentconn, 0, "", "", selectsql, 0, headSS, substr, groupby, 1, currentconn, datestmpMnth, 1, ttheadformula, ttpltd, voutypestr, 1, currentconn, pltvouchertitle, 1, ttheadformula, ttpltd, voutypestr, 1, currentconn, "", 0, 0, 0, 0, 0, 0, 0, False, mainhead, "", "", False)


        With Sk_ModCusparty.SK_FrmCusparty
            ' When cbCheckReject is ticked, only the connection is closed and the function ends
            ' without a value.
            If .cbCheckReject.Checked Then
                currentconn.Close()
            Else
                ' A grid with only one row has no data rows, so nothing can be picked and the
                ' report is abandoned.
                If .MSHFlexGrid1.Rows = 1 Then
                    currentconn.Close()
                    Exit Function
                End If
                Dim intflag As String
                Dim stksalevalue As Integer
                Dim INumber As Integer
                Dim DateType As Integer
                Dim Value1 As Object
                Dim str1 As String
                Dim str2, str3 As String
                Dim noaslist As Integer
                noaslist = 0
                Dim NotThere As Long
                str1 = ""
                ' And binds tighter than Or, so this reads as both rows ticked or both unticked,
                ' giving 3; row 1 alone gives 1 and row 2 alone gives 2. Cells are compared as
                ' numbers, so a cell holding "1" counts as ticked.
                If .MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And .MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or .MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And .MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
                    letterformfield = 3
                Else
                    If .MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                        letterformfield = 1
                    Else
                        If .MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                            letterformfield = 2
                        End If
                    End If
                End If

                ' intflag keeps "1" or "0" as text; it is passed on and stored in that form.
                If .MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
                    intflag = 1
                Else
                    intflag = 0
                End If

                Dim forlimit As Integer
                If .MSHFlexGrid2.Rows = 1 Then
                    currentconn.Close()
                    Exit Function
                End If
                ' Ticked rows of MSHFlexGrid2 give their column 3 values, joined with commas and
                ' no quotes. For ticked rows holding 12 and 40, str1 becomes "12,40".
                For I = 1 To .MSHFlexGrid2.Rows - 1
                    If .MSHFlexGrid2.get_TextMatrix(I, 1) = 1 Then
                        If str1 = "" Then
                            str1 = .MSHFlexGrid2.get_TextMatrix(I, 3)
                        Else
                            str1 = str1 & "," & .MSHFlexGrid2.get_TextMatrix(I, 3)
                        End If
                        noofsel3 = noofsel3 + 1
                        noaslist = noaslist + 1
                    End If
                Next
                ' With nothing ticked every row is taken, so an untouched grid means all of them.
                If noaslist = 0 Then
                    For I = 1 To .MSHFlexGrid2.Rows - 1
                        If str1 = "" Then
                            str1 = .MSHFlexGrid2.get_TextMatrix(I, 3)
                        Else
                            str1 = str1 & "," & .MSHFlexGrid2.get_TextMatrix(I, 3)
                        End If
                        noofsel3 = noofsel3 + 1
                    Next
                End If

                ' noaslist is reused here as both the count of picked rows and the next free index
                ' in sm1.
                noaslist = 0
                If .MSHFlexGrid3.Rows = 1 Then
                    currentconn.Close()
                    Exit Function
                End If
                ' Column 2 of each ticked row goes into sm1 as is and into str3 wrapped in single
                ' quotes. Values A and B give str3 = "'A','B'".
                For I = 1 To .MSHFlexGrid3.Rows - 1
                    If .MSHFlexGrid3.get_TextMatrix(I, 1) = 1 Then
                        sm1(noaslist) = .MSHFlexGrid3.get_TextMatrix(I, 2)
                        If str3 = "" Then
                            str3 = "'" & .MSHFlexGrid3.get_TextMatrix(I, 2) & "'"
                        Else
                            str3 = str3 & ",'" & .MSHFlexGrid3.get_TextMatrix(I, 2) & "'"
                        End If
                        noofsel3 = noofsel3 + 1
                        noaslist = noaslist + 1
                    End If
                Next

                ' As with MSHFlexGrid2, no ticks means every row is taken.
                If noaslist = 0 Then
                    For I = 1 To .MSHFlexGrid3.Rows - 1
                        sm1(noaslist) = .MSHFlexGrid3.get_TextMatrix(I, 2)
                        If str3 = "" Then
                            str3 = "'" & .MSHFlexGrid3.get_TextMatrix(I, 2) & "'"
                        Else
                            str3 = str3 & ",'" & .MSHFlexGrid3.get_TextMatrix(I, 2) & "'"
                        End If
                        noofsel3 = noofsel3 + 1
                        noaslist = noaslist + 1

                    Next
                End If
                ' Trims sm1 to exactly noaslist entries, indexes 0 to noaslist - 1. noaslist is at
                ' least 1 here, because grid 3 had a data row and either ticked rows or all rows
                ' were taken.
                ReDim Preserve sm1(noaslist - 1)
                ' str1 stays empty only when every column 3 value that was read was empty.
                If str1 = "" Then
                    currentconn.Close()
                    Exit Function
                End If
                currentconn.Close()
                ' DispStack is passed ByVal, so the raised depth reaches the caller only through
                ' the returned dictionary; DispRecord's elements are written in place.
                DispStack = DispStack + 1
                ' Slot 0 holds the title, module and a number joined by "|". Slots 1 to 12 hold
                ' each argument of the report call below except LoginOperator, RptMenuPath,
                ' RptLegend and the final 0, with the dates, letterformfield and noaslist stored
                ' as strings.
                DispRecord(DispStack, 0) = "TARGET ACHIEVEMENT REPORT" & "|" & "PMS" & "|" & 5
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = datestring1
                DispRecord(DispStack, 4) = datestring2
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                DispRecord(DispStack, 7) = CStr(letterformfield)
                DispRecord(DispStack, 8) = str1
                DispRecord(DispStack, 9) = str3
                DispRecord(DispStack, 10) = sm1
                DispRecord(DispStack, 11) = CStr(noaslist)
                DispRecord(DispStack, 12) = intflag
                ' The report runs after the connection is closed and is given only constring to
                ' reach the database.
                SK_TargetAchievementReport(myform, constring, datestring1, datestring2, cdt1, cdt2, letterformfield, str1, str3, sm1, noaslist, intflag, LoginOperator, RptMenuPath, RptLegend, 0)
                ' Key "1" carries the new stack depth and key "2" the DispRecord array for the
                ' caller.
                retval11 = New System.Collections.Specialized.ListDictionary
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                SK_TargetAchievementReport_main = retval11
            End If

        End With

    End Function

End Class
