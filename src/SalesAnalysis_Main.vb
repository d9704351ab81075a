' Prepares a date range for a party sales analysis, records it on a caller-supplied display stack,
' and runs SalesAnalysis. When UseReportDateUniv is False, missing dates fall back to the company
' table's yearfrom and yearto. A date dialog result of 5 aborts with Nothing. Otherwise the caller
' gets a ListDictionary holding the updated stack.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Partial Public Class PmsMGTReportNet4

    Function SalesAnalysis_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim strSQL As String
        Dim errlog As New clsPmsErrorLog

        Dim cnx As New ADODB.Connection
        cnx.Open(constring)
        ' The grid and captions are cleared before the report fills them again.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 0
        myform.Label3.Text = ""
        myform.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            strSQL = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(strSQL, cnx, CursorTypeEnum.adOpenStatic)
            ' A date equal to midnight counts as not supplied, so both bounds are taken from the
            ' company row.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim yyr As Date = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' In this branch the dialog is always shown. A result of 5 closes the connection and
            ' returns Nothing before anything is pushed.
            If Sk_CallDateDialog(constring, 0) = 5 Then cnx.Close() : Return Nothing
        Else
            ' With UseReportDateUniv set, the dialog appears only when a date is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cnx.Close() : Return Nothing
            End If
        End If
        Dim dtfrom As String = Format(cdt1, "MM/dd/yyyy")
        Dim dtto As String = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        cnx.Close()

        ' Each run pushes one entry. Slot 0 is a pipe-delimited title, and slots 1 to 6 keep the
        ' form, connection string and both date forms.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Overall Analysis Of Party" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = dtfrom
        DispRecord(DispStack, 4) = dtto
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)

        SalesAnalysis(myform, constring, dtfrom, dtto, cdt1, cdt2, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' DispStack is passed ByVal, so its new depth goes back under "1" and the records under
        ' "2".
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
End Class
