<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form_Pusta
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.JK_Status_Bar = New System.Windows.Forms.Panel()
        Me.TS_Lewy = New System.Windows.Forms.ToolStrip()
        Me.TSL_Status = New System.Windows.Forms.ToolStripLabel()
        Me.TS_Srodkowy = New System.Windows.Forms.ToolStrip()
        Me._Form_Opcje = New System.Windows.Forms.Button()
        Me.JK_Status_Bar.SuspendLayout()
        Me.SuspendLayout()
        '
        'JK_Status_Bar
        '
        Me.JK_Status_Bar.Controls.Add(Me.TS_Lewy)
        Me.JK_Status_Bar.Controls.Add(Me.TS_Srodkowy)
        Me.JK_Status_Bar.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.JK_Status_Bar.Name = "JK_Status_Bar"
        Me.JK_Status_Bar.Size = New System.Drawing.Size(384, 32)
        '
        'TS_Lewy
        '
        Me.TS_Lewy.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TS_Lewy.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.TS_Lewy.Items.Add(Me.TSL_Status)
        Me.TS_Lewy.Name = "TS_Lewy"
        '
        'TSL_Status
        '
        Me.TSL_Status.Name = "TSL_Status"
        '
        'TS_Srodkowy
        '
        Me.TS_Srodkowy.Dock = System.Windows.Forms.DockStyle.Right
        Me.TS_Srodkowy.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.TS_Srodkowy.Name = "TS_Srodkowy"
        Me.TS_Srodkowy.Visible = False
        '
        '_Form_Opcje
        '
        Me._Form_Opcje.Name = "_Form_Opcje"
        Me._Form_Opcje.Size = New System.Drawing.Size(70, 23)
        Me._Form_Opcje.Text = "Opcje"
        '
        'Form_Pusta
        '
        Me.ClientSize = New System.Drawing.Size(384, 261)
        Me.Controls.Add(Me._Form_Opcje)
        Me.Controls.Add(Me.JK_Status_Bar)
        Me.Name = "Form_Pusta"
        Me.JK_Status_Bar.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents JK_Status_Bar As System.Windows.Forms.Panel
    Public WithEvents TS_Lewy As System.Windows.Forms.ToolStrip
    Public WithEvents TSL_Status As System.Windows.Forms.ToolStripLabel
    Public WithEvents TS_Srodkowy As System.Windows.Forms.ToolStrip
    Public WithEvents _Form_Opcje As System.Windows.Forms.Button
End Class
