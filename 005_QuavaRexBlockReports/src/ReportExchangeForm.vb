' A dialog that shows block report data as CSV for MINETRACK or as JSON for the two Atalaya
' targets, and lets the user save it to a file or send it through a BlockReportApiSession. The
' selected destination index decides which serializer fills the text box, which inputs are enabled
' and which session send method runs. Connect and send both go through WorkAsync, whose _busy flag
' lets only one operation run at a time and keeps the form from closing while one runs. They share
' one CancellationTokenSource, which is cancelled when the user tries to close mid-operation. A
' timer re-reads _session.IsAllowed on every tick to keep the buttons current.
Imports System.Threading

Public NotInheritable Class ReportExchangeForm

    Private ReadOnly _session As RMFreeCore.Integrations.Minetrack.BlockReportApiSession
    ''' <summary>
    ''' The source is swapped for a new one when a close is attempted while busy. It is cancelled
    ''' and disposed in ReleaseResources.
    ''' </summary>
    Private _cancel As New CancellationTokenSource()
    ''' <summary>
    ''' This is an optional provider of stored credentials. It is consulted only when both the email
    ''' and password boxes are empty.
    ''' </summary>
    Private ReadOnly _credentials As Func(Of RMFreeCore.Integrations.Minetrack.MinetrackCredentials)
    Private ReadOnly _data As DataTable
    Private ReadOnly _config As ConfiguracionInformeNuevo
    ''' <summary>
    ''' Only WorkAsync sets and clears this flag. While it is true, new operations are ignored and
    ''' closing the form is vetoed.
    ''' </summary>
    Private _busy As Boolean

    Public Sub New(data As DataTable, config As ConfiguracionInformeNuevo, session As RMFreeCore.Integrations.Minetrack.BlockReportApiSession,
                   destination As Integer, Optional credentials As Func(Of RMFreeCore.Integrations.Minetrack.MinetrackCredentials) = Nothing)
        ' Permission is checked before any layout is built, so a denied session never produces a
        ' usable form. The caller gets the "ReportCompanyDenied" key as the exception message.
        If Not session.IsAllowed Then
            Throw New UnauthorizedAccessException("ReportCompanyDenied")
        End If

        QuavaRex.Display.DialogLayout.Begin(Me)

        _data = data
        _config = config
        _session = session
        _credentials = credentials
        Text = "ReportBLK · API"
        Size = New Drawing.Size(1050, 740)
        MinimumSize = New Drawing.Size(850, 600)
        StartPosition = FormStartPosition.CenterParent

        Dim layout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5,
            .Padding = New Padding(12)}
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 88))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
        ' The only percentage row is the content row, so it takes all the height the fixed rows
        ' leave.
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 55))

        ' Order matters: index 2 means MINETRACK everywhere, and indexes 0 and 1 are cast to
        ' ZalrirelBlockReportTarget when sending.
        _destination.Items.AddRange(New Object() {"Atalaya · Calculado", "Atalaya · Explotado", "MINETRACK"})
        Dim top As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        top.Controls.AddRange(New Control() {New Label With {.Text = "Destino:", .AutoSize = True}, _destination, New Label With {.Text = "Obra:", .AutoSize = True}, _works})
        layout.Controls.Add(top, 0, 0)
        Dim auth As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        auth.Controls.AddRange(New Control() {New Label With {.Text = "Usuario MINETRACK:", .AutoSize = True}, _email,
            New Label With {.Text = "Contraseña:", .AutoSize = True}, _password, _connect,
            New Label With {.Text = "Si se dejan vacíos, se utiliza el acceso MINETRACK configurado en RecMin. Las credenciales no se incluyen en el informe.", .AutoSize = True}})
        layout.Controls.Add(auth, 0, 1)
        Dim manual As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        manual.Controls.AddRange(New Control() {New Label With {.Text = "Token Atalaya (solo esta ventana):", .AutoSize = True}, _token})
        layout.Controls.Add(manual, 0, 2)
        layout.Controls.Add(_content, 0, 3)
        Dim bottom As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True}
        _status.MaximumSize = New Drawing.Size(650, 0)
        Dim save As New Button With {.Text = "Guardar archivo…", .AutoSize = True}
        bottom.Controls.Add(save)
        bottom.Controls.Add(_send)
        bottom.Controls.Add(_status)
        layout.Controls.Add(bottom, 0, 4)
        Controls.Add(layout)

        ' Handlers are attached before SelectedIndex is assigned below, so that assignment raises
        ' RefreshContent and fills the content box. A destination outside 0–2 makes that
        ' assignment throw.
        AddHandler _destination.SelectedIndexChanged, AddressOf RefreshContent
        AddHandler _connect.Click, AddressOf ConnectMinetrack
        AddHandler _send.Click, AddressOf SendContent
        AddHandler save.Click, AddressOf SaveContent
        ' While an operation runs, this cancels its token, installs a fresh source so the next
        ' operation does not start already cancelled, and vetoes the close. The user has to close
        ' again once WorkAsync clears _busy.
        AddHandler FormClosing, Sub(sender, e)
                                    If _busy Then
                                        Dim cancelled = _cancel
                                        _cancel = New CancellationTokenSource()
                                        cancelled.Cancel()
                                        e.Cancel = True
                                    End If
                                End Sub
        AddHandler FormClosed, AddressOf ReleaseResources
        AddHandler _timer.Tick, AddressOf UpdateButtons
        _destination.SelectedIndex = destination
        _timer.Start()
    End Sub

    Private Sub RefreshContent(sender As Object, e As EventArgs)
        Try
            Dim minetrack = _destination.SelectedIndex = 2
            ' If serialization throws, the content is emptied. SaveContent then does nothing and
            ' SendContent refuses, so stale text from another destination cannot be saved or sent.
            _content.Text = If(minetrack, IntercambioInformeNuevo.CsvClasico(_data, _config), IntercambioInformeNuevo.JsonClasico(_data, _config))
            _works.Enabled = minetrack
            _email.Enabled = minetrack
            _password.Enabled = minetrack
            _token.Enabled = Not minetrack
            ' This is only the immediate state. UpdateButtons recomputes _connect on every timer
            ' tick.
            _connect.Enabled = minetrack AndAlso _session.IsAllowed
        Catch ex As Exception
            _content.Text = ""
            _status.Text = ex.Message
        End Try
    End Sub

    Private Sub SaveContent(sender As Object, e As EventArgs)
        If _content.Text = "" Then Return
        Using dialog As New SaveFileDialog With {.Filter = If(_destination.SelectedIndex = 2, "CSV (*.csv)|*.csv", "JSON (*.json)|*.json"), .OverwritePrompt = True}
            ' UTF8Encoding(False) writes the file without a byte-order mark.
            If dialog.ShowDialog(Me) = DialogResult.OK Then IO.File.WriteAllText(dialog.FileName, _content.Text, New System.Text.UTF8Encoding(False))
        End Using
    End Sub

    ''' <summary>
    ''' If an operation is already running, this returns at once without running the action. The
    ''' Finally block re-enables the form whether the action succeeds, is cancelled or throws.
    ''' </summary>
    Private Async Function WorkAsync(action As Func(Of Task)) As Task
        If _busy Then Return
        _busy = True
        Enabled = False
        UseWaitCursor = True
        Try
            Await action()
        Catch ex As OperationCanceledException
            _status.Text = "Operación cancelada."
        Catch ex As Exception
            MessageBox.Show(Me, ReportError.Message(ex), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            _busy = False
            Enabled = True
            UseWaitCursor = False
        End Try
    End Function

    ''' <summary>
    ''' As an Async Sub handler, it relies on WorkAsync to catch every exception from the lambda.
    ''' </summary>
    Private Async Sub ConnectMinetrack(sender As Object, e As EventArgs)
        Await WorkAsync(Async Function() As Task
                            Dim credentialSet As RMFreeCore.Integrations.Minetrack.MinetrackCredentials = Nothing
                            ' Stored credentials are used only when both boxes are empty. For
                            ' example, if an email is typed with a blank password, credentials are
                            ' built from the boxes and the check below rejects them. If the
                            ' provider is absent or returns Nothing, the two empty boxes are used
                            ' and also rejected.
                            If _email.Text.Trim() = "" AndAlso _password.Text = "" Then
                                credentialSet = _credentials?.Invoke()
                            End If
                            If credentialSet Is Nothing Then
                                credentialSet = New RMFreeCore.Integrations.Minetrack.MinetrackCredentials(_email.Text.Trim(), _password.Text)
                            End If
                            If String.IsNullOrWhiteSpace(credentialSet.Email) OrElse String.IsNullOrWhiteSpace(credentialSet.Password) Then
                                Throw New ArgumentException("Introduce usuario y contraseña MINETRACK.")
                            End If
                            Dim works As IReadOnlyList(Of RMFreeCore.Integrations.Minetrack.MinetrackWork) = Await _session.ConnectMinetrackAsync(credentialSet, _cancel.Token)
                            ' ToArray binds a fixed snapshot of the returned works to the combo
                            ' box.
                            _works.DataSource = works.ToArray()
                            _status.Text = "Conectado. Revisa la obra y el contenido antes de enviar."
                        End Function)
    End Sub

    Private Async Sub SendContent(sender As Object, e As EventArgs)
        Await WorkAsync(Async Function() As Task
                            ' Permission is checked again at send time, because the constructor
                            ' check only applied when the form opened.
                            If Not _session.IsAllowed Then Throw New UnauthorizedAccessException("ReportCompanyDenied")
                            If _content.Text = "" Then Throw New ArgumentException("No hay contenido para enviar.")
                            ' The default button is No. Declining returns without an error and
                            ' leaves the status unchanged.
                            If MessageBox.Show(Me, $"¿Enviar el contenido mostrado a {_destination.Text}{If(_destination.SelectedIndex = 2, " · " & _works.Text, "")}?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
                            If _destination.SelectedIndex = 2 Then
                                Dim work = TryCast(_works.SelectedItem, RMFreeCore.Integrations.Minetrack.MinetrackWork)
                                If work Is Nothing Then
                                    Throw New ArgumentException("Conecta y selecciona una obra MINETRACK.")
                                Else
                                    Await _session.SendMinetrackAsync(work.Id, _content.Text, _cancel.Token)
                                End If
                            Else
                                ' Indexes 0 and 1 map directly onto the target enum. The Atalaya
                                ' token from this window is sent, and the works selection is
                                ' ignored.
                                Await _session.SendZalrirelAsync(CType(_destination.SelectedIndex, RMFreeCore.Integrations.Minetrack.ZalrirelBlockReportTarget), _token.Text, _content.Text, _cancel.Token)
                            End If
                            ' This is reached only after the send call completes without throwing.
                            _status.Text = "Envío completado."
                        End Function)
    End Sub

    ''' <summary>
    ''' This runs once the form has actually closed. It stops the timer, cancels any outstanding
    ''' token and clears the token and password boxes so the secrets do not stay in the controls.
    ''' </summary>
    Private Sub ReleaseResources(sender As Object, e As FormClosedEventArgs)
        _timer.Stop()
        _timer.Dispose()
        _cancel.Cancel()
        _cancel.Dispose()
        _token.Clear()
        _password.Clear()
    End Sub

    Private Sub UpdateButtons(sender As Object, e As EventArgs)
        ' Send is enabled regardless of content. The empty-content check happens inside
        ' SendContent instead.
        _send.Enabled = Not _busy AndAlso _session.IsAllowed
        _connect.Enabled = Not _busy AndAlso _session.IsAllowed AndAlso _destination.SelectedIndex = 2
    End Sub
End Class
