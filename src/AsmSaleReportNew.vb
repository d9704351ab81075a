' Builds a product-by-MSR quantity and amount grid on a caller-supplied form, covering the msr
' records whose asmno appears in a comma-separated list. For each of those MSRs, every party share
' dated in the period is walked. The sale and/or transfer-out detail lines of each such party in
' the same period are credited to that MSR in proportion to its share percentage. Running totals
' are kept per product, both per MSR and overall. The working arrays are indexed directly by pno1
' and by MSR position, so the product table is read first to size them. The grid then gets one row
' per existing product, a totals row, a quantity/amount column pair per MSR and a final overall
' pair; afterwards the form is shown and the run is logged.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports AxMSHierarchicalFlexGridLib
Imports System.Math
Imports ADODB
Imports System.Data.SqlClient


Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' myform is late-bound and must expose MSHFlexGrid1, Label3, Text and Show. p_Dt1 and p_Dt2
    ''' are not read in the body; cdt1 and cdt2 drive every date filter.
    ''' </summary>
    Public Sub AsmSaleReportNew(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal asmnn As Object, ByVal P_RTYPE As Object, ByVal loginoperator As String)
        ' From here on, any failing statement is skipped and execution continues with the next
        ' line, so a bad query or index does not stop the report.
        On Error Resume Next
        Dim erlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim Rs As ADODB.Recordset
        cn.Open(constring)
        Dim cqty As Double = 0
        Dim csale As Double = 0
        Dim RsPrd As New ADODB.Recordset
        Dim RsSale As New ADODB.Recordset
        Dim RsMSR As New ADODB.Recordset
        Dim RsMSRDet As New ADODB.Recordset
        Dim RsASM As New ADODB.Recordset

        Dim Rssale1 As New ADODB.Recordset
        Dim cWNo, msrno, r, pno As Integer
        Dim asmno As Object
        Dim aHdr() As Object
        Dim cnt As Object
        Dim crow As Object
        Dim cProdqty As Object
        Dim cProdsale As Object
        Dim cProdstaff As Object
        Dim pcodee, pname As Object
        Dim ccol As Object
        Dim cRow1 As Object
        Dim C_iD As Object
        Dim msrper As Object
        Dim cRowldgr As Object
        Dim cptyid As Double
        Dim C_Iqty As Double
        Dim C_Isale As Double
        Dim C_Istf As Double
        Dim criterias As Object
        Dim cTdate As Object
        Dim C_DOT As Object
        Dim C_QTY As Object
        Dim cGrade As Object
        Dim ccap As Object
        Dim cmdysy As Object
        Dim cwdysy As Object
        Dim cmccode As Object
        Dim ptycd As Object
        Dim csdate As Object
        Dim crdate As Object
        Dim rrdate As Object
        Dim company, address1, address2 As Object
        Dim ccIty, cdist, cArea1, cmntcols As Object
        Dim prddesc As Object
        Dim cDays As Long
        Dim Rsslub As New ADODB.Recordset
        Dim cDocTci, cPCode As Object
        Dim ccomcode As Object
        Dim cTyr As Object
        Dim Rs1 As ADODB.Recordset
        Dim stdqty As Double
        Dim cQ As Object
        Dim cstcode As Object


        Dim cRowtpp As Object
        Dim tppval As Single
        Dim ctoday As Date
        Dim cstdate As Object
        Dim cendate As Object


        RsPrd.Open("select * from product order by pno1", cn, ADODB.CursorTypeEnum.adOpenStatic)
        pcodee = RsPrd.RecordCount
        pcodee = 0
        ' The product rows are ordered by pno1, so the last row holds the highest product number.
        ' For example, products 1, 2 and 7 give pcodee = 7, which sizes the per-product arrays.
        If (RsPrd.RecordCount > 0) Then
            RsPrd.MoveLast()
            pcodee = RsPrd.Fields("pno1").Value
        End If

        Dim cmdMSR As New ADODB.Command
        ' One adDouble parameter is appended per comma-separated item, and the matching "?"
        ' placeholders are joined. For example, "3, 5" becomes "in(?,?)" with the values 3 and 5;
        ' a non-numeric item becomes 0 through Val.
        Dim asmParts() As String = Split(CStr(asmnn), ",")
        Dim asmMarks As String = ""
        cmdMSR.ActiveConnection = cn
        For Each asmPart As String In asmParts
            If asmMarks <> "" Then asmMarks = asmMarks & ","
            asmMarks = asmMarks & "?"
            cmdMSR.Parameters.Append(cmdMSR.CreateParameter(, ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, , Val(Trim(asmPart))))
        Next
        cmdMSR.CommandText = "select msr.* from msr where asmno In(" & asmMarks & ")"
        RsMSR.Open(cmdMSR, , ADODB.CursorTypeEnum.adOpenStatic)
        Dim sche As Integer
        sche = 0
        If RsMSR.RecordCount > 0 Then
            RsMSR.MoveFirst()
        End If
        ' sche is the number of matched MSRs, counted by walking the recordset; it sets the column
        ' count and the first dimension of aSale.
        While Not RsMSR.EOF
            sche = sche + 1
            RsMSR.MoveNext()
        End While
        ' These arrays are indexed by pno1, with 10 spare slots above the highest product number.
        ' aProdvaldis holds the overall quantity and aProdvaldis1 the overall amount per product.
        Dim aProdvaldis(pcodee + 10)
        Dim aProdvaldis1(pcodee + 10)
        ' The first index is the 1-based position of the MSR in RsMSR, the second is pno1, so
        ' aSale(2, 7) is product 7's quantity for the second MSR.
        Dim aSale(sche * 2 + 2, pcodee + 10)
        Dim aSaleamt(sche * 2 + 2, pcodee + 10)
        Dim C_I, C_J, C_Jj, C_JP As Integer

        For C_I = 1 To (sche * 2 + 2)
            C_Jj = pcodee + 10
            For C_J = 1 To C_Jj
                aSale(C_I, C_J) = 0
                aSaleamt(C_I, C_J) = 0
                aProdvaldis(C_J) = 0
                aProdvaldis1(C_J) = 0
            Next
        Next

        ReDim aHdr((sche * 2) + 4)

        ' With no products, the connection is closed and the form is never shown or logged.
        If RsPrd.RecordCount > 0 Then
            RsPrd.MoveFirst()
        Else
            cn.Close()
            Exit Sub
        End If
        cqty = 0
        ' The grid has a header row, one row per product and one totals row; its columns are 2
        ' fixed, 2 per MSR and 2 totals.
        myform.MSHFlexGrid1.Rows = RsPrd.RecordCount + 2
        myform.MSHFlexGrid1.set_Cols((sche * 2) + 4)
        myform.MSHFlexGrid1.FixedCols = 2
        C_I = 1
        aHdr(C_I) = "P. No."
        C_I = C_I + 1
        aHdr(C_I) = "P. Name"
        C_I = C_I + 1
        If RsMSR.RecordCount > 0 Then
            RsMSR.MoveFirst()
        End If
        While (Not RsMSR.EOF)

            aHdr(C_I) = RsMSR.Fields("msrname").Value
            C_I = C_I + 1
            aHdr(C_I) = "Amount"
            C_I = C_I + 1
            RsMSR.MoveNext()
        End While
        ' aHdr goes up to index sche*2+4, so headers fit every MSR.
        aHdr(C_I) = "T Quantity"
        C_I = C_I + 1
        aHdr(C_I) = "T Amount"

        ' aHdr is 1-based, so header C_I goes into grid column C_I - 1.
        For C_I = 1 To (sche * 2) + 4
            myform.MSHFlexGrid1.set_TextMatrix(0, C_I - 1, aHdr(C_I))
        Next
        For C_I = 2 To (sche * 2) + 4
            myform.MSHFlexGrid1.set_ColAlignment(C_I - 1, 7)
            myform.MSHFlexGrid1.set_ColWidth(C_I - 1, 1500)
        Next
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.Text = "Sale Report Of ASM By MSR"
        myform.Label3.Text = "Comparison Of Sale Report Of MSR , From " & Format((cdt1), "dd/MM/yyyy") & " To " & Format((cdt2), "dd/MM/yyyy")

        ' asmno here is only a counter matching the MSR's position in RsMSR. It must advance in
        ' step with the header loop so that data and headings line up.
        asmno = 1

        If RsMSR.RecordCount > 0 Then
            RsMSR.MoveFirst()
        End If
        While Not RsMSR.EOF
            msrno = RsMSR.Fields("msrno").Value

            If RsASM.State = 1 Then
                RsASM.Close()
            End If
            RsASM.Open("select * from msr where msrno=" & msrno, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' The share rows give, for each party linked to this MSR in the period, the percentage
            ' msrper of that party's business credited to the MSR.
            If Rsslub.State = 1 Then
                Rsslub.Close()
            End If
            ' cdt1 and cdt2 are formatted as month-day-year inside # delimiters.
            Rsslub.Open("select partysharedetail.* from partysharedetail where (sdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (msrno =" & LTrim(RTrim(Str(msrno))) & ")", cn, ADODB.CursorTypeEnum.adOpenStatic)

            If Rsslub.RecordCount > 0 Then
                Rsslub.MoveFirst()
            Else
            End If
            While Not Rsslub.EOF
                ptycd = Rsslub.Fields("partycode").Value
                ' P_RTYPE 1 sums sales, 2 transfers out and 3 both.
                If P_RTYPE = 1 Or P_RTYPE = 3 Then
                    If Rssale1.State = 1 Then
                        Rssale1.Close()
                    End If
                    ' Pulls every sale detail line from the party's invoices dated in the period;
                    ' the same date window is applied to both the share and the invoice.
                    Rssale1.Open("select saledetail.* from saledetail where invno in (select sale.invno from sale where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and pcode =" & LTrim(RTrim(Str(ptycd))) & "))", cn, ADODB.CursorTypeEnum.adOpenStatic)

                    If Rssale1.RecordCount > 0 Then
                        Rssale1.MoveFirst()
                    End If
                    While Not Rssale1.EOF
                        pno = Rssale1.Fields("pno1").Value
                        ' Each line is credited at msrper percent. For example, quantity 50 at
                        ' rate 20 with msrper 40 adds 20 to the quantity and 400 to the amount,
                        ' for this MSR and for the overall totals.
                        aSale(asmno, pno) = aSale(asmno, pno) + ((Rssale1.Fields("quantity").Value * Rsslub.Fields("msrper").Value) / 100)
                        aProdvaldis(pno) = aProdvaldis(pno) + ((Rssale1.Fields("quantity").Value * Rsslub.Fields("msrper").Value) / 100)
                        aSaleamt(asmno, pno) = aSaleamt(asmno, pno) + ((Rssale1.Fields("quantity").Value * Rssale1.Fields("rate").Value * Rsslub.Fields("msrper").Value) / 100)
                        aProdvaldis1(pno) = aProdvaldis1(pno) + ((Rssale1.Fields("quantity").Value * Rssale1.Fields("rate").Value * Rsslub.Fields("msrper").Value) / 100)
                        Rssale1.MoveNext()
                    End While
                End If
                If P_RTYPE = 2 Or P_RTYPE = 3 Then
                    If RsMSRDet.State = 1 Then
                        RsMSRDet.Close()
                    End If
                    ' Transfer-out lines are credited exactly like sale lines, into the same
                    ' arrays, so with P_RTYPE 3 both kinds are summed together.
                    RsMSRDet.Open("select transferoutdetail.* from transferoutdetail where invno in (select transferout.invno from transferout where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and pcode =" & LTrim(RTrim(Str(ptycd))) & "))", cn, ADODB.CursorTypeEnum.adOpenStatic)

                    If RsMSRDet.RecordCount > 0 Then
                        RsMSRDet.MoveFirst()
                    End If
                    While Not RsMSRDet.EOF
                        pno = RsMSRDet.Fields("pno1").Value
                        aSale(asmno, pno) = aSale(asmno, pno) + ((RsMSRDet.Fields("quantity").Value * Rsslub.Fields("msrper").Value) / 100)
                        aProdvaldis(pno) = aProdvaldis(pno) + ((RsMSRDet.Fields("quantity").Value * Rsslub.Fields("msrper").Value) / 100)
                        aSaleamt(asmno, pno) = aSaleamt(asmno, pno) + ((RsMSRDet.Fields("quantity").Value * RsMSRDet.Fields("rate").Value * Rsslub.Fields("msrper").Value) / 100)
                        aProdvaldis1(pno) = aProdvaldis1(pno) + ((RsMSRDet.Fields("quantity").Value * RsMSRDet.Fields("rate").Value * Rsslub.Fields("msrper").Value) / 100)
                        RsMSRDet.MoveNext()
                    End While
                End If
                Rsslub.MoveNext()
            End While
            asmno = asmno + 1
            RsMSR.MoveNext()
        End While

        ' Column pairs are filled in MSR order, starting at column 2 and moving right by two per
        ' MSR.
        asmno = 1
        cmntcols = 2
        While (asmno <= sche)
            r = 1
            cnt = 1
            While (r <= pcodee)
                If RsPrd.State = 1 Then
                    RsPrd.Close()
                End If
                ' Product numbers with no product row are skipped without using a grid row. As a
                ' result, cnt packs the existing products into consecutive rows in pno1 order.
                RsPrd.Open("select * from product where pno1 =" & r, cn, ADODB.CursorTypeEnum.adOpenStatic)
                If RsPrd.RecordCount > 0 Then
                    ' Product number and name are written only on the first pass, because the rows
                    ' are the same for every MSR.
                    If asmno = 1 Then
                        myform.MSHFlexGrid1.set_TextMatrix(cnt, 0, Str(RsPrd.Fields("pno1").Value))
                        myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, RsPrd.Fields("pname").Value)
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, cmntcols, aSale(asmno, r))
                    cqty = cqty + aSale(asmno, r)
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, cmntcols + 1, Format(aSaleamt(asmno, r), "########0.00"))
                    csale = csale + aSaleamt(asmno, r)
                    cnt = cnt + 1
                End If
                r = r + 1
            End While
            ' After the last product, cnt points to the final grid row, which receives this MSR's
            ' column totals. The sums are then reset for the next MSR.
            myform.MSHFlexGrid1.set_TextMatrix(cnt, cmntcols, cqty)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, cmntcols + 1, Format((csale), "########0.00"))
            cqty = 0
            csale = 0
            asmno = asmno + 1
            cmntcols = cmntcols + 2
        End While
        ' cmntcols now equals 2 + 2 * sche, the T Quantity column, so the overall per-product
        ' figures land in the last pair.
        r = 1
        cnt = 1
        cqty = 0
        csale = 0
        While (r <= pcodee)
            If RsPrd.State = 1 Then
                RsPrd.Close()
            End If
            RsPrd.Open("select * from product where pno1 =" & r, cn, ADODB.CursorTypeEnum.adOpenStatic)
            If RsPrd.RecordCount > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(cnt, cmntcols, aProdvaldis(r))
                cqty = cqty + aProdvaldis(r)
                myform.MSHFlexGrid1.set_TextMatrix(cnt, cmntcols + 1, Format((aProdvaldis1(r)), "########0.00"))
                csale = csale + aProdvaldis1(r)
                cnt = cnt + 1
            End If
            r = r + 1
        End While
        ' The bottom-right pair is the grand total across all MSRs and products.
        myform.MSHFlexGrid1.set_TextMatrix(cnt, cmntcols, cqty)
        myform.MSHFlexGrid1.set_TextMatrix(cnt, cmntcols + 1, Format((csale), "########0.00"))
        myform.Show()
        ' The log entry takes the form title and at most the first 200 characters of the period
        ' label.
        Call WriteUserlog(myform.Text, Mid((myform.Label3.Text), 1, 200), constring, loginoperator)
        cn.Close()
    End Sub
End Class
