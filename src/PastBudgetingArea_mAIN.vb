' Asks the user for a date range, invoice types and areas, then runs the monthly
' past-budget-by-area report through PastBudgetingArea. The connection is opened first and is used
' to read the company year and to fill the area grid. It is closed on every early exit and before
' the report runs. The choices on the global SK_FrmCusparty dialog become a type code and a
' comma-separated area list. These are pushed onto the DispRecord stack so the run can be
' replayed.
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Drawing.Printing
Imports PmsMGTReportNet4.SK_ModCusparty
Imports PmsMGTReportNet4.SK_ModGlobal
Imports PmsMGTReportNet4.SK_ModMDIParent
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Returns a ListDictionary whose key "1" holds the incremented DispStack and whose key "2"
    ''' holds DispRecord. On an early exit it returns Nothing.
    ''' </summary>
    Function PastBudgetingArea_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Apart from the connection and the company query, any failing step continues with the next line instead of aborting the function.
        On Error Resume Next
        Dim objerrlog As New clsPmsErrorLog
        Dim cnnx As New ADODB.Connection
        Dim newdt11 As Date
        Dim rs11 As ADODB.Recordset
        Dim i As Object
        Dim temp As String
        Dim temp9 As String
        cnnx.Open(constring)
        ' A failed connection ends the function before any form text is cleared.
        If Err.Number <> 0 Then Exit Function
        myform.Label3.Text = ""
        myform.text = ""
        Dim sql As String
        cdt1 = cddt1
        cdt2 = cddt2
        ' When UseReportDateUniv is False, the company year is read and the date dialog is always
        ' shown. Otherwise the dialog appears only when the passed dates are unusable.
        If UseReportDateUniv = False Then
            rs11 = New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            Err.Clear()
            rs11.Open(sql, cnnx, ADODB.CursorTypeEnum.adOpenStatic)
            If Err.Number <> 0 Then
                cnnx.Close()
                Exit Function
            End If
            ' A value that is not a date, or equals "12:00:00 AM", counts as unset. The dialog is
            ' then seeded from the company table's yearfrom and yearto.
            If Not IsDate(cdt1) Or (cdt1 = "12:00:00 AM") Or (Not IsDate(cdt2)) Or (cdt2 = "12:00:00 AM") Then
                cdt1 = (rs11.Fields("yearfrom").Value)
                cdt1.AddDays(-1)

                cdt2 = (rs11.Fields("yearto").Value)
                cdt1.AddDays(1)

                newdt11 = rs11.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs11.Close()
            ' A dialog result of 5 is treated as cancel and aborts the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cnnx.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or (cdt1 = "12:00:00 AM") Or (Not IsDate(cdt2)) Or (cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cnnx.Close()
                    Exit Function
                End If
            End If
        End If

        ' The month-first strings go to the report and the stack record, while cdt1 and cdt2 keep
        ' their Date form.
        Dim fromdate As String = Format((cdt1), "MM/dd/yyyy")
        Dim todate As String = Format((cdt2), "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then
            cnnx.Close()
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            cnnx.Close()
            Exit Function
        End If
        ' The first grid lists the two invoice types from this pipe-delimited string. The second
        ' grid is filled from the area table, ordered by name.
        temp = "|SL|SALE, TRANSEROUT"
        temp9 = "select area.areaname,area.areano from area order by areaname"
        Dim inst1, inst2, title1, headerone, headerthree, sizes1, sizes2 As String
        inst1 = "SELECT TYPE"
        inst2 = "AREA NAME, AREA NO"
        headerone = "1"
        headerthree = "1,1"
        sizes1 = "3000"
        sizes2 = "5000,1000"
        title1 = "Select Invoice Type / Area Wise Report"
        Sk_LoadCusparty(temp, 1, inst1, sizes1, headerone, 1, cnnx, 0, "", "", temp9, 0, inst2, sizes2, headerthree, 1, cnnx, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, title1, "", "", False)
        Dim TRANSFER As Integer
        ' A checked reject box means the user dismissed the selection, so nothing runs.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cnnx.Close()
            Exit Function
        Else
            ' Both types checked, or neither, gives 3. Only the first row (SALE) gives 1, and only
            ' the second gives 2. For example, 1 and 0 gives TRANSFER = 1.
            If ((SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1)) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                TRANSFER = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                TRANSFER = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                TRANSFER = 2

            End If
            Dim temp1 As String = ""
            Dim counterV As Integer
            Dim counterVv As Integer = 0
            ' Rows = 1 means the area grid holds only its header, so there is nothing to report.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                cnnx.Close()
                Exit Function
            End If
            ' Column 1 is the check flag and column 3 is the area number. Checked rows holding 4
            ' and 7 give temp1 = "4,7".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                    If temp1 = "" Then
                        temp1 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        temp1 = temp1 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    counterVv = counterVv + 1
                    counterV = counterV + 1
                End If
            Next
            ' With no area checked, every area is included.
            If counterVv = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If temp1 = "" Then
                        temp1 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        temp1 = temp1 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    counterV = counterV + 1
                Next
            End If
            If temp1 = "" Then
                cnnx.Close()
                Exit Function
            End If

            ' The connection is closed before the report call, which receives only the connection
            ' string.
            cnnx.Close()
            ' Slot 0 names the report, followed by the form, the connection string, both date
            ' pairs, the type code and the area list.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Monthly Past Budget Analysis Of AREA|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = fromdate
            DispRecord(DispStack, 4) = todate
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(TRANSFER)
            DispRecord(DispStack, 8) = temp1
            PastBudgetingArea(myform, constring, fromdate, todate, cdt1, cdt2, TRANSFER, temp1, LoginOperator, RptMenuPath, RptLegend, 0)
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function
End Class
