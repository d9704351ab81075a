Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class PmsMGTReportNet4
    Public retval11 As New System.Collections.Specialized.ListDictionary
    Public startmth As Date
    Public endmth As Date

    ''' <summary>
    ''' Collects dates, invoice types and districts, pushes them onto the display stack and runs the
    ''' report. It returns a dictionary holding the new stack depth and the record array. It returns
    ''' nothing if the user cancels or nothing usable is chosen.
    ''' </summary>
    Function PastBudgetingHeadQtr_mAIN(ByVal Myform As Object, ByVal constring As String,
                                        ByVal UseReportDateUniv As Boolean,
                 ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)


        ' Any runtime error continues at the next statement. The date checks and the selection
        ' checks below are the only places that stop the function.
        On Error Resume Next
        Dim pb As Object
        Dim p As Object
        Dim d2 As New clsPmsErrorLog
        Dim cnreport As New ADODB.Connection
        Dim rsTmp As ADODB.Recordset
        Dim HeadQtrs As String
        Dim HeadQtrNos As String
        Dim HeadQtrCount As Integer
        Dim canceldialog As Boolean

        cnreport.Open(constring)

        Myform.Label3.Text = ""
        Myform.Text = ""
        Dim cnt1 As Integer
        Dim rcnt As String
        Dim sql1 As String
        Dim sql2 As String
        Dim sql3 As String
        Dim sql4 As String
        Dim sql5 As String
        Dim sql6 As String
        Dim sql7 As String
        Dim sql8 As String
        Dim sql9 As String
        Dim sql10 As String
        Dim iserialtype As String
        Dim iserialtypevalue As String
        Dim rcount As Integer
        Dim rstype As String
        Dim invoiceType As String
        Dim dateFrom As Date
        Dim rscount As Integer
        Dim rsconfig As ADODB.Recordset
        Dim sdtfrom As String
        Dim sdtto As String
        Dim ReportName As String
        Dim SpName As String
        cdt1 = cddt1
        cdt2 = cddt2

        ' In this branch the date dialog is always shown. When UseReportDateUniv is True, it is
        ' shown only if a passed date is missing.
        If UseReportDateUniv = False Then
            rsconfig = New ADODB.Recordset
            sql1 = "SELECT yearfrom, yearto,prefix From company"
            rsconfig.Open(sql1, cnreport, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date with no day part prints as "12:00:00 AM". Such an unset date falls back to
            ' the company year range.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsconfig.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsconfig.Fields("yearto").Value
                cdt1.AddDays(+1)
                dateFrom = rsconfig.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsconfig.Close()



            ' A return of 5 from the dialog ends the function without building a report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cnreport.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cnreport.Close()
                    Exit Function
                End If
            End If
        End If


        ' Both dates are formatted month first with a four-digit year. These strings are stored on
        ' the stack and passed to the report.
        sdtfrom = Format(cdt1, "MM/dd/yyyy")
        sdtto = Format(cdt2, "MM/dd/yyyy")

        ' cddt1 and cddt2 are ByVal, so these assignments stay local.
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            Exit Function
        End If


        sql1 = "|SL|SALE, TRANSEROUT"
        sql2 = "select district.districtname,district.districtno from district order by district.districtname"
        sql3 = "SELECT TYPE"
        sql4 = "HQtr NAME, HQtr NO"
        sql5 = "1"
        sql6 = "1,1"
        sql7 = "3000"
        sql8 = "5000,1000"
        sql9 = "Select Invoice Type / HQtr Wise Report"
        ' Shows the selection form. The choices are read back from SK_FrmCusparty's grids
        ' afterwards, so those reads must follow this call.
        Call Sk_LoadCusparty(sql1, 1, sql3, sql7, sql5, 1, cnreport, 0, "", "", sql2, 0, sql4, sql8, sql6, 1, cnreport, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, sql9, "", "", False)

        ' A checked reject box ends without a report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo gen_error
        End If

        ' And binds tighter than Or. Both flags set or both clear gives 3, only row 1 gives 1, and
        ' only row 2 gives 2.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            iserialtypevalue = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            iserialtypevalue = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            iserialtypevalue = 2
        End If
        rcount = 0
        ' A grid with only its header row has no districts, so nothing is built.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            GoTo gen_error
        End If

        ' Joins column 3 of each ticked row with commas. For example, ticked values 12 and 15 give
        ' "12,15".
        For p = 1 To (SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(p, 1) = 1 Then
                If rstype = "" Then
                    rstype = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(p, 3)
                Else
                    rstype = rstype & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(p, 3)
                End If
                rscount = rscount + 1
                rcount = rcount + 1
            End If
        Next p
        ' If no row is ticked, every row is included.
        If rcount = 0 Then
            For p = 1 To (SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
                If rstype = "" Then
                    rstype = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(p, 3)
                Else
                    rstype = rstype & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(p, 3)
                End If
                rscount = rscount + 1
            Next p
        End If

        If rstype = "" Then
            GoTo gen_error
        End If

        ' Only the connection string is passed to the report.
        cnreport.Close()

        ' DispStack is ByVal, so the new depth reaches the caller only through the returned
        ' dictionary.
        DispStack = DispStack + 1
        'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 0). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        DispRecord(DispStack, 0) = "Monthly Past Budget Analysis Of HQtr|PMS|" & 5
        'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 1). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        'UPGRADE_WARNING: Couldn't resolve default property of object Myform. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        DispRecord(DispStack, 1) = Myform
        'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 2). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        DispRecord(DispStack, 2) = constring
        'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 3). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        DispRecord(DispStack, 3) = sdtfrom
        'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 4). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        DispRecord(DispStack, 4) = sdtto

        'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 5). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        'UPGRADE_WARNING: Date was upgraded to Date which has a different behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0F1C9BE6-B2C0-475E-9BE0-6B5A0FCABBEF"'
        'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        DispRecord(DispStack, 5) = CStr(cdt1)
        'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 6). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        'UPGRADE_WARNING: Date was upgraded to Date which has a different behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0F1C9BE6-B2C0-475E-9BE0-6B5A0FCABBEF"'
        DispRecord(DispStack, 6) = CStr(cdt2)
        'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 7). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        DispRecord(DispStack, 7) = iserialtypevalue
        'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 8). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        DispRecord(DispStack, 8) = rstype
        PastBudgetingHeadQtr(Myform, constring, sdtfrom, sdtto, cdt1, cdt2, iserialtypevalue, rstype, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' Key "1" holds the stack depth and key "2" holds the record array. Slots 0 to 8 hold the
        ' title, form, connection string, formatted dates, raw dates, type code and district list.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)



        PastBudgetingHeadQtr_mAIN = retval11
        Exit Function
gen_error:
        cnreport.Close()




    End Function

End Class
