' Gathers a date range and a selection for the checklist management report, records them on a
' display stack, and passes them on to the CheckListMgt call that builds the report. Missing dates
' fall back to the company year bounds, and a date dialog can cancel the run. A selection form
' gives a type code from its first grid and a comma-joined list from its second grid. The
' connection is closed before the values are stored in DispRecord and returned with DispStack in a
' ListDictionary.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Printing
Imports System.Data.SqlClient
Imports System.Collections.Specialized

Partial Public Class PmsMGTReportNet4
#Region "CheckListMgt Start"
    ''' <summary>
    ''' Returns a ListDictionary whose key "1" holds the new stack depth and key "2" holds the
    ''' record array. When the run is cancelled, it returns Nothing.
    ''' </summary>
    Public Function CheckListMgt(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' A failing statement does not stop the run, because execution carries on with the next
        ' line.
        On Error Resume Next
        Dim errclass As New clsPmsErrorLog
        Dim Bconn1 As ADODB.Connection
        Bconn1 = New ADODB.Connection
        Bconn1.Open(constring)
        ' Clears the grid, the label and the caption so that nothing from an earlier run stays on
        ' the form.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        Dim orderType, strsql3, cdt3, cdt4, arlegend, bsmsg, codetType As String
        Dim mnth As String = ""
        Dim fromdateyear As Date
        Dim SHCNT As Integer
        Dim abhiRs3 As New ADODB.Recordset
        Dim useinvparty As Integer
        Dim itm1 As Object
        useinvparty = 0
        cdt1 = cddt1
        cdt2 = cddt2
        If Not UseReportDateUniv Then
            Dim bRs1 As ADODB.Recordset
            bRs1 = New ADODB.Recordset
            strsql3 = "SELECT yearfrom, yearto,prefix From company"
            bRs1.Open(strsql3, Bconn1, CursorTypeEnum.adOpenStatic)
            ' A date counts as missing when it is not a date or reads as "12:00:00 AM", the text
            ' of an unset Date. In that case the company's yearfrom and yearto values are used.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = bRs1.Fields.Item("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = bRs1.Fields.Item("yearto").Value
                cdt1.AddDays(1)
                fromdateyear = bRs1.Fields.Item("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            bRs1.Close()
            ' A dialog result of 5 closes the connection and exits without pushing anything onto
            ' the stack.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                Bconn1.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    Bconn1.Close()
                    Exit Function
                End If
            End If
        End If

        cdt3 = VB.Format(cdt1, "MM/dd/yyyy")
        cdt4 = VB.Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        arlegend = "|SL|Target For MSR, Target For HQtr,Inventory For Party,Sharing Party For MSR"
        bsmsg = "2000"
        codetType = "1"
        orderType = "Select Target/Inventory/Sharing Party"
        ' Shows the selection form with four type choices, titled by orderType.
        Sk_ModCusparty.Sk_LoadCusparty(arlegend, 1, "SELECT TYPE", "2000", "1", 1, Bconn1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, orderType, "", "", False)
        ' A ticked reject box, or a grid holding only its header row, ends the run with nothing
        ' recorded.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked Then
            Bconn1.Close()
            Exit Function
        End If
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Bconn1.Close()
            Exit Function
        End If

        ' The checks run in order, so a later ticked row replaces an earlier one. If rows 1 and 3
        ' are both ticked, useinvparty ends up as 3.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            useinvparty = 1
        End If
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            useinvparty = 2
        End If
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
            useinvparty = 3
        End If
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then
            useinvparty = 4
        End If
        Dim Msrc As Integer = 0
        ' Joins column 3 of every row ticked in column 1. Ticked rows holding "A" and "C" give
        ' "A,C".
        For itm1 = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(itm1, 1) = 1 Then
                If mnth = "" Then
                    mnth = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(itm1, 3)
                Else
                    mnth = mnth & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(itm1, 3)
                End If
                SHCNT = SHCNT + 1
                Msrc = Msrc + 1
            End If
        Next
        ' When no row is ticked, every row's column 3 value goes into the list.
        If Msrc = 0 Then
            For itm1 = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If mnth = "" Then
                    mnth = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(itm1, 3)
                Else
                    mnth = mnth & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(itm1, 3)
                End If

            Next
        End If

        Bconn1.Close()

        ' DispStack is passed ByVal, so the caller only sees the new depth through the returned
        ' dictionary.
        DispStack = DispStack + 1
        ' Slot 0 holds the title, module and a number separated by "|". Slots 1 to 8 hold the
        ' form, the connection string, the formatted dates, the raw dates, the type code and the
        ' joined list.
        DispRecord(DispStack, 0) = "CheckList Management" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdt3
        DispRecord(DispStack, 4) = cdt4

        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(useinvparty)
        DispRecord(DispStack, 8) = mnth

        ' Passes the formatted dates, raw dates, type code and joined list on, in this order,
        ' together with the caller's report options.
        CheckListMgt(myform, constring, cdt3, cdt4, cdt1, cdt2, useinvparty, mnth, LoginOperator, RptMenuPath, RptLegend, letterformat)
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function

#End Region
End Class
