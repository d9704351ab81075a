' Builds the request for a product ledger by invoice for headquarters and then runs it through
' ProductLedgerByInvoiceHead. It first fixes the date range, either from the company year table or
' from a date dialog. It then lists the districts that have sales in that range and lets the user
' tick districts and the batch-wise option on a selection form. The dates must be settled first
' because the district query filters on them. The run is pushed onto the caller's display stack,
' and the stack depth and the record array come back in a ListDictionary under keys "1" and "2".
Imports ADODB
Imports ADOX
Imports SK_ModCusparty
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' DispStack and DispRecord arrive ByVal as Object, so the caller gets their updated values
    ''' only through the returned dictionary. DispRecord is indexed as (stack level, slot 0 to 8).
    ''' </summary>
    Function ProductLedgerByInvoiceHead_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date _
                            , ByVal DispStack As Object, ByVal DispRecord As Object _
                            , ByVal LoginOperator As String, _
                            Optional ByVal RptMenuPath As String = "", _
                            Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs; a failed open or company query
        ' ends the function with nothing returned.
        On Error Resume Next
        Dim i
        Dim errlog As New clsPmsErrorLog

        Dim cn As Connection : Dim rs As Recordset : Dim rs2 As Recordset
        Dim SqlIndex As Long : Dim LongI As Long : Dim SqlEp As Long
        Dim str11 As String : Dim ccdt1 As Date : Dim ccdt2 As Date
        Dim SqlStr As String : Dim SqlRestrict As String : Dim SqlPlainCondt As String
        Dim MKList As String : Dim PKList As String : Dim CKList As String
        Dim FieldsList As String : Dim FieldsList1 As String : Dim displayClause As String
        Dim rptPath As String : Dim Legend(0 To 2) As String : Dim Legendcolor(0 To 2) As Long
        Dim ReportCriteria As String : Dim fromtag As String : Dim totag As String : Dim menupath As String
        Dim PartyCs As Boolean : Dim Partytoexclude As Boolean : Dim PartyNameCs As String
        Dim PartyType As Boolean : Dim PartyTypeCs As String
        Dim PartyPartyDistrictCs As String
        Dim PartyPartyMktCs As String
        Dim PartyAddress As Boolean : Dim PartyAddressCs As String
        Dim ProductCs As String
        Dim BrandCs As String
        Dim ProductNameCs As String
        Dim ProductOrderCs As String
        Dim PriceCodeCs As String
        Dim stdate As String : Dim enddate As String
        Dim FileNoCs As String
        Dim ChallanNoCs As String
        Dim BatchCodeCs As String
        Dim InvoiceCodeCs As String
        Dim ReportHeadLine As String
        Dim NoOfLinesInHead As Integer
        Dim tbl As Integer
        Dim lastleft As Single, lastrow As Single
        Dim RefreshSql As String
        Dim BookingModeCs As String
        Dim SelectedDistrictList As String

        cn = New Connection
        cn.Open(constring)
        ' State 1 is the ADO open state, so a connection that failed to open ends the run before
        ' any form is touched.
        If cn.State <> 1 Then Exit Function

        ' Empties the target form's grid, label and caption so a cancelled run leaves no stale
        ' report showing.
        myform.MSHFlexGrid1.Rows = 0 : myform.MSHFlexGrid1.Cols = 0
        myform.Label3.Text = "" : myform.Text = ""

        ' cdt1 and cdt2 are not declared in this function; they start from the caller's dates and
        ' may be replaced below.
        cdt1 = cddt1 : cdt2 = cddt2
        Dim newFromDate As Date
        ' When UseReportDateUniv is False, missing dates fall back to the company's year and the
        ' date dialog is always shown.
        If UseReportDateUniv = False Then

            Dim cmpny As Recordset

            cmpny = New Recordset
            Dim LeftYear As String
            Dim RightYear As String
            Dim ExtractYear As Integer

            SqlStr = "SELECT yearfrom, yearto,prefix From company"
            If cmpny.State = 1 Then cmpny.Close()
            cmpny.Open(SqlStr, cn, CursorTypeEnum.adOpenStatic)
            If cmpny.State <> 1 Then cn.Close() : Exit Function


            ErrorIntTr = 0
            ' A date that is not a date, or that equals a bare midnight, counts as not given. Both
            ' bounds are then taken from company.yearfrom and yearto, and LotNoSuffixRequired is
            ' taken from the prefix column.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                LotNoSuffixRequired = cmpny!prefix
                cdt1 = cmpny!yearfrom
                cdt1.AddDays(-1)
                cdt2 = cmpny!yearto
                cdt1.AddDays(+1)
                newFromDate = cmpny!yearfrom
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            cmpny.Close()

            ' A dialog result of 5 closes the connection and ends the run with nothing returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function

        Else 'ITS A DAY WISE REPORT

            ' On the day-wise branch the dialog opens only when a date is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If

        End If

        ' The MM/dd/yyyy text goes between # signs in the Jet SQL below and is also passed on to
        ' the report.
        str11 = Format(cdt1, "MM/dd/yyyy")
        enddate = Format(cdt2, "MM/dd/yyyy")

        ccdt1 = cdt1 : ccdt2 = cdt2


        ' LEFT JOINs keep sales whose party or district has no match, so such sales can add a row
        ' with a blank district.
        SqlStr = "SELECT DISTINCT DISTRICT.DISTRICTNAME, DISTRICT.DISTRICTNO " _
&   "FROM (sale LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT " _
&   "WHERE SALE.INVDATE between # " & str11 & "# and # " & enddate & "# " _
&   "ORDER BY DISTRICTNAME"

        Dim widths As String = "3000,1500"
        Dim alignment As String = "1,1"
        Dim colheads As String = "DISTRICT NAME, NO"
        Dim reporthead As String = "BATCH WISE DETAIL"
        Dim selectionstype As String = "SELECT TYPE"
        Dim cwidth As String = "3000"
        Dim IsItAll As String = "1"
        ' Shows the selection form. Its first grid holds the district rows and its second grid
        ' holds the batch-wise option.
        Call Sk_LoadCusparty(SqlStr, 0, colheads, widths, alignment, 1, cn, 0, "", "", reporthead, 1, selectionstype, cwidth, IsItAll, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select District Wise / Batch Wise Report", "", "", False)
        ' A ticked reject box means the user cancelled the run.
        If Sk_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If

        ' One row means only the header row, so no district had sales in the range.
        If Sk_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Function

        Dim cnt As Integer = 0
        Dim gridstart As Integer = 0
        Dim gridend As Integer = 0

        Dim SelectedDistrictAll As Integer = 0

        'For Selecting All District
        'Begin ********

        If Sk_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Function

        ' Column 1 holds the tick (1 when selected) and column 3 holds the district number. For
        ' example, ticks on districts 4 and 9 give "4,9" with cnt = 2.
        For i = 1 To Sk_FrmCusparty.MSHFlexGrid1.Rows - 1
            If (Sk_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1) Then
                If SelectedDistrictList = "" Then
                    SelectedDistrictList = Sk_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    SelectedDistrictList = SelectedDistrictList & "," & Sk_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                cnt = cnt + 1
                SelectedDistrictAll = SelectedDistrictAll + 1
            End If
        Next
        ' When nothing is ticked, every listed district is used, and cnt then counts all rows.
        If SelectedDistrictAll = 0 Then
            For i = 1 To Sk_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SelectedDistrictList = "" Then
                    SelectedDistrictList = Sk_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    SelectedDistrictList = SelectedDistrictList & "," & Sk_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                cnt = cnt + 1
            Next
        End If

        Dim chkall As Integer
        ' chkall is the tick of the second grid's one row, BATCH WISE DETAIL.
        If Sk_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            chkall = 1
        Else
            chkall = 0
        End If
        ' Stops here if no district number was gathered.
        If SelectedDistrictList = "" Then cn.Close() : Exit Function

        ''end***********

        cn.Close()

        ' Slots 0 to 8 store the title, form, connection string, formatted dates, raw dates,
        ' district list and count, which are enough to describe this run again.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Product Wise Ledger By Invoice For HQtr" & "|PMS|" & mdlZone1
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = str11
        DispRecord(DispStack, 4) = enddate
        DispRecord(DispStack, 5) = Format(cdt1)
        DispRecord(DispStack, 6) = Format(cdt2)
        DispRecord(DispStack, 7) = SelectedDistrictList
        DispRecord(DispStack, 8) = cnt

        ' chkall passes on the batch-wise choice, and SelectedDistrictList passes on the
        ' comma-separated district numbers.
        ProductLedgerByInvoiceHead(myform, constring, str11, enddate, cdt1, cdt2, SelectedDistrictList, chkall, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' retval11 is not declared here; it is rebuilt on each successful run.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ProductLedgerByInvoiceHead_MAIN = retval11
        Exit Function

    End Function


End Class
