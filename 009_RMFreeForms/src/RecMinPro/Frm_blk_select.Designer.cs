namespace RecMinPro;

partial class Frm_blk_select
{
    #region Windows Form Designer generated code

    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
            this.components = new System.ComponentModel.Container();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            this.SaveFileDialog1 = new System.Windows.Forms.SaveFileDialog();
            this.HelpProvider1 = new System.Windows.Forms.HelpProvider();
            this.ContextMenuStrip2 = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.QuitarDeLaListaToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.DGW1 = new System.Windows.Forms.DataGridView();
            this.tipo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.nombre_tabla = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.nombre_db = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.situacion = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.OpenFileDialog1 = new System.Windows.Forms.OpenFileDialog();
            this.listDeposits = new System.Windows.Forms.ComboBox();
            this.label1 = new System.Windows.Forms.Label();
            this.Grid1 = new System.Windows.Forms.DataGridView();
            this.Eje = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Origen = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Tamaño = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.leer_bloques = new System.Windows.Forms.Button();
            this.listsqls = new System.Windows.Forms.ComboBox();
            this.campossel = new System.Windows.Forms.ComboBox();
            this.opera = new System.Windows.Forms.ComboBox();
            this.posibles = new System.Windows.Forms.ComboBox();
            this.valor = new System.Windows.Forms.TextBox();
            this.sqltxt = new System.Windows.Forms.TextBox();
            this.tolist = new System.Windows.Forms.Button();
            this.campos_posibles = new System.Windows.Forms.Button();
            this.addtolist = new System.Windows.Forms.Button();
            this.der = new System.Windows.Forms.Button();
            this.cerrar = new System.Windows.Forms.Button();
            this.delsql = new System.Windows.Forms.Button();
            this.savesql = new System.Windows.Forms.Button();
            this.dellist = new System.Windows.Forms.Button();
            this.gb5 = new System.Windows.Forms.GroupBox();
            this.panel2 = new System.Windows.Forms.Panel();
            this.fieldchangeinsql = new System.Windows.Forms.Button();
            this.valuenew = new System.Windows.Forms.TextBox();
            this.label5 = new System.Windows.Forms.Label();
            this.camposcambio = new System.Windows.Forms.ComboBox();
            this.deleteinsql = new System.Windows.Forms.Button();
            this.panel1 = new System.Windows.Forms.Panel();
            this.label4 = new System.Windows.Forms.Label();
            this.camposcol = new System.Windows.Forms.ComboBox();
            this.leyentxt = new System.Windows.Forms.ComboBox();
            this.leyennum = new System.Windows.Forms.ComboBox();
            this.label2 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.cuantos = new System.Windows.Forms.Button();
            this.estado = new System.Windows.Forms.Label();
            this.button1 = new System.Windows.Forms.Button();
            this.bar1 = new System.Windows.Forms.ProgressBar();
            this.todos = new System.Windows.Forms.CheckBox();
            this.btnAddExternalAccessDb = new System.Windows.Forms.Button();
            this.ContextMenuStrip2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.DGW1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.Grid1)).BeginInit();
            this.gb5.SuspendLayout();
            this.panel2.SuspendLayout();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // ContextMenuStrip2
            // 
            this.ContextMenuStrip2.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.QuitarDeLaListaToolStripMenuItem});
            this.ContextMenuStrip2.Name = "ContextMenuStrip2";
            this.ContextMenuStrip2.Size = new System.Drawing.Size(68, 26);
            this.ContextMenuStrip2.Opening += new System.ComponentModel.CancelEventHandler(this.ContextMenuStrip2_Opening);
            // 
            // QuitarDeLaListaToolStripMenuItem
            // 
            this.QuitarDeLaListaToolStripMenuItem.Name = "QuitarDeLaListaToolStripMenuItem";
            this.QuitarDeLaListaToolStripMenuItem.Size = new System.Drawing.Size(67, 22);
            this.QuitarDeLaListaToolStripMenuItem.Click += new System.EventHandler(this.QuitarDeLaListaToolStripMenuItem_Click);
            // 
            // DGW1
            // 
            this.DGW1.AllowUserToAddRows = false;
            this.DGW1.AllowUserToDeleteRows = false;
            this.DGW1.AllowUserToResizeRows = false;
            this.DGW1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.DGW1.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells;
            this.DGW1.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.tipo,
            this.nombre_tabla,
            this.nombre_db,
            this.situacion});
            this.DGW1.ContextMenuStrip = this.ContextMenuStrip2;
            this.DGW1.Location = new System.Drawing.Point(18, 38);
            this.DGW1.Name = "DGW1";
            this.DGW1.ReadOnly = true;
            this.DGW1.RowHeadersVisible = false;
            this.DGW1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.DGW1.Size = new System.Drawing.Size(859, 215);
            this.DGW1.TabIndex = 2;
            this.DGW1.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.DGW1_CellContentClick);
            this.DGW1.SelectionChanged += new System.EventHandler(this.DGW1_SelectionChanged);
            // 
            // tipo
            // 
            this.tipo.HeaderText = "tipo";
            this.tipo.Name = "tipo";
            this.tipo.ReadOnly = true;
            this.tipo.Width = 53;
            // 
            // nombre_tabla
            // 
            this.nombre_tabla.HeaderText = "nombre_tabla";
            this.nombre_tabla.Name = "nombre_tabla";
            this.nombre_tabla.ReadOnly = true;
            this.nombre_tabla.Width = 105;
            // 
            // nombre_db
            // 
            this.nombre_db.HeaderText = "nombre_db";
            this.nombre_db.Name = "nombre_db";
            this.nombre_db.ReadOnly = true;
            this.nombre_db.Width = 93;
            // 
            // situacion
            // 
            this.situacion.HeaderText = "situacion";
            this.situacion.Name = "situacion";
            this.situacion.ReadOnly = true;
            this.situacion.Width = 80;
            // 
            // listDeposits
            // 
            this.listDeposits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.listDeposits.FormattingEnabled = true;
            this.listDeposits.Location = new System.Drawing.Point(85, 10);
            this.listDeposits.Name = "listDeposits";
            this.listDeposits.Size = new System.Drawing.Size(334, 23);
            this.listDeposits.TabIndex = 21;
            this.listDeposits.SelectedIndexChanged += new System.EventHandler(this.listDeposits_SelectedIndexChanged);
            this.listDeposits.SelectionChangeCommitted += new System.EventHandler(this.listDeposits_SelectionChangeCommitted);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(18, 13);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(60, 15);
            this.label1.TabIndex = 22;
            this.label1.Text = "Proyecto :";
            // 
            // Grid1
            // 
            this.Grid1.AllowUserToAddRows = false;
            this.Grid1.AllowUserToDeleteRows = false;
            this.Grid1.AllowUserToResizeRows = false;
            this.Grid1.BackgroundColor = System.Drawing.SystemColors.ButtonFace;
            this.Grid1.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.Grid1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.Grid1.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.Eje,
            this.Origen,
            this.Tamaño});
            this.Grid1.Location = new System.Drawing.Point(653, 22);
            this.Grid1.Name = "Grid1";
            this.Grid1.ReadOnly = true;
            this.Grid1.RowHeadersVisible = false;
            this.Grid1.Size = new System.Drawing.Size(200, 111);
            this.Grid1.TabIndex = 23;
            this.Grid1.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.Grid1_CellContentClick);
            // 
            // Eje
            // 
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.Eje.DefaultCellStyle = dataGridViewCellStyle1;
            this.Eje.HeaderText = "Eje";
            this.Eje.Name = "Eje";
            this.Eje.ReadOnly = true;
            this.Eje.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.Eje.Width = 30;
            // 
            // Origen
            // 
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.Origen.DefaultCellStyle = dataGridViewCellStyle2;
            this.Origen.HeaderText = "Origin";
            this.Origen.Name = "Origen";
            this.Origen.ReadOnly = true;
            this.Origen.Width = 90;
            // 
            // Tamaño
            // 
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.Tamaño.DefaultCellStyle = dataGridViewCellStyle3;
            this.Tamaño.HeaderText = "Size";
            this.Tamaño.Name = "Tamaño";
            this.Tamaño.ReadOnly = true;
            this.Tamaño.Width = 70;
            // 
            // leer_bloques
            // 
            this.leer_bloques.Location = new System.Drawing.Point(718, 220);
            this.leer_bloques.Name = "leer_bloques";
            this.leer_bloques.Size = new System.Drawing.Size(131, 26);
            this.leer_bloques.TabIndex = 24;
            this.leer_bloques.Text = "Leer bloques";
            this.leer_bloques.UseVisualStyleBackColor = true;
            this.leer_bloques.Click += new System.EventHandler(this.leer_bloques_Click);
            // 
            // listsqls
            // 
            this.listsqls.FormattingEnabled = true;
            this.listsqls.Location = new System.Drawing.Point(34, 22);
            this.listsqls.Name = "listsqls";
            this.listsqls.Size = new System.Drawing.Size(173, 23);
            this.listsqls.TabIndex = 25;
            // 
            // campossel
            // 
            this.campossel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.campossel.FormattingEnabled = true;
            this.campossel.Location = new System.Drawing.Point(6, 51);
            this.campossel.Name = "campossel";
            this.campossel.Size = new System.Drawing.Size(201, 23);
            this.campossel.TabIndex = 26;
            // 
            // opera
            // 
            this.opera.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.opera.FormattingEnabled = true;
            this.opera.Items.AddRange(new object[] {
            "=",
            ">",
            ">=",
            "<",
            "<=",
            "<>",
            "is",
            "like"});
            this.opera.Location = new System.Drawing.Point(6, 80);
            this.opera.Name = "opera";
            this.opera.Size = new System.Drawing.Size(52, 23);
            this.opera.TabIndex = 27;
            // 
            // posibles
            // 
            this.posibles.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.posibles.FormattingEnabled = true;
            this.posibles.Location = new System.Drawing.Point(64, 111);
            this.posibles.Name = "posibles";
            this.posibles.Size = new System.Drawing.Size(168, 23);
            this.posibles.TabIndex = 28;
            this.posibles.SelectedIndexChanged += new System.EventHandler(this.posibles_SelectedIndexChanged);
            // 
            // valor
            // 
            this.valor.Location = new System.Drawing.Point(64, 80);
            this.valor.Name = "valor";
            this.valor.Size = new System.Drawing.Size(168, 23);
            this.valor.TabIndex = 30;
            // 
            // sqltxt
            // 
            this.sqltxt.Location = new System.Drawing.Point(3, 3);
            this.sqltxt.Multiline = true;
            this.sqltxt.Name = "sqltxt";
            this.sqltxt.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            this.sqltxt.Size = new System.Drawing.Size(329, 125);
            this.sqltxt.TabIndex = 31;
            // 
            // tolist
            // 
            this.tolist.AutoSize = true;
            this.tolist.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.tolist.Image = global::RMFreeForms.Properties.Resources.pader;
            this.tolist.Location = new System.Drawing.Point(213, 22);
            this.tolist.Name = "tolist";
            this.tolist.Size = new System.Drawing.Size(24, 24);
            this.tolist.TabIndex = 32;
            this.tolist.UseVisualStyleBackColor = true;
            this.tolist.Click += new System.EventHandler(this.tolist_Click);
            // 
            // campos_posibles
            // 
            this.campos_posibles.Location = new System.Drawing.Point(213, 51);
            this.campos_posibles.Name = "campos_posibles";
            this.campos_posibles.Size = new System.Drawing.Size(22, 24);
            this.campos_posibles.TabIndex = 33;
            this.campos_posibles.Text = "?";
            this.campos_posibles.UseVisualStyleBackColor = true;
            this.campos_posibles.Click += new System.EventHandler(this.campos_posibles_Click);
            // 
            // addtolist
            // 
            this.addtolist.AutoSize = true;
            this.addtolist.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.addtolist.Image = global::RMFreeForms.Properties.Resources.mas;
            this.addtolist.Location = new System.Drawing.Point(241, 22);
            this.addtolist.Name = "addtolist";
            this.addtolist.Size = new System.Drawing.Size(22, 24);
            this.addtolist.TabIndex = 34;
            this.addtolist.UseVisualStyleBackColor = true;
            this.addtolist.Click += new System.EventHandler(this.addtolist_Click);
            // 
            // der
            // 
            this.der.AutoSize = true;
            this.der.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.der.Image = global::RMFreeForms.Properties.Resources.pader;
            this.der.Location = new System.Drawing.Point(241, 65);
            this.der.Name = "der";
            this.der.Size = new System.Drawing.Size(24, 24);
            this.der.TabIndex = 35;
            this.der.UseVisualStyleBackColor = true;
            this.der.Click += new System.EventHandler(this.der_Click);
            // 
            // cerrar
            // 
            this.cerrar.Location = new System.Drawing.Point(625, 220);
            this.cerrar.Name = "cerrar";
            this.cerrar.Size = new System.Drawing.Size(88, 26);
            this.cerrar.TabIndex = 36;
            this.cerrar.Text = "Cerrar";
            this.cerrar.UseVisualStyleBackColor = true;
            this.cerrar.Click += new System.EventHandler(this.cerrar_Click);
            // 
            // delsql
            // 
            this.delsql.AutoSize = true;
            this.delsql.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.delsql.Image = global::RMFreeForms.Properties.Resources.remove;
            this.delsql.Location = new System.Drawing.Point(6, 22);
            this.delsql.Name = "delsql";
            this.delsql.Size = new System.Drawing.Size(22, 24);
            this.delsql.TabIndex = 37;
            this.delsql.UseVisualStyleBackColor = true;
            this.delsql.Click += new System.EventHandler(this.delsql_Click);
            // 
            // savesql
            // 
            this.savesql.AutoSize = true;
            this.savesql.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.savesql.Image = global::RMFreeForms.Properties.Resources.Save;
            this.savesql.Location = new System.Drawing.Point(610, 23);
            this.savesql.Name = "savesql";
            this.savesql.Size = new System.Drawing.Size(22, 24);
            this.savesql.TabIndex = 38;
            this.savesql.UseVisualStyleBackColor = true;
            this.savesql.Click += new System.EventHandler(this.savesql_Click);
            // 
            // dellist
            // 
            this.dellist.AutoSize = true;
            this.dellist.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.dellist.Image = global::RMFreeForms.Properties.Resources.eraser;
            this.dellist.Location = new System.Drawing.Point(610, 53);
            this.dellist.Name = "dellist";
            this.dellist.Size = new System.Drawing.Size(24, 24);
            this.dellist.TabIndex = 39;
            this.dellist.UseVisualStyleBackColor = true;
            this.dellist.Click += new System.EventHandler(this.dellist_Click);
            // 
            // gb5
            // 
            this.gb5.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.gb5.Controls.Add(this.valuenew);
            this.gb5.Controls.Add(this.label5);
            this.gb5.Controls.Add(this.camposcambio);
            this.gb5.Controls.Add(this.fieldchangeinsql);
            this.gb5.Controls.Add(this.deleteinsql);
            this.gb5.Controls.Add(this.panel2);
            this.gb5.Controls.Add(this.panel1);
            this.gb5.Controls.Add(this.cuantos);
            this.gb5.Controls.Add(this.estado);
            this.gb5.Controls.Add(this.button1);
            this.gb5.Controls.Add(this.Grid1);
            this.gb5.Controls.Add(this.listsqls);
            this.gb5.Controls.Add(this.leer_bloques);
            this.gb5.Controls.Add(this.dellist);
            this.gb5.Controls.Add(this.cerrar);
            this.gb5.Controls.Add(this.campossel);
            this.gb5.Controls.Add(this.savesql);
            this.gb5.Controls.Add(this.opera);
            this.gb5.Controls.Add(this.delsql);
            this.gb5.Controls.Add(this.posibles);
            this.gb5.Controls.Add(this.valor);
            this.gb5.Controls.Add(this.der);
            this.gb5.Controls.Add(this.tolist);
            this.gb5.Controls.Add(this.addtolist);
            this.gb5.Controls.Add(this.campos_posibles);
            this.gb5.Location = new System.Drawing.Point(18, 288);
            this.gb5.Name = "gb5";
            this.gb5.Size = new System.Drawing.Size(859, 266);
            this.gb5.TabIndex = 40;
            this.gb5.TabStop = false;
            this.gb5.Enter += new System.EventHandler(this.groupBox1_Enter);
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.sqltxt);
            this.panel2.Location = new System.Drawing.Point(269, 22);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(335, 130);
            this.panel2.TabIndex = 31;
            // 
            // fieldchangeinsql
            // 
            this.fieldchangeinsql.Location = new System.Drawing.Point(278, 217);
            this.fieldchangeinsql.Name = "fieldchangeinsql";
            this.fieldchangeinsql.Size = new System.Drawing.Size(317, 26);
            this.fieldchangeinsql.TabIndex = 50;
            this.fieldchangeinsql.Text = "Cambiar si cumple SQL";
            this.fieldchangeinsql.UseVisualStyleBackColor = true;
            // 
            // valuenew
            // 
            this.valuenew.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.valuenew.Location = new System.Drawing.Point(454, 188);
            this.valuenew.Name = "valuenew";
            this.valuenew.Size = new System.Drawing.Size(396, 23);
            this.valuenew.TabIndex = 49;
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(433, 191);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(15, 15);
            this.label5.TabIndex = 48;
            this.label5.Text = "=";
            // 
            // camposcambio
            // 
            this.camposcambio.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.camposcambio.FormattingEnabled = true;
            this.camposcambio.Location = new System.Drawing.Point(278, 188);
            this.camposcambio.Name = "camposcambio";
            this.camposcambio.Size = new System.Drawing.Size(149, 23);
            this.camposcambio.TabIndex = 43;
            // 
            // deleteinsql
            // 
            this.deleteinsql.Location = new System.Drawing.Point(278, 156);
            this.deleteinsql.Name = "deleteinsql";
            this.deleteinsql.Size = new System.Drawing.Size(317, 26);
            this.deleteinsql.TabIndex = 32;
            this.deleteinsql.Text = "Borrar si cumple SQL";
            this.deleteinsql.UseVisualStyleBackColor = true;
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.label4);
            this.panel1.Controls.Add(this.camposcol);
            this.panel1.Controls.Add(this.leyentxt);
            this.panel1.Controls.Add(this.leyennum);
            this.panel1.Controls.Add(this.label2);
            this.panel1.Controls.Add(this.label3);
            this.panel1.Location = new System.Drawing.Point(6, 140);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(240, 105);
            this.panel1.TabIndex = 54;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(6, 15);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(55, 15);
            this.label4.TabIndex = 48;
            this.label4.Text = "Campo : ";
            // 
            // camposcol
            // 
            this.camposcol.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.camposcol.FormattingEnabled = true;
            this.camposcol.Location = new System.Drawing.Point(66, 12);
            this.camposcol.Name = "camposcol";
            this.camposcol.Size = new System.Drawing.Size(160, 23);
            this.camposcol.TabIndex = 42;
            // 
            // leyentxt
            // 
            this.leyentxt.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.leyentxt.FormattingEnabled = true;
            this.leyentxt.Location = new System.Drawing.Point(66, 80);
            this.leyentxt.Name = "leyentxt";
            this.leyentxt.Size = new System.Drawing.Size(160, 23);
            this.leyentxt.TabIndex = 44;
            this.leyentxt.SelectedIndexChanged += new System.EventHandler(this.leyentxt_SelectedIndexChanged);
            // 
            // leyennum
            // 
            this.leyennum.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.leyennum.FormattingEnabled = true;
            this.leyennum.Location = new System.Drawing.Point(66, 50);
            this.leyennum.Name = "leyennum";
            this.leyennum.Size = new System.Drawing.Size(160, 23);
            this.leyennum.TabIndex = 43;
            this.leyennum.SelectedIndexChanged += new System.EventHandler(this.leyennum_SelectedIndexChanged);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(41, 84);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(20, 15);
            this.label2.TabIndex = 46;
            this.label2.Text = "ab";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(41, 54);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(19, 15);
            this.label3.TabIndex = 47;
            this.label3.Text = "12";
            // 
            // cuantos
            // 
            this.cuantos.Location = new System.Drawing.Point(610, 83);
            this.cuantos.Name = "cuantos";
            this.cuantos.Size = new System.Drawing.Size(22, 21);
            this.cuantos.TabIndex = 40;
            this.cuantos.Text = "?";
            this.cuantos.UseVisualStyleBackColor = true;
            this.cuantos.Click += new System.EventHandler(this.cuantos_Click);
            // 
            // estado
            // 
            this.estado.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.estado.AutoEllipsis = true;
            this.estado.Location = new System.Drawing.Point(9, 247);
            this.estado.Name = "estado";
            this.estado.Size = new System.Drawing.Size(841, 17);
            this.estado.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.estado.TabIndex = 53;
            // 
            // button1
            // 
            this.button1.Enabled = false;
            this.button1.Location = new System.Drawing.Point(626, 191);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(224, 23);
            this.button1.TabIndex = 51;
            this.button1.Text = "Importar Leyendas del Free";
            this.button1.UseVisualStyleBackColor = true;
            this.button1.Visible = false;
            this.button1.Click += new System.EventHandler(this.button1_Click_1);
            // 
            // bar1
            // 
            this.bar1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.bar1.Location = new System.Drawing.Point(502, 261);
            this.bar1.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.bar1.Name = "bar1";
            this.bar1.Size = new System.Drawing.Size(375, 17);
            this.bar1.TabIndex = 54;
            this.bar1.Visible = false;
            // 
            // todos
            // 
            this.todos.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.todos.AutoSize = true;
            this.todos.Location = new System.Drawing.Point(18, 259);
            this.todos.Name = "todos";
            this.todos.Size = new System.Drawing.Size(148, 19);
            this.todos.TabIndex = 41;
            this.todos.Text = "Abrir todos los bloques";
            this.todos.UseVisualStyleBackColor = true;
            this.todos.CheckedChanged += new System.EventHandler(this.todos_CheckedChanged);
            // 
            // btnAddExternalAccessDb
            // 
            this.btnAddExternalAccessDb.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnAddExternalAccessDb.AutoSize = true;
            this.btnAddExternalAccessDb.Location = new System.Drawing.Point(559, 10);
            this.btnAddExternalAccessDb.Name = "btnAddExternalAccessDb";
            this.btnAddExternalAccessDb.Size = new System.Drawing.Size(318, 25);
            this.btnAddExternalAccessDb.TabIndex = 42;
            this.btnAddExternalAccessDb.Text = "Añadir base de datos Access externa...";
            this.btnAddExternalAccessDb.UseVisualStyleBackColor = true;
            this.btnAddExternalAccessDb.Click += new System.EventHandler(this.btnAddExternalAccessDb_Click);
            // 
            // Frm_blk_select
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(889, 564);
            this.Controls.Add(this.btnAddExternalAccessDb);
            this.Controls.Add(this.bar1);
            this.Controls.Add(this.todos);
            this.Controls.Add(this.gb5);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.listDeposits);
            this.Controls.Add(this.DGW1);
            this.MaximizeBox = false;
            this.MinimumSize = new System.Drawing.Size(903, 498);
            this.Name = "Frm_blk_select";
            this.Text = "Selección de bloques";
            this.Load += new System.EventHandler(this.Frm_blk_select_Load);
            this.ContextMenuStrip2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.DGW1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.Grid1)).EndInit();
            this.gb5.ResumeLayout(false);
            this.gb5.PerformLayout();
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
    }

    #endregion

}
