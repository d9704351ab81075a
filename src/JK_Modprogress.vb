''' <summary>
''' The progress window some reports show while they fill the grid: a title, a details line and
''' a Cancel button. The report polls JK_ReSetProgressbar and stops once it returns True.
''' </summary>
Module JK_Modprogress
    Private JK_Progress As JK_FrmProgress
    Friend JK_Cancelled As Boolean

    ''' <summary>
    ''' Shows the window, modeless, over Frm when that is a form. The three last arguments are the
    ''' callers' and carry nothing the window uses.
    ''' </summary>
    Public Sub JK_ShowProgressbar(ByVal Title As String, ByVal Details As String, Optional ByVal Frm As Object = Nothing, Optional ByVal Unused4 As Object = 0, Optional ByVal Unused5 As Object = 0, Optional ByVal Unused6 As Object = "")
        JK_CloseProgressbar()
        JK_Cancelled = False
        JK_Progress = New JK_FrmProgress
        If TypeOf Frm Is System.Windows.Forms.Form Then
            JK_Progress.Show(CType(Frm, System.Windows.Forms.Form))
        Else
            JK_Progress.Show()
        End If
        JK_ReSetProgressbar(Title, Details)
    End Sub

    ''' <summary>
    ''' Puts the texts on the window and lets it paint and take the Cancel click. Returns True once
    ''' the user has cancelled, and then closes the window, since the report stops at once.
    ''' </summary>
    Public Function JK_ReSetProgressbar(ByVal Title As String, ByVal Details As String, Optional ByVal Unused3 As Object = 0, Optional ByVal Unused4 As Object = 0, Optional ByVal Unused5 As Object = "", Optional ByVal Unused6 As Object = -1) As Boolean
        If Not JK_Progress Is Nothing Then
            JK_Progress.Text = Title
            JK_Progress.lblDetails.Text = Details
            System.Windows.Forms.Application.DoEvents()
        End If
        If JK_Cancelled Then JK_CloseProgressbar()
        Return JK_Cancelled
    End Function

    Public Sub JK_CloseProgressbar()
        If Not JK_Progress Is Nothing Then
            JK_Progress.Close()
            JK_Progress = Nothing
        End If
    End Sub
End Module

Public Class JK_FrmProgress
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblDetails As System.Windows.Forms.Label
    Public WithEvents cmdCancel As System.Windows.Forms.Button

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.lblDetails = New System.Windows.Forms.Label
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblDetails
        '
        Me.lblDetails.Location = New System.Drawing.Point(12, 15)
        Me.lblDetails.Size = New System.Drawing.Size(296, 20)
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(122, 45)
        Me.cmdCancel.Size = New System.Drawing.Size(75, 25)
        Me.cmdCancel.Text = "&Cancel"
        '
        'JK_FrmProgress
        '
        Me.ClientSize = New System.Drawing.Size(320, 80)
        Me.Controls.Add(Me.lblDetails)
        Me.Controls.Add(Me.cmdCancel)
        Me.ControlBox = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        JK_Cancelled = True
    End Sub
End Class
