' Builds the parameters for a sale and transfer-out report and hands them to
' SK_P4rimarySecSaleHQRWise. It settles a date range, taken from the company year or a date
' dialog, and lists every month in that range. SK_LoadCusparty then shows three selection grids,
' which this code reads back into a cut-off type, a header flag, a column-3 list and a quoted list
' of codes. Before the report runs, the settings are pushed as one new row onto DispRecord. The
' raised DispStack and DispRecord are then returned in a ListDictionary under keys "1" and "2".
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Math
Imports MSHierarchicalFlexGridLib
Partial Public Class PmsMGTReportNet4
	
    Public Function SK_PrimarySecSaleHQRWise_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' With this in force, any failing statement is skipped and execution goes on. A failed
        ' open or query therefore leaves later steps working with empty values instead of stopping
        ' the report.
        On Error Resume Next
        Dim i As Object
        Dim ErrLog = New clsPmsErrorLog
        Dim CompCn = New ADODB.Connection

        CompCn.Open(constring)
        ' The form's grid, label and title are cleared before any dialog opens, so a run that is
        ' cancelled leaves an empty view.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 0
        myform.Label3.Text = ""
        myform.Text = ""
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 0

        Dim headcaption, temp, columnwidth As String
        Dim typ1, typ2, cutoff As String
        Dim headprintflag As Boolean
        Dim cutofftype As Integer
        Dim headerlineflag As String

        Dim head24 As String
        Dim head26 As String
        Dim head28 As String


        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2
        Dim tdt1 As Date

        ' Under Option Strict Off, the object is compared with False after conversion. Any value
        ' other than False, including True, takes the Case Else branch.
        Select Case UseReportDateUniv
            Case False
                Dim RsCompany As New ADODB.Recordset
                headcaption = "SELECT yearfrom, yearto,prefix From company"
                RsCompany.Open(headcaption, CompCn, 3, -1)
                ' A Date that was never set shows as "12:00:00 AM", so that comparison catches
                ' missing dates as well as invalid ones. In either case the company's yearfrom and
                ' yearto are used instead.
                If IsDate(Module1.cdt1) = False Or Module1.cdt1 = "12:00:00 AM" Or (IsDate(Module1.cdt2) = False Or Module1.cdt2 = "12:00:00 AM") Then
                    Module1.cdt1 = RsCompany.Fields("yearfrom").Value
                    Module1.cdt1.AddDays(-1)
                    Module1.cdt2 = RsCompany.Fields("yearto").Value
                    Module1.cdt1.AddDays(+1)
                    tdt1 = RsCompany.Fields("yearfrom").Value
                    Module1.cdt1.AddDays(-1)
                Else
                    Module1.cdt1 = cddt1
                    Module1.cdt2 = cddt2
                End If
                RsCompany.Close()
                ' The code treats a dialog result of 5 as a stop: it closes the connection, and
                ' the function returns Nothing.
                If Sk_CallDateDialog(constring, 0) = 5 Then CompCn.Close() : Exit Function
            Case Else
                ' In this branch the dialog opens only when a date is missing or invalid; valid
                ' dates go straight through.
                If IsDate(Module1.cdt1) = False Or Module1.cdt1 = "12:00:00 AM" Or (IsDate(Module1.cdt2) = False Or Module1.cdt2 = "12:00:00 AM") Then
                    If Sk_CallDateDialog(constring, 0) = 5 Then CompCn.Close() : Exit Function
                End If
        End Select
        Dim tmp_hdate1, tmp_hdate2 As String
        ' These MM/dd/yyyy strings are passed to the report and also stored in the dispatch
        ' record.
        tmp_hdate1 = Format(cdt1, "MM/dd/yyyy")
        tmp_hdate2 = Format(cdt2, "MM/dd/yyyy")
        Dim ddt1, ddt2 As Date
        cddt1 = cdt1
        cddt2 = cdt2
        ' Suppose the range runs from the 20th of one month to the 5th of the next. ddt1 starts on
        ' the 1st of the first month and steps through both months, giving two "MMM yy" labels and
        ' a daycount of 2.
        ddt1 = DateSerial(Year(cdt1), Month(cdt1), 1)
        ddt2 = cdt2
        Dim daycount = 0
        While (ddt1 <= ddt2)
            If temp = "" Then
                temp = Format(ddt1, "MMM yy")
            Else
                temp = temp & "," & Format(ddt1, "MMM yy")
            End If
            ' Stepping starts on the first day of the start month, so the end month is always listed.
            ddt1 = DateAdd("M", 1, ddt1)
            daycount = daycount + 1
        End While

        ' Each array has an upper bound of daycount, so it holds daycount + 1 slots.
        Dim El1(daycount), El2(daycount) As Object
        Dim strg1, head2, headrecord As String
        strg1 = "Select Districtname,districtno From district order By Districtname"

        headcaption = "DISTRICT NAME, DISTRICT NO"
        columnwidth = "3000,1000"
        typ1 = "|SL|SALE,TRANSFER OUT,TOTAL QTY VALUE"
        typ2 = "3000"
        cutoff = "1"

        head2 = "SELECT TYPE"
        headrecord = "Select Month / District / Invoice Type Report"
        Call SK_LoadCusparty(temp, 1, head2, typ2, cutoff, 1, CompCn, 0, "", "", strg1, 0, headcaption, columnwidth, headerlineflag, 1, CompCn, typ1, 1, head2, typ2, cutoff, 1, CompCn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, headrecord, "", "", False)
        ' When reject is ticked, only the connection is closed, and the function returns its
        ' default value, Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            CompCn.Close()
        Else
            If SK_FrmCusparty.cbCheckReject.Checked Then Return Nothing
            ' Rows 1 and 2 of MSHFlexGrid3 decide cutofftype. Both ticked or both clear gives 3,
            ' only row 1 gives 1, and only row 2 gives 2.
            If (SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 0) Then
                cutofftype = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                cutofftype = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                cutofftype = 2
            End If
            Dim i1 As Integer
            i1 = 0
            ' A grid with just one row has nothing below its header, so there is nothing to
            ' select.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                CompCn.Close()
                Return Nothing
            End If
            Dim cntline As Integer
            ' head24 joins column 3 of every row ticked in column 1. If no row is ticked, the loop
            ' below takes every row.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If head24 = "" Then
                        head24 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        head24 = head24 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    cntline = cntline + 1
                    i1 = i1 + 1
                End If
            Next i
            If i1 = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If head24 = "" Then
                        head24 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        head24 = head24 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    cntline = cntline + 1
                Next i
            End If
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
                headprintflag = True
            Else
                headprintflag = False
            End If
            i1 = 0
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                CompCn.Close()
                Return Nothing
            End If
            ' head28 wraps each column-2 value in single quotes and joins them with commas. El1
            ' receives the same values in order, starting at slot 0.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    El1(i1) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2)
                    If head28 = "" Then
                        head28 = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    Else
                        head28 = head28 & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    End If
                    cntline = cntline + 1
                    i1 = i1 + 1
                End If
            Next i
            If i1 = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    El1(i1) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2)
                    If head28 = "" Then
                        head28 = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    Else
                        head28 = head28 & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    End If
                    cntline = cntline + 1
                    i1 = i1 + 1
                Next i
            End If

            CompCn.Close()
            ' An empty head24 ends the run before anything is pushed onto the dispatch stack.
            If head24 = "" Then Exit Function

            ' DispStack arrives ByVal, so the caller sees the raised count only through the
            ' returned dictionary. Slots 0 to 12 of this DispRecord row hold the title, the form,
            ' the connection string, both date pairs and every selection.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "State Wise Sale / Transferout" & "|PMS|" & Val(5)
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = tmp_hdate1
            DispRecord(DispStack, 4) = tmp_hdate2
            DispRecord(DispStack, 5) = CStr(Module1.cdt1)
            DispRecord(DispStack, 6) = CStr(Module1.cdt2)
            DispRecord(DispStack, 7) = CStr(cutofftype)
            DispRecord(DispStack, 8) = head24
            DispRecord(DispStack, 9) = head26
            DispRecord(DispStack, 10) = CStr(headprintflag)
            DispRecord(DispStack, 11) = head28
            DispRecord(DispStack, 12) = El1

            ' The report receives the same values that were just stored, so a later replay from
            ' DispRecord can rebuild this call.
            Call SK_P4rimarySecSaleHQRWise(myform, constring, tmp_hdate1, tmp_hdate2, cdt1, cdt2, cutofftype, head24, head26, headprintflag, head28, El1, LoginOperator, RptMenuPath, RptLegend, letterformat)
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            Return retval11
        End If

    End Function


End Class
