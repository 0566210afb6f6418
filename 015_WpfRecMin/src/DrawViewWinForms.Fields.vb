' Declares the imports and state fields for a WPF user control that manages view panes, pit
' optimization, tree filtering, drag-and-drop reordering and timers. It also exposes events for
' viewport, project and draw-order changes. One predicate decides whether along-line profiles can
' be generated from the current selection.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Net.WebRequestMethods
Imports System.Windows.Threading
Imports HelixToolkit.Wpf.SharpDX
Imports QuavaRex.Labels
Imports MelviLor.UI

Imports SharpDX

Imports GalvaRo
Imports GalvaRo.Basicas
Imports GalvaRo.Earthworks
Imports GalvaRo.Queries
Imports RMFreeCore
Imports RMFreeCore.Configuration
Imports RMFreeForms
Imports GarmeRen
Imports DalleTo
Imports MelviLor
Imports MelviLor.AcadNodeCommands
Imports MelviLor.UI.Core.Help
Imports WinForms = System.Windows.Forms

Partial Public Class DrawViewWinForms
    Inherits System.Windows.Controls.UserControl

    Private _calculationSubscribed As Boolean
    Private _closedLineTriangulationRunning As Boolean
    Private _offsetRunning As Boolean
    Private _numberingLine As Boolean

    Private _activePane As ViewPane
    Private _stackedViews As Boolean
    Private _maximizedPane As Boolean
    Private _paneChanging As Boolean
    Private _linearPreviewOwner As FrmDraw
    Private _multipleGrid As System.Windows.Controls.Grid
    Public Event ActiveViewportChanged As ActiveViewportChangedEventHandler

    ' ===== Pit optimization state =====
    Private _CurrentPitJob As PitJob
    Private _pitDialog As PitOptimizationDialog
    Private _pitSubscribed As Boolean
    Private _pitApplied As Boolean
    Private _rosetteGuide As GalvaRo.Earthworks.BenchedSurface.SlopeRosette
    Private _boundaryRunning As Boolean
    Private _treeNodesView As ICollectionView
    Private _tipoFiltroArbol As TipoEntidad? ' Filtro activo o null si es "Todos"

    Private _panel As WinForms.Panel

    ' === Manejo del panel del árbol ===

    Public Event ProyectoModificado As ProyectoModificadoEventHandler
    Public Event OrdenDibujoModificado As OrdenDibujoModificadoEventHandler

    ' ========================Ordenar por Drag & Drop ========================
    Private _dragStartPoint As Windows.Point
    Private _draggedNode As NodeVM

    ' =====================Evento para mostrar el item que se está dibujando activo======================
    Private _lastSelectedNode As NodeVM

    Private _sondeoPreview3DTimer As DispatcherTimer
    Private _sondeoPreview3DPending As Boolean
    Private _numericWheelCommitTimer As DispatcherTimer
    Private _numericWheelProperty As PropVM

    Private _pendingSingleSelection As NodeVM


    ''' <summary>
    ''' Returns True only when no along-line run is active, exactly one node is selected, that node
    ''' is a line, a project is loaded, the node's line group is not deleted and is not empty, and
    ''' the project has visible sources. AndAlso short-circuits, so nodes(0) is read only after
    ''' Length = 1 is confirmed, and Groups is indexed only after the project is known to be
    ''' non-null.
    ''' </summary>
    Private Function CanGenerateAlongLineProfiles() As Boolean
        ' Takes the selection once as an array, so the length check and nodes(0) use the same
        ' items.
        Dim nodes As NodeVM() = SelectedNodes.ToArray()
        Return Not _alongProfilesRunning AndAlso nodes.Length = 1 AndAlso nodes(0).Tipo = TipoEntidad.Linea AndAlso _proyecto IsNot Nothing AndAlso Not _proyecto.Lineas.Groups(nodes(0).GroupIndex).Deleted AndAlso _proyecto.Lineas.Groups(nodes(0).GroupIndex).Count > 0 AndAlso AlongLineProfileOperations.HasVisibleSources(_proyecto)
    End Function
End Class
