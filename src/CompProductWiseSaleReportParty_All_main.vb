' Sets up and runs a report over a date range with an invoice-type selection and a sort choice. It
' settles the period, either from the company table's year bounds or from a date dialog. It then
' shows a selection grid whose first two rows decide the sort flag. It pushes the chosen
' parameters onto the caller's display stack and calls CompProductWiseSaleReportParty_All. The new
' stack depth and array come back in a ListDictionary.
Imports System.Math
Imports System.Data.SqlClient
Imports MSHierarchicalFlexGridLib
Imports pmsreportnet4.PMSREPORTNET4
Imports System.Collections.Specialized
Imports PmsMGTReportNet4.PmsMGTReportNet4.PmsMGTReportNet4DataSet

Partial Public Class PmsMGTReportNet4


    Function CompProductWiseSaleReportParty_All_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional letterformat As Integer = 0)

        ' With On Error Resume Next, a failed open, query or CDbl conversion is skipped and
        ' execution carries on with whatever values are left.
        On Error Resume Next
        Dim ErrorLog As New clsPmsErrorLog
        Dim County As New ADODB.Connection
        Dim rsCompany As ADODB.Recordset

        County.Open(constring)

        myform.Label3.Text = ""
        myform.Text = ""

        ' cdt1 and cdt2 are not declared here, so they live outside this function; the caller's
        ' dates are copied in first so the checks below test them.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim cdt3 As Date
        Dim PrimaryDate1 As String
        Dim PrimaryDate2 As String

        If UseReportDateUniv = False Then
            rsCompany = New ADODB.Recordset
            Dim stSQL As String
            stSQL = "SELECT yearfrom, yearto,prefix From company"
            rsCompany.Open(stSQL, County, ADODB.CursorTypeEnum.adOpenStatic)

            ' A value equal to midnight is treated as no date given, and the company year bounds
            ' are used instead.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = CDate(rsCompany.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rsCompany.Fields("yearto").Value)
                cdt1.AddDays(+1)
                cdt3 = CDate(rsCompany.Fields("yearfrom").Value)
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rsCompany.Close()

            ' A return of 5 from the dialog closes the connection and leaves the function without
            ' a return value.
            If Sk_CallDateDialog(constring, 0) = 5 Then County.Close() : Exit Function

        Else

            ' In this branch the company table is not read, and the dialog appears only when a
            ' date is missing.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then County.Close() : Exit Function
            End If

        End If

        PrimaryDate1 = Format(cdt1, "MM/dd/yyyy")
        PrimaryDate2 = Format(cdt2, "MM/dd/yyyy")

        ' These parameters are ByVal, so these assignments do not reach the caller.
        cddt1 = cdt1
        cddt2 = cdt2

        Dim stSQLs As String
        Dim stSQLd As String
        Dim stSQLw As String
        Dim stSQLf As String
        Dim stSQLt As String
        Dim SortFlag As Integer

        stSQLs = "|SL|SALE, TRANSEROUT"

        stSQLd = "SELECT TYPE"
        stSQLw = "2000"
        stSQLf = "1"
        stSQLt = "Select Invoice Type Report"

        Sk_ModCusparty.Sk_LoadCusparty(stSQLs, 1, stSQLd, stSQLw, stSQLf, 1, County, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, stSQLt, "", "", False)
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then County.Close() : Exit Function
        ' Rows 1 and 2 of column 1 set the sort: both 1 or both 0 gives 3, only row 1 set gives 1,
        ' and only row 2 set gives 2; any other pair leaves SortFlag at 0.
        If (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 And CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1) Or (CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 0 And CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 0) Then
            SortFlag = 3
        ElseIf CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 Then
            SortFlag = 1
        ElseIf CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Then
            SortFlag = 2
        End If
        ' The connection is closed before the report runs; the report receives constring and does
        ' not reuse this connection.
        County.Close()

        ' DispStack is ByVal, so the increased depth reaches the caller only through key "1" of
        ' the returned dictionary; DispRecord needs room for this row and columns 0 to 7.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Monthly Past Budget Analysis Of Head Qtr|PMS|" & CInt(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = PrimaryDate1
        DispRecord(DispStack, 4) = PrimaryDate2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(SortFlag)


        CompProductWiseSaleReportParty_All(myform, constring, PrimaryDate1, PrimaryDate2, cdt1, cdt2, SortFlag, LoginOperator, RptMenuPath, RptLegend, letterformat)

        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function
End Class
