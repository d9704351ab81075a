' Lets the user pick a date range and a set of parties, then hands them to the sample report
' routine. The method opens the connection and sets the shared dates cdt1 and cdt2, from the
' company year or from its arguments. It then asks for dates through Sk_CallDateDialog and lists
' the parties with accounttype 30 in SK_FrmCusparty for selection. The chosen codes are pushed
' onto DispRecord at the next DispStack level, and the method then calls K_Disp_ReportSAMPLEB.
Imports PmsMGTReportNet4.SK_ModGlobal
Imports PmsMGTReportNet4.Sk_ModCusparty

Partial Public Class PmsMGTReportNet4
    Public Sub K_Disp_ReportSAMPLEB_mAIN_G270218(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByRef DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and execution carries on with the next one.
        On Error Resume Next

        Dim cn As New ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim qstr, Fromdate, ToDate
        Dim ocheck As Object
        Dim Item As Object
        Dim ItemName As Object

        Dim ColWidth As Object
        Dim ColAlign As Object
        Dim ColS As Object
        Dim mAllParty, mAllState, mKK, mKK1, mK1

        ADOStrcnn = constring

        cn.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            qstr = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(qstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date equal to "12:00:00 AM" is treated like a missing date, so the company's
            ' yearfrom and yearto fill the range.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(+1)
                Dim MinDate As Date = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rs.Close()
            ' A dialog result of 5 ends the method before any party list is shown, closing the
            ' connection first.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Sub
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Sub
            End If
        End If
        ' Both dates are formatted month first for the query text, so 5 March 2024 becomes
        ' "03/05/2024".
        Fromdate = Format(cdt1, "MM/dd/yyyy")
        ToDate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        qstr = "select distinct(party.pname),party.pcode from party where accounttype=30"
        Item = "SELECT PARTY NAME, NO"
        ItemName = "1,1"
        ColWidth = "3000,2000"

        Call Sk_LoadCusparty(qstr, False, Item, ColWidth,
                                    ItemName, 1, cn, 0, "", "", "", 0, "", "", "", 0,
                                    Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0,
                                    Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range")
        ' A checked reject box on the selection form cancels the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Sub
        End If


        mKK = 0
        ' A grid with only its header row offers no parties to choose from.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Sub

        ' Rows whose column 1 reads 1 are the ticked ones, and their column 3 values are joined
        ' with commas. For example, ticking rows 1 and 3 holding A and C gives "A,C".
        For mKK1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mKK1, 1) = 1 Then
                If mAllParty = "" Then
                    mAllParty = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mKK1, 3)
                Else
                    mAllParty = mAllParty & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mKK1, 3)
                End If
                mK1 = mK1 + 1
                mKK = mKK + 1
            End If
        Next
        ' When nothing is ticked, every row's column 3 value is taken instead.
        If mKK = 0 Then
            For mKK1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If mAllParty = "" Then
                    mAllParty = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mKK1, 3)
                Else
                    mAllParty = mAllParty & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mKK1, 3)
                End If
                mK1 = mK1 + 1
            Next
        End If


        If mAllParty = "" Then cn.Close() : Exit Sub
        cn.Close()


        'Now if it gets some data then call the main function for the report
        DispStack = DispStack + 1
        ' Slots 0 to 7 of the new stack level hold the report title and the values passed on in
        ' the call below.
        DispRecord(DispStack, 0) = "SALE VS SAMPLE REPORT STATE WISE"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(Fromdate)
        DispRecord(DispStack, 4) = CStr(ToDate)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(mAllParty)

        Call K_Disp_ReportSAMPLEB(myform, constring, Fromdate, ToDate, cdt1, cdt2, mAllParty, LoginOperator, RptMenuPath, RptLegend, 0)
        Exit Sub

reportGGG:
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next
    End Sub
End Class
