Option Strict Off
Option Explicit On

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' MSR wise target achievement: one row per MSR named in P_TMsr ('A','B'), filled through
    ''' Sk_FillGridForSaleVsTarget (or its _210318 form for that grid type) from the period figures
    ''' and the figures from the start of the financial year to cdt2. Opening inventory is the stock
    ''' counted from P_OpDt1 to P_OpDt2, the month before cdt1; closing inventory the stock counted
    ''' from P_CurDt1, the first of cdt2's month, to cdt2. P_Rt1 1 shows amounts in place of
    ''' quantities, P_CRt 1 uses the closing inventory for the cumulative secondary, P_MRt 2 to 7
    ''' values the amounts at that product rate, P_ARt / P_HRt print the MSR's ASM / HQtr and
    ''' P_MSRTOMSRCONV 1 moves the sales and credits converted between MSRs.
    ''' </summary>
    Public Sub SK_MSRWiseSalevsTarget_100210(ByVal Form11 As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, _
                   ByVal P_TLblno As Object, ByVal P_OpDt1 As Object, ByVal P_OpDt2 As Object, ByVal P_CurDt1 As Object, ByVal P_Rtype As Object, ByVal P_CategoryWise As Object, _
                   ByVal P_Rt1 As Object, ByVal P_Round As Object, ByVal P_ARt As Object, ByVal P_HRt As Object, ByVal P_GrpPer As Object, ByVal P_CRt As Object, _
                   ByVal P_MSRTOMSRCONV As Object, ByVal P_MonthSec As Object, ByVal P_MRt As Object, ByVal P_ActRate As Object, ByVal P_TMsr As Object, ByVal P_CountLevel As Object, _
                   ByVal LoginOperator As String)
        On Error Resume Next
        Dim objError As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim heads() As String = {"M.S.R NAME", "TGT(Q)", "TGT(A)", "PRY(Q)", "PRY(A)", "SEC(Q)", "SEC(A)", "CREDIT(Q)", "CREDIT(A)", "NET PRY(Q)", "NET PRY(A)", "PRY ACH%", _
                                 "NET SEC(Q)", "NET SEC(A)", "SEC ACH%", "CL INV", "CL INV%", "CUM TGT(Q)", "CUM TGT(A)", "CUM NET PRY(Q)", "CUM NET PRY(A)", "CUM PRY ACH%", _
                                 "CUM NET SEC(Q)", "CUM NET SEC(A)", "CUM SEC ACH%", "CREDIT%", "CUM CREDIT%"}
        Dim rsMsr As ADODB.Recordset, rsYear As New ADODB.Recordset
        Dim prm As New List(Of Object), prodValues As New List(Of Object)
        Dim prodCond As String, rateField As String
        Dim yearFrom As Date, msrno As Object, IRow As Integer, c As Integer
        Dim tgt(), pry(), cdt(), opInv(), curInv(), ctgt(), cpry(), ccdt(), copInv(), conv(), cconv() As Double

        Form11.Label3.Font = New System.Drawing.Font(Form11.Label3.Font.Name.ToString, Form11.Label3.Font.Size, Drawing.FontStyle.Bold)
        Form11.Text = "|| MSR Wise Target Achievement Report ||"
        Form11.Label3.Text = "MSR Wise Target Achievement Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Form11.MSHFlexGrid1.Clear()
        Form11.MSHFlexGrid1.Rows = 1
        Form11.MSHFlexGrid1.set_Cols(27)
        For c = 0 To 26
            Form11.MSHFlexGrid1.set_TextMatrix(0, c, heads(c))
            Form11.MSHFlexGrid1.set_ColWidth(c, IIf(c = 0, 3000, 1300))
            Form11.MSHFlexGrid1.set_ColAlignment(c, IIf(c = 0, 1, 7))
            Form11.MSHFlexGrid1.set_ColAlignmentFixed(c, IIf(c = 0, 1, 7))
        Next

        ' The cumulative figures run from the start of the financial year; its opening stock is the
        ' stock counted in the month before.
        rsYear.Open("SELECT yearfrom From company", cn, ADODB.CursorTypeEnum.adOpenStatic)
        yearFrom = CDate(rsYear.Fields("yearfrom").Value)
        rsYear.Close()
        prodCond = SK_ProdCondition(P_TLblno, "", prodValues)
        rateField = SK_RateField(P_MRt)
        Dim opDt1 As Date = AsmParseQueryDate(P_OpDt1), opDt2 As Date = AsmParseQueryDate(P_OpDt2), curDt1 As Date = AsmParseQueryDate(P_CurDt1)

        rsMsr = AsmOpenStaticRecordset(cn, "Select Msrname, Msrno From Msr Where Msrname In (" & SK_QuotedListPlaceholders(P_TMsr, prm) & ") Order By Msrname", prm)
        Do While Not rsMsr.EOF
            msrno = rsMsr.Fields("Msrno").Value
            tgt = SK_QtyAmt(cn, "Target", "Msr", msrno, cdt1, cdt2, P_Rtype, prodCond, prodValues, rateField)
            pry = SK_QtyAmt(cn, "Primary", "Msr", msrno, cdt1, cdt2, P_Rtype, prodCond, prodValues, rateField)
            cdt = SK_QtyAmt(cn, "Credit", "Msr", msrno, cdt1, cdt2, P_Rtype, prodCond, prodValues, rateField)
            opInv = SK_QtyAmt(cn, "Inventory", "Msr", msrno, opDt1, opDt2, P_Rtype, prodCond, prodValues, rateField)
            curInv = SK_QtyAmt(cn, "Inventory", "Msr", msrno, curDt1, cdt2, P_Rtype, prodCond, prodValues, rateField)
            ctgt = SK_QtyAmt(cn, "Target", "Msr", msrno, yearFrom, cdt2, P_Rtype, prodCond, prodValues, rateField)
            cpry = SK_QtyAmt(cn, "Primary", "Msr", msrno, yearFrom, cdt2, P_Rtype, prodCond, prodValues, rateField)
            ccdt = SK_QtyAmt(cn, "Credit", "Msr", msrno, yearFrom, cdt2, P_Rtype, prodCond, prodValues, rateField)
            copInv = SK_QtyAmt(cn, "Inventory", "Msr", msrno, DateAdd("m", -1, yearFrom), yearFrom.AddDays(-1), P_Rtype, prodCond, prodValues, rateField)
            ' Sales and credits converted between MSRs move amounts only.
            If Val(P_MSRTOMSRCONV & "") = 1 Then
                conv = SK_MsrConversion(cn, msrno, cdt1, cdt2)
                cconv = SK_MsrConversion(cn, msrno, yearFrom, cdt2)
                For c = 1 To 2
                    pry(c) = pry(c) + conv(0)
                    cdt(c) = cdt(c) + conv(1)
                    cpry(c) = cpry(c) + cconv(0)
                    ccdt(c) = ccdt(c) + cconv(1)
                Next
            End If

            IRow = Form11.MSHFlexGrid1.Rows
            Form11.MSHFlexGrid1.Rows = IRow + 1
            Form11.MSHFlexGrid1.set_TextMatrix(IRow, 0, rsMsr.Fields("Msrname").Value)
            If TypeOf Form11.MSHFlexGrid1 Is AxMSHierarchicalFlexGridLib.AxMSHFlexGrid Then
                Sk_FillGridForSaleVsTarget(Form11.MSHFlexGrid1, IRow, tgt(0), tgt(1), pry(0), pry(1), cdt(0), cdt(1), opInv(0), opInv(1), curInv(0), curInv(1), _
                                           ctgt(0), ctgt(1), cpry(0), cpry(1), ccdt(0), ccdt(1), copInv(0), copInv(1), curInv(0), curInv(1), _
                                           P_Rt1, P_CRt, pry(2), cdt(2), cpry(2), ccdt(2), P_MRt, opInv(2), curInv(2), copInv(2), curInv(2))
            Else
                Sk_FillGridForSaleVsTarget_210318(Form11.MSHFlexGrid1, IRow, tgt(0), tgt(1), pry(0), pry(1), cdt(0), cdt(1), opInv(0), opInv(1), curInv(0), curInv(1), _
                                                  ctgt(0), ctgt(1), cpry(0), cpry(1), ccdt(0), ccdt(1), copInv(0), copInv(1), curInv(0), curInv(1), _
                                                  P_Rt1, P_CRt, pry(2), cdt(2), cpry(2), ccdt(2), P_MRt, opInv(2), curInv(2), copInv(2), curInv(2))
            End If
            SK_MsrInfoRows(Form11.MSHFlexGrid1, cn, msrno, P_ARt, P_HRt)
            rsMsr.MoveNext()
        Loop
        rsMsr.Close()

        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
        Form11.MSHFlexGrid1.FixedRows = 1
        Form11.MSHFlexGrid1.Row = 1
        Form11.MSHFlexGrid1.Col = 0
        Form11.Show()
        WriteUserlog(Form11.Text, Mid(Form11.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()
        GC.Collect()
    End Sub

End Class
