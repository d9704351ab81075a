' Runs the headquarters-wise stock holding report for a calling form. It settles the date range,
' then lets the user choose entries from three lists in the shared SK_FrmCusparty selection
' dialog: headquarters, month labels and sale/transfer types. After the dialog closes, the ticked
' rows of its grids become two comma lists and a 1/2/3 type code, and these are handed to
' SK_HeadQtrStockHolding. The same values are pushed as a new entry on the caller's display stack,
' which is returned with the record array.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.OleDb
Imports ADODB

Partial Public Class PmsMGTReportNet4

#Region "PMS_HeadQtrStockHolding (121) Code--from MDI"

    ''' <summary>
    ''' Returns Nothing when a dialog is cancelled or a grid has only its header row. Otherwise it
    ''' returns a ListDictionary with the incremented stack index under "1" and the record array
    ''' under "2".
    ''' </summary>
    Public Function SK_HeadQtrStockHolding_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        'User Response during Activity will MODIFY DATES cdt1 & cdt2
        'VARIOUS STRING for sql collects LITTLE INFO from User in PARTY Dialog, Little, not much more

        On Error Resume Next

        Dim rsMain As Recordset
        Dim sql As String
        Dim cnAdoSK1 As Connection

        Dim rptMValueWise As String
        Dim CopiesPrint As String
        Dim itmx As String
        Dim labelvar As clsPmsErrorLog
        labelvar = New clsPmsErrorLog
        cnAdoSK1 = New Connection
        ' Because of On Error Resume Next, a failing Open or field read does not stop the
        ' function. Every exit path below closes this connection first.
        cnAdoSK1.Open(constring)

        ' Empties the caller's grid, label and caption, so no earlier report stays on screen while
        ' the dialogs run.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = "" 'update User LabelTwo Display during this FORM LOOPING

        Dim yr_dtt As Date
        Dim yr_dtt2 As Date
        Dim i As Integer
        Dim inx As Integer
        Dim dtstring1 As String
        Dim dtstring2 As String

        Dim Colheadstring As String
        Dim seleccmplt As String
        Dim Header1 As String
        Dim backgroundvar As String
        Dim form As String
        Dim report As String
        Dim Formula As String
        Dim form2 As String
        Dim Label As String
        Dim COPon_NCOPon As Integer

        cdt1 = cddt1
        cdt2 = cddt2

        ' When UseReportDateUniv is off, the company row supplies missing dates and the date
        ' dialog is always shown. When it is on, the dialog appears only if a date is missing.
        If Not UseReportDateUniv Then
            rsMain = New Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rsMain = Nothing
            rsMain = New Recordset
            rsMain.Open(sql, cnAdoSK1, CursorTypeEnum.adOpenStatic)
            ' If either end is not a date or equals the midnight text, both ends are replaced from
            ' the first company row. Otherwise the passed dates are kept.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = rsMain.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsMain.Fields("yearto").Value
                cdt1.AddDays(1)
                yr_dtt = rsMain.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsMain.Close()
            ' A dialog result of 5 ends the function with no return value, after closing the
            ' connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cnAdoSK1.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cnAdoSK1.Close()
                    Exit Function
                End If
            End If
        End If

        ' These MM/dd/yyyy strings go to both the report call and the display record, alongside
        ' the Date values themselves.
        dtstring1 = Format(cdt1, "MM/dd/yyyy")
        dtstring2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Colheadstring = ""
        sql = "Select Distinct District.Districtname As HQR,DISTRICT.DISTRICTNO From district order by districtname"     'FIXED SQL
        ' One "MMM yy" label per month, stepping from the first day of cdt1's month while still on
        ' or before cdt2, so every calendar month the range touches gets a label.
        yr_dtt2 = DateSerial(Year(cdt1), Month(cdt1), 1)
        ' For example, with cdt1 = 15 Mar 2023 and cdt2 = 10 May 2023, the loop starts at 1 Mar,
        ' builds "Mar 23,Apr 23,May 23", and stops at 1 Jun.
        While yr_dtt2 <= cdt2
            If Colheadstring = "" Then
                Colheadstring = Format(yr_dtt2, "MMM yy")
            Else
                Colheadstring = Colheadstring & "," & Format(yr_dtt2, "MMM yy")
            End If
            yr_dtt2 = DateAdd("M", 1, yr_dtt2)
            i = i + 1
        End While

        'sale ... transferout added
        seleccmplt = "|SL|SALE, TRANSFEROUT" ' SELECTION CRITERIA LIST

        ' Each dialog list gets parallel comma strings of captions, widths and flags. The
        ' headquarters list has two columns, and the month and type lists have one each.
        Header1 = " HQtr, DISTRICT NO"
        backgroundvar = "2000,2000"
        form = "1,1"

        report = "SELECT MONTH"
        Formula = "2500"
        form2 = "1"

        rptMValueWise = "SELECT TYPE"
        CopiesPrint = "3000"
        itmx = "1"

        Label = "Select HQtr wise / Invoice Type Report"

        ' SK_FrmCusparty keeps its grids after this call returns, and everything below reads the
        ' user's choices from them. This call must therefore come before any of that reading.
        Call SK_LoadCusparty(sql, 0, Header1, backgroundvar, form, 1, cnAdoSK1, 0, "", "", Colheadstring, 1, report, Formula, form2, 2, cnAdoSK1, seleccmplt, 1, rptMValueWise, CopiesPrint, itmx, 1, cnAdoSK1, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Label, "", "", False)
        ' A ticked reject box ends the function without recording or running the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cnAdoSK1.Close()
            Exit Function
        End If

        Dim altx As Object
        Dim AllHQR As String
        Dim Cnt_AllHQR As Integer
        Dim AllParty As String

        inx = 0
        ' A grid with a single row holds only its header, so there is nothing to choose.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cnAdoSK1.Close()
            Exit Function
        End If
        ' Column 1 holds 1 for a ticked row, and column 3 of those rows is joined. If nothing is
        ' ticked, every row is joined, so an empty choice means all headquarters.
        For altx = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(altx, 1) = 1 Then
                If AllHQR = "" Then
                    AllHQR = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(altx, 3)
                Else
                    AllHQR = AllHQR & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(altx, 3)
                End If
                Cnt_AllHQR = Cnt_AllHQR + 1
                inx = inx + 1
            End If
        Next altx

        If inx = 0 Then
            For altx = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If AllHQR = "" Then
                    AllHQR = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(altx, 3)
                Else
                    AllHQR = AllHQR & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(altx, 3)
                End If
                Cnt_AllHQR = Cnt_AllHQR + 1
            Next altx
        End If

        inx = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            cnAdoSK1.Close()
            Exit Function
        End If
        ' The second grid follows the same pattern but joins column 2: ticked rows, or all rows
        ' when none are ticked.
        For altx = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(altx, 1) = 1 Then
                If AllParty = "" Then
                    AllParty = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(altx, 2)
                Else
                    AllParty = AllParty & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(altx, 2)
                End If
                Cnt_AllHQR = Cnt_AllHQR + 1
                inx = inx + 1
            End If
        Next altx
        If inx = 0 Then
            For altx = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If AllParty = "" Then
                    AllParty = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(altx, 2)
                Else
                    AllParty = AllParty & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(altx, 2)
                End If
                Cnt_AllHQR = Cnt_AllHQR + 1
            Next altx
        End If

        ' And binds tighter than Or, so both rows ticked or both unticked give 3. Only row 1
        ' ticked gives 1, and only row 2 ticked gives 2.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 0 Then
            COPon_NCOPon = 3 'Both
        Else
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                COPon_NCOPon = 1 'COPon
            Else
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                    COPon_NCOPon = 2 'NCOPon
                End If
            End If
        End If

        ' The report call below receives the connection string, not this connection, so it can be
        ' closed here.
        cnAdoSK1.Close()

        ' DispStack is passed by value, so the new index reaches the caller only through the
        ' returned dictionary. DispRecord is an array, so its new row is written straight into the
        ' caller's array.
        DispStack = DispStack + 1
        ' Slot 0 names the report and its module. Slots 1 to 9 hold the form, connection string,
        ' both date forms, the type code and the two joined lists sent to the report call below.
        DispRecord(DispStack, 0) = "HQtr Wise Stock Holding|PMS|" & 5
        DispRecord(DispStack, 1) = myform 'FORM
        DispRecord(DispStack, 2) = constring 'ConString
        DispRecord(DispStack, 3) = dtstring1 'DateString1
        DispRecord(DispStack, 4) = dtstring2 'DateString2
        DispRecord(DispStack, 5) = CStr(cdt1) 'Repeated
        DispRecord(DispStack, 6) = CStr(cdt2) 'Repeated
        DispRecord(DispStack, 7) = CStr(COPon_NCOPon)
        DispRecord(DispStack, 8) = AllParty
        DispRecord(DispStack, 9) = AllHQR

        Call SK_HeadQtrStockHolding(myform, constring, dtstring1, dtstring2, cdt1, cdt2, COPon_NCOPon, AllParty, AllHQR, LoginOperator, RptMenuPath, RptLegend, 0)

        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Return retval11

    End Function

#End Region

End Class
