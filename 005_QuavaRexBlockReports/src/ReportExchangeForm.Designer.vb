Partial Class ReportExchangeForm
    Inherits Form

    Private ReadOnly _destination As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 230}
    Private ReadOnly _token As New TextBox With {.UseSystemPasswordChar = True, .Width = 310}
    Private ReadOnly _email As New TextBox With {.Width = 200}
    Private ReadOnly _password As New TextBox With {.UseSystemPasswordChar = True, .Width = 200}
    Private ReadOnly _works As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "Name", .Width = 230}
    Private ReadOnly _content As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Both, .WordWrap = False}
    Private ReadOnly _status As New Label With {.AutoSize = True}
    Private ReadOnly _connect As New Button With {.Text = "Conectar MINETRACK", .AutoSize = True}
    Private ReadOnly _send As New Button With {.Text = "Enviar", .AutoSize = True}
    Private ReadOnly _timer As New Timer With {.Interval = 700}

End Class
