' Declares the designer-managed controls, the shared colour palette and preset sizes, and the
' private state fields of a Windows Forms report form, and overrides Dispose to release the
' designer component container. The shown code has no methods beyond Dispose, so the fields here
' only hold state for the rest of the partial class.
Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Threading
Imports RMFreeCore.Integrations.Minetrack
Imports RMFreeCore.Licensing

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ParallelBlockReportForm
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Try/Finally makes sure the base form is still disposed even if disposing the
        ' component container throws.
        Try
            ' Components are only released on an explicit Dispose call (disposing True), not
            ' during finalization, and only if the designer created the container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses bind to these controls, and assigning a new control to a
    ''' field moves its handlers to that control.
    ''' </summary>
    Friend WithEvents Button13 As Button
    Friend WithEvents Label11 As Label
    Friend WithEvents cuantosele As NumericUpDown
    Friend WithEvents panelele As Panel
    Friend WithEvents Label10 As Label
    Friend WithEvents Plantillas As GroupBox
    Friend WithEvents Button16 As Button
    Friend WithEvents Button15 As Button
    Friend WithEvents listaplantillas As ComboBox
    Friend WithEvents Button17 As Button
    Friend WithEvents usofactor As CheckBox
    Friend WithEvents ayudafactor As PictureBox
    Friend WithEvents Label12 As Label
    Friend WithEvents prolist As ComboBox
    Friend WithEvents Label13 As Label
    Friend WithEvents list_tablas_blks As ComboBox
    Friend WithEvents DGW1 As DataGridView
    Friend WithEvents tipo As DataGridViewTextBoxColumn
    Friend WithEvents nombre_db As DataGridViewTextBoxColumn
    Friend WithEvents situacion As DataGridViewTextBoxColumn
    Friend WithEvents nombre_tabla As DataGridViewTextBoxColumn
    Friend WithEvents Button1 As Button
    Friend WithEvents ContextMenuStrip2 As ContextMenuStrip
    Friend WithEvents QuitarDeLaListaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Label2 As Label
    Friend WithEvents campopeso8 As ComboBox
    Friend WithEvents gjson As Button
    Friend WithEvents gjson1 As Button
    Friend WithEvents envia_csv As Button

    ''' <summary>
    ''' Shared ReadOnly colours are built once and used by every instance of the form.
    ''' </summary>
    Private Shared ReadOnly Ink As Color = Color.FromArgb(31, 48, 67)
    Private Shared ReadOnly Muted As Color = Color.FromArgb(101, 116, 134)
    Private Shared ReadOnly Accent As Color = Color.FromArgb(32, 103, 176)
    ''' <summary>
    ''' Each pair is a width and a height, and in every entry the width is smaller than the height.
    ''' </summary>
    Private Shared ReadOnly PresetSizes As SizeF() = {
        New SizeF(21, 29.7F),
        New SizeF(29.7F, 42),
        New SizeF(14.8F, 21),
        New SizeF(21.59F, 27.94F),
        New SizeF(21.59F, 35.56F)}
    Private _paperUpdating As Boolean
    Private _apiButton As Button
    ''' <summary>
    ''' ReadOnly with no initializer, so it can only be assigned in a constructor of this class.
    ''' </summary>
    Private ReadOnly _catalog As ReportTemplateStore
    Private _loadTemplate, _saveTemplate, _manageTemplates As Button
    Private _refreshingTemplates As Boolean
    Private _activeTemplateName As String
    Private ReadOnly _source As ReportBlockSource
    ''' <summary>
    ''' Held as functions, so each call returns the value at that moment rather than one captured
    ''' once.
    ''' </summary>
    Private ReadOnly _license As Func(Of LicenseInformation)
    Private ReadOnly _credentials As Func(Of MinetrackCredentials)
    Private _language As String
    Private _busy As Boolean
    Private _current As Boolean
    Private _data As DataTable
    Private _configuration As ConfiguracionInformeNuevo
    Private _lastGroupTitle, _lastElementTitle As String

End Class
