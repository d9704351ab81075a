Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Compatibility
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Math
Partial Public Class PmsMGTReportNet4


    ''' <summary>
    ''' Fills a four-column grid (No., Name, Quantity, Amount) with one row for each MSR and product
    ''' over the whole range. Each row is scaled by the msrper of the share dated in the invoice's
    ''' month, with per-MSR TOTAL rows and a closing G TOTAL row.
    ''' </summary>
    Public Sub MsrSaleReportNew(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        On Error Resume Next

        Dim i As Object
        Dim objError As New clsPmsErrorLog

        Dim Mycn As New ADODB.Connection
        Dim ProcessId As Integer
        ADOStrcnn = constring
        Mycn.Open(constring)

        Dim myRow As Integer
        Dim temp1 As String
        Dim temp2 As String
        Dim temp3 As String
        Dim temp4 As String
        Dim mstrfields(4) As String
        Dim mRec As Integer
        Dim P_TPRODs As String
        ' The comma list of msrno is placed as it stands inside the IN ( ) clause of each query.
        P_TPRODs = CType(P_TPROD, String)

        Dim chk1 As String
        Dim P2 As String
        Dim gqty As Double = 0
        Dim gqty1 As Double
        Dim mTotalAmt As Double
        Dim mrettotalamt As Double
        Dim tempcnt As Double
        Dim mTemp As Double

        ' Unlike the monthly report, the form is shown whatever letterformat is.
        Call myform.Show
        mstrfields(1) = "No."
        mstrfields(2) = "Name"
        mstrfields(3) = "Quantity"
        mstrfields(4) = "Amount"
        With myform.MSHFlexGrid1
            .Rows = 5
            .set_Cols(4)
            .FixedCols = 0
            For i = 1 To 4
                .set_TextMatrix(0, i - 1, mstrfields(i))
            Next
            .set_ColWidth(0, 1000)
            .set_ColWidth(1, 3000)
            .set_ColWidth(2, 1200)
            .set_ColWidth(3, 1500)

            ' 1 and 7 are the left-center and right-center settings that the monthly report names
            ' through AlignmentSettings.
            .set_ColAlignment(0, 1)
            .set_ColAlignment(1, 1)
            .set_ColAlignment(2, 7)
            .set_ColAlignment(3, 7)
        End With

        Dim RsReport As New ADODB.Recordset

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Product Wise Msr Wise Sale Report"
        myform.Label3.Text = "Product Wise Msr Wise Sale Report From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        ' qtype 3 joins the sale and transferout queries with UNION ALL. The partyshare month test
        ' is in WHERE, so a left-joined row with no share in that month is dropped. For example,
        ' msrper 25, quantity 8 and rate 10 give qty 2 and amt 20.
        If qtype = 3 Then
            P2 = "SELECT msr.msrname,product.pno1,product.pname,sum(partysharedetail.msrper*saledetail.quantity )/100 as qty1,sum(partysharedetail.msrper*saledetail.quantity *saledetail.rate)/100 as amt1 " & _
               "FROM ((((sale LEFT JOIN saledetail ON saledetail.invno = sale.invno) LEFT JOIN product ON saledetail.pno1 =product.pno1) LEFT JOIN PARTYSHAREDETAIL ON PARTYSHAREDETAIL.PARTYCODE=SALE.PCODE) LEFT JOIN PARTYSHARE ON PARTYSHARE.SNO=PARTYSHAREDETAIL.SNO)left join msr  on msr.msrno=PARTYSHAREDETAIL.msrno " & _
               "where SALE.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & _
                "# and  PARTYSHAREDETAIL.msrno in ( " & P_TPRODs & " ) and FORMAT(partyshare.sdate,'MMM yy')=format(SALE.INVDaTE,'MMM yy') " & _
                "group by msrname,product.pno1,product.pname union all " & _
               "SELECT msr.msrname,product.pno1,product.pname,sum(partysharedetail.msrper*transferoutdetail.quantity )/100 as qty,sum(partysharedetail.msrper*transferoutdetail.quantity *transferoutdetail.rate)/100 as amt " & _
               "FROM ((((transferout LEFT JOIN transferoutdetail ON transferoutdetail.invno = transferout.invno) LEFT JOIN product ON transferoutdetail.pno1 =product.pno1) LEFT JOIN PARTYSHAREDETAIL ON PARTYSHAREDETAIL.PARTYCODE=transferout.PCODE) LEFT JOIN PARTYSHARE ON PARTYSHARE.SNO=PARTYSHAREDETAIL.SNO)left join msr  on msr.msrno=PARTYSHAREDETAIL.msrno " & _
               "where transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & _
                "# and  PARTYSHAREDETAIL.msrno in ( " & P_TPRODs & " ) and FORMAT(partyshare.sdate,'MMM yy')=format(transferout.INVDaTE,'MMM yy') " & _
                "group by msrname,product.pno1,product.pname"

            ' The union takes its column names from the first branch (qty1, amt1). The outer query
            ' sums both branches into QTY and AMT, one row for each MSR and product, ordered by
            ' MSR then product name.
            P2 = "SELECT MSRNAME,PNO1,PNAME,SUM(QTY1) AS QTY, SUM(AMT1) AS AMT FROM (" & P2 & ") GROUP BY MSRNAME,PNO1,PNAME ORDER BY MSRNAME,PNAME"
        ElseIf qtype = 1 Then
            ' A single-table query already names its columns qty and amt, so it needs no outer
            ' sum.
            P2 = "SELECT msr.msrname,product.pno1,product.pname,sum(partysharedetail.msrper*saledetail.quantity )/100 as qty,sum(partysharedetail.msrper*saledetail.quantity *saledetail.rate)/100 as amt " & _
               "FROM ((((sale LEFT JOIN saledetail ON saledetail.invno = sale.invno) LEFT JOIN product ON saledetail.pno1 =product.pno1) LEFT JOIN PARTYSHAREDETAIL ON PARTYSHAREDETAIL.PARTYCODE=SALE.PCODE) LEFT JOIN PARTYSHARE ON PARTYSHARE.SNO=PARTYSHAREDETAIL.SNO)left join msr  on msr.msrno=PARTYSHAREDETAIL.msrno " & _
               "where SALE.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & _
                "# and  PARTYSHAREDETAIL.msrno in ( " & P_TPRODs & " ) and FORMAT(partyshare.sdate,'MMM yy')=format(SALE.INVDaTE,'MMM yy') " & _
                "group by msrname,product.pno1,product.pname order by msrname,product.pname"
        ElseIf qtype = 2 Then
            P2 = "SELECT msr.msrname,product.pno1,product.pname,sum(partysharedetail.msrper*transferoutdetail.quantity )/100 as qty,sum(partysharedetail.msrper*transferoutdetail.quantity *transferoutdetail.rate)/100 as amt " & _
               "FROM ((((transferout LEFT JOIN transferoutdetail ON transferoutdetail.invno = transferout.invno) LEFT JOIN product ON transferoutdetail.pno1 =product.pno1) LEFT JOIN PARTYSHAREDETAIL ON PARTYSHAREDETAIL.PARTYCODE=transferout.PCODE) LEFT JOIN PARTYSHARE ON PARTYSHARE.SNO=PARTYSHAREDETAIL.SNO)left join msr  on msr.msrno=PARTYSHAREDETAIL.msrno " & _
               "where transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & _
                "# and  PARTYSHAREDETAIL.msrno in ( " & P_TPRODs & " ) and FORMAT(partyshare.sdate,'MMM yy')=format(transferout.INVDaTE,'MMM yy') " & _
                "group by msrname,product.pno1,product.pname order by msrname,product.pname"
        End If

        ' Cursor type 3 is adOpenStatic, which supplies the AbsolutePosition read in the loop.
        RsReport.Open(P2, Mycn, 3)
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' myRow goes from 0 to 2, leaving row 1 blank. The first MSR name row is written at row 2.
        myRow = myRow + 2




        With RsReport

            Do While Not .EOF
                If letterformat = 0 Then
                    mRec = .AbsolutePosition
                    temp1 = mRec

                    temp2 = "Product Wise Msr Wise Sale Report From " & cdt1 & " To " & cdt2

                    ' The progress window opens on the first record. On later records
                    ' pmsProcessStatus is polled, and when it returns True the recordset and
                    ' connection close and the sub exits.
                    If Val(temp1) = 1 Then
                        ProcessId = pmsSetProcess("Please Wait !!! Preparing Report.....", temp2)
                    Else
                        If pmsProcessStatus(ProcessId) Then
                            RsReport.Close()
                            Mycn.Close()
                            Exit Sub
                        End If
                    End If
                    temp3 = "Gathering Information....."

                End If

                temp4 = .Fields("MSRNAME").Value

                ' On a change of MSR, a TOTAL row is written first, but only when the previous MSR
                ' had more than one product row. The new MSR's yellow name row follows it.
                If temp4 <> chk1 Then
                    If mTemp > 1 Then
                        With myform.MSHFlexGrid1
                            .set_TextMatrix(myRow, 1, "TOTAL" & mTemp)
                            .set_TextMatrix(myRow, 2, Format(gqty, "#########0.00"))
                            .set_TextMatrix(myRow, 3, Format(mTotalAmt, "#########0.00"))
                            .Rows = .Rows + 1
                        End With
                        myRow = myRow + 1
                    End If

                    ' Only the per-MSR sums are cleared. gqty1, mrettotalamt and tempcnt keep
                    ' running for the G TOTAL row.
                    mTotalAmt = 0
                    mTemp = 0
                    gqty = 0
                    myform.MSHFlexGrid1.Row = myRow
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(myRow, 1, .Fields("MSRNAME").Value)
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myRow = myRow + 1

                End If

                chk1 = .Fields("MSRNAME").Value
                ' The query groups to one record for each MSR and product, so each record fills
                ' exactly one row, with no adding into earlier cells.
                myform.MSHFlexGrid1.set_TextMatrix(myRow, 0, .Fields("pno1").Value)
                myform.MSHFlexGrid1.set_TextMatrix(myRow, 1, .Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(myRow, 2, .Fields("qty").Value)
                myform.MSHFlexGrid1.set_TextMatrix(myRow, 3, Format(.Fields("amt").Value, "##########0.00"))



                ' Each amount is added to both the MSR total and the grand total, and each record
                ' counts once in mTemp and tempcnt.
                gqty = gqty + .Fields("QTY").Value
                gqty1 = gqty1 + .Fields("QTY").Value
                mTotalAmt = mTotalAmt + .Fields("amt").Value
                mrettotalamt = mrettotalamt + .Fields("amt").Value
                mTemp = mTemp + 1
                tempcnt = tempcnt + 1

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                myRow = myRow + 1
                .MoveNext()

            Loop

            ' Writes the last MSR's TOTAL row. Two rows are added, so a blank row separates it
            ' from G TOTAL.
            If mTemp > 1 Then
                With myform.MSHFlexGrid1
                    .set_TextMatrix(myRow, 1, "TOTAL " & mTemp)
                    .set_TextMatrix(myRow, 2, Format(gqty, "#########0.00"))
                    .set_TextMatrix(myRow, 3, Format(mTotalAmt, "###########0.00"))
                    .Rows = .Rows + 2
                End With
                myRow = myRow + 2
            End If

            myform.MSHFlexGrid1.Row = myRow
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            ' tempcnt counts every product row written, and its count follows "G TOTAL" with no
            ' space.
            myform.MSHFlexGrid1.set_TextMatrix(myRow, 1, "G TOTAL" & tempcnt)
            myform.MSHFlexGrid1.set_TextMatrix(myRow, 2, Format(gqty1, "#########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(myRow, 3, Format(mrettotalamt, "#########0.00"))
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myRow = myRow + 1
        End With
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)


        pmsCloseProcess(ProcessId)
        ' State 0 means closed, so only objects still open are closed here.
        If RsReport.State <> 0 Then RsReport.Close()
        If Mycn.State <> 0 Then Mycn.Close()

    End Sub


End Class
