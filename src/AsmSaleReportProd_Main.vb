' Builds a product-wise, ASM-wise sale report after gathering its parameters through dialogs. It
' opens an ADO connection and settles the date range: either from the company table's
' yearfrom/yearto, or from the date dialog, depending on UseReportDateUniv. It then shows a
' selection grid of ASM rows and joins the column-3 text of the chosen rows into a comma-separated
' list. Finally it pushes the parameters onto the DispStack/DispRecord display stack, calls
' AsmSaleReportProd, and returns both in a ListDictionary.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsMGTReportNet4

    Function AsmSaleReportProd_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error skips to the next statement, so a failed query or dialog does not stop
        ' the routine.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim sdate, edate As Object
        Dim strsql, strLabel, strwidth, strHead, strcaption As Object
        Dim sms As Date
        Dim adocn As ADODB.Connection
        adocn = New ADODB.Connection
        ADOStrcnn = constring
        adocn.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2
        Dim rset As Recordset
        If UseReportDateUniv = False Then
            rset = New ADODB.Recordset
            strsql = "SELECT yearfrom, yearto,prefix From company"
            rset.Open(strsql, adocn, 3)

            ' A date equal to midnight counts as unset, as does a non-date. In either case the
            ' range falls back to the company's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rset.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rset.Fields("yearto").Value
                cdt1.AddDays(1)
                sms = rset.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rset.Close()

            ' A dialog return of 5 ends the function with the connection closed and nothing
            ' returned. The same check is made in the other branch.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                adocn.Close()
                Exit Function
            End If

        Else

            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    adocn.Close()
                    Exit Function
                End If
            End If
        End If
        ' The MM/dd/yyyy strings go to the report as sdate/edate, while cdt1/cdt2 keep the Date
        ' values.
        sdate = Format(cdt1, "MM/dd/yyyy")
        edate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        strsql = "select asmname,asmno from asm"
        strLabel = "1"
        strwidth = "3000,1000"
        strHead = "SELECT ASM NAME, NO"
        Sk_LoadCusparty(strsql, 0, strHead, strwidth, strLabel, 1, adocn, 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        Dim I As Object
        Dim K As Object
        ' With the reject box ticked on the selection form, the function exits without running a
        ' report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            adocn.Close()
            Exit Function
        End If

        K = 0
        ' A row count of 1 means the grid holds only its header row, so there are no ASMs to
        ' report on.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            adocn.Close()
            Exit Function
        End If
        Dim J As Object
        ' A row counts as chosen when column 1 holds 1. For example, with rows A, B and C where A
        ' and C are ticked, strcaption becomes "A,C" and K becomes 2.
        For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 1) = 1 Then
                If strcaption = "" Then
                    strcaption = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                Else
                    strcaption = strcaption & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                End If
                J = J + 1
                K = K + 1
            End If
        Next
        ' If no row is ticked, every row is taken, so the list becomes "A,B,C".
        If K = 0 Then
            For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If strcaption = "" Then
                    strcaption = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                Else
                    strcaption = strcaption & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                End If
                J = J + 1
            Next
        End If

        adocn.Close()
        ' The stack index is raised before writing, so the new entry fills the next free slot.
        ' Slots 0 to 7 of that row hold the title, form, connection, dates and ASM list.
        DispStack += 1
        DispRecord(DispStack, 0) = "Product Wise Asm Wise Sale Report" & "|PMS|" & 5

        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(sdate)
        DispRecord(DispStack, 4) = CStr(edate)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(strcaption)
        AsmSaleReportProd(myform, constring, sdate, edate, cdt1, cdt2, strcaption, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' Key "1" carries the updated stack depth and key "2" the stack array, so the caller can
        ' track the report.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function
End Class
