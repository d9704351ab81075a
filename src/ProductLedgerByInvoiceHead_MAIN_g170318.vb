' Builds a product ledger by invoice for head-quarter districts, working out a date range, letting
' the user pick districts and then handing the choice to the report routine. The dates come from
' the arguments, else from the company year or a date dialog, and are formatted month-first for
' the district query. After the pick form closes, its grids are read into a comma-joined district
' list and a bill-separation flag. The connection is closed before the request is pushed onto
' DispRecord and ProductLedgerByInvoiceHead_g170318 runs.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class PmsMGTReportNet4



    ''' <summary>
    ''' Returns early without a report when no district is available, and reports any error from the
    ''' connection onward in a message box.
    ''' </summary>
    Sub ProductLedgerByInvoiceHead_MAIN_g170318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByRef DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        On Error Resume Next

        Dim sql33 As Object
        Dim bdt1 As Object
        Dim bdt2 As Object
        Dim titlecon As Object
        Dim RecFieldList As Object
        Dim RecFieldSixe As Object
        Dim cpm1 As Object
        Dim ledrptname As Object
        Dim cpcount As Object
        Dim m_q1 As Object
        Dim billseperation As Object


        Dim cABL As New ADODB.Connection
        ' From here on, any error shows a message, closes the connection if it is open and ends
        ' the procedure.
        On Error GoTo dbCheck
        ADOStrcnn = constring
        ' Every exit path after this line closes this connection.
        cABL.Open(constring)

        cdt1 = cddt1
        cdt2 = cddt2
        Dim rk As Recordset
        ' When the shared report dates are not used, blank dates fall back to the company year
        ' from the company table.
        If UseReportDateUniv = False Then
            rk = New Recordset
            sql33 = "SELECT yearfrom, yearto,prefix From company"
            rk.Open(sql33, cABL, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A Date left at its default compares equal to "12:00:00 AM", so an unset date counts
            ' as missing just like a non-date; if either end is missing, both are replaced.
            If VB.IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (VB.IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                cdt1 = rk.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rk.Fields("yearto").Value
                cdt1.AddDays(1)
                ' h_cdt1 receives the raw yearfrom value.
                h_cdt1 = rk.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rk.Close()
            Call Sk_CallDateDialog(constring, 0)
        Else
            If VB.IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (VB.IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                Call Sk_CallDateDialog(constring, 0)
            End If
        End If
        ' Month-first text is needed because these strings are placed between # marks in the query
        ' below.
        bdt1 = Format(cdt1, "MM/dd/yyyy")
        bdt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ''''''  load districts of the invoices in the period
        sql33 = "SELECT DISTINCT DISTRICT.DISTRICTNAME, DISTRICT.DISTRICTNO FROM (sale LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT WHERE SALE.INVDATE between # " & bdt1 & "# and # " & bdt2 & "# ORDER BY DISTRICTNAME"
        ' Widths and flags are comma lists with one entry per query column, so 3000 goes to the
        ' name and 1500 to the number.
        RecFieldSixe = "3000,1500"
        RecFieldList = "1,1"
        titlecon = "SELECT DISTRICT NAME, NO"


        ledrptname = "BATCH WISE DETAIL"
        ' After this call the code reads the picks back from the grids on SK_FrmCusparty.
        Call Sk_LoadCusparty(sql33, 0, titlecon, RecFieldSixe, RecFieldList, 1, cABL, 0, "", "", ledrptname, 1, "SELECT TYPE", "3000", "1", 1, cABL, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)


        ''''''   CHECKING FOR REJECTION OF ACCOUNTS WORK SLITE 
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        End If

        '************************************************************************************************

        Dim i As Object
        ''''''   IF NO ACCOUNTS SELECTION THAN END THE PROC
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            ' Only the header row means no district had invoices in the period.
            cABL.Close()
            Exit Sub
        End If

        cpcount = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Sub
        End If

        ' A row is ticked when column 1 holds 1; column 3 of each ticked row is joined with
        ' commas, so ticks on rows holding 4 and 7 give "4,7" and cpcount 2.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If cpm1 = "" Then
                    cpm1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else

                    cpm1 = cpm1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                m_q1 = m_q1 + 1
                cpcount = cpcount + 1
            End If
        Next i
        If cpcount = 0 Then
            ' With no tick at all, every listed row goes into the list.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If cpm1 = "" Then
                    cpm1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else

                    cpm1 = cpm1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                m_q1 = m_q1 + 1
            Next i
        End If
        ' The tick of the second grid's one row, BATCH WISE DETAIL, sets bill separation.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            billseperation = 1
        Else
            billseperation = 0
        End If


        ' An empty list here ends the procedure without a report.
        If cpm1 = "" Then
            cABL.Close()
            Exit Sub
        End If

            ' The report routine gets only the connection string, not this connection.
            cABL.Close()

            Dim rptlbl9 As Object


            ' DispStack is ByRef, so the caller sees the new top, whose row keeps the report name,
            ' form, connection string, both date forms and the district list.
            DispStack = DispStack + 1

            ' record,columns
            'record number,myform
            DispRecord(DispStack, 0) = "Product Wise Ledger By Invoice For Head Qtr"
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(bdt1)
            DispRecord(DispStack, 4) = CStr(bdt2)
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(cpm1)
            DispRecord(DispStack, 8) = CStr(rptlbl9)

            ' bdt1/bdt2 carry the month-first text and cdt1/cdt2 the Date values.
            ProductLedgerByInvoiceHead_g170318(myform, constring, bdt1, bdt2, cdt1, cdt2, cpm1, billseperation, LoginOperator, RptMenuPath, RptLegend, 0)


            Exit Sub
dbCheck:
            MsgBox(Err.Description & " " & Err.Number)
            ' The check avoids closing twice when the error comes after the connection was already
            ' closed.
            If cABL.State <> ObjectStateEnum.adStateClosed Then cABL.Close()
            Exit Sub

        End Sub


    End Class
