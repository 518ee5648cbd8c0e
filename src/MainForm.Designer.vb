Partial Class MainForm
    Inherits Form

    Private ReadOnly numVars As New NumericUpDown With {.Minimum = 1, .Maximum = 20, .Value = 2, .Width = 65}
    Private ReadOnly numConstraints As New NumericUpDown With {.Minimum = 1, .Maximum = 30, .Value = 3, .Width = 65}
    Private ReadOnly cmbDirection As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 150}
    Private ReadOnly gridObjective As New DataGridView()
    Private ReadOnly gridConstraints As New DataGridView()
    Private ReadOnly output As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .ReadOnly = True, .Font = New Font("Consolas", 10)}
    Private ReadOnly lblFunction As New Label With {.AutoSize = False, .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .ForeColor = Color.DarkBlue, .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly lblResult As New Label With {.AutoSize = True, .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
End Class
