' Gathers the choices for a product-wise sale report and then runs it, using a chain of selection
' dialogs on one shared ADODB connection. The date range comes from the caller or from the company
' year row, possibly through a date dialog. The first SK_FrmCusparty dialog picks the invoice type
' (Sale, TransferOut or both) and an ASM, RSM or DSM grouping. The second dialog picks members of
' that grouping. The choices are pushed onto the caller's display stack and passed to
' SK_SaleReportAreaProductWise. The class-level dates cdt1 and cdt2 carry the range between the
' steps.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Every early exit closes the connection and returns Nothing. Otherwise the result is a
    ''' ListDictionary: key "1" holds the incremented DispStack and key "2" holds DispRecord.
    ''' DispStack is passed ByVal, so the caller sees the new depth only through key "1".
    ''' </summary>
    Public Function MR_SaleReportProductWise_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement, such as a failed cn.Open, is skipped and execution carries on
        ' with the next line.
        On Error Resume Next
        Dim mytrace As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' Empties the caller's grid, label and caption before any dialog opens.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 0
        myform.Label3.Text = ""
        myform.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        ' An unset Date compares equal to "12:00:00 AM". When that happens the range falls back to
        ' the company yearfrom/yearto.
        If UseReportDateUniv = False Then

            Dim rs11 As New ADODB.Recordset
            Dim yr As Date
            Dim sql2 As String = "SELECT yearfrom, yearto,prefix From company"
            rs11.Open(sql2, cn, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = CDate(rs11("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rs11("yearto").Value)
                cdt1.AddDays(+1)
                yr = CDate(rs11("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rs11.Close()
            ' In this branch the date dialog is always shown, and a return of 5 ends the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            ' With the universal report date, the dialog appears only when a date is still unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If

        Dim sdt1, sdt2, strsql, strcolwidth, strformat, strtitle, hstr, strhead, hcolwidth, htitle, strheader As String
        Dim asmrsmdsm As String
        Dim invtype1, prttype2 As Integer
        sdt1 = Format(cdt1, "MM/dd/yyyy")
        sdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' Each "|SL|" list becomes the ticked rows read back below. Grid 1 rows 1–2 are Sale and
        ' TransferOut, and grid 2 rows 1–3 are ASM, RSM and DSM.
        strsql = "|SL|" & "Sale,TransferOut"
        strformat = "1,1"
        strcolwidth = "3000"
        strtitle = ""

        hstr = "|SL|" & "ASM,RSM,DSM"
        strhead = "1"
        hcolwidth = "1000"
        htitle = "SELECT ONE"

        strheader = "Select Invoice Type ASM Or RSM or DSM Wise "

        Sk_LoadCusparty(strsql, 1, strtitle, strcolwidth, strformat, 1, cn, 0, "", "action", hstr, 1, htitle, hcolwidth, strhead, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, strheader, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked Then
            cn.Close()
            Exit Function
        Else


            ' A grid with one row has only its header, so there is nothing to read.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                cn.Close()
                Exit Function
            End If

            ' Column 1 holds 1 for a ticked row. Sale alone gives 1 and TransferOut alone gives 2.
            ' Both ticked set 1, then 2, then 3 on the combined test, and neither ticked also
            ' gives 3.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                invtype1 = 1
            End If
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                invtype1 = 2
            End If
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 _
                Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
                invtype1 = 3
            End If
            ' Only the first ticked grouping counts, in the order ASM, RSM, DSM. That choice
            ' selects the name/number table shown next.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                prttype2 = 1
                strsql = "select asmname as [ASM NAME],asmno AS [ASM NO] from asm order by asmname"
                strformat = "1,1"
                strcolwidth = "3000,1000"
                strtitle = ""
            Else
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                    prttype2 = 2
                    strsql = "select rsmname as [RSM NAME],rsmno AS [RSM NO] from rsm order by rsmname"
                    strformat = "1,1"
                    strcolwidth = "3000,1000"
                    strtitle = ""
                Else
                    If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then
                        prttype2 = 3
                        strsql = "select dsmname as [DSM NAME],dsmno as [DSM NO] from dsm order by dsmname"
                        strformat = "1,1"
                        strcolwidth = "3000,1000"
                        strtitle = ""
                    End If
                End If
            End If
            ' If no grouping row was ticked, prttype2 stays 0 and the report stops.
            If prttype2 = 0 Then
                cn.Close()
                Exit Function
            End If
            strheader = "Select ASM / RSM / DSM Wise Report "
            ' The second dialog reuses SK_FrmCusparty, so MSHFlexGrid1 now lists the rows of the
            ' chosen table instead of the invoice types.
            Sk_LoadCusparty(strsql, 0, strtitle, strcolwidth, strformat, 1, cn, 0, "", "action", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, strheader, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked Then
                cn.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            Dim I As Object
            Dim blankselect As Integer
            ' Builds a comma list from column 3 of the ticked rows. For example, ticked rows
            ' holding 4 and 9 give "4,9".
            For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 1) = 1 Then
                    If asmrsmdsm = "" Then
                        asmrsmdsm = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                    Else
                        asmrsmdsm = asmrsmdsm & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                    End If
                    blankselect = 1
                End If
            Next
            ' When nothing is ticked, every listed row is included, so an empty pick means all.
            If blankselect = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If asmrsmdsm = "" Then
                        asmrsmdsm = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                    Else
                        asmrsmdsm = asmrsmdsm & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                    End If
                Next
            End If
            ' The connection is closed here, and the report receives only constring.
            cn.Close()
            ' Slot 0 tags the entry with a title plus "|PMS|" and 5. Slots 1–9 keep the same form,
            ' connection string, dates and selections that the next call receives.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Daily Party Sale Report" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = sdt1
            DispRecord(DispStack, 4) = sdt2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(invtype1)
            DispRecord(DispStack, 8) = asmrsmdsm
            DispRecord(DispStack, 9) = CStr(prttype2)
            SK_SaleReportAreaProductWise(myform, constring, sdt1, sdt2, cdt1, cdt2, invtype1, asmrsmdsm, prttype2, LoginOperator, RptMenuPath, RptLegend, letterformat)
            ' retval11 is a class-level field, so each call replaces the previous dictionary.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            Return retval11
        End If
        Exit Function
    End Function

End Class
