Partial Class ParallelBlockReportForm
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ParallelBlockReportForm))
        OpenFileDialog1 = New OpenFileDialog()
        leet = New Label()
        leec = New Label()
        ch = New CheckBox()
        campos = New ComboBox()
        orden = New ComboBox()
        orden1 = New ComboBox()
        ch1 = New CheckBox()
        campos1 = New ComboBox()
        orden2 = New ComboBox()
        ch2 = New CheckBox()
        campos2 = New ComboBox()
        Button4 = New Button()
        titulo = New TextBox()
        titulo1 = New TextBox()
        titulo2 = New TextBox()
        Label7 = New Label()
        Label3 = New Label()
        Label8 = New Label()
        Label9 = New Label()
        notapie = New TextBox()
        GroupBox1 = New GroupBox()
        Button14 = New Button()
        Button13 = New Button()
        Button12 = New Button()
        Button9 = New Button()
        sqledit = New TextBox()
        Button7 = New Button()
        Button6 = New Button()
        Label4 = New Label()
        izq = New Button()
        der = New Button()
        GroupBox4 = New GroupBox()
        valor = New TextBox()
        Button8 = New Button()
        opera = New ComboBox()
        posibles = New ComboBox()
        Button3 = New Button()
        campossel = New ComboBox()
        pregunta = New TextBox()
        Button2 = New Button()
        CheckBox1 = New CheckBox()
        LBsql = New ListBox()
        sqllist = New ComboBox()
        GroupBox2 = New GroupBox()
        ayudafactor = New PictureBox()
        usofactor = New CheckBox()
        panelele = New Panel()
        Label10 = New Label()
        cuantosele = New NumericUpDown()
        Label11 = New Label()
        campovol = New CheckBox()
        GroupBox3 = New GroupBox()
        val4 = New Button()
        campos4 = New ComboBox()
        ch4 = New CheckBox()
        titulo4 = New TextBox()
        orden4 = New ComboBox()
        val3 = New Button()
        campos3 = New ComboBox()
        ch3 = New CheckBox()
        titulo3 = New TextBox()
        orden3 = New ComboBox()
        nosub = New CheckBox()
        val2 = New Button()
        val1 = New Button()
        val = New Button()
        Label1 = New Label()
        ToolTip1 = New ToolTip(components)
        Button1 = New Button()
        Button17 = New Button()
        Button16 = New Button()
        Button15 = New Button()
        Button11 = New Button()
        Button10 = New Button()
        Tituloinf = New TextBox()
        Label5 = New Label()
        campop = New Label()
        tama = New Label()
        Label6 = New Label()
        ToolStrip1 = New ToolStrip()
        ToolStripDropDownButton1 = New ToolStripDropDownButton()
        EspañolToolStripMenuItem = New ToolStripMenuItem()
        InglesToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator1 = New ToolStripSeparator()
        BuscarActualizacionesToolStripMenuItem = New ToolStripMenuItem()
        ToolStripButton1 = New ToolStripButton()
        mensa = New Label()
        Plantillas = New GroupBox()
        listaplantillas = New ComboBox()
        Label12 = New Label()
        prolist = New ComboBox()
        Label13 = New Label()
        list_tablas_blks = New ComboBox()
        DGW1 = New DataGridView()
        tipo = New DataGridViewTextBoxColumn()
        nombre_db = New DataGridViewTextBoxColumn()
        situacion = New DataGridViewTextBoxColumn()
        nombre_tabla = New DataGridViewTextBoxColumn()
        ContextMenuStrip2 = New ContextMenuStrip(components)
        QuitarDeLaListaToolStripMenuItem = New ToolStripMenuItem()
        Button5 = New Button()
        Label2 = New Label()
        campopeso8 = New ComboBox()
        gjson = New Button()
        gjson1 = New Button()
        envia_csv = New Button()
        GroupBox1.SuspendLayout()
        GroupBox4.SuspendLayout()
        GroupBox2.SuspendLayout()
        CType(ayudafactor, ComponentModel.ISupportInitialize).BeginInit()
        CType(cuantosele, ComponentModel.ISupportInitialize).BeginInit()
        GroupBox3.SuspendLayout()
        ToolStrip1.SuspendLayout()
        Plantillas.SuspendLayout()
        CType(DGW1, ComponentModel.ISupportInitialize).BeginInit()
        ContextMenuStrip2.SuspendLayout()
        SuspendLayout()
        ' 
        ' OpenFileDialog1
        ' 
        OpenFileDialog1.FileName = "OpenFileDialog1"
        ' 
        ' leet
        ' 
        resources.ApplyResources(leet, "leet")
        leet.ForeColor = Color.FromArgb(CByte(0), CByte(0), CByte(192))
        leet.Name = "leet"
        ' 
        ' leec
        ' 
        resources.ApplyResources(leec, "leec")
        leec.ForeColor = Color.FromArgb(CByte(0), CByte(0), CByte(192))
        leec.Name = "leec"
        ' 
        ' ch
        ' 
        resources.ApplyResources(ch, "ch")
        ch.Checked = True
        ch.CheckState = CheckState.Checked
        ch.Name = "ch"
        ch.UseVisualStyleBackColor = True
        ' 
        ' campos
        ' 
        campos.DropDownStyle = ComboBoxStyle.DropDownList
        campos.FormattingEnabled = True
        resources.ApplyResources(campos, "campos")
        campos.Name = "campos"
        ' 
        ' orden
        ' 
        orden.DropDownStyle = ComboBoxStyle.DropDownList
        orden.FormattingEnabled = True
        orden.Items.AddRange(New Object() {resources.GetString("orden.Items"), resources.GetString("orden.Items1")})
        resources.ApplyResources(orden, "orden")
        orden.Name = "orden"
        ' 
        ' orden1
        ' 
        orden1.DropDownStyle = ComboBoxStyle.DropDownList
        resources.ApplyResources(orden1, "orden1")
        orden1.FormattingEnabled = True
        orden1.Items.AddRange(New Object() {resources.GetString("orden1.Items"), resources.GetString("orden1.Items1")})
        orden1.Name = "orden1"
        ' 
        ' ch1
        ' 
        resources.ApplyResources(ch1, "ch1")
        ch1.Name = "ch1"
        ch1.UseVisualStyleBackColor = True
        ' 
        ' campos1
        ' 
        campos1.DropDownStyle = ComboBoxStyle.DropDownList
        resources.ApplyResources(campos1, "campos1")
        campos1.FormattingEnabled = True
        campos1.Name = "campos1"
        ' 
        ' orden2
        ' 
        orden2.DropDownStyle = ComboBoxStyle.DropDownList
        resources.ApplyResources(orden2, "orden2")
        orden2.FormattingEnabled = True
        orden2.Items.AddRange(New Object() {resources.GetString("orden2.Items"), resources.GetString("orden2.Items1")})
        orden2.Name = "orden2"
        ' 
        ' ch2
        ' 
        resources.ApplyResources(ch2, "ch2")
        ch2.Name = "ch2"
        ch2.UseVisualStyleBackColor = True
        ' 
        ' campos2
        ' 
        campos2.DropDownStyle = ComboBoxStyle.DropDownList
        resources.ApplyResources(campos2, "campos2")
        campos2.FormattingEnabled = True
        campos2.Name = "campos2"
        ' 
        ' Button4
        ' 
        resources.ApplyResources(Button4, "Button4")
        Button4.Name = "Button4"
        Button4.UseVisualStyleBackColor = True
        ' 
        ' titulo
        ' 
        resources.ApplyResources(titulo, "titulo")
        titulo.Name = "titulo"
        ' 
        ' titulo1
        ' 
        resources.ApplyResources(titulo1, "titulo1")
        titulo1.Name = "titulo1"
        ' 
        ' titulo2
        ' 
        resources.ApplyResources(titulo2, "titulo2")
        titulo2.Name = "titulo2"
        ' 
        ' Label7
        ' 
        Label7.BackColor = Color.WhiteSmoke
        Label7.BorderStyle = BorderStyle.FixedSingle
        resources.ApplyResources(Label7, "Label7")
        Label7.Name = "Label7"
        ' 
        ' Label3
        ' 
        resources.ApplyResources(Label3, "Label3")
        Label3.Name = "Label3"
        ' 
        ' Label8
        ' 
        resources.ApplyResources(Label8, "Label8")
        Label8.ForeColor = Color.FromArgb(CByte(0), CByte(0), CByte(192))
        Label8.Name = "Label8"
        ' 
        ' Label9
        ' 
        resources.ApplyResources(Label9, "Label9")
        Label9.Name = "Label9"
        ' 
        ' notapie
        ' 
        resources.ApplyResources(notapie, "notapie")
        notapie.Name = "notapie"
        ' 
        ' GroupBox1
        ' 
        GroupBox1.Controls.Add(Button14)
        GroupBox1.Controls.Add(Button13)
        GroupBox1.Controls.Add(Button12)
        GroupBox1.Controls.Add(Button9)
        GroupBox1.Controls.Add(sqledit)
        GroupBox1.Controls.Add(Button7)
        GroupBox1.Controls.Add(Button6)
        GroupBox1.Controls.Add(Label4)
        GroupBox1.Controls.Add(izq)
        GroupBox1.Controls.Add(der)
        GroupBox1.Controls.Add(GroupBox4)
        GroupBox1.Controls.Add(Button2)
        GroupBox1.Controls.Add(CheckBox1)
        GroupBox1.Controls.Add(LBsql)
        GroupBox1.Controls.Add(sqllist)
        resources.ApplyResources(GroupBox1, "GroupBox1")
        GroupBox1.Name = "GroupBox1"
        GroupBox1.TabStop = False
        ' 
        ' Button14
        ' 
        resources.ApplyResources(Button14, "Button14")
        Button14.Name = "Button14"
        ToolTip1.SetToolTip(Button14, resources.GetString("Button14.ToolTip"))
        Button14.UseVisualStyleBackColor = True
        ' 
        ' Button13
        ' 
        resources.ApplyResources(Button13, "Button13")
        Button13.Name = "Button13"
        ToolTip1.SetToolTip(Button13, resources.GetString("Button13.ToolTip"))
        Button13.UseVisualStyleBackColor = True
        ' 
        ' Button12
        ' 
        resources.ApplyResources(Button12, "Button12")
        Button12.Name = "Button12"
        ToolTip1.SetToolTip(Button12, resources.GetString("Button12.ToolTip"))
        Button12.UseVisualStyleBackColor = True
        ' 
        ' Button9
        ' 
        resources.ApplyResources(Button9, "Button9")
        Button9.Name = "Button9"
        ToolTip1.SetToolTip(Button9, resources.GetString("Button9.ToolTip"))
        Button9.UseVisualStyleBackColor = True
        ' 
        ' sqledit
        ' 
        resources.ApplyResources(sqledit, "sqledit")
        sqledit.Name = "sqledit"
        ' 
        ' Button7
        ' 
        resources.ApplyResources(Button7, "Button7")
        Button7.Name = "Button7"
        ToolTip1.SetToolTip(Button7, resources.GetString("Button7.ToolTip"))
        Button7.UseVisualStyleBackColor = True
        ' 
        ' Button6
        ' 
        resources.ApplyResources(Button6, "Button6")
        Button6.Name = "Button6"
        ToolTip1.SetToolTip(Button6, resources.GetString("Button6.ToolTip"))
        Button6.UseVisualStyleBackColor = True
        ' 
        ' Label4
        ' 
        resources.ApplyResources(Label4, "Label4")
        Label4.Name = "Label4"
        ' 
        ' izq
        ' 
        resources.ApplyResources(izq, "izq")
        izq.Name = "izq"
        ToolTip1.SetToolTip(izq, resources.GetString("izq.ToolTip"))
        izq.UseVisualStyleBackColor = True
        ' 
        ' der
        ' 
        resources.ApplyResources(der, "der")
        der.Name = "der"
        ToolTip1.SetToolTip(der, resources.GetString("der.ToolTip"))
        der.UseVisualStyleBackColor = True
        ' 
        ' GroupBox4
        ' 
        GroupBox4.Controls.Add(valor)
        GroupBox4.Controls.Add(Button8)
        GroupBox4.Controls.Add(opera)
        GroupBox4.Controls.Add(posibles)
        GroupBox4.Controls.Add(Button3)
        GroupBox4.Controls.Add(campossel)
        GroupBox4.Controls.Add(pregunta)
        resources.ApplyResources(GroupBox4, "GroupBox4")
        GroupBox4.Name = "GroupBox4"
        GroupBox4.TabStop = False
        ' 
        ' valor
        ' 
        resources.ApplyResources(valor, "valor")
        valor.Name = "valor"
        ' 
        ' Button8
        ' 
        resources.ApplyResources(Button8, "Button8")
        Button8.Name = "Button8"
        ToolTip1.SetToolTip(Button8, resources.GetString("Button8.ToolTip"))
        Button8.UseVisualStyleBackColor = True
        ' 
        ' opera
        ' 
        opera.DropDownStyle = ComboBoxStyle.DropDownList
        opera.FormattingEnabled = True
        opera.Items.AddRange(New Object() {resources.GetString("opera.Items"), resources.GetString("opera.Items1"), resources.GetString("opera.Items2"), resources.GetString("opera.Items3"), resources.GetString("opera.Items4"), resources.GetString("opera.Items5"), resources.GetString("opera.Items6"), resources.GetString("opera.Items7")})
        resources.ApplyResources(opera, "opera")
        opera.Name = "opera"
        ' 
        ' posibles
        ' 
        posibles.DropDownStyle = ComboBoxStyle.DropDownList
        posibles.FormattingEnabled = True
        resources.ApplyResources(posibles, "posibles")
        posibles.Name = "posibles"
        ' 
        ' Button3
        ' 
        resources.ApplyResources(Button3, "Button3")
        Button3.Name = "Button3"
        ToolTip1.SetToolTip(Button3, resources.GetString("Button3.ToolTip"))
        Button3.UseVisualStyleBackColor = True
        ' 
        ' campossel
        ' 
        campossel.DropDownStyle = ComboBoxStyle.DropDownList
        campossel.FormattingEnabled = True
        resources.ApplyResources(campossel, "campossel")
        campossel.Name = "campossel"
        ' 
        ' pregunta
        ' 
        resources.ApplyResources(pregunta, "pregunta")
        pregunta.Name = "pregunta"
        ' 
        ' Button2
        ' 
        resources.ApplyResources(Button2, "Button2")
        Button2.Name = "Button2"
        ToolTip1.SetToolTip(Button2, resources.GetString("Button2.ToolTip"))
        Button2.UseVisualStyleBackColor = True
        ' 
        ' CheckBox1
        ' 
        resources.ApplyResources(CheckBox1, "CheckBox1")
        CheckBox1.Checked = True
        CheckBox1.CheckState = CheckState.Checked
        CheckBox1.Name = "CheckBox1"
        CheckBox1.UseVisualStyleBackColor = True
        ' 
        ' LBsql
        ' 
        LBsql.FormattingEnabled = True
        resources.ApplyResources(LBsql, "LBsql")
        LBsql.Name = "LBsql"
        ' 
        ' sqllist
        ' 
        sqllist.DropDownStyle = ComboBoxStyle.DropDownList
        sqllist.FormattingEnabled = True
        resources.ApplyResources(sqllist, "sqllist")
        sqllist.Name = "sqllist"
        ' 
        ' GroupBox2
        ' 
        GroupBox2.Controls.Add(ayudafactor)
        GroupBox2.Controls.Add(usofactor)
        GroupBox2.Controls.Add(panelele)
        GroupBox2.Controls.Add(Label10)
        GroupBox2.Controls.Add(cuantosele)
        GroupBox2.Controls.Add(Label11)
        GroupBox2.Controls.Add(campovol)
        GroupBox2.Controls.Add(Label7)
        resources.ApplyResources(GroupBox2, "GroupBox2")
        GroupBox2.Name = "GroupBox2"
        GroupBox2.TabStop = False
        ' 
        ' ayudafactor
        ' 
        resources.ApplyResources(ayudafactor, "ayudafactor")
        ayudafactor.Name = "ayudafactor"
        ayudafactor.TabStop = False
        ' 
        ' usofactor
        ' 
        resources.ApplyResources(usofactor, "usofactor")
        usofactor.Name = "usofactor"
        usofactor.UseVisualStyleBackColor = True
        ' 
        ' panelele
        ' 
        resources.ApplyResources(panelele, "panelele")
        panelele.Name = "panelele"
        ' 
        ' Label10
        ' 
        resources.ApplyResources(Label10, "Label10")
        Label10.Name = "Label10"
        ' 
        ' cuantosele
        ' 
        resources.ApplyResources(cuantosele, "cuantosele")
        cuantosele.Maximum = New Decimal(New Integer() {15, 0, 0, 0})
        cuantosele.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        cuantosele.Name = "cuantosele"
        cuantosele.Value = New Decimal(New Integer() {1, 0, 0, 0})
        ' 
        ' Label11
        ' 
        Label11.BackColor = Color.WhiteSmoke
        Label11.BorderStyle = BorderStyle.FixedSingle
        resources.ApplyResources(Label11, "Label11")
        Label11.Name = "Label11"
        ' 
        ' campovol
        ' 
        resources.ApplyResources(campovol, "campovol")
        campovol.Name = "campovol"
        campovol.UseVisualStyleBackColor = True
        ' 
        ' GroupBox3
        ' 
        GroupBox3.Controls.Add(val4)
        GroupBox3.Controls.Add(campos4)
        GroupBox3.Controls.Add(ch4)
        GroupBox3.Controls.Add(titulo4)
        GroupBox3.Controls.Add(orden4)
        GroupBox3.Controls.Add(val3)
        GroupBox3.Controls.Add(campos3)
        GroupBox3.Controls.Add(ch3)
        GroupBox3.Controls.Add(titulo3)
        GroupBox3.Controls.Add(orden3)
        GroupBox3.Controls.Add(nosub)
        GroupBox3.Controls.Add(val2)
        GroupBox3.Controls.Add(val1)
        GroupBox3.Controls.Add(val)
        GroupBox3.Controls.Add(Label1)
        GroupBox3.Controls.Add(campos)
        GroupBox3.Controls.Add(ch)
        GroupBox3.Controls.Add(orden)
        GroupBox3.Controls.Add(campos1)
        GroupBox3.Controls.Add(ch1)
        GroupBox3.Controls.Add(orden1)
        GroupBox3.Controls.Add(campos2)
        GroupBox3.Controls.Add(ch2)
        GroupBox3.Controls.Add(titulo2)
        GroupBox3.Controls.Add(orden2)
        GroupBox3.Controls.Add(titulo1)
        GroupBox3.Controls.Add(titulo)
        resources.ApplyResources(GroupBox3, "GroupBox3")
        GroupBox3.Name = "GroupBox3"
        GroupBox3.TabStop = False
        ' 
        ' val4
        ' 
        resources.ApplyResources(val4, "val4")
        val4.Name = "val4"
        ToolTip1.SetToolTip(val4, resources.GetString("val4.ToolTip"))
        val4.UseVisualStyleBackColor = True
        ' 
        ' campos4
        ' 
        campos4.DropDownStyle = ComboBoxStyle.DropDownList
        resources.ApplyResources(campos4, "campos4")
        campos4.FormattingEnabled = True
        campos4.Name = "campos4"
        ' 
        ' ch4
        ' 
        resources.ApplyResources(ch4, "ch4")
        ch4.Name = "ch4"
        ch4.UseVisualStyleBackColor = True
        ' 
        ' titulo4
        ' 
        resources.ApplyResources(titulo4, "titulo4")
        titulo4.Name = "titulo4"
        ' 
        ' orden4
        ' 
        orden4.DropDownStyle = ComboBoxStyle.DropDownList
        resources.ApplyResources(orden4, "orden4")
        orden4.FormattingEnabled = True
        orden4.Items.AddRange(New Object() {resources.GetString("orden4.Items"), resources.GetString("orden4.Items1")})
        orden4.Name = "orden4"
        ' 
        ' val3
        ' 
        resources.ApplyResources(val3, "val3")
        val3.Name = "val3"
        ToolTip1.SetToolTip(val3, resources.GetString("val3.ToolTip"))
        val3.UseVisualStyleBackColor = True
        ' 
        ' campos3
        ' 
        campos3.DropDownStyle = ComboBoxStyle.DropDownList
        resources.ApplyResources(campos3, "campos3")
        campos3.FormattingEnabled = True
        campos3.Name = "campos3"
        ' 
        ' ch3
        ' 
        resources.ApplyResources(ch3, "ch3")
        ch3.Name = "ch3"
        ch3.UseVisualStyleBackColor = True
        ' 
        ' titulo3
        ' 
        resources.ApplyResources(titulo3, "titulo3")
        titulo3.Name = "titulo3"
        ' 
        ' orden3
        ' 
        orden3.DropDownStyle = ComboBoxStyle.DropDownList
        resources.ApplyResources(orden3, "orden3")
        orden3.FormattingEnabled = True
        orden3.Items.AddRange(New Object() {resources.GetString("orden3.Items"), resources.GetString("orden3.Items1")})
        orden3.Name = "orden3"
        ' 
        ' nosub
        ' 
        resources.ApplyResources(nosub, "nosub")
        nosub.Name = "nosub"
        nosub.UseVisualStyleBackColor = True
        ' 
        ' val2
        ' 
        resources.ApplyResources(val2, "val2")
        val2.Name = "val2"
        ToolTip1.SetToolTip(val2, resources.GetString("val2.ToolTip"))
        val2.UseVisualStyleBackColor = True
        ' 
        ' val1
        ' 
        resources.ApplyResources(val1, "val1")
        val1.Name = "val1"
        ToolTip1.SetToolTip(val1, resources.GetString("val1.ToolTip"))
        val1.UseVisualStyleBackColor = True
        ' 
        ' val
        ' 
        resources.ApplyResources(val, "val")
        val.Name = "val"
        ToolTip1.SetToolTip(val, resources.GetString("val.ToolTip"))
        val.UseVisualStyleBackColor = True
        ' 
        ' Label1
        ' 
        Label1.BackColor = Color.WhiteSmoke
        Label1.BorderStyle = BorderStyle.FixedSingle
        resources.ApplyResources(Label1, "Label1")
        Label1.Name = "Label1"
        ' 
        ' Button1
        ' 
        resources.ApplyResources(Button1, "Button1")
        Button1.Name = "Button1"
        ToolTip1.SetToolTip(Button1, resources.GetString("Button1.ToolTip"))
        Button1.UseVisualStyleBackColor = True
        ' 
        ' Button17
        ' 
        resources.ApplyResources(Button17, "Button17")
        Button17.Name = "Button17"
        ToolTip1.SetToolTip(Button17, resources.GetString("Button17.ToolTip"))
        Button17.UseVisualStyleBackColor = True
        ' 
        ' Button16
        ' 
        resources.ApplyResources(Button16, "Button16")
        Button16.Name = "Button16"
        ToolTip1.SetToolTip(Button16, resources.GetString("Button16.ToolTip"))
        Button16.UseVisualStyleBackColor = True
        ' 
        ' Button15
        ' 
        resources.ApplyResources(Button15, "Button15")
        Button15.Name = "Button15"
        ToolTip1.SetToolTip(Button15, resources.GetString("Button15.ToolTip"))
        Button15.UseVisualStyleBackColor = True
        ' 
        ' Button11
        ' 
        resources.ApplyResources(Button11, "Button11")
        Button11.Name = "Button11"
        ToolTip1.SetToolTip(Button11, resources.GetString("Button11.ToolTip"))
        Button11.UseVisualStyleBackColor = True
        ' 
        ' Button10
        ' 
        resources.ApplyResources(Button10, "Button10")
        Button10.Name = "Button10"
        ToolTip1.SetToolTip(Button10, resources.GetString("Button10.ToolTip"))
        Button10.UseVisualStyleBackColor = True
        ' 
        ' Tituloinf
        ' 
        resources.ApplyResources(Tituloinf, "Tituloinf")
        Tituloinf.Name = "Tituloinf"
        ' 
        ' Label5
        ' 
        resources.ApplyResources(Label5, "Label5")
        Label5.ForeColor = Color.FromArgb(CByte(0), CByte(0), CByte(192))
        Label5.Name = "Label5"
        ' 
        ' campop
        ' 
        resources.ApplyResources(campop, "campop")
        campop.Name = "campop"
        ' 
        ' tama
        ' 
        resources.ApplyResources(tama, "tama")
        tama.Name = "tama"
        ' 
        ' Label6
        ' 
        resources.ApplyResources(Label6, "Label6")
        Label6.Name = "Label6"
        ' 
        ' ToolStrip1
        ' 
        ToolStrip1.BackColor = SystemColors.Control
        resources.ApplyResources(ToolStrip1, "ToolStrip1")
        ToolStrip1.GripStyle = ToolStripGripStyle.Hidden
        ToolStrip1.Items.AddRange(New ToolStripItem() {ToolStripDropDownButton1, ToolStripButton1})
        ToolStrip1.Name = "ToolStrip1"
        ' 
        ' ToolStripDropDownButton1
        ' 
        ToolStripDropDownButton1.DisplayStyle = ToolStripItemDisplayStyle.Image
        ToolStripDropDownButton1.DropDownItems.AddRange(New ToolStripItem() {EspañolToolStripMenuItem, InglesToolStripMenuItem, ToolStripSeparator1, BuscarActualizacionesToolStripMenuItem})
        resources.ApplyResources(ToolStripDropDownButton1, "ToolStripDropDownButton1")
        ToolStripDropDownButton1.Name = "ToolStripDropDownButton1"
        ' 
        ' EspañolToolStripMenuItem
        ' 
        EspañolToolStripMenuItem.Checked = True
        EspañolToolStripMenuItem.CheckState = CheckState.Checked
        EspañolToolStripMenuItem.Name = "EspañolToolStripMenuItem"
        resources.ApplyResources(EspañolToolStripMenuItem, "EspañolToolStripMenuItem")
        ' 
        ' InglesToolStripMenuItem
        ' 
        InglesToolStripMenuItem.Name = "InglesToolStripMenuItem"
        resources.ApplyResources(InglesToolStripMenuItem, "InglesToolStripMenuItem")
        ' 
        ' ToolStripSeparator1
        ' 
        ToolStripSeparator1.Name = "ToolStripSeparator1"
        resources.ApplyResources(ToolStripSeparator1, "ToolStripSeparator1")
        ' 
        ' BuscarActualizacionesToolStripMenuItem
        ' 
        BuscarActualizacionesToolStripMenuItem.Name = "BuscarActualizacionesToolStripMenuItem"
        resources.ApplyResources(BuscarActualizacionesToolStripMenuItem, "BuscarActualizacionesToolStripMenuItem")
        ' 
        ' ToolStripButton1
        ' 
        ToolStripButton1.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(ToolStripButton1, "ToolStripButton1")
        ToolStripButton1.Name = "ToolStripButton1"
        ' 
        ' mensa
        ' 
        resources.ApplyResources(mensa, "mensa")
        mensa.ForeColor = Color.FromArgb(CByte(0), CByte(0), CByte(192))
        mensa.Name = "mensa"
        ' 
        ' Plantillas
        ' 
        Plantillas.Controls.Add(Button17)
        Plantillas.Controls.Add(Button16)
        Plantillas.Controls.Add(Button15)
        Plantillas.Controls.Add(listaplantillas)
        resources.ApplyResources(Plantillas, "Plantillas")
        Plantillas.Name = "Plantillas"
        Plantillas.TabStop = False
        ' 
        ' listaplantillas
        ' 
        listaplantillas.DropDownStyle = ComboBoxStyle.DropDownList
        listaplantillas.FormattingEnabled = True
        resources.ApplyResources(listaplantillas, "listaplantillas")
        listaplantillas.Name = "listaplantillas"
        ' 
        ' Label12
        ' 
        resources.ApplyResources(Label12, "Label12")
        Label12.Name = "Label12"
        ' 
        ' prolist
        ' 
        prolist.DropDownStyle = ComboBoxStyle.DropDownList
        prolist.FormattingEnabled = True
        resources.ApplyResources(prolist, "prolist")
        prolist.Name = "prolist"
        prolist.Sorted = True
        ' 
        ' Label13
        ' 
        resources.ApplyResources(Label13, "Label13")
        Label13.Name = "Label13"
        ' 
        ' list_tablas_blks
        ' 
        resources.ApplyResources(list_tablas_blks, "list_tablas_blks")
        list_tablas_blks.DropDownStyle = ComboBoxStyle.DropDownList
        list_tablas_blks.FormattingEnabled = True
        list_tablas_blks.Name = "list_tablas_blks"
        ' 
        ' DGW1
        ' 
        DGW1.AllowUserToAddRows = False
        DGW1.AllowUserToDeleteRows = False
        DGW1.AllowUserToResizeRows = False
        DGW1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        DGW1.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DGW1.Columns.AddRange(New DataGridViewColumn() {tipo, nombre_db, situacion, nombre_tabla})
        DGW1.ContextMenuStrip = ContextMenuStrip2
        resources.ApplyResources(DGW1, "DGW1")
        DGW1.Name = "DGW1"
        DGW1.ReadOnly = True
        DGW1.RowHeadersVisible = False
        DGW1.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' 
        ' tipo
        ' 
        resources.ApplyResources(tipo, "tipo")
        tipo.Name = "tipo"
        tipo.ReadOnly = True
        tipo.SortMode = DataGridViewColumnSortMode.NotSortable
        ' 
        ' nombre_db
        ' 
        resources.ApplyResources(nombre_db, "nombre_db")
        nombre_db.Name = "nombre_db"
        nombre_db.ReadOnly = True
        nombre_db.SortMode = DataGridViewColumnSortMode.NotSortable
        ' 
        ' situacion
        ' 
        resources.ApplyResources(situacion, "situacion")
        situacion.Name = "situacion"
        situacion.ReadOnly = True
        situacion.SortMode = DataGridViewColumnSortMode.NotSortable
        ' 
        ' nombre_tabla
        ' 
        resources.ApplyResources(nombre_tabla, "nombre_tabla")
        nombre_tabla.Name = "nombre_tabla"
        nombre_tabla.ReadOnly = True
        nombre_tabla.SortMode = DataGridViewColumnSortMode.NotSortable
        ' 
        ' ContextMenuStrip2
        ' 
        ContextMenuStrip2.Items.AddRange(New ToolStripItem() {QuitarDeLaListaToolStripMenuItem})
        ContextMenuStrip2.Name = "ContextMenuStrip2"
        resources.ApplyResources(ContextMenuStrip2, "ContextMenuStrip2")
        ' 
        ' QuitarDeLaListaToolStripMenuItem
        ' 
        QuitarDeLaListaToolStripMenuItem.Name = "QuitarDeLaListaToolStripMenuItem"
        resources.ApplyResources(QuitarDeLaListaToolStripMenuItem, "QuitarDeLaListaToolStripMenuItem")
        ' 
        ' Button5
        ' 
        resources.ApplyResources(Button5, "Button5")
        Button5.Name = "Button5"
        Button5.UseVisualStyleBackColor = True
        ' 
        ' Label2
        ' 
        resources.ApplyResources(Label2, "Label2")
        Label2.Name = "Label2"
        ' 
        ' campopeso8
        ' 
        resources.ApplyResources(campopeso8, "campopeso8")
        campopeso8.DropDownStyle = ComboBoxStyle.DropDownList
        campopeso8.FormattingEnabled = True
        campopeso8.Name = "campopeso8"
        ' 
        ' gjson
        ' 
        resources.ApplyResources(gjson, "gjson")
        gjson.Name = "gjson"
        gjson.UseVisualStyleBackColor = True
        ' 
        ' gjson1
        ' 
        resources.ApplyResources(gjson1, "gjson1")
        gjson1.Name = "gjson1"
        gjson1.UseVisualStyleBackColor = True
        ' 
        ' envia_csv
        ' 
        resources.ApplyResources(envia_csv, "envia_csv")
        envia_csv.Name = "envia_csv"
        envia_csv.UseVisualStyleBackColor = True
        ' 
        ' Ini
        ' 
        resources.ApplyResources(Me, "$this")
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(envia_csv)
        Controls.Add(gjson1)
        Controls.Add(gjson)
        Controls.Add(Label2)
        Controls.Add(campopeso8)
        Controls.Add(Button1)
        Controls.Add(DGW1)
        Controls.Add(Label13)
        Controls.Add(list_tablas_blks)
        Controls.Add(Label12)
        Controls.Add(prolist)
        Controls.Add(Plantillas)
        Controls.Add(mensa)
        Controls.Add(ToolStrip1)
        Controls.Add(Label6)
        Controls.Add(leec)
        Controls.Add(Label8)
        Controls.Add(Button11)
        Controls.Add(Button10)
        Controls.Add(tama)
        Controls.Add(campop)
        Controls.Add(Label5)
        Controls.Add(GroupBox3)
        Controls.Add(GroupBox2)
        Controls.Add(GroupBox1)
        Controls.Add(Label9)
        Controls.Add(notapie)
        Controls.Add(Label3)
        Controls.Add(Tituloinf)
        Controls.Add(Button5)
        Controls.Add(Button4)
        Controls.Add(leet)
        FormBorderStyle = FormBorderStyle.Fixed3D
        MaximizeBox = False
        Name = "Ini"
        GroupBox1.ResumeLayout(False)
        GroupBox1.PerformLayout()
        GroupBox4.ResumeLayout(False)
        GroupBox4.PerformLayout()
        GroupBox2.ResumeLayout(False)
        GroupBox2.PerformLayout()
        CType(ayudafactor, ComponentModel.ISupportInitialize).EndInit()
        CType(cuantosele, ComponentModel.ISupportInitialize).EndInit()
        GroupBox3.ResumeLayout(False)
        GroupBox3.PerformLayout()
        ToolStrip1.ResumeLayout(False)
        ToolStrip1.PerformLayout()
        Plantillas.ResumeLayout(False)
        Plantillas.PerformLayout()
        CType(DGW1, ComponentModel.ISupportInitialize).EndInit()
        ContextMenuStrip2.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub
End Class
