' Runs the MSR outstanding ageing report. It settles the report period from the given dates, the
' company year range or a date dialog, then asks the user to pick parties. It records the run as a
' new row on the caller's display stack and hands the period to AgeOutMsrMgt. The new stack index
' and the record array are returned in a ListDictionary, and every early exit returns Nothing.
Option Strict Off
Option Explicit On


Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Public Class PmsMGTReportNet4

    Function AgeOutMsr(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any failing step, such as the connection, the query or a grid call, is skipped and
        ' execution carries on, so later steps can run on stale values.
        On Error Resume Next
        Dim objerrlog As New clsPmsErrorLog
        Dim ConnPMS As New ADODB.Connection
        Dim str As String
        'creating connnection
        ConnPMS.Open(constring)


        'setting the grid rows and cols
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        Dim stdt1 As Date
        Dim stdt2 As Date, sdt1 As String, sdt2 As String
        myform.Label3.Text = ""

        myform.Text = ""

        'pass prefix
        cdt1 = cddt1
        stdt2 = cddt2
        ' cdt1 and cdt2 are shared fields that the date dialog reads and sets, while stdt2 holds
        ' the end date locally.
        cdt2 = cddt2

        If UseReportDateUniv = False Then


            Dim yearrec As ADODB.Recordset
            yearrec = New ADODB.Recordset

            'Fetching Company uptodate values from company table

            str = "SELECT yearfrom, yearto,prefix From company"
            yearrec.Open(str, ConnPMS, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A missing date, or one equal to midnight, counts as unset, so the period falls back
            ' to yearfrom and yearto from the first company row.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(stdt2) Or stdt2 = "12:00:00 AM" Then
                cdt1 = yearrec("yearfrom").Value
                cdt1.AddDays(-1)
                stdt2 = yearrec("yearto").Value
                cdt1.AddDays(1)
                stdt1 = yearrec("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                stdt2 = cddt2

            End If
            yearrec.Close()
            'call the master maintain dialog when report period is choozen as other and dates are changed
            If SK_CallDateDialog(constring, 0) = 5 Then
                ConnPMS.Close()
                Exit Function
            End If
        Else
            ' With the universal report date in use, the dialog appears only when a date is unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(stdt2) Or stdt2 = "12:00:00 AM" Then
                If SK_CallDateDialog(constring, 0) = 5 Then

                    ConnPMS.Close()
                    Exit Function

                End If
            End If
        End If
        '======================================
        ' Declaration of SP Variables
        '--------------------------------------
        ' The date dialog sets cdt2; the report runs to it.
        stdt2 = cdt2
        ' Month/day/year strings go both to the report and into the display record.
        sdt1 = Format(cdt1, "MM/dd/yyyy")
        sdt2 = Format(stdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = stdt2
        '=========END=================================

        str = "select Pname,pcode from party order by pname "
        ' Opens the party picker over all parties, ordered by name.
        SK_LoadCusparty(str, 0, "PARTY,CODE", "3000,1000", "1, 1", 2, ConnPMS, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Party Wise Report", "", "", False)

        ' Rejecting the picker ends the run without a report.
        If SK_FrmCusparty.cbCheckReject.Checked Then ConnPMS.Close() : Exit Function
        '-----------------------------------------------------------

        '----------------------------------------------------------
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            ConnPMS.Close()
            Exit Function
        End If

        ' DispStack is passed by value, so the new index reaches the caller only through key "1".
        ' For example, 3 becomes 4, and row 4, columns 0 to 6, is filled.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "MSR Performance Copy Msr Outstanding|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = sdt1
        DispRecord(DispStack, 4) = sdt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(stdt2)
        Call AgeOutMsrMgt(myform, constring, sdt1, sdt2, cdt1, stdt2, LoginOperator, RptMenuPath, RptLegend)
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ConnPMS.Close()

        Return retval11

    End Function
End Class
