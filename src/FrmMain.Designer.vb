<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents ComboBox1 As ComboBox
    Friend WithEvents ComboBox2 As ComboBox
    Friend WithEvents TrackBar1 As TrackBar
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents CheckBox2 As CheckBox
    Friend WithEvents CheckBox3 As CheckBox
    Friend WithEvents Button1 As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Timer1 As Timer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ComboBox1 = New ComboBox With {.Location = New Point(12, 12), .Size = New Size(300, 21)}
        Me.Button1 = New Button With {.Location = New Point(320, 11), .Size = New Size(72, 23), .Text = "Start"}
        Me.ComboBox2 = New ComboBox With {.Location = New Point(12, 42), .Size = New Size(380, 21), .DropDownStyle = ComboBoxStyle.DropDownList}
        Me.TrackBar1 = New TrackBar With {.Location = New Point(12, 72), .Size = New Size(300, 45), .Maximum = 100, .TickFrequency = 10}
        Me.CheckBox3 = New CheckBox With {.Location = New Point(320, 76), .Size = New Size(72, 20), .Text = "Mute"}
        Me.CheckBox1 = New CheckBox With {.Location = New Point(12, 120), .Size = New Size(120, 20), .Text = "Auto start"}
        Me.CheckBox2 = New CheckBox With {.Location = New Point(140, 120), .Size = New Size(120, 20), .Text = "Always on top"}
        Me.Label1 = New Label With {.Location = New Point(12, 148), .Size = New Size(380, 20)}
        Me.Timer1 = New Timer(Me.components) With {.Interval = 1000}
        Me.ClientSize = New Size(404, 176)
        Me.Controls.AddRange(New Control() {Me.ComboBox1, Me.Button1, Me.ComboBox2, Me.TrackBar1, Me.CheckBox3, Me.CheckBox1, Me.CheckBox2, Me.Label1})
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.StartPosition = FormStartPosition.Manual
    End Sub

End Class
