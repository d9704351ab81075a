' Asks for a report period and for type, district and code selections, then runs
' SK_TgtSaleInvCollHQRWise with what was chosen. The dates come from the arguments, from the
' company table's yearfrom and yearto, or from the date dialog. The months between the two dates
' become the label list passed to Sk_LoadCusparty. After that call, the three grids on
' SK_FrmCusparty are read back into a document-type code, a comma list of districts and a quoted
' code list. These values are pushed as one row onto DispRecord at the new DispStack index before
' the report call. The stack depth and the array are returned in a ListDictionary under keys "1"
' and "2".
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class PmsMGTReportNet4
    Function SK_TgtSaleInvCollHQRWise_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With On Error Resume Next, any failing statement, such as an unreadable grid cell or
        ' recordset field, is skipped and execution goes on, so failures show up only as empty or
        ' default values further down.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog

        Dim VAR_CONSTRING As New ADODB.Connection
        VAR_CONSTRING.Open(constring)

        ' The grid and captions are cleared before any dialog appears, so an early exit leaves the
        ' form blank rather than showing an earlier report.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)

        cdt1 = cddt1
        cdt2 = cddt2

        Dim s As Date
        Dim sql As String
        Dim frmdate As String
        Dim todate As String
        Dim renamedmonth As String
        Dim QRY11 As String
        Dim coverageid As String
        Dim COVERAGEWIDTH As String
        Dim dispname As String
        Dim alstr11 As String
        Dim prefix As String
        Dim list As String
        Dim healedarr As String
        Dim selclmn As String
        Dim salcode As String
        Dim ofsetvoucher As String
        Dim cnttotmonth As Integer
        Dim docsrno As Integer
        Dim startcnt As Integer
        Dim r1 As Integer
        Dim cnt_trf As Integer
        Dim cnt_sale As Integer
        Dim dt1 As Date
        Dim dt2 As Date
        Dim arrhead() As Object
        Dim headarr() As Object

        ' When UseReportDateUniv is False, missing dates fall back to the company year and the
        ' date dialog is shown every time; otherwise the dialog is shown only when a date is
        ' missing.
        If UseReportDateUniv = False Then
            Dim rsCompany As New ADODB.Recordset

            sql = "SELECT yearfrom, yearto,prefix From company"
            rsCompany.Open(sql, VAR_CONSTRING, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date that was never set compares equal to "12:00:00 AM", so this test treats a
            ' default date argument the same as a non-date.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then

                cdt1 = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsCompany.Fields("yearto").Value
                cdt1.AddDays(+1)
                s = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2

            End If
            rsCompany.Close()
            ' A return of 5 from Sk_CallDateDialog ends the function with nothing shown; each
            ' early exit closes the connection opened above first.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                VAR_CONSTRING.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then

                If Sk_CallDateDialog(constring, 0) = 5 Then
                    VAR_CONSTRING.Close()
                    Exit Function
                End If
            End If
        End If
        ' The quoted slashes stay literal whatever the system date separator is, so both strings
        ' are always month/day/year joined by "/".
        frmdate = VB.Format(cdt1, "MM'/'dd'/'yyyy")
        todate = VB.Format(cdt2, "MM'/'dd'/'yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' For example, a range from mid-March to early May starts dt1 on the first of March and
        ' produces three labels (Mar, Apr, May) with cnttotmonth = 3.
        dt1 = DateSerial(Year(cdt1), Month(cdt1), 1)
        dt2 = cdt2
        ' Labels step by whole months from the first day of the start month, so every month the
        ' range touches gets a label.
        Do Until dt1 > dt2

            If renamedmonth = "" Then
                renamedmonth = VB.Format(dt1, "MMM yy")
            Else
                renamedmonth = renamedmonth & "," & VB.Format(dt1, "MMM yy")
            End If
            dt1 = DateAdd("M", 1, dt1)
            cnttotmonth = cnttotmonth + 1
        Loop

        ' ReDim takes an upper bound, so cnttotmonth = 3 gives four slots, indexes 0 to 3.
        ReDim arrhead(cnttotmonth)
        ReDim headarr(cnttotmonth)

        QRY11 = "Select Districtname,districtno From district order By Districtname"
        coverageid = "DISTRICT NAME, DISTRICT NO"
        COVERAGEWIDTH = "3000,1000"
        dispname = "|SL|SALE,TRANSFER OUT"
        alstr11 = "3000"
        prefix = "1"
        list = "SELECT TYPE"


        ' Sk_LoadCusparty shows the selection form with the district query, the SALE/TRANSFER OUT
        ' list and the month labels; its grids are read below once it returns.
        Call Sk_LoadCusparty(dispname, 1, list, alstr11, prefix, 1, VAR_CONSTRING, 0, "", "", QRY11, 0, coverageid, COVERAGEWIDTH, _
      healedarr, 1, VAR_CONSTRING, renamedmonth, 1, list, alstr11, prefix, 1, VAR_CONSTRING, "", 0, "", "", "", _
      0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type / District wise Report", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            VAR_CONSTRING.Close()
            Exit Function
        ElseIf SK_FrmCusparty.cbCheckReject.Checked = True Then
            VAR_CONSTRING.Close()
            Exit Function
        Else
            ' VB's And binds tighter than Or, so both rows ticked or both unticked gives 3; a tick
            ' on row 1 alone gives 1, and a tick on row 2 alone gives 2. With Option Strict Off,
            ' the cell text compares as a number.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
                docsrno = 3
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    docsrno = 1
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                        docsrno = 2
                    End If
                End If
            End If
            startcnt = 0
            ' A Rows count of 1 means only the header row exists, so there is nothing to choose
            ' and the report is abandoned.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                VAR_CONSTRING.Close()
                Exit Function
            End If

               ' Each ticked row (column 1 = 1) adds its column 3 value to a comma list; for
               ' example, values 4 and 9 give "4,9". If nothing is ticked, the loop below takes
               ' every row, so an empty selection means all.
               For r1 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(r1, 1) = 1 Then
                        If selclmn = "" Then
                            selclmn = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(r1, 3)
                        Else
                            selclmn = selclmn & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(r1, 3)
                        End If
                        startcnt = startcnt + 1
                        cnt_trf = cnt_trf + 1
                    End If
                Next
            If startcnt = 0 Then
                For r1 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If selclmn = "" Then
                        selclmn = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(r1, 3)
                    Else
                        selclmn = selclmn & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(r1, 3)
                    End If
                    startcnt = startcnt + 1
                Next
            End If

            cnt_sale = 0
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                VAR_CONSTRING.Close()
                Exit Function
            End If
           
            ' Each ticked row's column 2 value is stored in arrhead at index cnt_sale and also
            ' added to salcode in single quotes. For example, A1 and B2 give 'A1','B2', the shape
            ' of a SQL IN list. If nothing is ticked, every row is taken.
            For r1 = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(r1, 1) = 1 Then
                    arrhead(cnt_sale) = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(r1, 2)
                    If salcode = "" Then
                        salcode = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(r1, 2) & "'"
                    Else
                        salcode = salcode & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(r1, 2) & "'"
                    End If
                    startcnt = startcnt + 1
                    cnt_sale = cnt_sale + 1
                End If
            Next

            If cnt_sale = 0 Then
                For r1 = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    arrhead(cnt_sale) = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(r1, 2)
                    If salcode = "" Then
                        salcode = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(r1, 2) & "'"
                    Else
                        salcode = salcode & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(r1, 2) & "'"
                    End If
                    startcnt = startcnt + 1
                    cnt_sale = cnt_sale + 1
                Next
            End If

            If selclmn = "" Then
                VAR_CONSTRING.Close()
                Exit Function
            End If

        End If

        ' The connection is used only for the dialogs; the report call below receives the
        ' connection string, not this connection.
        VAR_CONSTRING.Close()

        ' DispRecord's array reference is shared with the caller, so the row written here reaches
        ' it. The incremented DispStack is a local copy and reaches the caller only through the
        ' returned dictionary.
        DispStack = DispStack + 1

        ' Slot 0 joins the title, "PMS" and 5 with "|". Slots 1 to 11 hold the same values, in the
        ' same order, that are passed to SK_TgtSaleInvCollHQRWise below.
        DispRecord(DispStack, 0) = "State Wise Sale / Transferout" & "|" & "PMS" & "|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = frmdate
        DispRecord(DispStack, 4) = todate
        DispRecord(DispStack, 5) = cdt1
        DispRecord(DispStack, 6) = cdt2
        DispRecord(DispStack, 7) = CStr(docsrno)
        DispRecord(DispStack, 8) = selclmn
        DispRecord(DispStack, 9) = ofsetvoucher
        DispRecord(DispStack, 10) = salcode
        DispRecord(DispStack, 11) = arrhead
        Call SK_TgtSaleInvCollHQRWise(myform, constring, frmdate, todate, cdt1, cdt2, docsrno, selclmn, ofsetvoucher, salcode, arrhead, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' Key "1" carries the new stack depth and key "2" carries the updated record array.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add(("1"), DispStack)
        retval11.Add(("2"), DispRecord)


        Return retval11
    End Function

End Class
