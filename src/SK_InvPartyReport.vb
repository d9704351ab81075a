Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Party-wise inventory report: for each ticked party (P_PartyArr holds the party codes by
    ''' selection row) one block of product rows with the twelve monthly columns of
    ''' SK_InvHQRPartyReport, a party total and a grand total. With P_Pattern "Combined" the
    ''' products of all parties in P_Party are summed into one block. P_HQ holds the districts the
    ''' parties were chosen from.
    ''' </summary>
    Public Sub SK_InvPartyReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_HQ As Object, ByVal P_RTYPE As Object, ByVal P_Party As Object, ByVal P_Pattern As Object, ByVal P_PartyArr As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim myErrorLog As New clsPmsErrorLog
        Dim mcon As New ADODB.Connection
        mcon.Open(constring)
        Dim x As String
        Dim mnths As New List(Of Date)
        Dim BlankQtyArr() As Double
        Dim TotalArr1() As Double
        Dim rs As ADODB.Recordset
        Dim loopi As Integer
        Dim colindex1 As Integer
        Dim y2 As Integer
        Dim HtpStore As Integer
        Dim process_id As Integer

        x = "Party Wise Inventory Report"
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = x & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = x
        If letterformat = 0 Then
            myform.Show()
            process_id = pmsSetProcess("Please Wait !!! Preparing Report.....", myform.Label3.Text)
        End If

        SK_InvMonthCols(myform, "PARTY / PRODUCT", cdt1, cdt2, mnths)
        ReDim TotalArr1(myform.MSHFlexGrid1.get_Cols - 1)

        If P_Pattern = "Combined" Then
            HtpStore = SK_InvFillProducts(myform, mcon, P_RTYPE, "Party.Pcode", P_Party, mnths, TotalArr1)
        Else
            For loopi = LBound(P_PartyArr) To UBound(P_PartyArr)
                If CStr(P_PartyArr(loopi)) <> "" Then
                    If letterformat = 0 And HtpStore > 0 Then
                        If pmsProcessStatus(process_id, "") Then Exit Sub
                    End If
                    rs = AsmOpenStaticRecordset(mcon, "Select Party.Pname From Party Where Party.Pcode = ?", New List(Of Object)(New Object() {Val(P_PartyArr(loopi))}))
                    y2 = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = y2 + 1
                    myform.MSHFlexGrid1.set_TextMatrix(y2, 0, rs.Fields("Pname").Value)
                    myform.MSHFlexGrid1.Row = y2
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    rs.Close()

                    ReDim BlankQtyArr(myform.MSHFlexGrid1.get_Cols - 1)
                    If SK_InvFillProducts(myform, mcon, P_RTYPE, "Party.Pcode", P_PartyArr(loopi), mnths, BlankQtyArr) > 1 Then
                        SK_InvTotalRow(myform, "PARTY TOTAL : ", BlankQtyArr, False)
                    End If
                    For colindex1 = 1 To UBound(BlankQtyArr)
                        TotalArr1(colindex1) = TotalArr1(colindex1) + BlankQtyArr(colindex1)
                    Next colindex1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    HtpStore = HtpStore + 1
                End If
            Next loopi
        End If
        If HtpStore > 1 Then
            SK_InvTotalRow(myform, "GRAND TOTAL : ", TotalArr1, True)
        End If

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        mcon.Close()

        Call pmsCloseProcess(process_id)
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        GC.Collect()
    End Sub
End Class
