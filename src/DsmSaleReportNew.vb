Imports ADODB
Imports System.Data.OleDb

Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Builds a product-by-RSM grid for the RSMs whose dsmno is in the comma list rsmn. Every
    ''' product gets a quantity and amount pair per RSM, weighted by each party's msrper share, then
    ''' row totals, with a grand total row at the end.
    ''' </summary>
    Public Sub DsmSaleReportNew(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As DateTime, ByVal cdt2 As DateTime, ByVal rsmn As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing step is skipped and execution continues, so a failed step does not stop the
        ' report.
        On Error Resume Next

        Dim pmslog As New clsPmsErrorLog
        '================================================================================================================'
        'Create Connection
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        '================================================================================================================'

        Dim dbkd As New ADODB.Recordset
        Dim dbkd1 As New ADODB.Recordset
        Dim rsm1 As New ADODB.Recordset

        Dim cnt As Double
        Dim cnt1 As Double
        '================================================================================================================'
        Dim pmsprocesstext As String ' to hold value of Process Text
        Dim pmsprocessdesc As String
        Dim pmsprocesscbound As Long
        Dim pmsprocesscount As Integer
        Dim pmsprocesshandle As Integer
        Dim dbkdcolcnt As Integer
        Dim Q_qry As String
        '================================================================================================================='
        Dim dbkdcol1 As Integer
        Dim dbkdcol2 As Integer
        Dim mcol As Integer
        Dim gqty As Double
        Dim gamt As Double
        Dim Tamt As Double
        Dim Tqty As Double
        Dim MyGtotal As Double
        Dim Gpactoty As Double
        Dim headcols(30) As String
        Dim wrkstr1, wrkstr2 As String
        Dim GSum() As Double
        ' GSum is sized here while dbkdcol2 is still 0, and it is sized again once the RSMs are
        ' counted.
        ReDim GSum(dbkdcol2 * 2 + 4)
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()

        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "||Sale Report Of DSM By RSM||"
        myform.Label3.Text = "Comparison Of Sale Report Of RSM By DSM From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        cnt = 0
        cnt1 = 0

        ' rsmn goes into the SQL text as it stands, so it must be a comma list of dsm numbers.
        Q_qry = "select rsm.* from rsm where dsmno in (" & rsmn & ")"
        rsm1 = Nothing
        rsm1 = New ADODB.Recordset
        rsm1.Open(Q_qry, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        dbkdcol2 = 0
        If rsm1.RecordCount > 0 Then : rsm1.MoveFirst()
        End If
        ' The RSMs are counted by walking the recordset instead of reading RecordCount.
        Do While rsm1.EOF = False
            dbkdcol2 = dbkdcol2 + 1
            rsm1.MoveNext()
        Loop
        ' Index 0 is unused. Indexes 1 and 2 hold P NO and PRODUCT NAME, then come a name and AMT
        ' pair per RSM, then T QTY and T AMT, e.g. 3 RSMs give headers 1 to 10.
        ReDim GSum(dbkdcol2 * 2 + 4)
        ReDim headcols(dbkdcol2 * 2 + 4)

        dbkdcol1 = 1
        headcols(dbkdcol1) = "P NO"
        dbkdcol1 = dbkdcol1 + 1
        headcols(dbkdcol1) = "PRODUCT NAME"
        dbkdcol1 = dbkdcol1 + 1
        If rsm1.RecordCount > 0 Then : rsm1.MoveFirst()
        End If
        Do While rsm1.EOF = False
            headcols(dbkdcol1) = rsm1.Fields("rsmname").Value
            dbkdcol1 = dbkdcol1 + 1
            headcols(dbkdcol1) = "AMT"
            dbkdcol1 = dbkdcol1 + 1
            rsm1.MoveNext()
        Loop

        If Not IsNothing(rsm1) Then
            If rsm1.State = 1 Then rsm1.Close()
            rsm1 = Nothing
        End If

        headcols(dbkdcol1) = "T QTY"
        dbkdcol1 = dbkdcol1 + 1
        headcols(dbkdcol1) = "T AMT"
        myform.MSHFlexGrid1.Rows = 4
        myform.MSHFlexGrid1.set_Cols(dbkdcol2 * 2 + 4)
        myform.MSHFlexGrid1.fixedrows = 1
        ' headcols starts at 1 and the grid at 0, so header k goes to column k-1. The RSM count
        ' comes from dbkdcol2 until it is reset below.
        For dbkdcolcnt = 1 To dbkdcol2 * 2 + 4
            myform.MSHFlexGrid1.set_TextMatrix(0, dbkdcolcnt - 1, headcols(dbkdcolcnt))
            myform.MSHFlexGrid1.set_ColWidth(dbkdcolcnt - 1, 1500)
        Next
        myform.MSHFlexGrid1.set_ColWidth(1, 4000)
        ' In the grid's alignment settings 7 is right-centre and 1 is left-centre, and every
        ' column after the name is right-aligned.
        For dbkdcolcnt = 2 To dbkdcol2 * 2 + 3
            myform.MSHFlexGrid1.set_ColAlignment(dbkdcolcnt, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(dbkdcolcnt, 7)
        Next
        ' The counter is also raised in the body, so this visits every other column and ends at
        ' 2n+3 for n RSMs. Stepping back one then covers T QTY and T AMT.
        For dbkdcolcnt = 3 To dbkdcol2 * 2 + 2
            myform.MSHFlexGrid1.set_ColAlignmentFixed(dbkdcolcnt, 7)
            dbkdcolcnt = dbkdcolcnt + 1
        Next
        dbkdcolcnt = dbkdcolcnt - 1
        myform.MSHFlexGrid1.set_ColAlignmentFixed(dbkdcolcnt, 7)
        dbkdcolcnt = dbkdcolcnt + 1
        myform.MSHFlexGrid1.set_ColAlignmentFixed(dbkdcolcnt, 7)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        '=================================================================================================================='
        dbkdcol2 = 0

        Dim fistime As Double = 1


        Tamt = 2
        ' Every product gets a row, ordered by name, whether or not it has sales.
        Q_qry = "select pno1 ,pname from product order by pname"
        dbkd = Nothing
        dbkd = New ADODB.Recordset
        dbkd.Open(Q_qry, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If dbkd.RecordCount > 0 Then : dbkd.MoveFirst()
        End If
        dbkdcol1 = 1
        dbkdcolcnt = 0
        '================================================================================================================'
        cnt = dbkd.RecordCount
        Do While dbkd.EOF = False
            If letterformat = 0 Then
                pmsprocesshandle = dbkd.AbsolutePosition
                pmsprocesscbound = pmsprocesshandle
                pmsprocessdesc = "Sale Report Of DSM By RSM From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' The progress window opens on the first product. After that, a true status closes
                ' the recordset and connection and leaves with no totals and no user log entry.
                If Val(pmsprocesscbound) = 1 Then
                    pmsprocesscount = pmsSetProcess("Please Wait !!! Preparing Report.....", pmsprocessdesc)
                Else
                    If pmsProcessStatus(pmsprocesscount, "") = True Then
                        If dbkd.State = 1 Then dbkd.Close()
                        cn.Close()
                        Exit Sub
                    End If
                End If
                pmsprocesstext = "Gathering Information....."
            End If
            myform.MSHFlexGrid1.set_TextMatrix(dbkdcol1, 0, dbkd.Fields("pno1").Value)
            myform.MSHFlexGrid1.set_TextMatrix(dbkdcol1, 1, dbkd.Fields("pname").Value)

            MyGtotal = MyGtotal + 1
            dbkdcol2 = 2
            wrkstr1 = CStr(dbkd.Fields("pno1").Value)
            ' This steps two columns per pass, because the body bumps the counter too. Each pass
            ' reads the RSM name from the header and fills that column and the next.
            For dbkdcol2 = 2 To myform.MSHFlexGrid1.get_Cols() - 2
                ' Doubling single quotes keeps a name with an apostrophe a valid SQL literal.
                wrkstr2 = "'" & Replace(myform.MSHFlexGrid1.get_TextMatrix(0, dbkdcol2), "'", "''") & "'"
                ' Quantity and amount are scaled by the party's msrper percent, e.g. 10 units at
                ' rate 20 with a 40 share give 4 and 80. The joins climb partysharedetail, MSR,
                ' ASM and RSM, and the dates go in as # literals built from the text parameters.
                Q_qry = " SELECT SUM(saledetail.quantity*partysharedetail.msrper/100) as QTY, sum(saledetail.quantity*saledetail.rate*partysharedetail.msrper/100) as AMT "
                Q_qry = Q_qry & " FROM (((((SALE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO) LEFT JOIN partysharedetail ON partysharedetail.partycode=SALE.pcode) LEFT JOIN MSR ON partysharedetail.msrno=MSR.msrno) LEFT JOIN asm ON asm.asmno=MSR.asmno)LEFT JOIN rsm ON rsm.rsmno=asm.rsmno) LEFT JOIN dsm ON dsm.dsmno=rsm.dsmno WHERE rsm.rsmname IN (" & wrkstr2 & ") AND SALEDETAIL.pno1 IN (" & wrkstr1 & ") and sale.invdate  between # " & p_Dt1 & "# and # " & p_Dt2 & "# "

                dbkd1 = Nothing
                dbkd1 = New ADODB.Recordset
                dbkd1.Open(Q_qry, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If dbkd1.RecordCount > 0 Then : dbkd1.MoveFirst()
                End If
                ' A Null sum means there is no matching line and shows 0. Otherwise the value
                ' feeds the row total cnt1, the column total GSum and the grand total gqty.
                If IsDBNull(dbkd1.Fields("QTY").Value) = False Then
                    myform.MSHFlexGrid1.set_TextMatrix(dbkdcol1, dbkdcol2, Format(dbkd1.Fields("QTY").Value, "########0.00"))
                    cnt1 = cnt1 + dbkd1.Fields("QTY").Value
                    GSum(dbkdcol2) = GSum(dbkdcol2) + dbkd1.Fields("QTY").Value
                    gqty = gqty + dbkd1.Fields("QTY").Value
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(dbkdcol1, dbkdcol2, 0)
                End If
                dbkdcol2 = dbkdcol2 + 1
                If IsDBNull(dbkd1.Fields("AMT").Value) = False Then
                    myform.MSHFlexGrid1.set_TextMatrix(dbkdcol1, dbkdcol2, Format(dbkd1.Fields("AMT").Value, "########0.00"))
                    ' Tqty holds the row's amount total and gamt the grand amount.
                    Tqty = Tqty + dbkd1.Fields("AMT").Value
                    GSum(dbkdcol2) = GSum(dbkdcol2) + dbkd1.Fields("AMT").Value
                    gamt = gamt + dbkd1.Fields("AMT").Value
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(dbkdcol1, dbkdcol2, 0)
                End If
                If Not IsNothing(dbkd1) Then
                    If dbkd1.State = 1 Then dbkd1.Close()
                    dbkd1 = Nothing
                End If
            Next
            ' After the loop the counter is two past the T QTY column, e.g. 10 with 3 RSMs, so
            ' stepping back puts the row quantity in T QTY and the row amount in T AMT.
            dbkdcol2 = dbkdcol2 - 2
            myform.MSHFlexGrid1.set_TextMatrix(dbkdcol1, dbkdcol2, Format(cnt1, "########0.00"))
            dbkdcol2 = dbkdcol2 + 1
            myform.MSHFlexGrid1.set_TextMatrix(dbkdcol1, dbkdcol2, Format(Tqty, "########0.00"))
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            dbkdcol1 = dbkdcol1 + 1
            dbkd.MoveNext()
            ' The row totals restart for each product.
            cnt1 = 0
            Tqty = 0
        Loop
        If Not IsNothing(dbkd) Then
            If dbkd.State = 1 Then dbkd.Close()
            dbkd = Nothing
        End If
        ' This leaves one blank row and then writes the yellow grand total row, where MyGtotal is
        ' the product count.
        dbkdcol1 = dbkdcol1 + 1
        myform.MSHFlexGrid1.Row = dbkdcol1
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(dbkdcol1, 1, "G TOTAL :" & CStr(MyGtotal))
        ' Every column from 2 to T QTY gets its summed total. The counter then ends at the index
        ' of T AMT, so stepping back one overwrites T QTY with gqty before T AMT gets gamt.
        For dbkdcol2 = 2 To myform.MSHFlexGrid1.get_Cols() - 2
            myform.MSHFlexGrid1.Row = dbkdcol1
            myform.MSHFlexGrid1.Col = dbkdcol2
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(dbkdcol1, dbkdcol2, Format(GSum(dbkdcol2), "########0.00"))
        Next
        dbkdcol2 = dbkdcol2 - 1
        myform.MSHFlexGrid1.Row = dbkdcol1
        myform.MSHFlexGrid1.Col = dbkdcol2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(dbkdcol1, dbkdcol2, Format(gqty, "########0.00"))
        dbkdcol2 = dbkdcol2 + 1
        myform.MSHFlexGrid1.Row = dbkdcol1
        myform.MSHFlexGrid1.Col = dbkdcol2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(dbkdcol1, dbkdcol2, Format(gamt, "########0.00"))

        ' Closes the progress window.
        pmsCloseProcess(pmsprocesscount)

        ' Logs the title and up to 200 characters of the caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()

        dbkd = Nothing
        dbkd1 = Nothing
        rsm1 = Nothing

        GC.Collect()
    End Sub
End Class
