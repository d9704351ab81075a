' Gathers the inputs for a state and product wise sale report, runs it, and records the run on a
' display stack. The function settles the date range from the company's year or a date dialog. It
' then opens the selection form with sale types and states and reads the ticked rows from its two
' grids. It closes the connection before calling SK_StateProductWiseSale. Finally it writes the
' parameters into DispRecord at the incremented DispStack and returns both in a ListDictionary
' under keys "1" and "2".
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports System.Collections.Specialized
Imports System.Drawing.Printing
Imports VB = Microsoft.VisualBasic
Imports PmsMGTReportNet4.Report.PmsMGT.Reports


Imports AxMSHierarchicalFlexGridLib
Imports ADODB

Partial Public Class PmsMGTReportNet4


    Public Function SK_StateProductWiseSale_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Errors are ignored from here on, so each later step runs even when an earlier one
        ' failed.
        On Error Resume Next
        Dim i As Object
        Dim SkPmsErrorLog As New clsPmsErrorLog
        Dim mycondition As String
        Dim AccountStr As String
        Dim AccountCaption As String
        Dim slidercaption As String, sliderstr As String
        Dim cn5 As New ADODB.Connection
        Dim cBynameStr As String
        Dim rst As ADODB.Recordset
        Dim sliderwidth As String

        ADOStrcnn = constring
        cn5.Open(constring)

        cdt1 = cddt1
        cdt2 = cddt2
        ' When UseReportDateUniv is False, a missing date is filled from the yearfrom and yearto
        ' of the company table before the dialog is shown; otherwise the dialog appears only when
        ' a date is missing.
        If UseReportDateUniv = False Then
            rst = New Recordset
            mycondition = "SELECT yearfrom, yearto,prefix From company"
            rst.Open(mycondition, cn5, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A Date compared with "12:00:00 AM" matches the default, never-set Date value, so
            ' that case counts as no date given.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rst.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rst.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim compyearfrom As Date
                compyearfrom = rst.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rst.Close()
            ' A return of 5 from the dialog closes the connection and leaves the function with no
            ' report and no result.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn5.Close() : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn5.Close() : Exit Function
            End If
        End If

        Dim SDate, EDate As String
        ' Dates become MM/dd/yyyy strings for the report call and for DispRecord slots 3 and 4.
        SDate = Format(cdt1, "MM/dd/yyyy")
        EDate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        If Not IsDate(cdt1) Then Exit Function
        If Not IsDate(cdt2) Then Exit Function

        mycondition = "|SL|SALE,TRANSFEROUT"

        
        sliderstr = "1"
        sliderwidth = "3000"
        slidercaption = "SELECT SALE TYPE"
        ' This state query fills the second grid of the selection form, and column 3 of each row
        ' is what gets joined into mystr below.
        cBynameStr = "SELECT STATENAME,STATENO from [STATE] ORDER BY STATEname"
        AccountStr = "SELECT STATE NAME,NO."
        AccountCaption = "3000,1000"

        Call Sk_LoadCusparty(mycondition, 1, slidercaption, sliderwidth, sliderstr, 1, cn5, 0, "", "", cBynameStr, 0, AccountStr, AccountCaption, sliderstr, 1, cn5, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' Rejecting the form skips the report, so the function returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn5.Close()
            SK_FrmCusparty.Close()
            GoTo Proceed
        End If

        Dim myind As Integer, ix As Integer, mystr As String
        Dim cntq As Integer

        ' And binds tighter than Or, so myind is 3 when rows 1 and 2 are both ticked or both
        ' clear, 1 when only row 1 is ticked (e.g. 1 and 0), and 2 when only row 2 is ticked.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            myind = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            myind = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            myind = 2
        End If

        
        cntq = 0

        ' A grid with one row holds only its header, so there is nothing to report.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then cn5.Close() : SK_FrmCusparty.Close() : Exit Function
        ' Column 3 of every ticked row is joined with commas; ticked rows holding 4 and 7 give
        ' "4,7".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                If mystr = "" Then
                    mystr = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                Else
                    mystr = mystr & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
                ix = ix + 1
                cntq = cntq + 1
            End If
        Next i

        ' If no row was ticked, every row is included instead.
        If cntq = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If mystr = "" Then
                    mystr = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                Else
                    mystr = mystr & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
                ix = ix + 1
            Next i
        End If

        cn5.Close()
        SK_FrmCusparty.Close()

        If cn5.State = 1 Then cn5.Close()

        ' The next stack slot receives the title, form, connection string, both date formats, sale
        ' type choice and list used for this run.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "State/Product Wise Sale Report" & "|" & "PMS" & "|" & REPORTTYPE.SALES
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = SDate
        DispRecord(DispStack, 4) = EDate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(myind)
        DispRecord(DispStack, 8) = mystr

        SK_StateProductWiseSale(myform, constring, SDate, EDate, cdt1, cdt2, myind, mystr, LoginOperator, RptMenuPath, RptLegend, 0)
        ' retval11 is a shared field that is replaced on each call; its two entries carry the
        ' updated stack index and the DispRecord array back to the caller.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        SK_StateProductWiseSale_main = retval11

Proceed:
        Exit Function
    End Function
End Class
