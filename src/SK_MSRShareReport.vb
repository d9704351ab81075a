Option Strict Off
Option Explicit On

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Monthly MSR party sharing: every party share dated from cdt1 to cdt2 with its party, MSR,
    ''' share % and month, under a heading row per HQtr (P_RTYPE 1) or per MSR (P_RTYPE 2), and the
    ''' number of shares at the end.
    ''' </summary>
    Public Sub SK_MSRShareReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, _
                   ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal LoginOperator As String, _
                   Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs, so a failed open or query does
        ' not stop the later grid and log steps.
        On Error Resume Next
        Dim log As New clsPmsErrorLog()
        Dim adoCity As New ADODB.Connection
        adoCity.Open(constring)
        Dim adoCustomer As ADODB.Recordset
        Dim prm As New List(Of Object)
        ' The third column holds whichever of MSR and HQtr is not the grouping key, because the
        ' grouping key already appears in the heading rows.
        Dim heading() As String = {"S NO ", " PARTY NAME ", IIf(Val(P_RTYPE) = 1, " MSR NAME ", " HQtr "), " MSR PER ", " DATE "}
        ' Widths are in twips, the grid's unit, one per column in heading order.
        Dim widths() As Integer = {1000, 3500, 3500, 1200, 1500}
        Dim grp As String = Nothing, grp1 As String
        Dim i As Integer, pcount As Integer

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "MONTHLY MSR PARTY SHARING REPORT"
        myform.Label3.Text = "Monthly MSR Party Sharing Report " & IIf(Val(P_RTYPE) = 1, "Head Quarter", "M.S.R.") & " Wise From: " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(5)
        myform.MSHFlexGrid1.FixedCols = 0
        For i = 0 To 4
            myform.MSHFlexGrid1.set_TextMatrix(0, i, heading(i))
            myform.MSHFlexGrid1.set_ColWidth(i, widths(i))
            ' Alignment 7 is right-centre and is used only for the share % column; 1 is
            ' left-centre for every other column.
            myform.MSHFlexGrid1.set_ColAlignment(i, IIf(i = 3, 7, 1))
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, IIf(i = 3, 7, 1))
        Next

        ' The two dates fill the query's two ? placeholders in order, cdt1 then cdt2.
        prm.Add(cdt1)
        prm.Add(cdt2)
        ' Ordering by the grouping key first keeps each group's rows together, which the heading
        ' test in the loop relies on.
        adoCustomer = AsmOpenStaticRecordset(adoCity, "Select partysharedetail.sno, partysharedetail.sdate, partysharedetail.msrper, party.pname, party.pcode, msr.msrname, msr.msrno As msrno1, district.districtname " & _
                                             "From ((partysharedetail Left Join party On party.pcode = partysharedetail.partycode) Left Join msr On msr.msrno = partysharedetail.msrno) Left Join district On party.partydistrict = district.districtno " & _
                                             "Where partysharedetail.sdate Between ? And ? Order By " & IIf(Val(P_RTYPE) = 1, "district.districtname, party.pname, msr.msrname", "msr.msrname, party.pname"), prm)
        Do While Not adoCustomer.EOF
            ' Appending "" turns a null field into an empty string, so shares with no district or
            ' MSR fall under one blank heading.
            grp1 = IIf(Val(P_RTYPE) = 1, adoCustomer.Fields("districtname").Value & "", adoCustomer.Fields("msrname").Value & "")
            ' The pcount test forces a heading before the first record, because in VB the starting
            ' Nothing in grp compares equal to an empty grp1.
            If grp1 <> grp Or pcount = 0 Then
                i = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(i, 1, grp1)
                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                grp = grp1
            End If
            ' Each record gets its own row directly after its group's heading row.
            i = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, adoCustomer.Fields("sno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i, 1, adoCustomer.Fields("pname").Value & "   " & adoCustomer.Fields("pcode").Value)
            If Val(P_RTYPE) = 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 2, adoCustomer.Fields("msrname").Value & "    " & adoCustomer.Fields("msrno1").Value)
            Else
                myform.MSHFlexGrid1.set_TextMatrix(i, 2, adoCustomer.Fields("districtname").Value & "")
            End If
            myform.MSHFlexGrid1.set_TextMatrix(i, 3, adoCustomer.Fields("msrper").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(adoCustomer.Fields("sdate").Value, " MMM. yyyy"))
            pcount = pcount + 1
            adoCustomer.MoveNext()
        Loop
        adoCustomer.Close()

        ' Adding 1 leaves a blank row before the total. For example, with 10 rows i becomes 11, so
        ' row 10 stays empty.
        i = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Rows = i + 1
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 1, "TOTAL")
        myform.MSHFlexGrid1.set_TextMatrix(i, 2, pcount)
        ' Freezing row 0 only after all rows exist keeps just the heading row fixed.
        myform.MSHFlexGrid1.FixedRows = 1

        ' A letterformat of 0 shows the form; any other value fills it but keeps it hidden.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' The log gets at most the first 200 characters of the report caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        adoCity.Close()
        GC.Collect()
    End Sub

End Class
