' Collects the date range, invoice-type choice and headquarters list for a
' territory-per-headquarters report, then runs the report and records how it was run. The dates
' come either from the arguments or from the company table, and then a date dialog may be shown.
' Two grids on SK_FrmCusparty are read after Sk_LoadCusparty fills and shows them. The chosen
' values are pushed as a new row onto DispRecord and passed to TerritoryPerHeadQtr. The function
' returns a ListDictionary holding the new stack height and the array.
Imports System.Collections.Specialized

Partial Public Class PmsMGTReportNet4
    Public Function TerritoryPerHeadQtr_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As DateTime, ByVal cddt2 As DateTime, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' Any statement that raises an error is skipped and execution continues, so later steps
        ' can run with values that were never set.
        On Error Resume Next

        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection

        cn.Open(constring)
        myform.Label3.Text = ""
        myform.Text = ""

        Dim SqlStr As String

        Dim i As Integer
        Dim ccount As Integer
        Dim tmpid As Integer
        Dim tst As String
        Dim tstWidth As String
        Dim tstFlag As String
        Dim tst2 As String
        Dim tst2Width As String
        Dim tst2Flag As String
        Dim DisplayTitle As String

        Dim StartDate As Object
        Dim EndDate As Object
        Dim yearfrom As Date
        Dim xstr As String = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim x As Integer
        Dim tst1 As String

        If Not UseReportDateUniv Then
            Dim Rs As ADODB.Recordset
            Rs = New ADODB.Recordset
            tst1 = "SELECT yearfrom, yearto,prefix From company"
            Rs.Open(tst1, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A value that is not a date, or that equals midnight, counts as unset; both dates are
            ' then taken from the company year.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = Rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = Rs.Fields("yearto").Value
                cdt1.AddDays(1)
                yearfrom = Rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Rs.Close()

            ' In this branch the date dialog is always shown; if it returns 5, the function closes
            ' the connection and returns nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else

            ' When the universal report date is in use, the dialog appears only if either date is
            ' unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If

        ' The start and end dates become MM/dd/yyyy strings; the DateTime values in cdt1 and cdt2
        ' are kept as well and passed on separately.
        StartDate = Format(cdt1, "MM/dd/yyyy")
        EndDate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then
            cn.Close()
            Exit Function
        ElseIf Not IsDate(cdt2) Then
            cn.Close()
            Exit Function
        End If
        tst1 = "|SL|SALE, TRANSEROUT"

        SqlStr = "select district.districtname,district.districtno from district order by district.districtname"
        tst = "SELECT TYPE"
        tst2 = "HQtr NAME, HQTR NO"
        tstFlag = "1"

        tst2Flag = "1,1"
        tstWidth = "3000"

        tst2Width = "5000,1000"


        DisplayTitle = "Select Invoice Type / HQtr Wise Report"
        Call Sk_LoadCusparty(tst1, 1, tst, tstWidth, tstFlag, 1, cn, 0, "", "", SqlStr, 0, tst2, tst2Width, tst2Flag, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, DisplayTitle, "", "", False)

        ' If the reject box is ticked, the function only closes the connection and falls through
        ' to return nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
        Else


            ' Rows 1 and 2 of grid 1 are the two type options. Both ticked or neither gives 3,
            ' only row 1 gives 1, and only row 2 gives 2. For example, 1 and 0 gives tmpid = 1.
            If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                tmpid = 3
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    tmpid = 1
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                        tmpid = 2
                    End If
                End If
            End If


            ccount = 0

            ' A grid with one row holds only row 0, which the loops skip, so there is nothing to
            ' choose.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                cn.Close()
                Exit Function
            End If

            ' Column 3 of each ticked row is joined with commas. If the values are 4 and 7 and
            ' only the second row is ticked, xstr becomes "7".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                    If xstr = "" Then
                        xstr = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)

                    Else
                        xstr = xstr + "," + SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)

                    End If
                    x = x + 1
                    ccount = ccount + 1
                End If
            Next

            ' When no row is ticked, every row is used, so the example above gives "4,7".
            If ccount = 0 Then

                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If xstr = "" Then
                        xstr = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        xstr = xstr + "," + SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    x = x + 1

                Next
            End If
            If xstr = "" Then
                cn.Close()
                Exit Function

            End If
            cn.Close()
            SK_FrmCusparty.Close()
            If cn.State = 1 Then cn.Close()
            ' DispStack is passed ByVal, so its new height reaches the caller only through the
            ' returned dictionary under key "1".
            DispStack = DispStack + 1
            Dim findstr As String
            findstr = "Monthly Territory Performance Analysis Of HQtr" & "|PMS|" & 5
            ' Columns 0 to 9 of the new row keep the label and every argument the report call
            ' receives, in the same order.
            DispRecord(DispStack, 0) = findstr
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(StartDate)
            DispRecord(DispStack, 4) = CStr(EndDate)
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(tmpid)
            DispRecord(DispStack, 8) = xstr
            DispRecord(DispStack, 9) = CStr(yearfrom)

            TerritoryPerHeadQtr(myform, constring, StartDate, EndDate, cdt1, cdt2, tmpid, xstr, yearfrom, LoginOperator, RptMenuPath, RptLegend, letterformat)

            ' Key "2" returns the same DispRecord array that was filled above.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11

        End If

    End Function

End Class
