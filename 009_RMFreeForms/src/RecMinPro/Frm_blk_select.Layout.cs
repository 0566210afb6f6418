/*
 * Rebuilds the form's existing controls into a nested table layout. A header card holds the
 * deposit list and its button. A left panel holds the block grids and the model-field summary. A
 * three-tab area holds SQL selection, appearance and database operations. Controls that end up
 * without a parent are disposed. The remaining methods handle the block model's weight, lithology
 * and density fields: ResolveModelFields matches saved preferences against the field list,
 * RefreshModelFieldsSummary displays the result and enables the change button, and
 * ChangeSelectedModelFields confirms and remembers a new choice. They share CurrentDepositInfo,
 * CurrentDbBlkInfo, CurrentBlkInfo and _selectionPreferences.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using RMFreeForms;

namespace RecMinPro
{
    /// <summary>
    /// Clase Frm_blk_select
    /// </summary>
    public partial class Frm_blk_select : Form

    {
private void BuildModernOpeningLayout()
        {
            // Snapshot of the form's top-level controls taken before the shell is built, so that
            // any of them not re-parented into the new layout can be disposed at the end.
            var previousHandlers = Controls.Cast<Control>().ToArray();
            var root = DataOpeningLayout.Shell(this, "BlockSubtitle", out var heading);
            // Header row is fixed at 82 px to hold the header card, which has 3 px padding and a
            // 10 px bottom margin.
            _openingHeading = heading; root.RowStyles[1].Height = 82;
            // The deposit field stretches, while the add button keeps a fixed 310 px column.
            var header = DataOpeningLayout.Table(2);header.ColumnStyles.Clear();header.ColumnStyles.Add(new ColumnStyle(SizeType.Percent,100));header.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute,310));
            header.Controls.Add(DataOpeningLayout.Field(label1,listDeposits),0,0); DataOpeningLayout.Fill(btnAddExternalAccessDb);btnAddExternalAccessDb.Margin=new Padding(14,27,0,7);header.Controls.Add(btnAddExternalAccessDb,1,0);
            var headerCard=new DataOpeningLayout.Card{Dock=DockStyle.Fill,Padding=new Padding(14,3,14,3),Margin=new Padding(0,0,0,10)};headerCard.Controls.Add(header);root.Controls.Add(headerCard,0,1);
            // The body splits 41% for the table panel and 59% for the tab pages.
            var content=DataOpeningLayout.Table(2);content.ColumnStyles.Clear();content.ColumnStyles.Add(new ColumnStyle(SizeType.Percent,41));content.ColumnStyles.Add(new ColumnStyle(SizeType.Percent,59));
            root.Controls.Add(content,0,2);
            // In the left column the block grid takes all remaining height, Grid1 gets a fixed 125
            // px and the model-field row gets 76 px.
            var leftLayout=DataOpeningLayout.Table(1);leftLayout.RowStyles.Add(new RowStyle(SizeType.Percent,100));leftLayout.RowStyles.Add(new RowStyle(SizeType.Absolute,125));leftLayout.RowStyles.Add(new RowStyle(SizeType.Absolute,76));
            DataOpeningLayout.Fill(DGW1);DGW1.ColumnHeadersHeight=34;DGW1.ColumnHeadersHeightSizeMode=DataGridViewColumnHeadersHeightSizeMode.AutoSize;DGW1.ColumnHeadersDefaultCellStyle.WrapMode=DataGridViewTriState.True;
            // In Fill mode the columns share the grid's width, but none shrinks below 65 px.
            DGW1.RowTemplate.Height=32;DGW1.AutoSizeColumnsMode=DataGridViewAutoSizeColumnsMode.Fill;foreach(DataGridViewColumn column in DGW1.Columns)column.MinimumWidth=65;
            leftLayout.Controls.Add(DGW1,0,0);
            DataOpeningLayout.Fill(Grid1);Grid1.Margin=new Padding(0,12,0,4);Grid1.AutoSizeColumnsMode=DataGridViewAutoSizeColumnsMode.Fill;
            leftLayout.Controls.Add(Grid1,0,1);
            var modelLayout=DataOpeningLayout.Table(2);modelLayout.ColumnStyles.Clear();modelLayout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent,100));modelLayout.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute,160));
            // The change button is not stretched: 8 px left margin plus 152 px width fills its 160
            // px column, and the right anchor keeps it flush right.
            DataOpeningLayout.Fill(_modelFieldsSummary);_changeModelFields.Dock=DockStyle.None;_changeModelFields.Anchor=AnchorStyles.Right;
            _changeModelFields.Size=new Size(152,36);_changeModelFields.Margin=new Padding(8,0,0,0);
            modelLayout.Controls.Add(_modelFieldsSummary,0,0);modelLayout.Controls.Add(_changeModelFields,1,0);leftLayout.Controls.Add(modelLayout,0,2);
            var leftTable=DataOpeningLayout.Surface("BlockTables",leftLayout);leftTable.Margin=new Padding(0,0,12,10);content.Controls.Add(leftTable,0,0);
            var selectionPage=new TabPage(DataOpeningLayout.T("SqlSelection")){Name="blockSqlSelectionPage",Padding=new Padding(0,10,0,0)};
            var appearancePage=new TabPage(DataOpeningLayout.T("Appearance")){Name="blockAppearancePage",Padding=new Padding(0,10,0,0)};
            var operationsPage=new TabPage(DataOpeningLayout.T("DatabaseOperations")){Name="blockDatabaseOperationsPage",Padding=new Padding(0,10,0,0)};
            _openingPages.TabPages.AddRange(new[]{selectionPage,appearancePage,operationsPage});
            content.Controls.Add(_openingPages,1,0);
            // Selection tab rows: saved queries 70 px, condition builder 94 px, SQL text takes the
            // rest, and the bottom filter row is 46 px.
            var selectionLayout=DataOpeningLayout.Table(1);selectionLayout.RowStyles.Add(new RowStyle(SizeType.Absolute,70));
            selectionLayout.RowStyles.Add(new RowStyle(SizeType.Absolute,94));selectionLayout.RowStyles.Add(new RowStyle(SizeType.Percent,100));
            selectionLayout.RowStyles.Add(new RowStyle(SizeType.Absolute,46));
            // The 212 px action column fits five 34 px buttons with 6 px right margins (200 px)
            // plus the 6 px left margin of the flow panel.
            var query=DataOpeningLayout.Table(2);query.ColumnStyles.Clear();query.ColumnStyles.Add(new ColumnStyle(SizeType.Percent,100));query.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute,212));
            query.Controls.Add(DataOpeningLayout.Field("SavedQueries",listsqls),0,0);
            var queryActions=DataOpeningLayout.Actions(new Control[]{tolist,addtolist,delsql,savesql,dellist});
            queryActions.WrapContents=false;queryActions.Margin=new Padding(6,25,0,0);query.Controls.Add(queryActions,1,0);
            selectionLayout.Controls.Add(query,0,0);
            // Every action becomes a fixed 34×34 square. Turning AutoSize off stops the button
            // text from widening them past the column.
            foreach(var action in queryActions.Controls.Cast<Button>()){action.AutoSize=false;action.MinimumSize=new Size(34,34);action.Size=new Size(34,34);action.Padding=Padding.Empty;action.Margin=new Padding(0,0,6,0);}
            // Condition columns: field 42%, "?" button 42 px, operator 66 px, value 58%, insert
            // button 42 px. The second row's value list spans all five columns.
            var condition=DataOpeningLayout.Table(5);condition.ColumnStyles.Clear();condition.ColumnStyles.Add(new ColumnStyle(SizeType.Percent,42));
            condition.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute,42));condition.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute,66));condition.ColumnStyles.Add(new ColumnStyle(SizeType.Percent,58));condition.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute,42));
            condition.Controls.Add(DataOpeningLayout.Field("Field",campossel),0,0);DataOpeningLayout.Fill(campos_posibles);campos_posibles.Text="?";campos_posibles.Padding=Padding.Empty;campos_posibles.Margin=new Padding(5,27,5,0);
            condition.Controls.Add(campos_posibles,1,0);condition.Controls.Add(DataOpeningLayout.Field("Operator",opera),2,0);condition.Controls.Add(DataOpeningLayout.Field("Value",valor),3,0);
            DataOpeningLayout.Fill(der);der.Margin=new Padding(6,27,0,0);condition.Controls.Add(der,4,0);DataOpeningLayout.Fill(posibles);posibles.Margin=new Padding(0,3,0,0);
            condition.RowStyles.Add(new RowStyle(SizeType.Absolute,64));condition.RowStyles.Add(new RowStyle(SizeType.Percent,100));condition.Controls.Add(posibles,0,1);condition.SetColumnSpan(posibles,5);
            selectionLayout.Controls.Add(condition,0,1);
            // Word wrap is off and the font is monospaced, so long SQL stays on one line and keeps
            // its column alignment.
            sqltxt.WordWrap=false;sqltxt.Font=new Font("Consolas",10);DataOpeningLayout.Fill(sqltxt);sqltxt.Margin=new Padding(0,8,0,4);selectionLayout.Controls.Add(sqltxt,0,2);
            // Filter row: the "all" checkbox stretches, the last-SQL button gets 120 px and the
            // count button gets 140 px.
            var filters=DataOpeningLayout.Table(3);filters.ColumnStyles.Clear();filters.ColumnStyles.Add(new ColumnStyle(SizeType.Percent,100));
            filters.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute,120));filters.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute,140));
            todos.AutoSize=true;DataOpeningLayout.Fill(todos);filters.Controls.Add(todos,0,0);
            DataOpeningLayout.Fill(_lastSqlButton);_lastSqlButton.Margin=new Padding(6,5,0,0);filters.Controls.Add(_lastSqlButton,1,0);
            DataOpeningLayout.Fill(cuantos);cuantos.Margin=new Padding(6,5,0,0);filters.Controls.Add(cuantos,2,0);
            selectionLayout.Controls.Add(filters,0,3);
            selectionPage.Controls.Add(DataOpeningLayout.Surface("Condition",selectionLayout));
            var appearance=DataOpeningLayout.Column(
                DataOpeningLayout.Field(label4,camposcol),DataOpeningLayout.Field("NumericLegend",leyennum),DataOpeningLayout.Field("TextLegend",leyentxt),DataOpeningLayout.Actions(new Control[]{button1}));
            appearancePage.Controls.Add(DataOpeningLayout.Surface("BlockAppearance",DataOpeningLayout.Scroll(appearance)));
            // Read-only copy of the SQL text for the operations tab.
            var activeSql=new TextBox{Name="activeSqlCondition",ReadOnly=true,Multiline=true,ScrollBars=ScrollBars.Vertical,Height=90,TabStop=false};
            // The binding never writes back to sqltxt, and the TextChanged handler below also
            // pushes each edit into the copy.
            activeSql.DataBindings.Add("Text",sqltxt,"Text",false,DataSourceUpdateMode.Never);
            sqltxt.TextChanged+=(_,_)=>activeSql.Text=sqltxt.Text;
            // Columns for value entry: the editor stretches, a 24 px column holds the hidden
            // label5, and 42 px holds the formula button.
            var fieldUpdate=DataOpeningLayout.Table(3);fieldUpdate.Height=94;fieldUpdate.Dock=DockStyle.Top;fieldUpdate.ColumnStyles.Clear();
            fieldUpdate.ColumnStyles.Add(new ColumnStyle(SizeType.Percent,100));fieldUpdate.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute,24));fieldUpdate.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute,42));
            valuenew.Multiline=true;valuenew.ScrollBars=ScrollBars.Vertical;valuenew.Font=new Font("Consolas",10);DataOpeningLayout.Fill(valuenew);DataOpeningLayout.Fill(label5);
            _formulaButton.Dock=DockStyle.None;_formulaButton.Anchor=AnchorStyles.Top|AnchorStyles.Right;_formulaButton.Size=new Size(34,34);
            fieldUpdate.Controls.Add(valuenew,0,0);fieldUpdate.Controls.Add(label5,1,0);fieldUpdate.Controls.Add(_formulaButton,2,0);_formulaButton.Margin=new Padding(6,0,0,0);label5.Visible=false;
            var changeActions=DataOpeningLayout.Actions(new Control[]{fieldchangeinsql,deleteinsql});changeActions.FlowDirection=FlowDirection.TopDown;
            var activeField=DataOpeningLayout.Field("ActiveCondition",activeSql);activeField.Height=124;
            var operations=DataOpeningLayout.Column(activeField,DataOpeningLayout.Label("EditHint",9.5f,false),DataOpeningLayout.Field("UpdateField",camposcambio),DataOpeningLayout.Field("NewValue",fieldUpdate),changeActions);
            // The wrapper around fieldUpdate is raised to 132 px so the 94 px editor and its
            // caption fit. The first Label directly inside operations gets 48 px of height.
            fieldUpdate.Parent!.Height=132;operations.Controls.OfType<Label>().First().Height=48;
            operationsPage.Controls.Add(DataOpeningLayout.Surface("DatabaseOperations",DataOpeningLayout.Scroll(operations)));
            DataOpeningLayout.Footer(root,estado,bar1,leer_bloques,cerrar);
            // Only controls from the snapshot that were left outside the new tree are disposed.
            // The root is excluded.
            foreach(var control in previousHandlers)if(control.Parent==null&&control!=root)control.Dispose();
            // Localization runs before layout completion, theming and DPI handling, so these steps
            // see the final texts. ResumeLayout(true) then performs the pending layout.
            LocalizeModernOpening();DataOpeningLayout.CompleteLayout(this);DataOpeningLayout.Theme(this,_darkMode,leer_bloques);DataOpeningLayout.CompleteDpi(this);ResumeLayout(true);
            // The tooltip component is tied to the form's lifetime.
            Disposed+=(_,_)=>_openingTips.Dispose();
        }

        private void LocalizeModernOpening()
        {
            // Does nothing until BuildModernOpeningLayout has assigned the heading, so the
            // controls it touches are already placed.
            if(_openingHeading==null)return;
            _openingHeading.Text=Text;cuantos.Text=DataOpeningLayout.T("CountBlocks");
            _lastSqlButton.Text=TranslateBlockForm("Sql.Last");_lastSqlButton.AccessibleName=_lastSqlButton.Text;
            _openingTips.SetToolTip(_lastSqlButton,TranslateBlockForm("Sql.LastHint"));
            // Each icon button gets the same key for its accessible name and its tooltip.
            foreach(var item in new (Button Button,string Key)[]{(tolist,"UseSaved"),(addtolist,"AddSaved"),(delsql,"DeleteSaved"),
                (savesql,"SaveQuery"),(dellist,"ClearQuery"),(der,"InsertCondition"),(campos_posibles,"PossibleValues")}){
                item.Button.AccessibleName=DataOpeningLayout.T(item.Key);_openingTips.SetToolTip(item.Button,DataOpeningLayout.T(item.Key));}
        }

        private void ConfigureModelFields()
        {
            // Footer at a fixed position, anchored to stretch with the bottom edge. The AutoSize,
            // 100% and AutoSize columns let the summary take the space between the checkbox and
            // the change button.
            var footer=new TableLayoutPanel{
                Location=new Point(18,255),Size=new Size(859,28),Anchor=AnchorStyles.Left|AnchorStyles.Right|AnchorStyles.Bottom,
                ColumnCount=3,RowCount=1,Margin=Padding.Empty,Padding=Padding.Empty};
            footer.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            footer.ColumnStyles.Add(new ColumnStyle(SizeType.Percent,100F));
            footer.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            todos.Anchor=AnchorStyles.Left;footer.Controls.Add(todos,0,0);
            footer.Controls.Add(_modelFieldsSummary,1,0);footer.Controls.Add(_changeModelFields,2,0);
            Controls.Add(footer);footer.BringToFront();
            _changeModelFields.Text=RMFreeCore.Localization.LocalizationService.T("BlockModelFields","ChangeFields");
            _changeModelFields.Click+=(_,_)=>ChangeSelectedModelFields();
        }

        private bool ResolveModelFields(
            RMFreeCore.Models.DbBlkInfo table,
            RMFreeCore.Models.BlockInfo metadata,
            List<GarmeRen.BlockFieldDef> fields,out string density)
        {
            // A saved choice is looked up only when a deposit is current. When one exists, it
            // overrides the weight and lithology names read from the block metadata.
            var saved=CurrentDepositInfo==null?null:_selectionPreferences.FindModelFields(CurrentDepositInfo,table);
            // Density stays empty when nothing is saved, and an empty density means weight mode.
            density=saved?.Density??"";
            if(saved!=null){metadata.FieldWeight=saved.Weight;metadata.FieldLithology=saved.Lithology;}
            // Names match case-insensitively, and a weight field also has to be numeric.
            var weight=fields.FirstOrDefault(f=>f.Name.Equals(metadata.FieldWeight,StringComparison.OrdinalIgnoreCase)&&IsNumericBlockField(f));
            var lithology=fields.FirstOrDefault(f=>f.Name.Equals(metadata.FieldLithology,StringComparison.OrdinalIgnoreCase));
            // Local copy is needed because an out parameter cannot be used inside a lambda.
            var densityName=density;
            var densityField=fields.FirstOrDefault(f=>f.Name.Equals(densityName,StringComparison.OrdinalIgnoreCase)&&IsNumericBlockField(f));
            // Rewrites the stored names with the field's actual casing.
            if(lithology!=null)metadata.FieldLithology=lithology.Name;
            // The weight name is applied only in weight mode. When a density is set, the weight
            // stays as it came from metadata or preferences.
            if(weight!=null&&density.Length==0)metadata.FieldWeight=weight.Name;
            // Example: saved density "DEN" with no numeric DEN field returns false even if a valid
            // weight field exists. With no density, both lithology and a numeric weight are
            // required.
            return lithology!=null&&(density.Length!=0?densityField!=null:weight!=null);
        }

        private void ClearModelFieldsSummary()
        {
            // Clears the current block info, so the change button stays disabled until a summary
            // is shown again.
            CurrentBlkInfo=null;
            _modelFieldsSummary.Text="";
            _changeModelFields.Enabled=false;
        }

        private void RefreshModelFieldsSummary(RMFreeCore.Models.BlockInfo metadata,
            List<GarmeRen.BlockFieldDef> fields)
        {
            // Shows the name only if it matches a field, otherwise the "undefined" text.
            string Display(string name)=>fields.Any(f=>f.Name.Equals(name,StringComparison.OrdinalIgnoreCase))
                ?name:RMFreeCore.Localization.LocalizationService.T("BlockModelFields","Undefined");
            // The return value is ignored. The call is made for its updates to metadata and for
            // the density name.
            ResolveModelFields(CurrentDbBlkInfo!,metadata,fields,out var density);
            // When a density is set, the first summary slot shows the density text instead of the
            // weight field.
            var weightName=density.Length==0?Display(metadata.FieldWeight):
                RMFreeCore.Localization.LocalizationService.T("BlockModelFields","DensitySummary",new object[]{Display(density)});
            _modelFieldsSummary.Text=RMFreeCore.Localization.LocalizationService.T("BlockModelFields","FieldsSummary",
                new object[]{weightName,Display(metadata.FieldLithology)});
            CurrentBlkInfo=metadata;
            _changeModelFields.Enabled=true;
        }

        private void ChangeSelectedModelFields()
        {
            // Requires no work or SQL write in progress, a current deposit and table, and exactly
            // one selected grid row whose tag is the same block table as the current one.
            if(_trabajando||_sqlWriting||CurrentDepositInfo==null||CurrentDbBlkInfo==null||DGW1.SelectedRows.Count!=1||
                DGW1.SelectedRows[0].Tag is not RMFreeCore.Models.DbBlkInfo table||
                !SonMismaTablaDeBloques(table,CurrentDbBlkInfo))return;
            try{
                // Metadata is read fresh, so the dialog starts from stored values plus any saved
                // preference.
                var metadata=RMFreeCore.Data.Factory.BlkTablesService.ReadBlockInformation(table,false);
                var fields=CrearDefinicionCampos(table,metadata,null);
                ResolveModelFields(table,metadata,fields,out var density);
                // If the dialog is cancelled, nothing is remembered and the summary is left
                // unchanged.
                if(!ConfirmModelFields(metadata,fields,out var weight,density))return;
                _selectionPreferences.RememberModelFields(CurrentDepositInfo,table,metadata,weight);
                // Field definitions are rebuilt from the metadata after confirmation instead of
                // reusing the earlier list.
                RefreshModelFieldsSummary(metadata,CrearDefinicionCampos(table,metadata,null));
            }catch(Exception ex){MessageBox.Show(this,ex.Message,TranslateBlockForm("MessageBox.Title"),MessageBoxButtons.OK,MessageBoxIcon.Error);}
        }

        private static void AddDensityWeightField(
            RMFreeCore.Models.BlockInfo metadata,
            List<GarmeRen.BlockFieldDef> fields)
        {
            // Picks the first free name case-insensitively: with "peso" and "Peso_2" already
            // present, the result is "Peso_3".
            var name="Peso";var suffix=2;
            while(fields.Any(f=>f.Name.Equals(name,StringComparison.OrdinalIgnoreCase))){name="Peso_"+suffix;suffix++;}
            metadata.FieldWeight=name;
            // Index takes Count before the Add, which makes it the position of the new last entry.
            fields.Add(new(){Name=name,Index=fields.Count,DataType=GarmeRen.BlockFieldType.Double,IsPeso=true,Unit="t"});
        }
    }
}
