' Runs an interactive report flow: it settles a date range, lets the user pick parties from a
' selection grid, records the chosen settings on a display stack, then calls K_Disp_ReportSAMPLEB
' to produce the report. Dates pass through the shared fields Module1.cdt1 and Module1.cdt2, which
' are set before Sk_CallDateDialog runs. The party choice is read back from the grid on
' SK_FrmCusparty after Sk_LoadCusparty returns, and that form is closed only after the codes are
' collected. On success the method returns a ListDictionary with the stack index under "1" and the
' stack array under "2".
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Public Class PmsMGTReportNet4

    Function K_Disp_ReportSAMPLEB_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' With On Error Resume Next, a failed query, field read or grid access does not stop the
        ' method; execution goes on at the next statement.
        On Error Resume Next

        Dim obj As Object
        Dim i As Object

        Dim cmd1 As ADODB.Command
        Dim cmd2 As ADODB.Command
        Dim cmd31 As ADODB.Command
        Dim cmd3 As ADODB.Command

        Dim retval1 As Object
        Dim retval2 As Object
        Dim retval31 As Object
        Dim retval3 As Object

        Dim retstatus1 As Integer
        Dim retstatus2 As Integer
        Dim retstatus31 As Integer
        Dim retstatus3 As Integer

        Dim cnt1 As Integer
        Dim cnt2 As Integer
        Dim cnt31 As Integer
        Dim cnt3 As Integer

        Dim rs1 As ADODB.Recordset
        Dim rs2 As ADODB.Recordset
        Dim rs31 As ADODB.Recordset
        Dim rs3 As ADODB.Recordset

        Dim erromsg As String
        Dim err1 As clsPmsErrorLog
        err1 = New clsPmsErrorLog
        Dim mconn As ADODB.Connection
        mconn = New ADODB.Connection

        mconn.Open(constring)

        ' Empties the caller's grid of rows and columns before any report work starts.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        Dim yearcode As Integer

        ' Seeds the shared date fields with the caller's dates; the branch below may replace them.
        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2

        Dim dt1 As Date
        Dim dt2 As Date

        Dim FromDate As String
        Dim Todate As String

        Dim Heading As String
        Dim whichtype As Object

        Dim xcnt As Integer
        Dim ycnt As Integer

        Dim fcname As String
        Dim fccode As String

        Dim SHLstr As String
        Dim SNLstr As String
        Dim SDSstr As String

        Dim tyear As Date

        Dim NewRpt As Boolean
        Dim ShowFormH1 As System.Windows.Forms.Form
        Dim ShowFormN1 As System.Windows.Forms.Form
        Dim rptCrystl1 As Object

        ' When the universal report date is off, the company table's yearfrom and yearto supply a
        ' default range and the date dialog always opens; when it is on, the dialog opens only if
        ' a shared date is unset.
        If UseReportDateUniv = False Then
            rs1 = New ADODB.Recordset
            erromsg = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(erromsg, mconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A value showing only midnight, "12:00:00 AM", counts as unset, so an empty Date from
            ' the caller falls back to the company year.
            If IsDate(Module1.cdt1) = False Or Module1.cdt1 = "12:00:00 AM" Or IsDate(Module1.cdt2) = False Or Module1.cdt2 = "12:00:00 AM" Then
                Module1.cdt1 = rs1.Fields("yearfrom").Value
                Module1.cdt1.AddDays(-1)
                Module1.cdt2 = rs1.Fields("yearto").Value
                Module1.cdt1.AddDays(1)

                tyear = rs1.Fields("yearfrom").Value
                Module1.cdt1.AddDays(-1)
            Else
                Module1.cdt1 = cddt1
                Module1.cdt2 = cddt2
            End If
            rs1.Close()

            ' A dialog result of 5 ends the method after closing the connection, so no report runs
            ' and Nothing is returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                mconn.Close()
                Exit Function
            End If
        Else
            If IsDate(Module1.cdt1) = False Or Module1.cdt1 = "12:00:00 AM" Or IsDate(Module1.cdt2) = False Or Module1.cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    mconn.Close()
                    Exit Function
                End If
            End If

        End If

        ' The format puts the month first, so day 5 of month 3 becomes "03/05" followed by the
        ' four-digit year.
        FromDate = Format(Module1.cdt1, "MM/dd/yyyy")
        Todate = Format(Module1.cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        Heading = "Party selection"

        ' Only parties with accounttype 30 are offered, and distinct removes repeated name and
        ' code pairs.
        erromsg = "select distinct(party.pname),party.pcode from party where accounttype=30"
        Dim FldName As String
        Dim FldWidth As String
        Dim MatchStrLen As String
        FldName = "SELECT PARTY NAME, NO"
        MatchStrLen = "1,1"
        FldWidth = "3000,2000"

        ' On return, SK_FrmCusparty.MSHFlexGrid1 holds the listed parties; the loops below read
        ' column 1 as the tick flag and column 3 as the party code.
        Call Sk_ModCusparty.Sk_LoadCusparty(erromsg, 0, FldName, FldWidth, MatchStrLen, 1, mconn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Heading, "", "", False)

        Dim pccnt As Integer
        Dim pcnm As Integer
        Dim pcstr As String

        pccnt = 0

        ' One row means only the header is present, so the query found no parties.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            'No records selected
            mconn.Close()
            Exit Function
        End If

        ' Joins the codes of ticked rows with commas; for example, ticked codes 12 and 40 give
        ' "12,40".
        For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                If pcstr = "" Then
                    pcstr = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    pcstr = pcstr & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                pcnm = pcnm + 1
                pccnt = pccnt + 1
            End If
        Next i

        ' When no row is ticked, every listed party is included.
        If pccnt = 0 Then
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If pcstr = "" Then
                    pcstr = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    pcstr = pcstr & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                pcnm = pcnm + 1
            Next i
        End If

        ' The list can still be empty here if every listed row had a blank code.
        If pcstr = "" Then
            'No Party selected
            mconn.Close()
            Exit Function
        End If

        Sk_ModCusparty.SK_FrmCusparty.Close()

        ' The report call below receives only constring, not this connection.
        mconn.Close()

        ' The new stack row keeps a title string in slot 0 and, in slots 1 to 7, the form,
        ' connection string, formatted dates, raw dates and party list.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SALE VS SAMPLE REPORT STATE WISE|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = FromDate
        DispRecord(DispStack, 4) = Todate
        DispRecord(DispStack, 5) = CStr(Module1.cdt1)
        DispRecord(DispStack, 6) = CStr(Module1.cdt2)
        DispRecord(DispStack, 7) = pcstr

        K_Disp_ReportSAMPLEB(myform, constring, FromDate, Todate, Module1.cdt1, Module1.cdt2, pcstr, LoginOperator, RptMenuPath, RptLegend, 0)

        ' DispStack is passed by value, so the raised index reaches the caller only through key
        ' "1"; key "2" carries the array whose row was filled above.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return (retval11)

    End Function

End Class
