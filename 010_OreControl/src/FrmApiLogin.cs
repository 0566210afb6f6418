/*
 * Credentials dialog for the API. The fields open prefilled from ApiIdentity.Current and are empty
 * when there is none. The designer controls are moved into a docked table with a row of buttons,
 * and OreControlUi localizes and themes the form. Probar tests the typed values without saving
 * them, while Aceptar validates them, passes them to ApiIdentity.Save and closes with OK.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using OreControl.Services;
using OreControl.Models;
using QuavaRex.Display;

namespace OreControl
{
    public class FrmApiLogin : Form
    {
        private IContainer components = null;
        private TextBox txtUser;
        private TextBox txtPassword;
        private Button btnCancelar;
        private Button btnAceptar;
        private Button btnTest;
        private Label label1;
        private Label label2;

        protected override void OnLoad(EventArgs e)
        {
            DialogLayout.Fit(this);
            base.OnLoad(e);
        }

        public FrmApiLogin()
        {
            InitializeComponent();
            // Attach must come after InitializeComponent so that its walk finds the designer
            // labels and buttons. It keys captions by control reference, so moving those controls
            // into the panels below keeps them translated.
            OreControlUi.Attach(this);
            Text = OreControlUi.T("LoginTitle");
            txtUser.Text = OreControl.Services.ApiIdentity.Current?.Email ?? "";
            txtPassword.Text = OreControl.Services.ApiIdentity.Current?.Password ?? "";
            // Column 0 sizes itself to the labels and column 1 takes the remaining width. Two
            // fixed 42-pixel rows hold the fields, and the last row takes the leftover height for
            // the buttons.
            var content = new TableLayoutPanel{Dock=DockStyle.Fill,ColumnCount=2,RowCount=3,Padding=new Padding(12)}; content.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize)); content.ColumnStyles.Add(new ColumnStyle(SizeType.Percent,100)); content.RowStyles.Add(new RowStyle(SizeType.Absolute,42)); content.RowStyles.Add(new RowStyle(SizeType.Absolute,42)); content.RowStyles.Add(new RowStyle(SizeType.Percent,100));
            foreach (Label l in new[]{label1,label2}){l.AutoSize=true;l.Anchor=AnchorStyles.Left;}
            txtUser.Dock=txtPassword.Dock=DockStyle.Fill;
            txtUser.Anchor=txtPassword.Anchor=AnchorStyles.Left|AnchorStyles.Right;
            content.Controls.Add(label1,0,0);content.Controls.Add(txtUser,1,0);content.Controls.Add(label2,0,1);content.Controls.Add(txtPassword,1,1);
            var buttons=new FlowLayoutPanel{Dock=DockStyle.Fill,FlowDirection=FlowDirection.RightToLeft,AutoSize=true};
            // A RightToLeft flow places the first button added at the right edge, so from left to
            // right the buttons read Cancelar, Probar, Aceptar.
            foreach(Button b in new[]{btnAceptar,btnTest,btnCancelar}){b.AutoSize=true;b.MinimumSize=new Size(95,36);buttons.Controls.Add(b);}
            content.Controls.Add(buttons,0,2);content.SetColumnSpan(buttons,2);Controls.Add(content);
            ClientSize=new Size(500,165);
        }

        private void FrmApiLogin_Load(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// This is an async void handler. The button stays disabled while the attempt is awaited,
        /// so clicks cannot overlap. Every UI access after the await first checks IsDisposed,
        /// because the dialog may have closed in the meantime.
        /// </summary>
        private async void btnTest_Click(object sender, EventArgs e)
        {
            try
            {
                btnTest.Enabled = false;
                using var api = new ApiService();
                await api.ConnectAsync(new AppUser { Email = txtUser.Text, Password = txtPassword.Text });
                if (IsDisposed) return;
                MessageBox.Show(this, OreControlUi.T("ConnectionOK"), "API", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            catch (Exception ex)
            {
                if (IsDisposed) return;
                MessageBox.Show(this, OreControlUi.T("ConnectionErrorPrefix") + ex.Message, "API", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                if (!IsDisposed) btnTest.Enabled = true;
            }
        }

        private void btnAceptar_Click(object sender, EventArgs e)
        {
            // Input made only of whitespace counts as missing. On save the email is trimmed, but
            // the password is stored exactly as typed.
            if (string.IsNullOrWhiteSpace(txtUser.Text) || string.IsNullOrWhiteSpace(txtPassword.Text))
            {
                MessageBox.Show(OreControlUi.T("EnterCredentials"));
                return;
            }

            try
            {
                // If no Save handler is set, nothing is stored and the dialog still closes with
                // OK. If the handler throws, a warning is shown and the dialog stays open.
                OreControl.Services.ApiIdentity.Save?.Invoke(new AppUser
                {
                    Email = txtUser.Text.Trim(),
                    Password = txtPassword.Text
                });
            }
            catch (Exception)
            {
                MessageBox.Show(this, OreControlUi.T("SaveCredentialsError"), "API", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }

            DialogResult = DialogResult.OK;
        }

        private void btnCancelar_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            txtUser = new TextBox();
            txtPassword = new TextBox();
            btnCancelar = new Button();
            btnAceptar = new Button();
            btnTest = new Button();
            label1 = new Label();
            label2 = new Label();
            SuspendLayout();
            txtUser.Font = new Font("Segoe UI", 9F);
            txtUser.Location = new Point(137, 38);
            txtUser.Name = "txtUser";
            txtUser.Size = new Size(216, 23);
            txtUser.TabIndex = 0;
            txtPassword.Font = new Font("Segoe UI", 9F);
            txtPassword.Location = new Point(137, 70);
            txtPassword.Name = "txtPassword";
            txtPassword.Size = new Size(216, 23);
            txtPassword.TabIndex = 1;
            txtPassword.UseSystemPasswordChar = true;
            btnCancelar.Font = new Font("Segoe UI", 9F);
            btnCancelar.Location = new Point(12, 118);
            btnCancelar.Name = "btnCancelar";
            btnCancelar.Size = new Size(89, 36);
            btnCancelar.TabIndex = 2;
            btnCancelar.Text = "Cancelar";
            btnCancelar.UseVisualStyleBackColor = true;
            btnCancelar.Click += btnCancelar_Click;
            btnAceptar.Font = new Font("Segoe UI", 9F);
            btnAceptar.Location = new Point(337, 118);
            btnAceptar.Name = "btnAceptar";
            btnAceptar.Size = new Size(74, 36);
            btnAceptar.TabIndex = 3;
            btnAceptar.Text = "Aceptar";
            btnAceptar.UseVisualStyleBackColor = true;
            btnAceptar.Click += btnAceptar_Click;
            btnTest.Font = new Font("Segoe UI", 9F);
            btnTest.Location = new Point(251, 118);
            btnTest.Name = "btnTest";
            btnTest.Size = new Size(80, 36);
            btnTest.TabIndex = 4;
            btnTest.Text = "Probar";
            btnTest.UseVisualStyleBackColor = true;
            btnTest.Click += btnTest_Click;
            label1.AutoSize = true;
            label1.Location = new Point(72, 38);
            label1.Name = "label1";
            label1.Size = new Size(59, 19);
            label1.TabIndex = 5;
            label1.Text = "Usuario:";
            label2.AutoSize = true;
            label2.Location = new Point(52, 70);
            label2.Name = "label2";
            label2.Size = new Size(79, 19);
            label2.TabIndex = 6;
            label2.Text = "Contraseña";
            AutoScaleDimensions = new SizeF(8F, 19F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(423, 166);
            Controls.Add(label2);
            Controls.Add(label1);
            Controls.Add(btnTest);
            Controls.Add(btnAceptar);
            Controls.Add(btnCancelar);
            Controls.Add(txtPassword);
            Controls.Add(txtUser);
            FormBorderStyle = FormBorderStyle.FixedToolWindow;
            Name = "FrmApiLogin";
            Text = "Credenciales para conectar con API MineTrack";
            Load += FrmApiLogin_Load;
            ResumeLayout(false);
            PerformLayout();
        }
    }
}
