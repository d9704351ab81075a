''' <summary>
''' The date range dialog that Sk_CallDateDialog and Sk_CallDateDialog_g28042018 show. A box left
''' blank falls back to the Company year there. Cancel, or closing the window any other way,
''' leaves AccessibleDescription "1", which Sk_CallDateDialog turns into 5 so the report ends.
''' </summary>
Public Class SK_FrmDateDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' 1 makes OK accept only dates inside the Company's financial year (Sk_MskDateValidate type 1).
    ''' </summary>
    Public CheckFinYearjk As Integer

    Public WithEvents MaskedTextBox1 As System.Windows.Forms.MaskedTextBox
    Public WithEvents MaskedTextBox2 As System.Windows.Forms.MaskedTextBox
    Public WithEvents cmdOk As System.Windows.Forms.Button
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.MaskedTextBox1 = New System.Windows.Forms.MaskedTextBox
        Me.MaskedTextBox2 = New System.Windows.Forms.MaskedTextBox
        Me.cmdOk = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Size = New System.Drawing.Size(80, 20)
        Me.Label1.Text = "From Date"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(12, 45)
        Me.Label2.Size = New System.Drawing.Size(80, 20)
        Me.Label2.Text = "To Date"
        '
        'MaskedTextBox1
        '
        Me.MaskedTextBox1.Location = New System.Drawing.Point(100, 12)
        Me.MaskedTextBox1.Mask = "##/##/####"
        Me.MaskedTextBox1.Size = New System.Drawing.Size(90, 20)
        Me.MaskedTextBox1.TabIndex = 0
        '
        'MaskedTextBox2
        '
        Me.MaskedTextBox2.Location = New System.Drawing.Point(100, 42)
        Me.MaskedTextBox2.Mask = "##/##/####"
        Me.MaskedTextBox2.Size = New System.Drawing.Size(90, 20)
        Me.MaskedTextBox2.TabIndex = 1
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(30, 80)
        Me.cmdOk.Size = New System.Drawing.Size(75, 25)
        Me.cmdOk.TabIndex = 2
        Me.cmdOk.Text = "&OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(115, 80)
        Me.cmdCancel.Size = New System.Drawing.Size(75, 25)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "&Cancel"
        '
        'SK_FrmDateDialog
        '
        Me.AcceptButton = Me.cmdOk
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(210, 120)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.MaskedTextBox1)
        Me.Controls.Add(Me.MaskedTextBox2)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.cmdCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Select The Range"
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Closes with OK only when both boxes pass Sk_MskDateValidate; it has shown its message
    ''' otherwise and the dialog stays open.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        If Sk_MskDateValidate(MaskedTextBox1, CheckFinYearjk) = False Then
            MaskedTextBox1.Focus()
            Exit Sub
        End If
        If Sk_MskDateValidate(MaskedTextBox2, CheckFinYearjk) = False Then
            MaskedTextBox2.Focus()
            Exit Sub
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub SK_FrmDateDialog_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Me.DialogResult <> System.Windows.Forms.DialogResult.OK Then
            Me.AccessibleDescription = "1"
        End If
    End Sub
End Class
