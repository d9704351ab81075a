' Builds a head-quarter sales analysis report after collecting its date range and a set of head
' quarters from the user. The entry function clears the calling form, then settles the dates from
' its arguments, the company year range or a date dialog. It then lists districts in a pick-list
' form and turns the ticked rows into a comma-separated list. It pushes the report's parameters
' onto the caller's display stack and hands everything to SalesAnalysisHead. The new stack depth
' and stack array come back in a ListDictionary.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Compatibility.VB6
Partial Public Class PmsMGTReportNet4
    
    ''' <summary>
    ''' Runs with On Error Resume Next, so a failing statement is skipped and execution carries on.
    ''' DispStack is passed ByVal, so the caller learns the new depth only from key "1" of the
    ''' returned dictionary. DispRecord is an array, so the row written into it is seen by the
    ''' caller directly.
    ''' </summary>
    Function SalesAnalysisHead_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date   PASSING AS VALUES
        On Error Resume Next
        Dim strcrystal As String
        Dim PmsErrorLog As New clsPmsErrorLog
        Dim retval As Object
        Dim connection As New ADODB.Connection
        connection.Open(constring)
        Dim rsprtset As ADODB.Recordset

        ' Blanks the grid, label and caption before any prompt, so a cancelled run leaves the form
        ' empty.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        Dim strsql As String




        cdt1 = cddt1
        cdt2 = cddt2

        '---------------------------------------
        'CODE TO BE PUT WITH ALL MENU ITEMS FOR SELECTION OF DATE PARAMETER
        Dim date1 As Date
        Dim date2 As Object
        If UseReportDateUniv = False Then
            Dim rsprpData1 As New ADODB.Recordset
            strsql = "SELECT yearfrom, yearto,prefix From company"
            rsprpData1.Open(strsql, connection, ADODB.CursorTypeEnum.adOpenStatic)

            ' A date equal to CDate("12:00:00 AM") matches an unset Date value, so missing input
            ' falls back to the company yearfrom and yearto fields.
            If (Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM")) Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = rsprpData1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsprpData1.Fields("yearto").Value
                cdt1.AddDays(+1)

                date1 = rsprpData1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rsprpData1.Close()
            ' A return of 5 from the date dialog ends the run with nothing shown.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                connection.Close()
                Exit Function
            End If
        Else
            ' With the universal report date in use, the dialog appears only when either date is
            ' missing or unset.
            If (Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM")) Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
            
            If Sk_CallDateDialog(constring, 0) = 5 Then
                    connection.Close()
                    Exit Function
                End If
            End If
        End If

        '---------------------------------------
        Dim cDateFrom As Object = Format(cdt1, "MM/dd/yyyy")
        ' The MM/dd/yyyy strings are what SalesAnalysisHead and the stack row receive as the from
        ' and to dates.
        Dim cDateTo As Object = Format(cdt2, "MM/dd/yyyy")


        cddt1 = cdt1
        cddt2 = cdt2

        If Not IsDate(cdt1) = True Then
            connection.Close()
            Exit Function
        End If
        If Not IsDate(cdt2) = True Then
            connection.Close()
            Exit Function
        End If

        '------------------------------------------------
        'The following code is enabled with the help of the function Sk_LoadCusParty defined in ModCusparty
        'hq report alone
        Dim supptitle As String
        Dim suppsize As String
        Dim colstofill As String
        Dim colname As String
        Dim colsize As String
        Dim parame9 As String
        Dim parame10 As String
        strsql = "select district.districtname,district.districtno from district order by district.districtname"
        supptitle = "HQtr, HQtr NO"
        colstofill = "1,1"
        colsize = "5000,1000"
        parame10 = "Select HQtr Wise Report"
        ' Opens the district pick list with two columns, name and number, under the "Select HQtr
        ' Wise Report" heading.
        Call Sk_LoadCusparty(strsql, 0, supptitle, colsize, colstofill, 1, connection, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, parame10, "", "", False)
        ' The reject box on the pick-list form acts as a cancel.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            connection.Close()
            Exit Function
        End If
        Dim shopstring As String
        Dim totalnoofcust As Integer
        Dim CNT As Integer
        Dim checkcount As Integer = 0
        ' A grid with a single row holds no districts, so there is nothing to report.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            connection.Close()
            Exit Function
        End If

        ' A row counts as chosen when column 1 reads 1. Its column 3 text is appended, so chosen
        ' rows "4" and "7" give "4,7".
        For CNT = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CNT, 1)) = 1.0 Then
                If shopstring = "" Then
                    shopstring = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CNT, 3)
                Else
                    shopstring = shopstring & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CNT, 3)
                End If
                totalnoofcust = totalnoofcust + 1
                checkcount = checkcount + 1
            End If
        Next
        ' When no row is ticked, every district is included rather than none.
        If checkcount = 0 Then
            For CNT = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If shopstring = "" Then
                    shopstring = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CNT, 3)
                Else
                    shopstring = shopstring & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CNT, 3)
                End If
                totalnoofcust = totalnoofcust + 1
            Next
        End If

        '---------------------------------------------------------------------------
        If shopstring = "" Then
            connection.Close()
            Exit Function
        End If

        connection.Close()
        SK_FrmCusparty.Close()
        If connection.State = 1 Then connection.Close()

        ' Each call adds one stack row. Slot 0 holds the report title, the module and 5, joined by
        ' "|". Slots 1 to 7 hold what is needed to rerun the report: the form, the connection
        ' string, both formatted dates, both raw dates and the district list.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Sales Analysis For Head Quarter" & "|" & "PMS" & "|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cDateFrom)
        DispRecord(DispStack, 4) = CStr(cDateTo)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = shopstring
        SalesAnalysisHead(myform, constring, cDateFrom, cDateTo, cdt1, cdt2, shopstring, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' Key "1" carries the new stack depth and key "2" carries the array.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        SalesAnalysisHead_mAIN = retval11
    End Function

End Class
