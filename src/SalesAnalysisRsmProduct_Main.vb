' Runs the product-wise sales report for chosen regional sales managers: it settles the date
' range, asks the user to pick managers from a list, and passes the range and picked manager
' numbers to SalesAnalysisRsmProduct. Dates are read and written through the shared CDT1 and CDT2
' values, which VB treats as the same names as cdt1 and cdt2. The run is pushed onto DispStack and
' DispRecord, and both are handed back in a ListDictionary.
Imports ADODB
Imports System
Imports System.Collections.Specialized
Partial Public Class PmsMGTReportNet4


    Function SalesAnalysisRsmProduct_Main(ByVal myform As Object, _
                                       ByVal constring As String, _
                                       ByVal UseReportDateUniv As Object, _
                                       ByVal cddt1 As Date, _
                                       ByVal cddt2 As Date, _
                                       ByVal DispStack As Object, _
                                       ByVal DispRecord(,) As Object, _
                                       ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)


        ' Any runtime error moves on to the next statement, so the steps below still run after a
        ' failed query or dialog call.
        On Error Resume Next
        Dim j

        Dim LogError As New clsPmsErrorLog

        Dim dscon As New ADODB.Connection
        dscon.Open(constring)

        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 0
        myform.Label3.Text = ""
        myform.Text = ""
        Dim newsku As String


        Dim prefix As String
        cdt1 = cddt1
        cdt2 = cddt2
        ' When the report date is not taken from elsewhere, the company's yearfrom and yearto
        ' replace either date that is not a date or equals "12:00:00 AM".
        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            newsku = "SELECT yearfrom, yearto,prefix From company"

            rs.Open(newsku, dscon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            If (Not IsDate(CDT1) Or CDT1 = "12:00:00 AM") Or (Not IsDate(CDT2) Or CDT2 = "12:00:00 AM") Then
                CDT1 = rs.Fields("yearfrom").Value
                CDT1.AddDays(-1)
                CDT2 = rs.Fields("yearto").Value
                CDT1.AddDays(+1)
                prefix = rs.Fields("yearfrom").Value
                CDT1.AddDays(-1)
            Else
                CDT1 = cddt1
                CDT2 = cddt2

            End If
            rs.Close()
            ' A return value of 5 from the date dialog closes the connection and ends the report
            ' without a result.
            If Sk_CallDateDialog(constring, 0) = 5 Then dscon.Close() : Exit Function

        Else
            If Not IsDate(CDT1) Or CDT1 = "12:00:00 AM" Or (Not IsDate(CDT2) Or CDT2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then dscon.Close() : Exit Function
            End If
        End If
        Dim RF1 As String, RF2 As String
        ' RF1 and RF2 hold the month/day/year text that is stored with the run and passed on to
        ' the report.
        RF1 = Format(CDT1, "MM/dd/yyyy")
        RF2 = Format(CDT2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        If Not IsDate(CDT1) Then
            dscon.Close()
            Exit Function
        End If

        If Not IsDate(CDT2) Then
            dscon.Close()
            Exit Function
        End If

        Dim sql As String
        Dim title As String
        Dim header As String

        sql = "select rsmname,rsmno from rsm order by rsmname"
        header = "RSMNAME,RSMNO"
        Dim wdt As String, alg As String
        wdt = "2500,1200"
        alg = "1,1"
        title = "Select RSM Wise Report"
        SK_LoadCusparty(sql, 0, header, wdt, alg, 1, dscon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, title, "", "", False)
        ' If the reject box is ticked, the code jumps to the shared exit at jmp1, which returns
        ' Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo jmp1
        End If
        ' One row means the picker grid has only its header row, so there is nothing to report on.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            MsgBox("Nothing Selected, Operation Cancelled")
            dscon.Close()
            Exit Function
        End If


        Dim strs As String
        Dim selcnt As String

        Dim Custot As Integer
        selcnt = 0
        ' This builds a comma list from column 3 of every row whose column 1 holds 1. For example,
        ' with rows 1 and 3 ticked holding R01 and R03, strs becomes "R01,R03".
        For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                If strs = "" Then
                    strs = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                Else
                    strs = strs & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                End If
                Custot = Custot + 1
                selcnt = selcnt + 1
            End If
        Next j

        ' If no row is ticked, every listed manager is included instead.
        If selcnt = 0 Then
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If strs = "" Then
                    strs = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                Else
                    strs = strs & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                End If
                Custot = Custot + 1
            Next j
        End If


        ' DispStack is taken by value, but DispRecord is an array, so the row written here also
        ' shows in the caller's array. The new stack count is returned under key "1".
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Product Wise Overall Performance" + "|PMS|" & 3 & ""
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(CDT1)
        DispRecord(DispStack, 4) = CStr(CDT2)
        DispRecord(DispStack, 5) = RF1
        DispRecord(DispStack, 6) = RF2
        DispRecord(DispStack, 7) = strs


        SalesAnalysisRsmProduct(myform, constring, CDT1, CDT2, RF1, RF2, strs, LoginOperator)

        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        dscon.Close()
        Return retval11
jmp1:
        dscon.Close()
        Exit Function

    End Function
End Class
