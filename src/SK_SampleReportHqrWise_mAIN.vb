' Builds the headquarters-wise sample report: it settles the date range, lets the user pick
' product groups and districts in a selection form, then hands those choices to
' SK_SampleReportHqrWise. The date range comes from the arguments, from the company year or from a
' date dialog, and it is stored in the shared cdt1/cdt2 fields before the selection queries are
' built. Two grids on SK_FrmCusparty are read to build the filter lists. Each finished run is
' pushed onto a display stack, which is returned in a ListDictionary so the caller can keep its
' history of shown reports.
Imports System
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports System.Data.OleDb
Imports System.Collections.Specialized
Imports System.Windows.Forms
Imports ADODB
Imports VB = Microsoft.VisualBasic

Partial Public Class PmsMGTReportNet4


    ''' <summary>
    ''' Returns a ListDictionary with key "1" holding the incremented stack index and key "2"
    ''' holding the record array. On every early exit it returns Nothing. DispStack is passed ByVal,
    ''' so the caller only sees its new value through this dictionary.
    ''' </summary>
    Public Function SK_SampleReportHqrWise_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With this in force, any runtime error moves on to the next statement rather than
        ' stopping the report. A failed connection or query therefore shows up later as empty
        ' grids, not as an exception.
        On Error Resume Next
        Dim NewError As New clsPmsErrorLog
        Dim CurrentRecord As Single
        Dim ssql, sSql1, sgroup, S1 As String
        Dim ssql2, ssql3, ssql4, ssql5, refssql, cpssql, chssql, cchssql As String
        Dim I, j As Integer
        Dim tempstr, tempstr2 As String
        Dim cpartys As String
        Dim chrono As String
        Dim cfieldname, ccheckfield, defaultrange3, defaultrange4 As String
        Dim choosestr, achoosestr As String
        Dim TEMPRDBMS As ADODB.Connection
        Dim oRs As ADODB.Recordset
        Dim cwhere, classno, CREDITOR, reslin, Reccnt, SSQL11 As String
        Dim cgroupbystr As String
        Dim dbrowindex As Integer
        Dim rejectstr, lastworkgrstr As String
        Dim grdrowstate As Integer
        Dim cbriefcls, cfullfld, cbriefstr As String
        Dim lastwkgrstr As String
        Dim startData As String
        Dim startFont As String
        Dim endData As String
        Dim endFont As String
        Dim record_column As String
        TEMPRDBMS = New ADODB.Connection
        ADOStrcnn = constring
        TEMPRDBMS.Open(constring)
        ' Clears the caller's grid before any choice is made, so a cancelled run still leaves it
        ' empty.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        cdt1 = cddt1
        cdt2 = cddt2
        Dim clastyear As Date, cdate1, cdate2 As String
        Dim yearfrom, yearto As Date
        If UseReportDateUniv = False Then
            Dim RsCompany As ADODB.Recordset
            RsCompany = New ADODB.Recordset
            sSql = "SELECT yearfrom, yearto,prefix From company"
            RsCompany.Open(sSql, TEMPRDBMS, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A Date equal to "12:00:00 AM" is the default, unset Date value. In that case the
            ' company financial year from the company table is used.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = RsCompany("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = RsCompany("yearto").Value
                cdt1.AddDays(1)
                clastyear = RsCompany("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RsCompany.Close()
            ' A dialog result of 5 ends the run without a report. Otherwise the dialog is left to
            ' settle cdt1/cdt2.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                GoTo REPORTOK
            End If
        Else
            ' When the report date is shared across reports, the dialog is shown only if either
            ' date is unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    GoTo REPORTOK
                End If
            End If
        End If
        ' The MM/dd/yyyy text is placed between # delimiters in the SQL date literal below.
        cdate1 = Format(cdt1, "MM/dd/yyyy")
        cdate2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ' Offers only the product groups that have at least one sample line dated within the
        ' range.
        sSql = "Select Distinct Product.Groupname As Grp From Sample " &
           "INNER JOIN (Sampledetail " &
           "INNER JOIN Product On Sampledetail.Pno1 = Product.Pno1 ) On " &
           "Sample.Invno = Sampledetail.Invno " &
           "Where Sample.Invdate Between #" & cdate1 & "# And #" & cdate2 & "# " &
           "Order By Product.Groupname"
        sSql1 = "select district.districtname,district.districtno from district order by district.districtname"
        lastworkgrstr = "SELECT GROUP"
        S1 = "SELECT HQTR NAME, HQTR NO"
        cfieldname = "1"
        ccheckfield = "1,1"
        defaultrange3 = "3000"
        defaultrange4 = "5000,1000"
        ' Opens the two-grid selection form. The first grid is filled from the group query and the
        ' second from the district list. The results are read back from SK_FrmCusparty after it
        ' returns.
        SK_ModCusparty.Sk_LoadCusparty(sSql, 0, lastworkgrstr, defaultrange3, cfieldname, 1, TEMPRDBMS, 0,
                "", "",
                sSql1, 0, S1,
                defaultrange4, ccheckfield, 1, TEMPRDBMS,
                "", 0, "", "", "",
                0, Nothing, "", 0,
                "", "", "", 0, Nothing,
                "", 0, 0, 0, 0, 0, 0, 0, False,
                "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo REPORTOK
        End If
        Dim cnt, reccount As Integer
        cnt = 0
        reccount = 0
        ' A grid with one row holds only its header, so there is nothing to report on.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            GoTo REPORTOK
        End If
        ' Column 1 holds the tick flag and column 2 holds the group name. Each ticked name is
        ' quoted, for example 'TABLETS','SYRUP', so the list can be used in a SQL IN clause.
        For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 1)) = 1 Then
                If cpartys = "" Then
                    cpartys = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 2) & "'"
                Else
                    cpartys = cpartys & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 2) & "'"
                End If
                reccount = reccount + 1
                cnt = cnt + 1
            End If
        Next I
        ' If nothing is ticked, every group is taken instead of none.
        If cnt = 0 Then
            For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If cpartys = "" Then
                    cpartys = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 2) & "'"
                Else
                    cpartys = cpartys & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 2) & "'"
                End If
                reccount = reccount + 1
            Next I
        End If
        cnt = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            GoTo REPORTOK
        End If
        ' Districts are read from column 3 and kept unquoted. Ticked districts 4 and 7 give "4,7".
        ' As with the groups, if none is ticked, all are taken.
        For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 1)) = 1 Then
                If chrono = "" Then
                    chrono = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 3)
                Else
                    chrono = chrono & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 3)
                End If
                reccount = reccount + 1
                cnt = cnt + 1
            End If
        Next I
        If cnt = 0 Then
            For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If chrono = "" Then
                    chrono = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 3)
                Else
                    chrono = chrono & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 3)
                End If
                reccount = reccount + 1
            Next I
        End If
        ' If the district list is still empty here, no report is produced.
        If chrono = "" Then
            GoTo REPORTOK
        End If
        ' The form and this connection are closed before reporting. SK_SampleReportHqrWise
        ' receives only the connection string.
        SK_FrmCusparty.Close()
        TEMPRDBMS.Close()
        ' Slots 0 to 8 store the title, the form, the connection string, both date formats and
        ' both filter lists. This lets the same report be found and rebuilt from the stack.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "HQR Wise Sample Report |PMS|" & letterformat
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdate1
        DispRecord(DispStack, 4) = cdate2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = chrono
        DispRecord(DispStack, 8) = cpartys
        SK_SampleReportHqrWise(myform, constring, cdate1, cdate2, cdt1, cdt2, chrono, cpartys, LoginOperator, RptMenuPath, RptLegend, letterformat)
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return (retval11)
' All exits that produce no report meet here, and they still close the connection.
REPORTOK:
        TEMPRDBMS.Close()
    End Function
End Class
