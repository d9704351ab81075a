' Builds the quarterly target report by settling a reporting period and handing the work to
' SK_QuarterlyTargetReportsub. The period is kept in the shared cdt1 and cdt2. When the universal
' report date is off, empty dates fall back to the company table's yearfrom and yearto. A date
' dialog can then end the run early. Before the report is drawn, the period and form are pushed
' onto the caller's display stack, and the updated stack comes back in a ListDictionary.
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Cryptography
Imports VB6 = Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.Compatibility
Imports System.Runtime.InteropServices
Imports ADODB
Imports MSDATASRC
Imports System.Math
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports Microsoft.Win32
Imports System.Drawing.Imaging
Partial Public Class PmsMGTReportNet4

    '****************** VARIABLES*******************
    Public Function SK_QuarterlyTargetReport_MAIN(myform As Object, constring As String, UseReportDateUniv As Object, cddt1 As Date, cddt2 As Date, DispStack As Object, DispRecord As Object, LoginOperator As String, Optional RptMenuPath As String = "", Optional RptLegend As String = "", Optional letterformat As Integer = Nothing) As Object
        ' Any runtime error, including a failed connection open, moves on to the next statement,
        ' so the function keeps running after a failure.
        On Error Resume Next
        SK_QuarterlyTargetReport_MAIN = Nothing
        Dim pmslog As New clsPmsErrorLog
        Dim sqlstr As String
        Dim wmrs1 As Recordset
        Dim cn As New ADODB.Connection
        cn.Open(constring)

        ' Empties the grid, label and caption before anything is drawn.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.Text = ""
        myform.Text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        Dim cdt1var As Date, cdt2var As Date
        Dim yearfrom, ak, al As String


        '****************FOR DATE CONTROLS*******************
        'USE cdt1 and cdt2 global variables 

        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset

            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sqlstr, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A date equal to the default midnight value counts as unset; if either date is unset,
            ' both come from the company row.
            If Not IsDate(cdt1) Or cdt1 = #12:00:00 AM# Or (Not IsDate(cdt2) Or cdt2 = #12:00:00 AM#) Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                yearfrom = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                GoTo getsignal1
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
getsignal1:
            rs.Close()

            ' In this branch the dialog runs even when dates were given; a result of 5 closes the
            ' connection and returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        ElseIf Not IsDate(cdt1) Or cdt1 = #12:00:00 AM# Or (Not IsDate(cdt2) Or cdt2 = #12:00:00 AM#) Then
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        End If

        ' These are month/day/year strings with two-digit month and day.
        ak = Format(cdt1, "MM/dd/yyyy")
        al = Format(cdt2, "MM/dd/yyyy")

        Dim smrs1 As New ADODB.Recordset
        Dim ans As Integer
        cddt1 = cdt1
        cddt2 = cdt2

        ' Slot 0 joins the title, module and 3 with "|".
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Quarterly Target Report" & "|" & "PMS" & "|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = ak
        DispRecord(DispStack, 4) = al
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        SK_QuarterlyTargetReportsub(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' DispStack is passed ByVal, so its new depth reaches the caller only through key "1".
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        SK_QuarterlyTargetReport_MAIN = retval11
    End Function


End Class
