' Builds a DSM sales report for a chosen date range and set of DSM numbers, then runs
' DsmSaleReportNew with them. The dates come from the caller, or from the company year range when
' unset, and the date dialog can still stop the run. DSM numbers come from the selection grid
' shown by Sk_LoadCusparty. The chosen parameters are pushed as a new entry onto the caller's
' display stack, which is returned with the record table in a ListDictionary.
Imports System.Collections.Specialized
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4

#Region "MGT DSMSALE REPORT MAIN"
    Public Function DsmSaleReportNew_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' A connection or company-year query that fails to open ends the function with no report;
        ' any other failing step falls through to the next line.
        On Error Resume Next
        Dim str As String
        Dim fld3 As String
        Dim fld4 As String
        Dim p1 As String

        Dim obj As New clsPmsErrorLog
        Dim User_Con As Connection
        User_Con = New Connection
        User_Con.Open(constring)
        If User_Con.State <> ADODB.ObjectStateEnum.adStateOpen Then Exit Function

        ' Clears the host form's grid and captions so nothing from an earlier report stays visible
        ' if a later step exits early.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.Text = ""
        myform.Text = ""

        ' The shared fields cdt1 and cdt2 carry the range from here on, because Sk_CallDateDialog
        ' and the report work with them rather than the arguments.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim cnt As String
        Dim dsmno As String
        Dim pp1 As String
        Dim pp2 As String
        Dim dspdatefrom As DateTime
        If UseReportDateUniv = False Then
            Dim lst As Recordset

            Dim ssql As String

            lst = New Recordset
            ssql = "SELECT yearfrom, yearto,prefix From company"

            lst = Nothing
            lst = New ADODB.Recordset

            lst.Open(ssql, User_Con, 3, -1)
            If lst.State <> ADODB.ObjectStateEnum.adStateOpen Then
                User_Con.Close()
                Exit Function
            End If

            ' An unset Date (midnight of the default day) in either bound makes the company's
            ' yearfrom/yearto replace both bounds.
            If Not IsDate(cdt1) Or cdt1 = #12:00:00 AM# Or Not IsDate(cdt2) Or cdt2 = #12:00:00 AM# Then

                cdt1 = lst.Fields("yearfrom").Value
                cdt1.AddDays(-1)

                cdt2 = lst.Fields("yearto").Value
                cdt1.AddDays(1)

                dspdatefrom = lst.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If


            If Not IsNothing(lst) Then
                If lst.State = ADODB.ObjectStateEnum.adStateOpen Then lst.Close()
                lst = Nothing
            End If

            ' A dialog result of 5 ends the run before any DSM is asked for.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                User_Con.Close()
                Exit Function
            End If

        Else
            If Not IsDate(cdt1) Or cdt1 = #12:00:00 AM# Or Not IsDate(cdt2) Or cdt2 = #12:00:00 AM# Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    User_Con.Close()
                    Exit Function
                End If
            End If
        End If

        ' Both bounds are passed on as text in month/day/year order, e.g. 31 March 2024 becomes
        ' "03/31/2024".
        pp1 = VB.Format(cdt1, "MM/dd/yyyy")
        pp2 = VB.Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' Column 1 of the picker grid holds the tick flag and column 3 the DSM number, matching
        ' the two visible columns named in p1.
        str = "select dsmname,dsmno from dsm ORDER BY dsmname"
        fld3 = "1"
        fld4 = "3000,1000"

        p1 = "DSM NAME,NO"
        Dim mname As String = "Select DSM Wise Report"
        Sk_LoadCusparty(str, 0, p1, fld4, fld3, 1, User_Con, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, mname, "", "", False)

        ' The picker's reject box cancels the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            User_Con.Close()
            Exit Function
        End If
        Dim i1 As Integer
        Dim g As Object
        i1 = 0
        ' A grid with only its header row has no DSMs to report on.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            User_Con.Close()
            Exit Function
        End If
        ' Ticked numbers are joined with commas, e.g. ticks on DSMs 4 and 9 give "4,9".
        For g = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(g, 1) = 1 Then
                If (dsmno) = "" Then
                    dsmno = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(g, 3)
                Else
                    dsmno = dsmno & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(g, 3)
                End If
                cnt = cnt + 1
                i1 = i1 + 1
            End If

        Next

        ' With nothing ticked, every listed DSM is included.
        If i1 = 0 Then
            For g = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If (dsmno) = "" Then
                    dsmno = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(g, 3)
                Else
                    dsmno = dsmno & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(g, 3)
                End If
                cnt = cnt + 1
            Next
        End If

        User_Con.Close()

        ' DispStack arrives by value, so the raised depth only reaches the caller through the
        ' returned dictionary; each entry keeps the form, connection string, both date forms and
        ' the DSM list.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Sale Report Of DSM By RSM" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = pp1
        DispRecord(DispStack, 4) = pp2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = dsmno

        DsmSaleReportNew(myform, constring, pp1, pp2, cdt1, cdt2, dsmno, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' Key "1" holds the new stack depth and key "2" the record table.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
#End Region



End Class
