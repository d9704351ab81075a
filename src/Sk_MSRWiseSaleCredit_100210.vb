Option Strict Off
Option Explicit On

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds a month-by-month sale versus credit report, one block per msr, into the form's
    ''' MSHFlexGrid1. It does this with one SQL union over sale, Transferout and Credit rows, plus
    ''' MSRTOMSR transfer rows when P_MSRTOMSRCONV is 1, sorted so that each msr, category and month
    ''' arrives as a contiguous run. A single loop then walks those rows and handles each change of
    ''' value as a group break. It keeps running sums at month, category, msr and report level and
    ''' writes them as subtotal rows when a group closes. Last, it titles and shows the form and
    ''' writes a user-log entry.
    ''' </summary>
    Public Sub Sk_MSRWiseSaleCredit_100210(ByVal myform As Object, ByVal constring As String, ByVal P_TMonth As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_TLblno As Object, ByVal P_TMsrno As Object, ByVal P_Rtype As Integer, ByVal P_Rt As Integer, ByVal P_ARt As Object, ByVal P_HRt As Object, ByVal P_MSRTOMSRCONV As Integer, ByVal LoginOperator As String)


        ' Any statement that fails is skipped, and execution goes on with the next statement. A
        ' query that cannot be opened or a field that cannot be read therefore leaves its
        ' variables at their earlier or default values, and the report still runs.
        On Error Resume Next
        Dim pErrMsg As String, pFound As Boolean
        Dim TelrRST As New clsPmsErrorLog

        ' This one connection serves the main union query and every heading lookup inside the
        ' loop. It is closed only after the grid has been filled and the run has been logged.
        Dim DbCon As New ADODB.Connection
        DbCon.Open(constring)

        ' The M_Fld variables hold correlated subqueries that are pasted into WHERE clauses below.
        ' They name outer tables directly (Msr, Sale, Transferout, Credit, MSRTOMSR), so each one
        ' only works inside a query that joins those tables under exactly those names.
        Dim M_Fld As String, M_Fld1 As String, M_Fld2 As String, M_Fld4 As String, M_Fld5 As String, M_Fld6 As String, M_Fld7 As String
        Dim strSQL As String, strSQL1 As String, strSQL2 As String, strSQL3 As String, strSQL4 As String, strSQLH As String
        Dim strSQLM As String, strSQLM1 As String, strSQLM2 As String, strSQLM3 As String, strSQLM4 As String
        Dim strSQLM5 As String, strSQLM6 As String, strSQLM7 As String, strSQLM8 As String
        ' RstMainH holds the sorted union that drives the report loop. RstMain is reopened for
        ' each short asm or district lookup and is closed and released right after it is read.
        Dim RstMain As New ADODB.Recordset, RstMainH As New ADODB.Recordset
        Dim pMain As Object = myform

        Dim strMSR As String, strMSR1 As String, strCategory As String, strCategory1 As String
        Dim strSMonth As String, strSMonth1 As String
        ' IRow always points at the grid row added most recently. The loop relies on this, because
        ' a month row is rewritten through IRow as its amounts build up. IRowH counts msr blocks,
        ' so a value above 1 at the end means a grand-total row is due.
        Dim IRow As Integer, IRowH As Integer
        Dim CurCmpnyName As String, CurHqrName As String, CurAsmName As String
        Dim SaleAmt As Double, RetSAmt As Double, CreditAmt As Double, RetCAmt As Double, ExpCAmt As Double, BrkCAmt As Double
        ' The G sums cover one msr and are printed as MSR TOTAL. They are zeroed whenever the msr
        ' changes.
        Dim GSaleAmt As Double, GRetSAmt As Double, GCreditAmt As Double, GRetCAmt As Double, GExpCAmt As Double, GBrkCAmt As Double
        ' The T sums cover every row in the report and are never reset. They feed the final
        ' grand-total row.
        Dim TSaleAmt As Double, TRetSAmt As Double, TCreditAmt As Double, TRetCAmt As Double, TExpCAmt As Double, TBrkCAmt As Double
        ' The S sums cover the month row currently being filled. They restart at every month break
        ' and are written back into that month's row after each record.
        Dim SSaleAmt As Double, SRetSAmt As Double, SCreditAmt As Double, SRetCAmt As Double, SExpCAmt As Double, SBrkCAmt As Double
        Dim LSaleAmt As Double, LRetSAmt As Double, LCreditAmt As Double, LRetCAmt As Double, LExpCAmt As Double, LBrkCAmt As Double
        ' The G...1 sums cover the current category in category mode and restart at each category
        ' or msr change. Outside category mode iCnt stays 0, so these sums are added to but never
        ' printed.
        Dim GSaleAmt1 As Double, GRetSAmt1 As Double, GCreditAmt1 As Double, GRetCAmt1 As Double, GExpCAmt1 As Double, GBrkCAmt1 As Double
        Dim TSaleAmt1 As Double, TRetSAmt1 As Double, TCreditAmt1 As Double, TRetCAmt1 As Double, TExpCAmt1 As Double, TBrkCAmt1 As Double
        Dim SSaleAmt1 As Double, SRetSAmt1 As Double, SCreditAmt1 As Double, SRetCAmt1 As Double, SExpCAmt1 As Double, SBrkCAmt1 As Double
        ' In category mode iCnt counts month rows within the current category and iCnt2 counts
        ' categories. In the plain layout iCnt2 counts months instead. A subtotal row is written
        ' only when its count exceeds 1, so a group with a single line is not repeated as a total.
        Dim iCnt As Integer, iCnt1 As Integer, iCnt2 As Integer
        ' Set to 1 only when P_TLblno is not blank. It then switches on the category layout, the
        ' PCategory sort key and the category break in the loop.
        Dim iPmsBaseno As Integer
        Dim rM As String, rM1 As String, r0 As String, r1 As String, r2 As String, r3 As String, r4 As String
        ' msrrper receives the Per column. Share-based parts supply partysharedetail.msrper; all
        ' other parts supply the text '0', which leaves the amount unscaled.
        Dim msrrper As Double, tpermsr As String
        Dim iCntT As Integer
        Dim dblTotAmount As Double, Amount As Double
        Dim M_ConQRY As String, M_ConQRY1 As String, M_ConQRY2 As String
        Dim Iasm As String
        Dim Iasm1 As String
        ' PCategory keeps the previous row's category and PCategory1 the current one. Both are
        ' Objects, so the comparison between them is resolved at run time.
        Dim PCategory As Object, PCategory1 As Object
        Dim ItemR As Integer
        Dim StrINVSTR As String
        Dim StrCONVINVSTR As String
        Dim IGrm1 As Integer, IGrm2 As Integer
        Dim Salemflg As String, Salemflg1 As String

        ' The grid is rebuilt from scratch: it is cleared, set to a header row plus one blank row,
        ' and given six columns. Column 0 holds labels and is left-centred (alignment 1); columns
        ' 1 to 5 hold amounts and are right-centred (alignment 7).
        pMain.MSHFlexGrid1.Clear()
        ' The blank row 1 left here is reused by the first msr heading, as traced at the separator
        ' step in the loop.
        pMain.MSHFlexGrid1.Rows = 2
        pMain.MSHFlexGrid1.set_Cols(6)
        pMain.MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH")
        pMain.MSHFlexGrid1.set_ColWidth(0, 3000)
        pMain.MSHFlexGrid1.set_ColAlignment(0, 1)
        pMain.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        ' Column 1 adds rows of Type 1 and 9 and subtracts rows of Type 10. Type 1 is used by both
        ' the sale parts and the Transferout parts.
        pMain.MSHFlexGrid1.set_TextMatrix(0, 1, "PRY SALE")
        pMain.MSHFlexGrid1.set_ColWidth(1, 1500)
        pMain.MSHFlexGrid1.set_ColAlignment(1, 7)
        pMain.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        ' Columns 2, 3 and 4 take credit-type rows by Status. Status 'F' goes to column 2, 'B' to
        ' column 3 and 'E' to column 4.
        pMain.MSHFlexGrid1.set_TextMatrix(0, 2, "SALE RETURN")
        pMain.MSHFlexGrid1.set_ColWidth(2, 1500)
        pMain.MSHFlexGrid1.set_ColAlignment(2, 7)
        pMain.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        pMain.MSHFlexGrid1.set_TextMatrix(0, 3, "BREAKAGE")
        pMain.MSHFlexGrid1.set_ColWidth(3, 1500)
        pMain.MSHFlexGrid1.set_ColAlignment(3, 7)
        pMain.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
        pMain.MSHFlexGrid1.set_TextMatrix(0, 4, "EXPIRY")
        pMain.MSHFlexGrid1.set_ColWidth(4, 1500)
        pMain.MSHFlexGrid1.set_ColAlignment(4, 7)
        pMain.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
        ' Column 5 adds every Type 2 and Type 11 row whatever its Status and subtracts every Type
        ' 12 row. It can therefore differ from the sum of columns 2 to 4 when some other status
        ' occurs.
        pMain.MSHFlexGrid1.set_TextMatrix(0, 5, "TOTAL(S.R)")
        pMain.MSHFlexGrid1.set_ColWidth(5, 1500)
        pMain.MSHFlexGrid1.set_ColAlignment(5, 7)
        pMain.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)

        ' P_TMsrno is pasted into an IN list exactly as given, so it must already be a
        ' comma-separated list of msrno literals. Each part applies this filter to whichever msr
        ' row it joined: the share owner, party.msrno, or the giving or receiving msr of a
        ' transfer.
        M_ConQRY = "msr.msrno In (" & P_TMsrno & ")"

        ' Returns, as 'MMM yy' text, the latest share date for the outer msr that either falls in
        ' the invoice's month or is on or before the invoice date. There are no brackets, so AND
        ' is applied before OR and the two msrno tests are alternatives. Example: share rows dated
        ' in January, April and June. A June invoice gets June, because June matches by month and
        ' is the latest; a May invoice gets April. The sale part keeps only the share row from
        ' that month.
        M_Fld2 = "Select Format(Max(partysharedetail_1.Sdate),'MMM yy') From partysharedetail As partysharedetail_1 Where partysharedetail_1.msrno = Msr.Msrno " _
               & "And Format(partysharedetail_1.Sdate,'MMM yy') = Format(Sale.Invdate,'MMM yy') Or partysharedetail_1.msrno = Msr.Msrno " _
               & "And partysharedetail_1.Sdate <= Sale.Invdate"

        ' Counts the invoice party's share rows that are dated in the invoice month or earlier.
        ' The owner-based sale part keeps an invoice only when this count is 0, so any invoice
        ' whose party has such a share row is left to the share-based part.
        M_Fld = "Select Count(partysharedetail.Partycode) From partysharedetail Where partysharedetail.Partycode = Sale.Pcode " _
               & "And Format(partysharedetail.Sdate,'MMM yy') = Format(Sale.Invdate,'MMM yy') Or partysharedetail.Partycode = Sale.Pcode " _
               & "And partysharedetail.Sdate <= Sale.Invdate"

        ' This is the same latest-share-month lookup as for sales, but it is tied to
        ' Transferout.Invdate for the return parts.
        M_Fld1 = "Select Format(Max(partysharedetail_1.Sdate),'MMM yy') From partysharedetail As partysharedetail_1 Where partysharedetail_1.msrno = Msr.Msrno " _
               & "And Format(partysharedetail_1.Sdate,'MMM yy') = Format(Transferout.Invdate,'MMM yy') Or partysharedetail_1.msrno = Msr.Msrno " _
               & "And partysharedetail_1.Sdate <= Transferout.Invdate"

        ' This is the share-row count for Transferout. It decides whether a return is counted
        ' under party.msrno in the owner-based return part.
        M_Fld4 = "Select Count(partysharedetail.Partycode) From partysharedetail Where partysharedetail.Partycode = Transferout.Pcode " _
               & "And Format(partysharedetail.Sdate,'MMM yy') = Format(Transferout.Invdate,'MMM yy') Or partysharedetail.Partycode = Transferout.Pcode " _
               & "And partysharedetail.Sdate <= Transferout.Invdate"

        ' This is the latest-share-month lookup for credits; it compares against Credit.Creditdate
        ' instead of an invoice date.
        M_Fld6 = "Select Format(Max(partysharedetail_1.Sdate),'MMM yy') From partysharedetail As partysharedetail_1 Where partysharedetail_1.msrno = Msr.Msrno " _
               & "And Format(partysharedetail_1.Sdate,'MMM yy') = Format(Credit.Creditdate,'MMM yy') Or partysharedetail_1.msrno = Msr.Msrno " _
               & "And partysharedetail_1.Sdate <= Credit.Creditdate"

        ' This is the share-row count for credits. A zero result sends the credit note to the
        ' owner-based credit part.
        M_Fld7 = "Select Count(partysharedetail.Partycode) From partysharedetail Where partysharedetail.Partycode = Credit.Pcode " _
               & "And Format(partysharedetail.Sdate,'MMM yy') = Format(Credit.Creditdate,'MMM yy') Or partysharedetail.Partycode = Credit.Pcode " _
               & "And partysharedetail.Sdate <= Credit.Creditdate"

        ' A non-blank P_TLblno selects category mode. Every sale, Transferout and Credit part then
        ' also joins LevelProducts and ProdLevel4, keeps only the listed Levelno values and groups
        ' by ProdLevel4.Sname, which becomes the PCategory column. Otherwise PCategory is empty
        ' text and no product filter applies.
        If LTrim(RTrim(P_TLblno)) <> "" Then
            iPmsBaseno = 1
            'Sale
            strSQL = "SELECT '2' As Type1,'1' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Sale.Invdate As Invdate,Format(Sale.Invdate,'MMM yy') As Smonth,Sum(Saledetail.quantity*Saledetail.Rate-Saledetail.discount) AS Amt,partysharedetail.msrper As Per,'0' As Status,ProdLevel4.Sname As PCategory " _
                   & "FROM (((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN partysharedetail ON sale.pcode = partysharedetail.partycode) " _
                   & "INNER JOIN msr ON partysharedetail.msrno = msr.msrno) INNER JOIN asm on msr.asmno = asm.asmno) INNER JOIN rsm on asm.rsmno = rsm.rsmno) INNER JOIN dsm On rsm.dsmno = dsm.dsmno) " _
                   & "INNER JOIN LevelProducts On Saledetail.Pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno  " _
                   & "Where Format(Sale.invdate,'MMM yy') In (" & P_TMonth & ")" _
                   & " And LevelProducts.Levelno In (" & P_TLblno & ") And " & M_ConQRY & " And Format(partysharedetail.Sdate,'MMM yy') = (" & M_Fld2 & ")" _
                   & " GROUP BY ProdLevel4.Sname,msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Sale.Invdate,partysharedetail.msrper"

            ' Owner-based sale part: invoices of parties with no qualifying share row go in full
            ' to party.msrno, with Per '0' so no percentage is applied later. Its Type1 '3'
            ' differs from the share part's '2', so UNION cannot merge an owner row into an
            ' otherwise identical share row.
            strSQL1 = "SELECT '3' As Type1,'1' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Sale.Invdate As Invdate,Format(Sale.Invdate,'MMM yy') As Smonth,Sum(Saledetail.quantity*Saledetail.Rate-Saledetail.discount) AS Amt,'0' As Per,'0' As Status,ProdLevel4.Sname As PCategory " _
                    & "FROM (((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN party ON sale.pcode = Party.pcode) " _
                    & "INNER JOIN msr ON Party.msrno = msr.msrno) INNER JOIN asm on msr.asmno = asm.asmno) INNER JOIN rsm on asm.rsmno = rsm.rsmno) INNER JOIN dsm On rsm.dsmno = dsm.dsmno) " _
                    & "INNER JOIN LevelProducts On Saledetail.Pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno  " _
                    & "Where Format(Sale.invdate,'MMM yy') In (" & P_TMonth & ")" _
                    & " And LevelProducts.Levelno In (" & P_TLblno & ") And " & M_ConQRY & " And iif((" & M_Fld & ") Is Null,0,(" & M_Fld & ")) = (0)" _
                    & " GROUP BY ProdLevel4.Sname,msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Sale.Invdate"

            'SaleReturn
            strSQL2 = "SELECT '4' As Type1,'1' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Transferout.Invdate As Invdate,Format(Transferout.Invdate,'MMM yy') As Smonth,Sum(Transferoutdetail.quantity*Transferoutdetail.Rate-Transferoutdetail.discount) AS Amt,partysharedetail.msrper As Per,'0' As Status,ProdLevel4.Sname As PCategory " _
                   & "FROM (((((((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN partysharedetail ON Transferout.pcode = partysharedetail.partycode) " _
                   & "INNER JOIN msr ON partysharedetail.msrno = msr.msrno) INNER JOIN asm on msr.asmno = asm.asmno) INNER JOIN rsm on asm.rsmno = rsm.rsmno) INNER JOIN dsm On rsm.dsmno = dsm.dsmno) " _
                   & "INNER JOIN LevelProducts On Transferoutdetail.Pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno  " _
                   & "Where Format(Transferout.invdate,'MMM yy') In (" & P_TMonth & ")" _
                   & " And LevelProducts.Levelno In (" & P_TLblno & ") And " & M_ConQRY & " And Format(partysharedetail.Sdate,'MMM yy') = (" & M_Fld1 & ")" _
                   & " GROUP BY ProdLevel4.Sname,msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Transferout.Invdate,partysharedetail.msrper"

            ' Both Transferout parts carry Type '1', like the sale parts, so the loop adds their
            ' amounts into column 1 with the sales. Only Type1 ('4' and '5') tells them apart in
            ' the union.
            strSQL3 = "SELECT '5' As Type1,'1' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Transferout.Invdate As Invdate,Format(Transferout.Invdate,'MMM yy') As Smonth,Sum(Transferoutdetail.quantity*Transferoutdetail.Rate-Transferoutdetail.discount) AS Amt,'0' As Per,'0' As Status,ProdLevel4.Sname As PCategory " _
                   & "FROM (((((((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.pcode = Party.pcode) " _
                   & "INNER JOIN msr ON Party.msrno = msr.msrno) INNER JOIN asm on msr.asmno = asm.asmno) INNER JOIN rsm on asm.rsmno = rsm.rsmno) INNER JOIN dsm On rsm.dsmno = dsm.dsmno) " _
                   & "INNER JOIN LevelProducts On Transferoutdetail.Pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno  " _
                   & "Where Format(Transferout.invdate,'MMM yy') In (" & P_TMonth & ")" _
                   & " And LevelProducts.Levelno In (" & P_TLblno & ") And " & M_ConQRY & " And iif((" & M_Fld4 & ") Is Null,0,(" & M_Fld4 & ")) = (0)" _
                   & " GROUP BY ProdLevel4.Sname,msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Transferout.Invdate"

            ' P_Rtype picks the sale-side parts: 1 takes the two sale parts, 2 the two Transferout
            ' parts, and 3 all four. For any other value strSQLH is never assigned.
            If P_Rtype = 1 Then
                strSQLH = strSQL & " UNION " & strSQL1 & ""
            ElseIf P_Rtype = 2 Then
                strSQLH = strSQL2 & " UNION " & strSQL3 & ""
            ElseIf P_Rtype = 3 Then
                ' Plain UNION removes duplicate rows. Grouping and the distinct Type1 literals
                ' already make each row unique within the sale-side parts.
                strSQLH = strSQL & " UNION " & strSQL1 & " UNION " & strSQL2 & " UNION " & strSQL3 & ""
            End If

            'Credit
            strSQL = "SELECT '6' As Type1,'2' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Credit.Creditdate As Invdate,Format(Credit.Creditdate,'MMM yy') As Smonth,Sum(Creditdetail.amount-Creditdetail.discount) AS Amt,partysharedetail.msrper As Per,Creditdetail.status As Status,ProdLevel4.Sname As PCategory " _
                   & "FROM (((((((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) INNER JOIN partysharedetail ON Credit.pcode = partysharedetail.partycode) " _
                   & "INNER JOIN msr ON partysharedetail.msrno = msr.msrno) INNER JOIN asm on msr.asmno = asm.asmno) INNER JOIN rsm on asm.rsmno = rsm.rsmno) INNER JOIN dsm On rsm.dsmno = dsm.dsmno) " _
                   & "INNER JOIN LevelProducts On Creditdetail.Pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno " _
                   & "Where Format(Credit.Creditdate,'MMM yy') In (" & P_TMonth & ")" _
                   & " And LevelProducts.Levelno In (" & P_TLblno & ") And " & M_ConQRY & " And Format(partysharedetail.Sdate,'MMM yy') = (" & M_Fld6 & ") " _
                   & " GROUP BY ProdLevel4.Sname,msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Credit.Creditdate,partysharedetail.msrper,Creditdetail.status"

            ' The credit parts keep Creditdetail.status in both the select and the grouping, so
            ' each status yields its own row that the loop routes to its own column. The amount is
            ' amount minus discount; no quantity is involved.
            strSQL1 = "SELECT '7' As Type1,'2' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Credit.Creditdate As Invdate,Format(Credit.Creditdate,'MMM yy') As Smonth,Sum(Creditdetail.amount-Creditdetail.discount) AS Amt,'0' As Per,Creditdetail.status As Status,ProdLevel4.Sname As PCategory " _
                      & "FROM (((((((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) INNER JOIN party ON Credit.pcode = Party.pcode) " _
                      & "INNER JOIN msr ON Party.msrno = msr.msrno) INNER JOIN asm on msr.asmno = asm.asmno) INNER JOIN rsm on asm.rsmno = rsm.rsmno) INNER JOIN dsm On rsm.dsmno = dsm.dsmno) " _
                      & "INNER JOIN LevelProducts On Creditdetail.Pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno  " _
                      & "Where Format(Credit.Creditdate,'MMM yy') In (" & P_TMonth & ")" _
                      & " And LevelProducts.Levelno In (" & P_TLblno & ") And " & M_ConQRY & " And iif((" & M_Fld7 & ") Is Null,0,(" & M_Fld7 & ")) = (0)" _
                      & " GROUP BY ProdLevel4.Sname,msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Credit.Creditdate,Creditdetail.status"

            ' strSQL and strSQL1 have just been reused for the credit parts, which is why strSQLH
            ' had to be built from the sale versions before this point. strSQL4 holds the credit
            ' union and goes into the final query whatever P_Rtype is.
            strSQL4 = strSQL & " UNION " & strSQL1 & ""
        Else
            ' These are the same sale parts without the product tables. They give one row per msr,
            ' invoice date and share percentage, with PCategory empty.
            strSQL = "SELECT '2' As Type1,'1' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Sale.Invdate As Invdate,Format(Sale.Invdate,'MMM yy') As Smonth,Sum(Saledetail.quantity*Saledetail.Rate-Saledetail.discount) AS Amt,partysharedetail.msrper As Per,'0' As Status,'' As PCategory " _
                   & "FROM (((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN partysharedetail ON sale.pcode = partysharedetail.partycode) " _
                   & "INNER JOIN msr ON partysharedetail.msrno = msr.msrno) INNER JOIN asm on msr.asmno = asm.asmno) INNER JOIN rsm on asm.rsmno = rsm.rsmno) INNER JOIN dsm On rsm.dsmno = dsm.dsmno " _
                   & "Where Format(Sale.invdate,'MMM yy') In (" & P_TMonth & ")" _
                   & " And " & M_ConQRY & " And Format(partysharedetail.Sdate,'MMM yy') = (" & M_Fld2 & ")" _
                   & " GROUP BY msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Sale.Invdate,partysharedetail.msrper"

            ' This owner-based counterpart uses the same zero-count test as in category mode. Only
            ' the product join and the product grouping are dropped.
            strSQL1 = "SELECT '3' As Type1,'1' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Sale.Invdate As Invdate,Format(Sale.Invdate,'MMM yy') As Smonth,Sum(Saledetail.quantity*Saledetail.Rate-Saledetail.discount) AS Amt,'0' As Per,'0' As Status,'' As PCategory " _
                    & "FROM (((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN party ON sale.pcode = Party.pcode) " _
                    & "INNER JOIN msr ON Party.msrno = msr.msrno) INNER JOIN asm on msr.asmno = asm.asmno) INNER JOIN rsm on asm.rsmno = rsm.rsmno) INNER JOIN dsm On rsm.dsmno = dsm.dsmno " _
                    & "Where Format(Sale.invdate,'MMM yy') In (" & P_TMonth & ")" _
                    & " And " & M_ConQRY & " And iif((" & M_Fld & ") Is Null,0,(" & M_Fld & ")) = (0)" _
                    & " GROUP BY msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Sale.Invdate"

            'SaleReturn
            strSQL2 = "SELECT '4' As Type1,'1' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Transferout.Invdate As Invdate,Format(Transferout.Invdate,'MMM yy') As Smonth,Sum(Transferoutdetail.quantity*Transferoutdetail.Rate-Transferoutdetail.discount) AS Amt,partysharedetail.msrper As Per,'0' As Status,'' As PCategory " _
                   & "FROM (((((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN partysharedetail ON Transferout.pcode = partysharedetail.partycode) " _
                   & "INNER JOIN msr ON partysharedetail.msrno = msr.msrno) INNER JOIN asm on msr.asmno = asm.asmno) INNER JOIN rsm on asm.rsmno = rsm.rsmno) INNER JOIN dsm On rsm.dsmno = dsm.dsmno  " _
                   & "Where Format(Transferout.invdate,'MMM yy') In (" & P_TMonth & ")" _
                   & " And " & M_ConQRY & " And Format(partysharedetail.Sdate,'MMM yy') = (" & M_Fld1 & ")" _
                   & " GROUP BY msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Transferout.Invdate,partysharedetail.msrper"

            ' Transferout owner part without the product tables; it still carries Type '1' into
            ' column 1.
            strSQL3 = "SELECT '5' As Type1,'1' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Transferout.Invdate As Invdate,Format(Transferout.Invdate,'MMM yy') As Smonth,Sum(Transferoutdetail.quantity*Transferoutdetail.Rate-Transferoutdetail.discount) AS Amt,'0' As Per,'0' As Status,'' As PCategory " _
                   & "FROM (((((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.pcode = Party.pcode) " _
                   & "INNER JOIN msr ON Party.msrno = msr.msrno) INNER JOIN asm on msr.asmno = asm.asmno) INNER JOIN rsm on asm.rsmno = rsm.rsmno) INNER JOIN dsm On rsm.dsmno = dsm.dsmno " _
                   & "Where Format(Transferout.invdate,'MMM yy') In (" & P_TMonth & ")" _
                   & " And " & M_ConQRY & " And iif((" & M_Fld4 & ") Is Null,0,(" & M_Fld4 & ")) = (0)" _
                   & " GROUP BY msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Transferout.Invdate"

            ' The same P_Rtype choice as in category mode; it must happen before strSQL and
            ' strSQL1 are reused for credits just below.
            If P_Rtype = 1 Then
                strSQLH = strSQL & " UNION " & strSQL1 & ""
            ElseIf P_Rtype = 2 Then
                strSQLH = strSQL2 & " UNION " & strSQL3 & ""
            ElseIf P_Rtype = 3 Then
                strSQLH = strSQL & " UNION " & strSQL1 & " UNION " & strSQL2 & " UNION " & strSQL3 & ""
            End If

            'Credit
            strSQL = "SELECT '6' As Type1,'2' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Credit.Creditdate As Invdate,Format(Credit.Creditdate,'MMM yy') As Smonth,Sum(Creditdetail.amount-Creditdetail.discount) AS Amt,partysharedetail.msrper As Per,Creditdetail.status As Status,'' As PCategory " _
                   & "FROM (((((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) INNER JOIN partysharedetail ON Credit.pcode = partysharedetail.partycode) " _
                   & "INNER JOIN msr ON partysharedetail.msrno = msr.msrno) INNER JOIN asm on msr.asmno = asm.asmno) INNER JOIN rsm on asm.rsmno = rsm.rsmno) INNER JOIN dsm On rsm.dsmno = dsm.dsmno " _
                   & "Where Format(Credit.Creditdate,'MMM yy') In (" & P_TMonth & ")" _
                   & " And " & M_ConQRY & " And Format(partysharedetail.Sdate,'MMM yy') = (" & M_Fld6 & ") GROUP BY msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Credit.Creditdate,partysharedetail.msrper,Creditdetail.status"

            ' Credit owner part for the plain layout. Status stays in the grouping, so the B, E
            ' and F amounts still arrive as separate rows.
            strSQL1 = "SELECT '7' As Type1,'2' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Credit.Creditdate As Invdate,Format(Credit.Creditdate,'MMM yy') As Smonth,Sum(Creditdetail.amount-Creditdetail.discount) AS Amt,'0' As Per,Creditdetail.status As Status,'' As PCategory " _
                      & "FROM (((((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) INNER JOIN party ON Credit.pcode = Party.pcode) " _
                      & "INNER JOIN msr ON Party.msrno = msr.msrno) INNER JOIN asm on msr.asmno = asm.asmno) INNER JOIN rsm on asm.rsmno = rsm.rsmno) INNER JOIN dsm On rsm.dsmno = dsm.dsmno " _
                      & "Where Format(Credit.Creditdate,'MMM yy') In (" & P_TMonth & ")" _
                      & " And " & M_ConQRY & " And iif((" & M_Fld7 & ") Is Null,0,(" & M_Fld7 & ")) = (0)" _
                      & " GROUP BY msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Credit.Creditdate,Creditdetail.status"

            ' The plain-layout credit union. Like its category counterpart, it is always part of
            ' the final query.
            strSQL4 = strSQL & " UNION " & strSQL1 & ""
        End If

        ' Transfer parts, built whatever P_MSRTOMSRCONV is. Each transfer is read twice: once
        ' joined to the receiving msr (Tomsrno) and once to the giving msr (Frommsrno). Type tells
        ' the loop which way to move the amount: 9 adds and 10 subtracts SaleAmt in column 1,
        ' while 11 adds and 12 subtracts CreditAmt in column 2 and column 5. Status is fixed at
        ' 'F' and Per at '0'.
        If LTrim(RTrim(P_TLblno)) <> "" Then
            ' Detail lines are not grouped, so every MSRTOMSRDETAIL line that passes the product
            ' filter becomes its own row.
            strSQLM1 = "SELECT '19' As Type1,'9' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSRDETAIL.SaleAmt) AS Amt,'0' As Per,'F' As  Status,ProdLevel4.Sname As PCategory " _
                     & "FROM ((((((MSRTOMSR INNER JOIN MSRTOMSRDETAIL ON MSRTOMSR.Sno = MSRTOMSRDETAIL.Sno) INNER JOIN msr ON MSRTOMSR.Tomsrno = msr.msrno) " _
                     & "INNER JOIN asm ON msr.asmno = asm.asmno) INNER JOIN rsm ON asm.rsmno = rsm.rsmno) INNER JOIN dsm ON rsm.dsmno = dsm.dsmno) " _
                     & "INNER JOIN LevelProducts On MSRTOMSRDETAIL.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno " _
                     & "Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" _
                     & " And LevelProducts.Levelno In (" & P_TLblno & ") And " & M_ConQRY & ""

            ' Giving side of the detail sale amounts; Type '10' makes the loop subtract them.
            strSQLM2 = "SELECT '21' As Type1,'10' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSRDETAIL.SaleAmt) AS Amt,'0' As Per,'F' As Status,ProdLevel4.Sname As PCategory " _
                     & "FROM ((((((MSRTOMSR INNER JOIN MSRTOMSRDETAIL ON MSRTOMSR.Sno = MSRTOMSRDETAIL.Sno) INNER JOIN msr ON MSRTOMSR.Frommsrno = msr.msrno) " _
                     & "INNER JOIN asm ON msr.asmno = asm.asmno) INNER JOIN rsm ON asm.rsmno = rsm.rsmno) INNER JOIN dsm ON rsm.dsmno = dsm.dsmno) " _
                     & "INNER JOIN LevelProducts On MSRTOMSRDETAIL.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno " _
                     & "Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" _
                     & " And LevelProducts.Levelno In (" & P_TLblno & ") And " & M_ConQRY & ""

            ' Receiving side of the detail credit amounts; Type '11' with Status 'F' lands in
            ' columns 2 and 5.
            strSQLM3 = "SELECT '20' As Type1,'11' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSRDETAIL.CreditAmt) AS Amt,'0' As Per,'F' As Status,ProdLevel4.Sname As PCategory " _
                     & "FROM ((((((MSRTOMSR INNER JOIN MSRTOMSRDETAIL ON MSRTOMSR.Sno = MSRTOMSRDETAIL.Sno) INNER JOIN msr ON MSRTOMSR.Tomsrno = msr.msrno) " _
                     & "INNER JOIN asm ON msr.asmno = asm.asmno) INNER JOIN rsm ON asm.rsmno = rsm.rsmno) INNER JOIN dsm ON rsm.dsmno = dsm.dsmno) " _
                     & "INNER JOIN LevelProducts On MSRTOMSRDETAIL.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno " _
                     & "Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" _
                     & " And LevelProducts.Levelno In (" & P_TLblno & ") And " & M_ConQRY & ""

            ' Giving side of the detail credit amounts; Type '12' is subtracted from columns 2 and
            ' 5.
            strSQLM4 = "SELECT '22' As Type1,'12' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSRDETAIL.CreditAmt) AS Amt,'0' As Per,'F' As Status,ProdLevel4.Sname As PCategory " _
                     & "FROM ((((((MSRTOMSR INNER JOIN MSRTOMSRDETAIL ON MSRTOMSR.Sno = MSRTOMSRDETAIL.Sno) INNER JOIN msr ON MSRTOMSR.Frommsrno = msr.msrno) " _
                     & "INNER JOIN asm ON msr.asmno = asm.asmno) INNER JOIN rsm ON asm.rsmno = rsm.rsmno) INNER JOIN dsm ON rsm.dsmno = dsm.dsmno) " _
                     & "INNER JOIN LevelProducts On MSRTOMSRDETAIL.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno " _
                     & "Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" _
                     & " And LevelProducts.Levelno In (" & P_TLblno & ") And " & M_ConQRY & ""

            ' UNION ALL keeps identical ungrouped detail lines from collapsing into one row, which
            ' would drop an amount.
            strSQLM = strSQLM1 & " UNION ALL " & strSQLM2 & " UNION ALL " & strSQLM3 & " UNION ALL " & strSQLM4 & ""
        Else
            ' Plain-layout detail parts. They match the category versions but have no product join
            ' or Levelno filter.
            strSQLM1 = "SELECT '19' As Type1,'9' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSRDETAIL.SaleAmt) AS Amt,'0' As Per,'F' As Status,'' As PCategory " _
                     & "FROM ((((MSRTOMSR INNER JOIN MSRTOMSRDETAIL ON MSRTOMSR.Sno = MSRTOMSRDETAIL.Sno) INNER JOIN msr ON MSRTOMSR.Tomsrno = msr.msrno) " _
                     & "INNER JOIN asm ON msr.asmno = asm.asmno) INNER JOIN rsm ON asm.rsmno = rsm.rsmno) INNER JOIN dsm ON rsm.dsmno = dsm.dsmno " _
                     & "Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" _
                     & " And " & M_ConQRY & ""

            strSQLM2 = "SELECT '21' As Type1,'10' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSRDETAIL.SaleAmt) AS Amt,'0' As Per,'F' As Status,'' As PCategory " _
                     & "FROM ((((MSRTOMSR INNER JOIN MSRTOMSRDETAIL ON MSRTOMSR.Sno = MSRTOMSRDETAIL.Sno) INNER JOIN msr ON MSRTOMSR.Frommsrno = msr.msrno) " _
                     & "INNER JOIN asm ON msr.asmno = asm.asmno) INNER JOIN rsm ON asm.rsmno = rsm.rsmno) INNER JOIN dsm ON rsm.dsmno = dsm.dsmno " _
                     & "Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" _
                     & " And " & M_ConQRY & ""

            strSQLM3 = "SELECT '20' As Type1,'11' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSRDETAIL.CreditAmt) AS Amt,'0' As Per,'F' As Status,'' As PCategory " _
                     & "FROM ((((MSRTOMSR INNER JOIN MSRTOMSRDETAIL ON MSRTOMSR.Sno = MSRTOMSRDETAIL.Sno) INNER JOIN msr ON MSRTOMSR.Tomsrno = msr.msrno) " _
                     & "INNER JOIN asm ON msr.asmno = asm.asmno) INNER JOIN rsm ON asm.rsmno = rsm.rsmno) INNER JOIN dsm ON rsm.dsmno = dsm.dsmno " _
                     & "Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" _
                     & " And " & M_ConQRY & ""

            strSQLM4 = "SELECT '22' As Type1,'12' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSRDETAIL.CreditAmt) AS Amt,'0' As Per,'F' As Status,'' As PCategory " _
                     & "FROM ((((MSRTOMSR INNER JOIN MSRTOMSRDETAIL ON MSRTOMSR.Sno = MSRTOMSRDETAIL.Sno) INNER JOIN msr ON MSRTOMSR.Frommsrno = msr.msrno) " _
                     & "INNER JOIN asm ON msr.asmno = asm.asmno) INNER JOIN rsm ON asm.rsmno = rsm.rsmno) INNER JOIN dsm ON rsm.dsmno = dsm.dsmno " _
                     & "Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" _
                     & " And " & M_ConQRY & ""

            ' Counts the detail lines of the outer MSRTOMSR row. Parts 5 to 8 use it to take
            ' amounts from the MSRTOMSR row itself only when the transfer has no detail lines.
            ' Parts 1 to 4 need at least one detail line, so no transfer is counted from both
            ' places.
            M_Fld5 = "Select Count(MSRTOMSRDETAIL.Sno) From MSRTOMSRDETAIL Where MSRTOMSRDETAIL.Sno = MSRTOMSR.Sno"

            ' A transfer with no detail lines, received by the msr; it reads SaleAmt from MSRTOMSR
            ' and shares Type '9' with part 1.
            strSQLM5 = "SELECT '19' As Type1,'9' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSR.SaleAmt) AS Amt,'0' As Per,'F' As Status,'' As PCategory " _
                     & "FROM (((MSRTOMSR INNER JOIN msr ON MSRTOMSR.Tomsrno = msr.msrno) " _
                     & "INNER JOIN asm ON msr.asmno = asm.asmno) INNER JOIN rsm ON asm.rsmno = rsm.rsmno) INNER JOIN dsm ON rsm.dsmno = dsm.dsmno " _
                     & "Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" _
                     & " And " & M_ConQRY & " And iif((" & M_Fld5 & ") Is Null,0,(" & M_Fld5 & ")) = (0)"

            ' A transfer with no detail lines, given away by the msr; Type '10' subtracts it from
            ' column 1.
            strSQLM6 = "SELECT '21' As Type1,'10' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSR.SaleAmt) AS Amt,'0' As Per,'F' As Status,'' As PCategory " _
                     & "FROM (((MSRTOMSR INNER JOIN msr ON MSRTOMSR.Frommsrno = msr.msrno) " _
                     & "INNER JOIN asm ON msr.asmno = asm.asmno) INNER JOIN rsm ON asm.rsmno = rsm.rsmno) INNER JOIN dsm ON rsm.dsmno = dsm.dsmno " _
                     & "Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" _
                     & " And " & M_ConQRY & " And iif((" & M_Fld5 & ") Is Null,0,(" & M_Fld5 & ")) = (0)"

            ' Credit amount of a transfer with no detail lines, on the receiving side.
            strSQLM7 = "SELECT '20' As Type1,'11' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSR.CreditAmt) AS Amt,'0' As Per,'F' As Status,'' As PCategory " _
                     & "FROM (((MSRTOMSR INNER JOIN msr ON MSRTOMSR.Tomsrno = msr.msrno) " _
                     & "INNER JOIN asm ON msr.asmno = asm.asmno) INNER JOIN rsm ON asm.rsmno = rsm.rsmno) INNER JOIN dsm ON rsm.dsmno = dsm.dsmno " _
                     & "Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" _
                     & " And " & M_ConQRY & " And iif((" & M_Fld5 & ") Is Null,0,(" & M_Fld5 & ")) = (0)"

            ' Credit amount of a transfer with no detail lines, on the giving side.
            strSQLM8 = "SELECT '22' As Type1,'12' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSR.CreditAmt) AS Amt,'0' As Per,'F' As Status,'' As PCategory " _
                     & "FROM (((MSRTOMSR INNER JOIN msr ON MSRTOMSR.Frommsrno = msr.msrno) " _
                     & "INNER JOIN asm ON msr.asmno = asm.asmno) INNER JOIN rsm ON asm.rsmno = rsm.rsmno) INNER JOIN dsm ON rsm.dsmno = dsm.dsmno " _
                     & "Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" _
                     & " And " & M_ConQRY & " And iif((" & M_Fld5 & ") Is Null,0,(" & M_Fld5 & ")) = (0)"

            ' Category mode builds no parts of this kind, so transfers without detail lines appear
            ' only in the plain layout.
            strSQLM = strSQLM1 & " UNION ALL " & strSQLM2 & " UNION ALL " & strSQLM3 & " UNION ALL " & strSQLM4 & " UNION ALL " & strSQLM5 & " UNION ALL " & strSQLM6 & " UNION ALL " & strSQLM7 & " UNION ALL " & strSQLM8 & ""
        End If

        ' A fresh Recordset replaces whatever the variable held before the main query opens.
        RstMainH = Nothing
        RstMainH = New ADODB.Recordset
        ' Final order is MSR, then PCategory in category mode, then Invdate, then Type; the loop's
        ' group breaks depend on it. Each msr's rows are contiguous, each category's rows are
        ' contiguous within its msr, and months follow in date order. Type is text, so rows
        ' sharing a date sort as '1', '10', '11', '12', '2', '9'.
        If P_MSRTOMSRCONV = 1 Then
            If iPmsBaseno = 1 Then
                ' The transfer parts are appended with UNION ALL only when P_MSRTOMSRCONV is 1. A
                ' static cursor is used so that RecordCount below returns the actual number of
                ' rows.
                RstMainH.Open(strSQLH & " UNION " & strSQL4 & " UNION ALL " & strSQLM & " Order By MSR,PCategory,Invdate,Type", DbCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Else
                RstMainH.Open(strSQLH & " UNION " & strSQL4 & " UNION ALL " & strSQLM & " Order By MSR,Invdate,Type", DbCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            End If
        Else
            ' Without P_MSRTOMSRCONV = 1 the report covers only the sale-side and credit unions.
            If iPmsBaseno = 1 Then
                RstMainH.Open(strSQLH & " UNION " & strSQL4 & " Order By MSR,PCategory,Invdate,Type", DbCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Else
                RstMainH.Open(strSQLH & " UNION " & strSQL4 & " Order By MSR,Invdate,Type", DbCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            End If
        End If

        ' If the query returned no rows, or could not be opened so that RecordCount fails and
        ' iCntT keeps 0, the loop and all total rows are skipped and the grid keeps only its
        ' header.
        iCntT = RstMainH.RecordCount
        If iCntT > 0 Then
            While Not RstMainH.EOF
                strMSR1 = RstMainH.Fields("MSR").Value.ToString
                ' Msr break. On the first row strMSR is still unassigned, so any named msr opens a
                ' new block here.
                If strMSR1 <> strMSR Then
                    ' Closes the previous msr's last category before the new msr begins. Its label
                    ' is "G TOTAL : ", but the figures are the category sums ending in 1. iCnt is
                    ' zeroed further down, which keeps the category break from printing the same
                    ' subtotal a second time.
                    If iCnt > 1 And iPmsBaseno = 1 Then
                        IRow = pMain.MSHFlexGrid1.Rows
                        pMain.MSHFlexGrid1.Rows = IRow + 1
                        pMain.MSHFlexGrid1.set_TextMatrix(IRow, 0, "G TOTAL : ")
                        ' P_Rt = 1 shows whole numbers through Math.Round; any other value shows
                        ' two decimals. Math.Round rounds halves to the even neighbour, so 2.5
                        ' prints as 2 and 3.5 as 4.
                        If P_Rt = 1 Then
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 1, Math.Round(Val(GSaleAmt1)))
                        Else
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 1, Format(Val(GSaleAmt1), "########0.00"))
                        End If
                        If P_Rt = 1 Then
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 2, Math.Round(Val(GRetSAmt1)))
                        Else
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 2, Format(Val(GRetSAmt1), "########0.00"))
                        End If
                        'Breakage
                        If P_Rt = 1 Then
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 3, Math.Round(Val(GCreditAmt1)))
                        Else
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 3, Format(Val(GCreditAmt1), "########0.00"))
                        End If
                        If P_Rt = 1 Then
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 4, Math.Round(Val(GExpCAmt1)))
                        Else
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 4, Format(Val(GExpCAmt1), "########0.00"))
                        End If
                        If P_Rt = 1 Then
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 5, Math.Round(Val(GBrkCAmt1)))
                        Else
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 5, Format(Val(GBrkCAmt1), "########0.00"))
                        End If
                    End If
                    ' MSR TOTAL for the previous msr. It is written only if that msr had more than
                    ' one category (category mode) or more than one month row (plain layout).
                    If iCnt2 > 1 Then
                        IRow = pMain.MSHFlexGrid1.Rows
                        pMain.MSHFlexGrid1.Rows = IRow + 1
                        pMain.MSHFlexGrid1.set_TextMatrix(IRow, 0, "MSR TOTAL")
                        If P_Rt = 1 Then
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 1, Math.Round(Val(GSaleAmt)))
                        Else
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 1, Format(Val(GSaleAmt), "########0.00"))
                        End If
                        If P_Rt = 1 Then
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 2, Math.Round(Val(GRetSAmt)))
                        Else
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 2, Format(Val(GRetSAmt), "########0.00"))
                        End If
                        'Breakage
                        If P_Rt = 1 Then
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 3, Math.Round(Val(GCreditAmt)))
                        Else
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 3, Format(Val(GCreditAmt), "########0.00"))
                        End If
                        If P_Rt = 1 Then
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 4, Math.Round(Val(GExpCAmt)))
                        Else
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 4, Format(Val(GExpCAmt), "########0.00"))
                        End If
                        If P_Rt = 1 Then
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 5, Math.Round(Val(GBrkCAmt)))
                        Else
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 5, Format(Val(GBrkCAmt), "########0.00"))
                        End If
                    End If
                    ' Adds a blank separator row. When iCnt2 is 0, as before the very first msr,
                    ' IRow is not refreshed. On that first pass IRow is still 0, so Rows becomes
                    ' 1, dropping the blank row made at setup, and the msr name then lands in row
                    ' 1.
                    If iCnt2 > 0 Then
                        IRow = pMain.MSHFlexGrid1.Rows
                    End If
                    pMain.MSHFlexGrid1.Rows = IRow + 1

                    IRow = pMain.MSHFlexGrid1.Rows
                    pMain.MSHFlexGrid1.Rows = IRow + 1
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 0, strMSR1)
                    ' Pointing Row and Col at the cell is what makes CellBackColor apply to that
                    ' single cell; the msr name is shaded yellow.
                    pMain.MSHFlexGrid1.Row = IRow
                    pMain.MSHFlexGrid1.Col = 0
                    pMain.MSHFlexGrid1.CellBackColor = Color.Yellow

                    ' When P_ARt is above 0, the msr's asm name is looked up by msrname and shown
                    ' on its own yellow row. Single quotes in the name are doubled so it remains a
                    ' valid SQL literal.
                    If Val(P_ARt) > 0 Then
                        RstMain = Nothing
                        RstMain = New ADODB.Recordset
                        RstMain.Open("Select asm.asmname As ASM From msr INNER JOIN asm on msr.asmno = asm.asmno Where msr.msrname = '" & Replace(strMSR1, "'", "''") & "'", DbCon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
                        ' ToString turns a Null asm name into empty text, which is then shown as a
                        ' blank after "AS : ".
                        If RstMain.Fields("ASM").Value.ToString <> "" Then
                            CurAsmName = RstMain.Fields("ASM").Value
                        Else
                            CurAsmName = ""
                        End If
                        ' State 1 means the recordset is open. It is closed and released before
                        ' the variable is reused for the next lookup.
                        If Not IsNothing(RstMain) Then
                            If RstMain.State = 1 Then RstMain.Close()
                            RstMain = Nothing
                        End If
                        IRow = pMain.MSHFlexGrid1.Rows
                        pMain.MSHFlexGrid1.Rows = IRow + 1
                        pMain.MSHFlexGrid1.set_TextMatrix(IRow, 0, "AS : " & CurAsmName)
                        pMain.MSHFlexGrid1.Row = IRow
                        pMain.MSHFlexGrid1.Col = 0
                        pMain.MSHFlexGrid1.CellBackColor = Color.Yellow
                    End If

                    ' When P_HRt is 1, an "HQtr :" row is added. The query groups the districts of
                    ' the msr's share-linked parties by share date in ascending order and reads
                    ' only the first row, so the district comes from the group with the earliest
                    ' sdate, with Last choosing within that group.
                    If P_HRt = 1 Then
                        CurHqrName = ""
                        RstMain = Nothing
                        RstMain = New ADODB.Recordset
                        RstMain.Open("SELECT Last(district.districtname) As HQR FROM (msr INNER JOIN partysharedetail ON msr.msrno = partysharedetail.msrno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON partysharedetail.partycode = party.pcode Where msr.msrname = '" & Replace(strMSR1, "'", "''") & "' Group By partysharedetail.sdate Order By partysharedetail.sdate", DbCon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
                        If Not RstMain.EOF Then
                            If Not IsDBNull(RstMain.Fields("HQR").Value) Then
                                CurHqrName = RstMain.Fields("HQR").Value
                            Else
                                CurHqrName = ""
                            End If
                        End If
                        If Not IsNothing(RstMain) Then
                            If RstMain.State = 1 Then RstMain.Close()
                            RstMain = Nothing
                        End If
                        ' If no share-linked district was found (no row, Null or blank), the msr's
                        ' own parties through party.msrno are tried. If that also fails, the row
                        ' shows "HQtr :" alone.
                        If LTrim(RTrim(CurHqrName)) = "" Then
                            RstMain = Nothing
                            RstMain = New ADODB.Recordset
                            RstMain.Open("SELECT Last(district.districtname) As HQR FROM msr INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON msr.msrno = party.msrno Where msr.msrname = '" & Replace(strMSR1, "'", "''") & "'", DbCon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
                            If Not RstMain.EOF Then
                                If Not IsDBNull(RstMain.Fields("HQR").Value) Then
                                    CurHqrName = RstMain.Fields("HQR").Value
                                Else
                                    CurHqrName = ""
                                End If
                            End If
                            If Not IsNothing(RstMain) Then
                                If RstMain.State = 1 Then RstMain.Close()
                                RstMain = Nothing
                            End If
                        End If
                        IRow = pMain.MSHFlexGrid1.Rows
                        pMain.MSHFlexGrid1.Rows = IRow + 1
                        pMain.MSHFlexGrid1.set_TextMatrix(IRow, 0, "HQtr :" & CurHqrName)
                        pMain.MSHFlexGrid1.Row = IRow
                        pMain.MSHFlexGrid1.Col = 0
                        pMain.MSHFlexGrid1.CellBackColor = Color.Yellow
                    End If

                    ' Per-msr state is reset: the category and month counters, the month key (so
                    ' the next record always opens a month row), and the msr and category sums.
                    ' IRowH counts this block for the grand-total test at the end.
                    iCnt = 0
                    strSMonth1 = ""
                    strSMonth = ""
                    GSaleAmt = 0.0#
                    GRetSAmt = 0.0#
                    GCreditAmt = 0.0#
                    GExpCAmt = 0.0#
                    GBrkCAmt = 0.0#
                    iCnt2 = 0
                    IRowH = IRowH + 1
                    GSaleAmt1 = 0.0#
                    GRetSAmt1 = 0.0#
                    GCreditAmt1 = 0.0#
                    GExpCAmt1 = 0.0#
                    GBrkCAmt1 = 0.0#
                End If
                strMSR = RstMainH.Fields("MSR").Value

                ' Category break, category mode only; it runs after the msr break, so a new msr's
                ' first category gets its heading inside the new block.
                If iPmsBaseno = 1 Then
                    PCategory1 = RstMainH.Fields("PCategory").Value
                    If PCategory1 <> PCategory Then
                        ' GROUP TOTAL for the category just finished, written only when it spanned
                        ' more than one month row.
                        If iCnt > 1 Then
                            IRow = pMain.MSHFlexGrid1.Rows
                            pMain.MSHFlexGrid1.Rows = IRow + 1
                            pMain.MSHFlexGrid1.set_TextMatrix(IRow, 0, "GROUP TOTAL")
                            If P_Rt = 1 Then
                                pMain.MSHFlexGrid1.set_TextMatrix(IRow, 1, Math.Round(Val(GSaleAmt1)))
                            Else
                                pMain.MSHFlexGrid1.set_TextMatrix(IRow, 1, Format(Val(GSaleAmt1), "########0.00"))
                            End If
                            If P_Rt = 1 Then
                                pMain.MSHFlexGrid1.set_TextMatrix(IRow, 2, Math.Round(Val(GRetSAmt1)))
                            Else
                                pMain.MSHFlexGrid1.set_TextMatrix(IRow, 2, Format(Val(GRetSAmt1), "########0.00"))
                            End If
                            'Breakage
                            If P_Rt = 1 Then
                                pMain.MSHFlexGrid1.set_TextMatrix(IRow, 3, Math.Round(Val(GCreditAmt1)))
                            Else
                                pMain.MSHFlexGrid1.set_TextMatrix(IRow, 3, Format(Val(GCreditAmt1), "########0.00"))
                            End If
                            If P_Rt = 1 Then
                                pMain.MSHFlexGrid1.set_TextMatrix(IRow, 4, Math.Round(Val(GExpCAmt1)))
                            Else
                                pMain.MSHFlexGrid1.set_TextMatrix(IRow, 4, Format(Val(GExpCAmt1), "########0.00"))
                            End If
                            If P_Rt = 1 Then
                                pMain.MSHFlexGrid1.set_TextMatrix(IRow, 5, Math.Round(Val(GBrkCAmt1)))
                            Else
                                pMain.MSHFlexGrid1.set_TextMatrix(IRow, 5, Format(Val(GBrkCAmt1), "########0.00"))
                            End If
                        End If
                        ' The category name row is bold rather than yellow. iCnt2 counts it toward
                        ' the msr's MSR TOTAL test, and clearing the month key makes the
                        ' category's first record open a fresh month row.
                        IRow = pMain.MSHFlexGrid1.Rows
                        pMain.MSHFlexGrid1.Rows = IRow + 1
                        pMain.MSHFlexGrid1.set_TextMatrix(IRow, 0, RstMainH.Fields("PCategory").Value)
                        pMain.MSHFlexGrid1.Row = IRow
                        pMain.MSHFlexGrid1.Col = 0
                        pMain.MSHFlexGrid1.CellFontBold = True
                        iCnt = 0
                        iCnt2 = iCnt2 + 1
                        strSMonth1 = ""
                        strSMonth = ""
                        GSaleAmt1 = 0.0#
                        GRetSAmt1 = 0.0#
                        GCreditAmt1 = 0.0#
                        GExpCAmt1 = 0.0#
                        GBrkCAmt1 = 0.0#
                    End If
                    PCategory = RstMainH.Fields("PCategory").Value
                End If

                ' Month break: a new row labelled with the 'MMM yy' text is added and the S sums
                ' restart. IRow is left pointing at this row, and every later record of the same
                ' month rewrites it, so after the month's last record it shows the full month
                ' sums.
                strSMonth1 = RstMainH.Fields("Smonth").Value
                If strSMonth1 <> strSMonth Then
                    IRow = pMain.MSHFlexGrid1.Rows
                    pMain.MSHFlexGrid1.Rows = IRow + 1
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 0, strSMonth1)
                    SSaleAmt = 0.0#
                    SRetSAmt = 0.0#
                    SCreditAmt = 0.0#
                    SExpCAmt = 0.0#
                    SBrkCAmt = 0.0#
                    ' The month counts toward the category subtotal test in category mode and
                    ' toward the MSR TOTAL test in the plain layout.
                    If iPmsBaseno = 1 Then
                        iCnt = iCnt + 1
                    Else
                        iCnt2 = iCnt2 + 1
                    End If
                End If

                strSMonth = RstMainH.Fields("Smonth").Value
                ' Amt is rounded to two decimals through Format before any scaling; a Null Amt
                ' counts as 0.
                If Not IsDBNull(RstMainH.Fields("Amt").Value) Then
                    Amount = Format(RstMainH.Fields("Amt").Value, "########0.00")
                Else
                    Amount = 0.0#
                End If
                If Not IsDBNull(RstMainH.Fields("Per").Value) Then
                    msrrper = RstMainH.Fields("Per").Value
                Else
                    msrrper = 0.0#
                End If
                ' Only a positive amount with a positive share is scaled. For example, Amt
                ' 12345.678 becomes 12345.68, and with Per 40 it becomes 4938.272, stored as
                ' 4938.27 after the Format below. Owner-based and transfer rows carry Per '0' and
                ' keep their full amount, and zero or negative amounts are never scaled.
                If Val(Amount) > 0 And Val(msrrper) > 0 Then
                    Amount = (Val(Amount) * Val(msrrper)) / 100
                End If
                Amount = Format(Val(Amount), "########0.00")

                ' Type arrives as text and is compared with integers at run time, so '1' = 1 is
                ' true. Types 1 and 9 add to the month, msr, report and category sale sums, and
                ' type 10 subtracts from all four. The net effect moves a transferred sale from
                ' the giving msr to the receiving one.
                If RstMainH.Fields("Type").Value = 1 Or RstMainH.Fields("Type").Value = 9 Then
                    SSaleAmt = Val(SSaleAmt) + Val(Amount)
                    GSaleAmt = Val(GSaleAmt) + Val(Amount)
                    TSaleAmt = Val(TSaleAmt) + Val(Amount)
                    GSaleAmt1 = Val(GSaleAmt1) + Val(Amount)
                End If
                If RstMainH.Fields("Type").Value = 10 Then
                    SSaleAmt = Val(SSaleAmt) - Val(Amount)
                    GSaleAmt = Val(GSaleAmt) - Val(Amount)
                    TSaleAmt = Val(TSaleAmt) - Val(Amount)
                    GSaleAmt1 = Val(GSaleAmt1) - Val(Amount)
                End If

                ' Credit rows (type 2) and received transfer credits (type 11) go to column 2, 3
                ' or 4 according to Status 'F', 'B' or 'E'. A row with any other status reaches
                ' none of those columns but is still added to the column 5 sums.
                If RstMainH.Fields("Type").Value = 2 Or RstMainH.Fields("Type").Value = 11 Then
                    If RstMainH.Fields("Status").Value = "F" Then
                        SRetSAmt = Val(SRetSAmt) + Val(Amount)
                        GRetSAmt = Val(GRetSAmt) + Val(Amount)
                        TRetSAmt = Val(TRetSAmt) + Val(Amount)
                        GRetSAmt1 = Val(GRetSAmt1) + Val(Amount)
                    ElseIf RstMainH.Fields("Status").Value = "B" Then
                        SCreditAmt = Val(SCreditAmt) + Val(Amount)
                        GCreditAmt = Val(GCreditAmt) + Val(Amount)
                        TCreditAmt = Val(TCreditAmt) + Val(Amount)
                        GCreditAmt1 = Val(GCreditAmt1) + Val(Amount)
                    ElseIf RstMainH.Fields("Status").Value = "E" Then
                        SExpCAmt = Val(SExpCAmt) + Val(Amount)
                        GExpCAmt = Val(GExpCAmt) + Val(Amount)
                        TExpCAmt = Val(TExpCAmt) + Val(Amount)
                        GExpCAmt1 = Val(GExpCAmt1) + Val(Amount)
                    End If
                    SBrkCAmt = Val(SBrkCAmt) + Val(Amount)
                    GBrkCAmt = Val(GBrkCAmt) + Val(Amount)
                    TBrkCAmt = Val(TBrkCAmt) + Val(Amount)
                    GBrkCAmt1 = Val(GBrkCAmt1) + Val(Amount)
                End If
                ' Type 12 is the giving side of a transfer credit. It is taken off both column 2
                ' and column 5, mirroring type 11 on the receiving msr.
                If RstMainH.Fields("Type").Value = 12 Then
                    SRetSAmt = Val(SRetSAmt) - Val(Amount)
                    GRetSAmt = Val(GRetSAmt) - Val(Amount)
                    TRetSAmt = Val(TRetSAmt) - Val(Amount)
                    GRetSAmt1 = Val(GRetSAmt1) - Val(Amount)
                    SBrkCAmt = Val(SBrkCAmt) - Val(Amount)
                    GBrkCAmt = Val(GBrkCAmt) - Val(Amount)
                    TBrkCAmt = Val(TBrkCAmt) - Val(Amount)
                    GBrkCAmt1 = Val(GBrkCAmt1) - Val(Amount)
                End If

                ' The current month row, found through IRow, is overwritten with the month's
                ' running sums after every record, whether or not the record changed them.
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 1, Math.Round(Val(SSaleAmt)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 1, Format(Val(SSaleAmt), "########0.00"))
                End If
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 2, Math.Round(Val(SRetSAmt)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 2, Format(Val(SRetSAmt), "########0.00"))
                End If
                'Breakage
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 3, Math.Round(Val(SCreditAmt)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 3, Format(Val(SCreditAmt), "########0.00"))
                End If
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 4, Math.Round(Val(SExpCAmt)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 4, Format(Val(SExpCAmt), "########0.00"))
                End If
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 5, Math.Round(Val(SBrkCAmt)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 5, Format(Val(SBrkCAmt), "########0.00"))
                End If
                RstMainH.MoveNext()
            End While
            ' The main recordset is closed before the closing total rows are written.
            If Not IsNothing(RstMainH) Then
                If RstMainH.State = 1 Then RstMainH.Close()
                RstMainH = Nothing
            End If
            ' The final category of the last msr gets its GROUP TOTAL here, since no later row
            ' triggers a break for it.
            If iCnt > 1 And iPmsBaseno = 1 Then

                IRow = pMain.MSHFlexGrid1.Rows
                pMain.MSHFlexGrid1.Rows = IRow + 1
                pMain.MSHFlexGrid1.set_TextMatrix(IRow, 0, "GROUP TOTAL")
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 1, Math.Round(Val(GSaleAmt1)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 1, Format(Val(GSaleAmt1), "########0.00"))
                End If
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 2, Math.Round(Val(GRetSAmt1)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 2, Format(Val(GRetSAmt1), "########0.00"))
                End If
                'Breakage
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 3, Math.Round(Val(GCreditAmt1)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 3, Format(Val(GCreditAmt1), "########0.00"))
                End If
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 4, Math.Round(Val(GExpCAmt1)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 4, Format(Val(GExpCAmt1), "########0.00"))
                End If
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 5, Math.Round(Val(GBrkCAmt1)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 5, Format(Val(GBrkCAmt1), "########0.00"))
                End If
            End If

            ' MSR TOTAL for the last msr. With a single msr block (IRowH is 1), IRow is refreshed
            ' and a blank separator is added. With several blocks, IRow still points at the last
            ' row written, so setting Rows to IRow + 1 leaves the row count unchanged and adds no
            ' separator.
            If iCnt2 > 1 Then
                If Not IRowH > 1 Then
                    IRow = pMain.MSHFlexGrid1.Rows
                End If
                pMain.MSHFlexGrid1.Rows = IRow + 1

                IRow = pMain.MSHFlexGrid1.Rows
                pMain.MSHFlexGrid1.Rows = IRow + 1
                pMain.MSHFlexGrid1.set_TextMatrix(IRow, 0, "MSR TOTAL")
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 1, Math.Round(Val(GSaleAmt)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 1, Format(Val(GSaleAmt), "########0.00"))
                End If
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 2, Math.Round(Val(GRetSAmt)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 2, Format(Val(GRetSAmt), "########0.00"))
                End If
                'Breakage
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 3, Math.Round(Val(GCreditAmt)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 3, Format(Val(GCreditAmt), "########0.00"))
                End If
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 4, Math.Round(Val(GExpCAmt)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 4, Format(Val(GExpCAmt), "########0.00"))
                End If
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 5, Math.Round(Val(GBrkCAmt)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 5, Format(Val(GBrkCAmt), "########0.00"))
                End If
            End If

            ' The report-wide total from the T sums follows a blank row. It is written only when
            ' more than one msr block was printed, because with one msr it would repeat the MSR
            ' TOTAL.
            If IRowH > 1 Then
                IRow = pMain.MSHFlexGrid1.Rows
                pMain.MSHFlexGrid1.Rows = IRow + 1

                IRow = pMain.MSHFlexGrid1.Rows
                pMain.MSHFlexGrid1.Rows = IRow + 1
                pMain.MSHFlexGrid1.set_TextMatrix(IRow, 0, "G TOTAL : ")
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 1, Math.Round(Val(TSaleAmt)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 1, Format(Val(TSaleAmt), "########0.00"))
                End If
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 2, Math.Round(Val(TRetSAmt)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 2, Format(Val(TRetSAmt), "########0.00"))
                End If
                'Breakage
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 3, Math.Round(Val(TCreditAmt)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 3, Format(Val(TCreditAmt), "########0.00"))
                End If
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 4, Math.Round(Val(TExpCAmt)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 4, Format(Val(TExpCAmt), "########0.00"))
                End If
                If P_Rt = 1 Then
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 5, Math.Round(Val(TBrkCAmt)))
                Else
                    pMain.MSHFlexGrid1.set_TextMatrix(IRow, 5, Format(Val(TBrkCAmt), "########0.00"))
                End If
            End If
        End If

        ' A trailing blank row is added, row 0 is fixed as the header, and the selection moves to
        ' the first data cell.
        pMain.MSHFlexGrid1.Rows = pMain.MSHFlexGrid1.Rows + 1
        pMain.MSHFlexGrid1.FixedRows = 1
        pMain.MSHFlexGrid1.Row = 1
        pMain.MSHFlexGrid1.Col = 0
        pMain.Label3.Font = New Font(pMain.Label3.Font.Name.ToString, pMain.Label3.Font.Size, FontStyle.Bold)
        ' The heading shows the range from cdt1 and cdt2 as 'MMM yy'; the rows themselves were
        ' filtered only by P_TMonth.
        pMain.Label3.Text = "MSR Wise Sale Vs Credit Analysis From : " & Format(cdt1, "MMM yy") & " To " & Format(cdt2, "MMM yy")
        pMain.Text = "|| MSR Wise Sale Vs Credit Analysis ||"
        pMain.Show()

        pmsCloseProcess(iCnt1)

        ' The log entry gets the form caption and at most the first 200 characters of the heading,
        ' taken with Mid's 1-based start.
        WriteUserlog(pMain.Text(), Mid(pMain.Label3.Text(), 1, 200), constring, LoginOperator)

        ' References are dropped and the connection is closed only after the grid is filled and
        ' logged. GC.Collect then forces an immediate garbage collection.
        pMain = Nothing
        DbCon.Close()
        RstMainH = Nothing
        RstMain = Nothing
        GC.Collect()

    End Sub

End Class
