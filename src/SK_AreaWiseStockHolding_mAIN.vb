' Collects the options for a headquarters-wise stock holding report and hands them to the report
' builder. The one function settles the date range (from the company year or a date dialog) and
' lists the months in that range. It then shows a selection form and turns the ticked rows into
' comma-separated code lists and a numeric type flag. Finally it closes its connection, pushes the
' chosen parameters onto the DispRecord stack, calls SK_AreaWiseStockHolding with them, and
' returns the new stack depth and array in a ListDictionary.
Imports System.Collections.Specialized

Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Returns Nothing on each early exit: a cancelled dialog, a rejected selection or a grid with
    ''' no data rows. Otherwise it returns a ListDictionary whose key "1" holds the new stack depth,
    ''' needed because DispStack is passed ByVal and its increment would not reach the caller, and
    ''' whose key "2" holds the DispRecord array.
    ''' </summary>
    Function SK_AreaWiseStockHolding_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, _
                       ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, _
                       ByVal DispRecord As Object(,), ByVal LoginOperator As String, _
                       Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", _
                           Optional ByVal letterformat As Integer = 0)

        ' A failing statement, including Cnn.Open or a read from an empty company result, is
        ' skipped and execution continues with the next one, so later steps may run with unset
        ' values.
        On Error Resume Next
        Dim rs As ADODB.Recordset
        Dim errlog As New clsPmsErrorLog
        Dim Cnn As New ADODB.Connection
        Cnn.Open(constring)
        Dim sk As String
        Dim strNew As String
        Dim strcomserial As Date
        Dim Rw As Object, Cl As Object
        Dim Estr As String
        Dim I As Integer
        Dim AreaName As String
        Dim Qstring As String
        Dim firstmonth As String
        Dim lastmonth As String
        Dim FinYear As String
        Dim stksn As String
        Dim maxbaldt As Date
        Dim Sk2 As String
        Dim Stkcount As Integer
        Dim fld1 As String
        Dim fld2 As String
        Dim Builty1 As String
        Dim Builty2 As String
        Dim FldName As String
        Dim FldSize As String
        Dim rptparaname As String
        Dim rptparaval As String
        Dim Recname As String
        Dim rptSplitcriteria As Integer
        Dim rptstockdeltype As Integer
        Dim deltypesk As String
        Dim Titleoftheform As String

        ' Clears the target form's grid, label and caption before any selection is made, so a
        ' cancelled run leaves them empty.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            sk = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sk, Cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A Date equal to "12:00:00 AM" is the default Date value, so an unset start or end
            ' date falls back to the company's yearfrom and yearto.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                strcomserial = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' In this branch the date dialog is shown whatever the dates were, and a return of 5
            ' abandons the whole report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Cnn.Close()
                Exit Function
            End If
        Else
            ' When the shared report dates are in use, the dialog is only shown if one of them is
            ' unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Cnn.Close()
                    Exit Function
                End If
            End If
        End If

        Dim bln As Boolean
        Dim st As String
        Dim A1 As String
        Dim A2 As String
        Dim la1 As Integer
        Dim la2 As Integer
        Dim sk1 As String
        Dim colsk As Integer
        ' Text forms of the final range in MM/dd/yyyy; they go both to the report call and into
        ' DispRecord slots 3 and 4.
        strNew = Format(cdt1, "MM/dd/yyyy")
        Sk1 = Format(cdt2, "MM/dd/yyyy")

        Dim TmpAreadt As Date
        Dim datecols As String
        datecols = ""

        Titleoftheform = "Select HQtr Wise / Invoice Type Report"
        cddt1 = cdt1
        cddt2 = cdt2

        Sk = "select area.areaname,area.areano from area order by areaname"
        datecols = ""
        TmpAreadt = DateSerial(Year(cdt1), Month(cdt1), 1)
        Dim Coltot As Integer
        ' Adds one "MMM yy" column per step of one calendar month from the first day of cdt1's
        ' month, so a start on the 15th and an end on the 10th two months later gives three columns.
        While TmpAreadt <= cdt2
            If datecols = "" Then
                datecols = Format(TmpAreadt, "MMM yy")
            Else
                datecols = datecols & "," & Format(TmpAreadt, "MMM yy")
            End If
            TmpAreadt = DateAdd("M", 1, TmpAreadt)
            Coltot = Coltot + 1
        End While
        'Load the form for the selection of the items ******************************************
        stksn = "|SL|SALE, TRANSFEROUT"
        Sk2 = "HQtr, DISTRICT NO"
        FldSize = "3000,1000"
        FldName = "1,1"

        fld1 = "SELECT MONTH"
        Builty1 = "3000"
        firstmonth = "1"
        fld2 = "SELECT TYPE"
        Builty2 = "3000"
        lastmonth = "1"

        ' Shows the selection form built from the area query, with the headings HQtr and DISTRICT
        ' NO, the month list and the type list. The choices are read back afterwards from
        ' SK_FrmCusparty: the MSHFlexGrid1 and MSHFlexGrid2 rows ticked in column 1, and the first
        ' two rows of MSHFlexGrid3.
        Sk_LoadCusparty(Sk, 0, Sk2, FldSize, FldName, 1, Cnn, 0, "", "", datecols, 1, fld1, Builty1, firstmonth, 2, Cnn, stksn, 1, fld2, Builty2, lastmonth, 1, Cnn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Titleoftheform, "", "", False)
        ' A rejected form jumps to Label1, which only closes the connection and returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo Label1
        End If
        Dim CRet As String
        Dim tempAreaCode As String
        Coltot = 0
        Dim tmpcnt As Integer
        tmpcnt = 0
        ' Rows = 1 means only the header row exists, so there is nothing to report on.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Cnn.Close()
            Exit Function
        End If
        ' Gathers column 3 of each ticked row (column 1 = 1) into a comma list; for example,
        ' ticked codes 4 and 9 give "4,9".
        For Rw = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rw, 1) = 1 Then
                If tempAreaCode = "" Then
                    tempAreaCode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rw, 3)
                Else
                    tempAreaCode = tempAreaCode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rw, 3)
                End If
                Coltot = Coltot + 1
                tmpcnt = tmpcnt + 1
            End If
        Next
        ' If no row is ticked, every row's code is used, so an empty selection means all areas.
        If tmpcnt = 0 Then
            For Rw = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If tempAreaCode = "" Then
                    tempAreaCode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rw, 3)
                Else
                    tempAreaCode = tempAreaCode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Rw, 3)
                End If
                Coltot = Coltot + 1
            Next
        End If

        tmpcnt = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            Cnn.Close()
            Exit Function
        End If
        Dim tempDeltype As String
        ' Uses the same pattern for MSHFlexGrid2, but takes column 2 of each row.
        For Rw = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Rw, 1) = 1 Then
                If tempDeltype = "" Then
                    tempDeltype = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Rw, 2)
                Else
                    tempDeltype = tempDeltype & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Rw, 2)
                End If
                Coltot = Coltot + 1
                tmpcnt = tmpcnt + 1
            End If
        Next
        ' The same fallback applies here: with nothing ticked, all rows are taken.
        If tmpcnt = 0 Then
            For Rw = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If tempDeltype = "" Then
                    tempDeltype = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Rw, 2)
                Else
                    tempDeltype = tempDeltype & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Rw, 2)
                End If
                Coltot = Coltot + 1
            Next
        End If
        ' Derives the flag from the first two rows of MSHFlexGrid3: both ticked or neither ticked
        ' gives 3, only row 1 gives 1, and only row 2 gives 2.
        If (SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 0) Then
            rptstockdeltype = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                rptstockdeltype = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                    rptstockdeltype = 2
                End If
            End If
        End If

        ' The connection is closed before the report runs; SK_AreaWiseStockHolding receives
        ' constring, not this connection.
        Cnn.Close()
        ' Pushes one entry onto the display stack. Slot 0 holds the title, PMS and 5 separated by
        ' pipes. Slots 1 to 9 hold the form and each argument passed to the report call below, in
        ' the same order.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "HQR Wise Stock Holding|PMS|" + CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = strNew
        DispRecord(DispStack, 4) = Sk1
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(rptstockdeltype)
        DispRecord(DispStack, 8) = tempDeltype
        DispRecord(DispStack, 9) = tempAreaCode
        SK_AreaWiseStockHolding(myform, constring, strNew, Sk1, cdt1, cdt2, rptstockdeltype, tempDeltype, tempAreaCode, LoginOperator, RptMenuPath, RptLegend, 0)
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
Label1:
        Cnn.Close()
        Exit Function
    End Function
End Class
