Option Strict Off
Option Explicit On

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' MSR wise target / sale analysis for the MSRs named in P_TMsr ('A','B') and the product groups
    ''' in P_TGroup: target, primary sale, credit, net sale, deficit / surplus and achievement, one
    ''' row per MSR, or with P_Monthly 1 one row per month under each MSR and an MSR total. P_Round 1
    ''' rounds the amounts, P_ARt / P_HRt print the MSR's ASM / HQtr, P_MSRTOMSRCONV 1 adds the sales
    ''' and credits converted to the MSR and takes off those converted away.
    ''' </summary>
    Public Sub Sk_MSRTgtSaleAnalysis_100210(ByVal Form11 As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, _
                   ByVal P_Monthly As Object, ByVal P_TLblno As Object, ByVal P_Round As Object, ByVal P_ARt As Object, ByVal P_HRt As Object, ByVal P_MSRTOMSRCONV As Object, _
                   ByVal P_TGroup As Object, ByVal P_TMsr As Object, ByVal P_Rtype As Object, ByVal P_LevelCnt As Object, ByVal LoginOperator As String)
        ' A statement that fails is skipped and the next one runs, so a failed query or grid call
        ' leaves its values at their defaults and the report still goes on.
        On Error Resume Next
        Dim clsobj As New clsPmsErrorLog
        Dim DbCon As New ADODB.Connection
        DbCon.Open(constring)
        Dim pMain As Object = Form11
        Dim rsMsr As ADODB.Recordset
        Dim prm As New List(Of Object), prodValues As New List(Of Object)
        Dim prodCond As String, msrno As Object
        Dim IRow As Integer, iCnt As Integer, iMsr As Integer, k As Integer
        Dim dtA As Date, dtB As Date
        Dim amt() As Double, conv() As Double
        ' TAmt holds the running total for one MSR and is reset for each MSR, while GAmt adds up
        ' every MSR. Only indices 0 to 2 of each amount array are summed.
        Dim TAmt(2) As Double, GAmt(2) As Double

        pMain.Label3.Font = New Font(pMain.Label3.Font.Name.ToString, pMain.Label3.Font.Size, FontStyle.Bold)
        pMain.Label3.Text = "MSR Wise Monthly Target/Sale Analysis From : " & Format(cdt1, "MMM yy") & " To " & Format(cdt2, "MMM yy")
        pMain.Text = "|| MSR Wise Monthly Target/Sale Analysis ||"
        SK_TgtSaleHeader(pMain.MSHFlexGrid1, "M.S.R / MONTH")
        ' The condition and its values in prodValues are built once here and passed together to
        ' every SK_TgtSaleAmounts call below.
        prodCond = SK_ProdCondition(P_TLblno, P_TGroup, prodValues)

        ' The MSR names are bound through placeholders filled into prm, and the rows come back in
        ' name order.
        rsMsr = AsmOpenStaticRecordset(DbCon, "Select Msrname, Msrno From Msr Where Msrname In (" & SK_QuotedListPlaceholders(P_TMsr, prm) & ") Order By Msrname", prm)
        Do While Not rsMsr.EOF
            msrno = rsMsr.Fields("Msrno").Value
            ' In monthly mode a yellow row with the MSR name comes first, with the info rows right
            ' under it. Otherwise the info rows follow the single data row.
            If Val(P_Monthly) = 1 Then
                IRow = pMain.MSHFlexGrid1.Rows
                pMain.MSHFlexGrid1.Rows = IRow + 1
                pMain.MSHFlexGrid1.set_TextMatrix(IRow, 0, rsMsr.Fields("Msrname").Value)
                pMain.MSHFlexGrid1.Row = IRow
                pMain.MSHFlexGrid1.Col = 0
                pMain.MSHFlexGrid1.CellBackColor = Color.Yellow
                SK_MsrInfoRows(pMain.MSHFlexGrid1, DbCon, msrno, P_ARt, P_HRt)
            End If
            TAmt = New Double(2) {}
            iCnt = 0
            dtA = cdt1
            ' Without the monthly breakup the whole period is a single step.
            Do While dtA <= cdt2
                dtB = cdt2
                ' Day 0 of the next month is the last day of this one. For example, a step
                ' starting on 15 Mar gives 31 Mar, and one in December rolls over to 31 Dec
                ' through month 13.
                If Val(P_Monthly) = 1 Then dtB = DateSerial(Year(dtA), Month(dtA) + 1, 0)
                ' This clips the last step to cdt2, so a range ending on 10 May gives a final step
                ' of 1 May to 10 May.
                If dtB > cdt2 Then dtB = cdt2
                amt = SK_TgtSaleAmounts(DbCon, "Msr", msrno, dtA, dtB, P_Rtype, prodCond, prodValues, "")
                If Val(P_MSRTOMSRCONV) = 1 Then
                    conv = SK_MsrConversion(DbCon, msrno, dtA, dtB)
                    amt(1) = amt(1) + conv(0)
                    amt(2) = amt(2) + conv(1)
                End If
                IRow = pMain.MSHFlexGrid1.Rows
                pMain.MSHFlexGrid1.Rows = IRow + 1
                ' Each row is labelled with its month in monthly mode and with the MSR name
                ' otherwise.
                SK_PutTgtSaleRow(pMain.MSHFlexGrid1, IRow, If(Val(P_Monthly) = 1, Format(dtA, "MMM yy"), rsMsr.Fields("Msrname").Value), amt, P_Round)
                For k = 0 To 2
                    TAmt(k) = TAmt(k) + amt(k)
                    GAmt(k) = GAmt(k) + amt(k)
                Next
                iCnt = iCnt + 1
                ' The next step starts the day after the last one ended, so after a part first
                ' month every later step begins on the 1st.
                dtA = dtB.AddDays(1)
            Loop
            ' A single month row already equals the total, so a total row is added only for two or
            ' more months.
            If Val(P_Monthly) = 1 And iCnt > 1 Then
                IRow = pMain.MSHFlexGrid1.Rows
                pMain.MSHFlexGrid1.Rows = IRow + 1
                SK_PutTgtSaleRow(pMain.MSHFlexGrid1, IRow, "MSR TOTAL", TAmt, P_Round)
            End If
            If Val(P_Monthly) <> 1 Then SK_MsrInfoRows(pMain.MSHFlexGrid1, DbCon, msrno, P_ARt, P_HRt)
            iMsr = iMsr + 1
            rsMsr.MoveNext()
        Loop
        rsMsr.Close()

        ' The grand total appears only with two or more MSRs. Adding one to Rows leaves a blank
        ' row before it. For example, with Rows at 10 the total goes in row 11 and row 10 stays
        ' empty.
        If iMsr > 1 Then
            IRow = pMain.MSHFlexGrid1.Rows + 1
            pMain.MSHFlexGrid1.Rows = IRow + 1
            SK_PutTgtSaleRow(pMain.MSHFlexGrid1, IRow, "G TOTAL : ", GAmt, P_Round)
        End If
        ' The trailing blank row means the grid always has a row below the fixed header.
        pMain.MSHFlexGrid1.Rows = pMain.MSHFlexGrid1.Rows + 1
        pMain.MSHFlexGrid1.FixedRows = 1
        pMain.MSHFlexGrid1.Row = 1
        pMain.MSHFlexGrid1.Col = 0
        pMain.Show()
        ' The log gets the window caption and the heading cut to its first 200 characters.
        WriteUserlog(pMain.Text(), Mid(pMain.Label3.Text(), 1, 200), constring, LoginOperator)
        DbCon.Close()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Adds a yellow "AS : " row with the MSR's ASM when P_ARt is set and a "HQtr :" row with the
    ''' HQtr of the MSR's parties when P_HRt is set.
    ''' </summary>
    Private Sub SK_MsrInfoRows(ByVal grid As Object, ByVal cn As ADODB.Connection, ByVal msrno As Object, ByVal P_ARt As Object, ByVal P_HRt As Object)
        ' flags, captions and sqls are matched by index: 0 is the ASM row and 1 is the HQtr row.
        ' All three arrays must keep the same order.
        Dim flags() As Object = {P_ARt, P_HRt}
        Dim captions() As String = {"AS : ", "HQtr :"}
        Dim sqls() As String = {"Select Asm.Asmname As Info From Msr Inner Join Asm On Msr.Asmno = Asm.Asmno Where Msr.Msrno = ?", _
                                "Select Last(District.Districtname) As Info From Party Inner Join District On Party.Partydistrict = District.Districtno Where Party.Msrno = ?"}
        Dim prm As New List(Of Object)
        Dim rs As ADODB.Recordset, IRow As Integer
        ' The MSR number, as a Double, is the only parameter and serves both queries.
        prm.Add(CDbl(msrno))
        For k As Integer = 0 To 1
            ' Appending "" turns an empty flag into text that Val reads as 0, so no row is added.
            If Val(flags(k) & "") > 0 Then
                rs = AsmOpenStaticRecordset(cn, sqls(k), prm)
                IRow = grid.Rows
                grid.Rows = IRow + 1
                ' When a query finds nothing, the row shows only its caption.
                grid.set_TextMatrix(IRow, 0, captions(k) & If(rs.EOF, "", rs.Fields("Info").Value & ""))
                grid.Row = IRow
                grid.Col = 0
                grid.CellBackColor = Color.Yellow
                rs.Close()
            End If
        Next
    End Sub

    ''' <summary>
    ''' {sale, credit} converted to the MSR between dt1 and dt2 less what was converted from it.
    ''' </summary>
    Private Function SK_MsrConversion(ByVal cn As ADODB.Connection, ByVal msrno As Object, ByVal dt1 As Date, ByVal dt2 As Date) As Double()
        ' fig(0) is sale and fig(1) is credit. The first pass adds with sign 1, and sign then
        ' becomes -1, so the Frommsrno pass subtracts. For example, 500 converted to the MSR and
        ' 200 converted away gives 300.
        Dim fig(1) As Double, sign As Integer = 1
        Dim rs As ADODB.Recordset
        For Each col As String In New String() {"Tomsrno", "Frommsrno"}
            Dim prm As New List(Of Object)
            prm.Add(CDbl(msrno))
            prm.Add(dt1)
            prm.Add(dt2)
            ' Only the column name is spliced in, from the fixed array, and Between includes both
            ' end dates.
            rs = AsmOpenStaticRecordset(cn, "Select Sum(SaleAmt) As Amount, Sum(CreditAmt) As Credit From MSRTOMSR Where " & col & " = ? And Sdate Between ? And ?", prm)
            ' Sum over no rows gives Null, so that side adds nothing.
            If Not IsDBNull(rs.Fields("Amount").Value) Then fig(0) = fig(0) + sign * CDbl(rs.Fields("Amount").Value)
            If Not IsDBNull(rs.Fields("Credit").Value) Then fig(1) = fig(1) + sign * CDbl(rs.Fields("Credit").Value)
            rs.Close()
            sign = -1
        Next
        Return fig
    End Function

End Class
