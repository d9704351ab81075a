Imports System.Text.RegularExpressions

''' <summary>
''' The selection dialog the reports show before they run: up to four tick lists, a figure box
''' (Text1), an option box (Check1) and a reject box. The caller reads the grids back after
''' Sk_LoadCusparty returns: column 1 holds 1 for a ticked row and 0 otherwise, columns 2 on hold
''' the list's fields in order.
''' </summary>
Module Sk_ModCusparty
    Private FrmCusparty As SK_FrmCuspartyDialog

    ''' <summary>
    ''' The dialog that was shown last. Once it has been closed the next use gets a fresh one, so
    ''' a caller may set Text1 or Check1 before Sk_LoadCusparty shows it.
    ''' </summary>
    Public ReadOnly Property SK_FrmCusparty As SK_FrmCuspartyDialog
        Get
            If FrmCusparty Is Nothing OrElse FrmCusparty.IsDisposed Then
                FrmCusparty = New SK_FrmCuspartyDialog
            End If
            Return FrmCusparty
        End Get
    End Property

    ''' <summary>
    ''' Fills and shows SK_FrmCusparty. Each list k takes seven arguments: its source, 1 when the
    ''' source is a comma list ("|SL|SALE, TRANSFEROUT"; |SL| ticks the item beforehand) or 0 when
    ''' it is SQL run on the connection (ending "::2=1" or " 2=1": only rows whose field 2 matches
    ''' field 1 of a ticked row of the list before), its column captions and widths in twips (comma
    ''' lists, one per field), the grid's alignment of each column (1, left), 1 for many
    ''' ticks or 2 for one, and the connection. A list with an empty source stays hidden with only
    ''' its header row. Text1 shows when Text1Caption is given, Check1 when Check1Caption is. The
    ''' Unused arguments are passed by the callers but carry nothing the dialog uses.
    ''' </summary>
    Public Sub Sk_LoadCusparty(Optional ByVal Source1 As Object = "", Optional ByVal IsList1 As Object = 0, Optional ByVal Captions1 As Object = "", Optional ByVal Widths1 As Object = "", Optional ByVal Alignments1 As Object = "", Optional ByVal TickMode1 As Object = 0, Optional ByVal Conn1 As Object = Nothing,
                               Optional ByVal Unused8 As Object = 0, Optional ByVal Text1Caption As Object = "", Optional ByVal Check1Caption As Object = "",
                               Optional ByVal Source2 As Object = "", Optional ByVal IsList2 As Object = 0, Optional ByVal Captions2 As Object = "", Optional ByVal Widths2 As Object = "", Optional ByVal Alignments2 As Object = "", Optional ByVal TickMode2 As Object = 0, Optional ByVal Conn2 As Object = Nothing,
                               Optional ByVal Source3 As Object = "", Optional ByVal IsList3 As Object = 0, Optional ByVal Captions3 As Object = "", Optional ByVal Widths3 As Object = "", Optional ByVal Alignments3 As Object = "", Optional ByVal TickMode3 As Object = 0, Optional ByVal Conn3 As Object = Nothing,
                               Optional ByVal Source4 As Object = "", Optional ByVal IsList4 As Object = 0, Optional ByVal Captions4 As Object = "", Optional ByVal Widths4 As Object = "", Optional ByVal Alignments4 As Object = "", Optional ByVal TickMode4 As Object = 0, Optional ByVal Conn4 As Object = Nothing,
                               Optional ByVal Unused32 As Object = "", Optional ByVal Unused33 As Object = 0, Optional ByVal Unused34 As Object = 0, Optional ByVal Unused35 As Object = 0, Optional ByVal Unused36 As Object = 0, Optional ByVal Unused37 As Object = 0, Optional ByVal Unused38 As Object = 0, Optional ByVal Unused39 As Object = 0, Optional ByVal Unused40 As Object = False,
                               Optional ByVal FormCaption As Object = "", Optional ByVal Unused42 As Object = "", Optional ByVal Unused43 As Object = "", Optional ByVal Unused44 As Object = False)
        With SK_FrmCusparty
            .cbCheckReject.Checked = False
            .Text = FormCaption & ""
            .lblText1.Text = Text1Caption & ""
            .lblText1.Visible = (.lblText1.Text <> "")
            .Text1.Visible = (.lblText1.Text <> "")
            .Check1.Text = Check1Caption & ""
            .Check1.Visible = (.Check1.Text <> "")
            .FillGrid(1, Source1, IsList1, Captions1, Widths1, Alignments1, TickMode1, Conn1)
            .FillGrid(2, Source2, IsList2, Captions2, Widths2, Alignments2, TickMode2, Conn2)
            .FillGrid(3, Source3, IsList3, Captions3, Widths3, Alignments3, TickMode3, Conn3)
            .FillGrid(4, Source4, IsList4, Captions4, Widths4, Alignments4, TickMode4, Conn4)
            .ShowDialog()
        End With
    End Sub
End Module

''' <summary>
''' The form behind SK_FrmCusparty. OK closes it as it stands; Cancel, or closing the window any
''' other way, ticks cbCheckReject, which every caller reads as "no report".
''' </summary>
Public Class SK_FrmCuspartyDialog
    Inherits System.Windows.Forms.Form

    Public WithEvents MSHFlexGrid1 As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
    Public WithEvents MSHFlexGrid2 As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
    Public WithEvents MSHFlexGrid3 As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
    Public WithEvents MSHFlexGrid4 As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
    Public WithEvents lblCaption As System.Windows.Forms.Label
    Public WithEvents lblText1 As System.Windows.Forms.Label
    Public WithEvents Text1 As System.Windows.Forms.TextBox
    Public WithEvents Check1 As System.Windows.Forms.CheckBox
    Public WithEvents cbCheckReject As System.Windows.Forms.CheckBox
    Public WithEvents cmdOk As System.Windows.Forms.Button
    Public WithEvents cmdCancel As System.Windows.Forms.Button

    ' Per list: the rows as loaded (tick, then the fields), 2 for a one-tick list, and the
    ' (own field, field of the list before) pair a SQL source ended with.
    Private ListRows(4) As List(Of String())
    Private TickMode(4) As Integer
    Private Relation(4)() As Integer

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.lblCaption = New System.Windows.Forms.Label
        Me.MSHFlexGrid1 = New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        Me.MSHFlexGrid2 = New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        Me.MSHFlexGrid3 = New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        Me.MSHFlexGrid4 = New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        Me.lblText1 = New System.Windows.Forms.Label
        Me.Text1 = New System.Windows.Forms.TextBox
        Me.Check1 = New System.Windows.Forms.CheckBox
        Me.cbCheckReject = New System.Windows.Forms.CheckBox
        Me.cmdOk = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblCaption
        '
        Me.lblCaption.Location = New System.Drawing.Point(10, 8)
        Me.lblCaption.Size = New System.Drawing.Size(690, 20)
        '
        'MSHFlexGrid1 .. MSHFlexGrid4
        '
        Me.MSHFlexGrid1.Location = New System.Drawing.Point(10, 32)
        Me.MSHFlexGrid1.Size = New System.Drawing.Size(340, 210)
        Me.MSHFlexGrid2.Location = New System.Drawing.Point(360, 32)
        Me.MSHFlexGrid2.Size = New System.Drawing.Size(340, 210)
        Me.MSHFlexGrid3.Location = New System.Drawing.Point(10, 250)
        Me.MSHFlexGrid3.Size = New System.Drawing.Size(340, 210)
        Me.MSHFlexGrid4.Location = New System.Drawing.Point(360, 250)
        Me.MSHFlexGrid4.Size = New System.Drawing.Size(340, 210)
        '
        'lblText1
        '
        Me.lblText1.Location = New System.Drawing.Point(10, 473)
        Me.lblText1.Size = New System.Drawing.Size(230, 20)
        '
        'Text1
        '
        Me.Text1.Location = New System.Drawing.Point(245, 470)
        Me.Text1.Size = New System.Drawing.Size(80, 20)
        '
        'Check1
        '
        Me.Check1.Location = New System.Drawing.Point(360, 470)
        Me.Check1.Size = New System.Drawing.Size(340, 20)
        '
        'cbCheckReject
        '
        Me.cbCheckReject.Location = New System.Drawing.Point(10, 505)
        Me.cbCheckReject.Size = New System.Drawing.Size(120, 20)
        Me.cbCheckReject.Text = "Reject"
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(540, 502)
        Me.cmdOk.Size = New System.Drawing.Size(75, 25)
        Me.cmdOk.Text = "&OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(625, 502)
        Me.cmdCancel.Size = New System.Drawing.Size(75, 25)
        Me.cmdCancel.Text = "&Cancel"
        '
        'SK_FrmCuspartyDialog
        '
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(710, 540)
        Me.Controls.Add(Me.lblCaption)
        Me.Controls.Add(Me.MSHFlexGrid1)
        Me.Controls.Add(Me.MSHFlexGrid2)
        Me.Controls.Add(Me.MSHFlexGrid3)
        Me.Controls.Add(Me.MSHFlexGrid4)
        Me.Controls.Add(Me.lblText1)
        Me.Controls.Add(Me.Text1)
        Me.Controls.Add(Me.Check1)
        Me.Controls.Add(Me.cbCheckReject)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.cmdCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
    End Sub

    Private Function Grid(ByVal k As Integer) As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        Return New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid() {Nothing, MSHFlexGrid1, MSHFlexGrid2, MSHFlexGrid3, MSHFlexGrid4}(k)
    End Function

    ''' <summary>
    ''' Loads list k from its comma list or SQL and lays out its header row: column 0 blank,
    ''' column 1 the tick, then one column per field.
    ''' </summary>
    Friend Sub FillGrid(ByVal k As Integer, ByVal Source As Object, ByVal IsList As Object, ByVal Captions As Object, ByVal Widths As Object, ByVal Alignments As Object, ByVal Mode As Object, ByVal Conn As Object)
        Dim src As String = Trim(Source & "")
        Dim rows As New List(Of String())
        Dim fields As Integer = 0
        TickMode(k) = Val(Mode & "")
        Relation(k) = Nothing
        If src <> "" And Val(IsList & "") = 1 Then
            fields = 1
            For Each item As String In Split(src, ",")
                Dim marks As Match = Regex.Match(Trim(item), "^(\|[A-Za-z]+\|)*")
                rows.Add(New String() {IIf(InStr(UCase(marks.Value), "|SL|") > 0, "1", "0"), Trim(Trim(item).Substring(marks.Length))})
            Next
        ElseIf src <> "" Then
            Dim rel As Match = Regex.Match(src, "^(.*?)(?:::|\s)(\d+)=(\d+)\s*$", RegexOptions.Singleline)
            If rel.Success Then
                src = rel.Groups(1).Value
                Relation(k) = New Integer() {CInt(rel.Groups(2).Value), CInt(rel.Groups(3).Value)}
            End If
            Dim rs As New ADODB.Recordset
            rs.Open(src, Conn, ADODB.CursorTypeEnum.adOpenStatic)
            fields = rs.Fields.Count
            Do While Not rs.EOF
                Dim row(fields) As String
                row(0) = "0"
                For i As Integer = 0 To fields - 1
                    row(i + 1) = rs.Fields(i).Value & ""
                Next
                rows.Add(row)
                rs.MoveNext()
            Loop
            rs.Close()
        End If

        Dim g As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid = Grid(k)
        g.Visible = (src <> "")
        g.Clear()
        g.Cols = fields + 2
        g.ColWidth(0) = 200
        g.ColWidth(1) = 300
        Dim caps() As String = Split(Captions & "", ",")
        Dim wids() As String = Split(Widths & "", ",")
        Dim aligns() As String = Split(Alignments & "", ",")
        For c As Integer = 0 To fields - 1
            If c <= UBound(caps) Then g.TextMatrix(0, c + 2) = Trim(caps(c))
            If c <= UBound(wids) AndAlso Val(wids(c)) > 0 Then g.ColWidth(c + 2) = Val(wids(c))
            If c <= UBound(aligns) AndAlso Trim(aligns(c)) <> "" Then g.ColAlignment(c + 2) = Val(aligns(c))
        Next
        ListRows(k) = rows
        ShowRows(k, rows)
    End Sub

    Private Sub ShowRows(ByVal k As Integer, ByVal rows As List(Of String()))
        Dim g As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid = Grid(k)
        g.Rows = rows.Count + 1
        For r As Integer = 0 To rows.Count - 1
            For c As Integer = 0 To UBound(rows(r))
                g.TextMatrix(r + 1, c + 1) = rows(r)(c)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Reloads the list after k when its SQL related it to list k: only the rows matching a
    ''' ticked row of list k, or any row it shows when none is ticked; and so on down the lists.
    ''' </summary>
    Private Sub FilterNext(ByVal k As Integer)
        If k >= 4 OrElse Relation(k + 1) Is Nothing Then Exit Sub
        Dim g As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid = Grid(k)
        Dim own As Integer = Relation(k + 1)(0) + 1
        Dim ticked As New List(Of String), shown As New List(Of String)
        For r As Integer = 1 To g.Rows - 1
            shown.Add(g.TextMatrix(r, Relation(k + 1)(1) + 2))
            If g.TextMatrix(r, 1) = "1" Then ticked.Add(shown(r - 1))
        Next
        If ticked.Count = 0 Then ticked = shown
        ShowRows(k + 1, ListRows(k + 1).FindAll(Function(row) ticked.Contains(row(own))))
        FilterNext(k + 1)
    End Sub

    ''' <summary>
    ''' A click on a row toggles its tick; in a one-tick list the other ticks are cleared first.
    ''' </summary>
    Private Sub MSHFlexGrid_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MSHFlexGrid1.Click, MSHFlexGrid2.Click, MSHFlexGrid3.Click, MSHFlexGrid4.Click
        For k As Integer = 1 To 4
            Dim g As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid = Grid(k)
            If g Is sender AndAlso g.Row >= 1 Then
                Dim tick As String = IIf(g.TextMatrix(g.Row, 1) = "1", "0", "1")
                If TickMode(k) = 2 Then
                    For r As Integer = 1 To g.Rows - 1
                        g.TextMatrix(r, 1) = "0"
                    Next
                End If
                g.TextMatrix(g.Row, 1) = tick
                FilterNext(k)
            End If
        Next
    End Sub

    Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub SK_FrmCuspartyDialog_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Me.DialogResult <> System.Windows.Forms.DialogResult.OK Then
            cbCheckReject.Checked = True
        End If
    End Sub
End Class
