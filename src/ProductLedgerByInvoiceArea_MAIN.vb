' Runs a product ledger by invoice report for one or more sales areas, after the user confirms a
' date range and picks areas. It opens an ADODB connection and settles the report dates, asking
' through the date dialog when none were given. It then lists the areas that had sales in the
' range in a selection form and builds a comma-separated area list from the rows the user ticked.
' It records the run's parameters on a display stack, calls ProductLedgerByInvoiceArea to produce
' the report, and returns the stack counter and record array inside a ListDictionary.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports MSDATASRC
Imports System.Collections.Specialized

Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Returns Nothing when the user cancels or nothing can be selected; otherwise returns a
    ''' ListDictionary holding the updated DispStack under key "1" and DispRecord under key "2".
    ''' </summary>
    Function ProductLedgerByInvoiceArea_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failed open ends the function; any other failing step is skipped silently and
        ' execution continues.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim phWise As Integer
        Dim SqlStr As String
        Dim pcdt1 As Date

        ' When the open fails, the error is skipped, so the closed state is the only sign of
        ' failure here.
        cn.Open(constring)
        If cn.State = ObjectStateEnum.adStateClosed Then
            Exit Function
        End If

        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        ' With UseReportDateUniv False, missing dates fall back to the yearfrom and yearto columns
        ' of the company table.
        If UseReportDateUniv = False Then
            Dim Rs1 As New Recordset
            SqlStr = "SELECT yearfrom, yearto,prefix From company"
            Call Rs1.Open(SqlStr, cn, CursorTypeEnum.adOpenStatic)
            ' A date equal to midnight on the default date is treated as not supplied.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = Rs1!yearfrom
                CDT1.AddDays(-1)
                cdt2 = Rs1!yearto
                cdt1.AddDays(1)
                pcdt1 = Rs1!yearfrom
                CDT1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Rs1.Close()
            ' A dialog result of 5 cancels the report and closes the connection first.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If

        Dim first_date As String
        Dim last_date As String

        ' Dates are written as month/day/year so they fit inside the # delimited date literals of
        ' the query below.
        first_date = VB.Format(cdt1, "MM/dd/yyyy")
        last_date = VB.Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ' Lists each area that has at least one sale invoiced in the range, reached through party
        ' and district.
        SqlStr = "SELECT DISTINCT area.areaname, area.areano" & " " & _
            "FROM ((sale LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT) left join area on area.areano=district.areano" & " " & _
            "WHERE SALE.INVDATE between # " & _
            first_date & "# and # " & last_date & "# ORDER BY AREANAME"
        Call Sk_LoadCusparty(SqlStr, 0, "AREA NAME, NO", "3000,1500", "1,1", 1, cn, 0, "", "", "BATCH WISE DETAIL", 1, "SELECT TYPE", "3000", "1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Area / Batch Wise Report", "", "", False)

        Dim AreaList As String
        Dim AreaCount As Integer
        ' A ticked reject box on the selection form cancels the report.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            cn.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If
        Dim chschk As Integer, i As Object
        chschk = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Exit Function
        ' Column 1 equal to 1 marks a ticked row, and its column 3 value joins the list; for
        ' example, ticked rows holding 4 and 7 give AreaList "4,7" and AreaCount 2.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CInt(i), 1) = 1 Then
                If AreaList = "" Then
                    AreaList = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CInt(i), 3)
                Else
                    AreaList = AreaList & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CInt(i), 3)
                End If
                AreaCount = AreaCount + 1
                chschk = chschk + 1
            End If
        Next
        ' When no row is ticked, every row of the grid is used.
        If chschk = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If AreaList = "" Then
                    AreaList = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CInt(i), 3)
                Else
                    AreaList = AreaList & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(CInt(i), 3)
                End If
                AreaCount = AreaCount + 1
            Next
        End If
        ' A tick on BATCH WISE DETAIL sets phWise.
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            phWise = 1
        Else
            phWise = 0
        End If

        ' An empty list leaves nothing to report, so the function stops.
        If AreaList = "" Then
            cn.Close()
            Exit Function
        End If
        cn.Close()

        ' Pushes one entry onto the display stack; column 0 holds a title and tag string, and the
        ' other columns hold the values passed to the report call below.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Product Wise Ledger By Invoice For HQtr" & "|" & "PMS" & "|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = first_date
        DispRecord(DispStack, 4) = last_date
        DispRecord(DispStack, 5) = CStr(CDT1)
        DispRecord(DispStack, 6) = CStr(CDT2)
        DispRecord(DispStack, 7) = AreaList
        DispRecord(DispStack, 8) = CStr(phWise)
        ' The report receives the formatted dates as well as the date values, the area list and
        ' the batch-wise flag.
        ProductLedgerByInvoiceArea(myform, constring, first_date, last_date, CDT1, CDT2, AreaList, phWise, LoginOperator, RptMenuPath, RptLegend, 0)
        'two return values..one is object other is answer flag for respective handler of global variable declarations.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ProductLedgerByInvoiceArea_MAIN = retval11
        Exit Function
    End Function
End Class
