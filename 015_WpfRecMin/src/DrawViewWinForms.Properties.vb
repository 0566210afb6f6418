' Builds the list of editable property rows that the view shows for a selected drawing item. The
' TipoEntidad kind of the item picks which rows are built, and the current values are read from
' the matching group in _proyecto. Each row is a PropVM: its editor flags pick the kind of editor,
' and its Apply… callback forwards a user edit, with the group index captured at build time, to a
' per-property Apply method of this class. Some rows appear only when another setting makes them
' meaningful, such as fill rows for closed lines or the edge colour row when edges are drawn
' separately. At the end of each case, an inactive group has every row disabled except its Active
' toggle, and groups listed as updating lock some or all of their editors and gain a status row.
Imports HelixToolkit.Wpf.SharpDX
Imports MelviLor
Imports RMFreeCore.Models
Imports GarmeRen

Partial Public Class DrawViewWinForms
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Rows come back in the order they are added. The item's Key supplies both the kind that picks
    ''' the case and the GroupIndex used to find the group in _proyecto.
    ''' </summary>
    Private Function BuildProps(item As DrawItem) As IEnumerable(Of PropVM)

        ' Whichever case matches fills this one list, and the list is returned at the end. A kind
        ' with no Case therefore yields an empty sequence rather than Nothing.
        Dim result As New List(Of PropVM)()

        ' Each case reads its group once into g. The rows hold values copied from g at build time,
        ' and nothing here links them back to the group afterwards.
        Select Case item.Key.Tipo

            Case TipoEntidad.CAPA
                ' CAPA rows come entirely from BuildCapaProperties. Returning here skips the
                ' shared result list and the inactive-group pass that ends the other cases.
                Return BuildCapaProperties(item)

            Case TipoEntidad.NOTA
                ' Notes likewise bypass result and the inactive-group pass.
                Return BuildNoteProperties(item)

            Case TipoEntidad.LINEA

                ' The group index must be valid for Lineas.Groups. Every callback below reuses it,
                ' so an edit reaches the group this row set was built from.
                Dim gi As Integer = item.Key.GroupIndex
                Dim g = _proyecto.Lineas.Groups(gi)

                ' Added first, so elevation heads the list for lines. g.Active is passed in, and
                ' the row this helper adds is also covered by the disable pass at the end of the
                ' case.
                AddElevationOffsetProperty(result, TipoEntidad.Linea, gi, g.ZIncrement,
                                           g.Active)

                ' This stays Nothing when the Active toggle lives in the tree (_showActiveInTree).
                ' The disable pass below then has nothing to exempt and locks every row of an
                ' inactive group.
                Dim activeProp As PropVM = Nothing
                If Not _showActiveInTree Then
                    ' IsEnabled is set to True explicitly. This is the one row the final pass
                    ' skips, so an inactive group can still be switched back on from here.
                    activeProp = New PropVM With {
                        .Name = TranslateDrawView("Property.Active"),
                        .IsBooleanEditor = True,
                        .BoolValue = g.Active,
                        .IsEnabled = True
                    }
                    ' Copying GroupIndex into a local fixes the value captured by the lambda at
                    ' build time, so the callback does not read item.Key when the edit happens.
                    Dim activeGroupIndex As Integer = item.Key.GroupIndex
                    activeProp.ApplyBooleanToModel =
                        Sub(value As Boolean)
                            ApplyLineActiveState(activeGroupIndex, value)
                        End Sub
                    result.Add(activeProp)
                End If

                ' Selection rows carry an integer SelectedIntegerValue and fill Options from a
                ' builder. The chosen integer comes back through ApplyIntegerToModel.
                Dim widthProp As New PropVM With {
                    .Name = TranslateDrawView("Property.LineWidth"),
                    .IsSelectionEditor = True,
                    .SelectedIntegerValue = g.LineWidth
                }

                ' The current width is handed to CreateLineWidthOptions, whereas the line type
                ' options below are built without any argument.
                For Each opt In CreateLineWidthOptions(g.LineWidth)
                    widthProp.Options.Add(opt)
                Next

                Dim widthGroupIndex = item.Key.GroupIndex
                widthProp.ApplyIntegerToModel =
                        Sub(value As Integer)
                            ApplyLineWidth(widthGroupIndex, value)
                        End Sub
                result.Add(widthProp)

                Dim typeProp As New PropVM With {
                    .Name = TranslateDrawView("Property.LineType"),
                    .IsSelectionEditor = True,
                    .SelectedIntegerValue = g.LineType
                }

                For Each opt In CreateLineTypeOptions()
                    typeProp.Options.Add(opt)
                Next

                Dim lineTypeGroupIndex = item.Key.GroupIndex
                typeProp.ApplyIntegerToModel =
                        Sub(value As Integer)
                            ApplyLineType(lineTypeGroupIndex, value)
                        End Sub
                result.Add(typeProp)

                ' Closed decides whether the fill block below exists at all. After toggling it,
                ' the listed rows only match the model once the list is built again.
                Dim closedProp As New PropVM With {
                    .Name = TranslateDrawView("Property.Closed"),
                    .IsBooleanEditor = True,
                    .BoolValue = g.Closed
                }
                closedProp.ApplyBooleanToModel =
                        Sub(value As Boolean)

                            ' Unlike the other callbacks, this one reads item.Key.GroupIndex when
                            ' it runs instead of using a copy taken at build time.
                            ApplyLineClosedState(item.Key.GroupIndex, value)

                        End Sub
                result.Add(closedProp)

                ' Fill settings apply only to closed lines. An open line gets no fill rows,
                ' whatever FillMode it stores.
                If g.Closed Then

                    ' The fill mode row appears for every closed line, including one whose mode is
                    ' LineFillStyle.None. That keeps a way to switch fill back on.
                    Dim fillModeProp As New PropVM With {
                        .Name = TranslateDrawView("Property.Fill"),
                        .IsSelectionEditor = True,
                        .SelectedIntegerValue = g.FillMode
                    }

                    For Each opt In CreateFillModeOptions()
                        fillModeProp.Options.Add(opt)
                    Next

                    Dim fillModeGroupIndex = item.Key.GroupIndex
                    fillModeProp.ApplyIntegerToModel =
                                Sub(value As Integer)
                                    ApplyLineFillMode(fillModeGroupIndex, value)
                                End Sub
                    result.Add(fillModeProp)

                    ' Colour and opacity rows are shown for every fill mode except None.
                    If g.FillMode <> LineFillStyle.None Then

                        ' The colour row stores an ARGB integer in ColorArgb, and an edit returns
                        ' an integer through ApplyColorToModel.
                        Dim fillColorProp As New PropVM With {
                            .Name = TranslateDrawView("Property.FillColor"),
                            .IsColorEditor = True,
                            .ColorArgb = g.FillColorArgb
                        }
                        Dim fillColorGroupIndex = item.Key.GroupIndex
                        fillColorProp.ApplyColorToModel =
                                    Sub(value As Integer)
                                        ApplyLineFillColor(fillColorGroupIndex, value)
                                    End Sub
                        result.Add(fillColorProp)

                        Dim opacityProp As New PropVM With {
                            .Name = TranslateDrawView("Property.FillOpacity"),
                            .IsSelectionEditor = True,
                            .SelectedIntegerValue = g.FillOpacityPercent
                        }

                        ' The current FillOpacityPercent is both the selected value and the
                        ' argument to CreateFillOpacityOptions.
                        For Each opt In CreateFillOpacityOptions(g.FillOpacityPercent)
                            opacityProp.Options.Add(opt)
                        Next

                        Dim fillOpacityGroupIndex = item.Key.GroupIndex
                        opacityProp.ApplyIntegerToModel =
                                    Sub(value As Integer)
                                        ApplyLineFillOpacity(fillOpacityGroupIndex, value)
                                    End Sub
                        result.Add(opacityProp)

                    End If

                End If

                ' An inactive line locks every row built above, including elevation, style and
                ' fill rows, and spares only the Active toggle. When that toggle is in the tree,
                ' all rows are locked.
                If Not g.Active Then
                    For Each prop In result
                        ' The identity check exempts exactly the one Active row object. Rows with
                        ' equal contents are still disabled.
                        If activeProp IsNot Nothing AndAlso ReferenceEquals(prop, activeProp) Then
                            Continue For
                        End If
                        prop.IsEnabled = False
                    Next
                End If

            ' Surfaces share the line layout for elevation, Active, width and type. They have no
            ' closed or fill rows, and their width and type go through CInt before use.
            Case TipoEntidad.SUPERFICIE

                Dim gi As Integer = item.Key.GroupIndex
                Dim g = _proyecto.Superficies.Groups(gi)

                AddElevationOffsetProperty(result, TipoEntidad.Superficie, gi, g.ZIncrement,
                                           g.Active)

                Dim activeProp As PropVM = Nothing
                If Not _showActiveInTree Then
                    activeProp = New PropVM With {
                        .Name = TranslateDrawView("Property.Active"),
                        .IsBooleanEditor = True,
                        .BoolValue = g.Active,
                        .IsEnabled = True
                    }
                    Dim activeGroupIndex As Integer = item.Key.GroupIndex
                    activeProp.ApplyBooleanToModel =
                        Sub(value As Boolean)
                            ApplySurfaceActiveState(activeGroupIndex, value)
                        End Sub
                    result.Add(activeProp)
                End If

                Dim widthProp As New PropVM With {
                    .Name = TranslateDrawView("Property.LineWidth"),
                    .IsSelectionEditor = True,
                    .SelectedIntegerValue = CInt(g.LineWidth)
                }

                ' If LineWidth is stored as a fractional type, CInt rounds half to even: a width
                ' of 2.5 shows and selects as 2, and 3.5 as 4.
                For Each opt In CreateLineWidthOptions(CInt(g.LineWidth))
                    widthProp.Options.Add(opt)
                Next

                Dim widthGroupIndex = item.Key.GroupIndex
                widthProp.ApplyIntegerToModel =
                        Sub(value As Integer)
                            ApplySurfaceLineWidth(widthGroupIndex, value)
                        End Sub
                result.Add(widthProp)

                Dim typeProp As New PropVM With {
                    .Name = TranslateDrawView("Property.LineType"),
                    .IsSelectionEditor = True,
                    .SelectedIntegerValue = CInt(g.LineType)
                }

                ' The same fixed line type options are offered for surfaces and lines. Edits go to
                ' ApplySurfaceLineType, not ApplyLineType.
                For Each opt In CreateLineTypeOptions()
                    typeProp.Options.Add(opt)
                Next

                Dim lineTypeGroupIndex = item.Key.GroupIndex
                typeProp.ApplyIntegerToModel =
                        Sub(value As Integer)
                            ApplySurfaceLineType(lineTypeGroupIndex, value)
                        End Sub
                result.Add(typeProp)

                ' This is the same lock as for lines: only the Active row, when present, stays
                ' editable for an inactive surface.
                If Not g.Active Then
                    For Each prop In result
                        If activeProp IsNot Nothing AndAlso ReferenceEquals(prop, activeProp) Then
                            Continue For
                        End If
                        prop.IsEnabled = False
                    Next
                End If

            ' Points have no elevation row. After Active and point size, AddPointFieldProperties
            ' may append a colour field row.
            Case TipoEntidad.PUNTO

                Dim g = _proyecto.Puntos.Groups(item.Key.GroupIndex)
                Dim activeProp As PropVM = Nothing
                If Not _showActiveInTree Then
                    activeProp = New PropVM With {
                        .Name = TranslateDrawView("Property.Active"),
                        .IsBooleanEditor = True,
                        .BoolValue = g.Active,
                        .IsEnabled = True
                    }
                    Dim activeGroupIndex As Integer = item.Key.GroupIndex
                    activeProp.ApplyBooleanToModel =
                        Sub(value As Boolean)
                            ApplyPointActiveState(activeGroupIndex, value)
                        End Sub
                    result.Add(activeProp)
                End If

                Dim sizeProp As New PropVM With {
                    .Name = TranslateDrawView("Property.PointSize"),
                    .IsSelectionEditor = True,
                    .SelectedIntegerValue = g.PointSize
                }

                ' The current PointSize is passed to CreatePointSizeOptions as well as being the
                ' selected value.
                For Each opt In CreatePointSizeOptions(g.PointSize)
                    sizeProp.Options.Add(opt)
                Next

                Dim pointSizeGroupIndex = item.Key.GroupIndex
                sizeProp.ApplyIntegerToModel =
                        Sub(value As Integer)
                            ApplyPointSize(pointSizeGroupIndex, value)
                        End Sub
                result.Add(sizeProp)

                ' Appended after the size row. It adds nothing for a group without fields, and its
                ' own IsEnabled already follows g.Active before the pass below.
                AddPointFieldProperties(result, item.Key.GroupIndex)

                ' An inactive point group has its size and field rows locked alike.
                If Not g.Active Then
                    For Each prop In result
                        If activeProp IsNot Nothing AndAlso ReferenceEquals(prop, activeProp) Then
                            Continue For
                        End If
                        prop.IsEnabled = False
                    Next
                End If

            Case TipoEntidad.TRIANGULO

                Dim gi As Integer = item.Key.GroupIndex
                Dim g = _proyecto.Triangulos.Groups(gi)
                ' A group in _triangleGroupsUpdating disables the elevation row and gets a status
                ' row further down. The other triangle rows are not conditioned on this flag.
                Dim trianglesUpdating As Boolean = _triangleGroupsUpdating.Contains(gi)

                Dim activeProp As PropVM = Nothing
                If Not _showActiveInTree Then
                    activeProp = New PropVM With {
                        .Name = TranslateDrawView("Property.Active"),
                        .IsBooleanEditor = True,
                        .BoolValue = g.Active,
                        .IsEnabled = True
                    }
                    Dim activeGroupIndex As Integer = item.Key.GroupIndex
                    activeProp.ApplyBooleanToModel =
                        Sub(value As Boolean)
                            ApplyTriangleActiveState(activeGroupIndex, value)
                        End Sub
                    result.Add(activeProp)
                End If

                ' Ellipsoid rows appear only for a non-Nothing, valid ellipsoid. All of them are
                ' read-only, starting with a header row whose Value comes from
                ' EllipsoidDialog.T("Edit").
                If g.Ellipsoid IsNot Nothing AndAlso g.Ellipsoid.IsValid Then
                    result.Add(New PropVM With {
                        .Name = EllipsoidDialog.T("NameDefault"),
                        .Value = EllipsoidDialog.T("Edit"),
                        .IsEnabled = False
                    })
                    Dim ellipsoid = g.Ellipsoid

                    ' Each name is read through reflection on EllipsoidDefinition, so the names
                    ' must match its public properties exactly. GetProperty returns Nothing for a
                    ' missing one, and GetValue would then throw. Each value goes through CDbl and
                    ' is formatted as G10 in the current culture: 3.14159265358979 shows as
                    ' 3.141592654, with a comma as separator under a culture that uses one.
                    For Each propertyName In New String() {"RadiusA", "RadiusB", "RadiusC", "Azimuth", "Dip", "Roll"}
                        result.Add(New PropVM With {
                            .Name = EllipsoidDialog.T(propertyName),
                            .Value =
                                (CDbl(GetType(EllipsoidDefinition).GetProperty(propertyName).GetValue(ellipsoid)) _
                                   .ToString("G10", System.Globalization.CultureInfo.CurrentCulture)),
                            .IsEnabled = False
                        })
                    Next
                End If

                ' Elevation is editable only for an active group whose triangulation is not being
                ' rebuilt.
                AddElevationOffsetProperty(result,
                                           TipoEntidad.Triangulo,
                                           item.Key.GroupIndex,
                                           g.ZIncrement,
                                           g.Active AndAlso Not trianglesUpdating)

                Dim fillProp As New PropVM With {
                    .Name = TranslateDrawView("Property.ShowFill"),
                    .IsBooleanEditor = True,
                    .BoolValue = g.FillEnabled
                }
                ' Like the other triangle callbacks, this one captures its own local copy of the
                ' group index.
                Dim fillGroupIndex = item.Key.GroupIndex
                fillProp.ApplyBooleanToModel =
                        Sub(value As Boolean)
                            ApplyTriangleFillEnabled(fillGroupIndex, value)
                        End Sub
                result.Add(fillProp)

                Dim backFacesProp As New PropVM With {
                    .Name = TranslateDrawView("Property.ShowBackFaces"),
                    .IsBooleanEditor = True,
                    .BoolValue = g.ShowBackFaces
                }
                Dim backFacesGroupIndex = item.Key.GroupIndex
                backFacesProp.ApplyBooleanToModel =
                        Sub(value As Boolean)
                            ApplyTriangleShowBackFaces(backFacesGroupIndex, value)
                        End Sub
                result.Add(backFacesProp)

                ' Opacity is clamped to 0..1 and turned into a transparency percent. Opacity 0.25
                ' gives 75, 1.4 clamps to 1 and gives 0, and a negative value gives 100.
                Dim transparency = ((1.0# - Math.Max(0.0#, Math.Min(1.0#, g.Opacity))) * 100.0#)
                ' Math.Round rounds half to even by default, so Opacity 0.875 (transparency 12.5)
                ' shows as 12. The editor takes whole numbers from 0 to 100, and the edited value
                ' goes to ApplyTriangleTransparency as transparency, not opacity.
                Dim opProp As New PropVM With {
                    .Name = TranslateDrawView("Property.Transparency"),
                    .IsNumericEditor = True,
                    .IsSliderEditor = False,
                    .NumericEditorWidth = 45,
                    .NumericDecimals = 0,
                    .NumericMinimum = 0,
                    .NumericMaximum = 100,
                    .SliderWheelChange = 10,
                    .NumericValue = Math.Round(transparency)
                }
                Dim transparencyGroupIndex = item.Key.GroupIndex
                opProp.ApplyNumericToModel =
                        Sub(value As Double)
                            ApplyTriangleTransparency(transparencyGroupIndex, value)
                        End Sub
                result.Add(opProp)

                ' The status row sits right after transparency. It has an empty Value and is
                ' flagged IsStatusMessage instead of an editor flag. For an inactive group the
                ' final pass disables it too, because only the Active row is exempt.
                If trianglesUpdating Then
                    result.Add(New PropVM With {
                        .Name = TranslateDrawView("Property.UpdatingTriangulation"),
                        .Value = String.Empty,
                        .IsEnabled = True,
                        .IsStatusMessage = True
                    })
                End If

                ' Suavizado decides whether the mode and angle rows that follow exist. A change to
                ' it only shows in the row set once the list is built again.
                Dim smoothProp As New PropVM With {
                    .Name = TranslateDrawView("Property.Smoothing"),
                    .IsBooleanEditor = True,
                    .BoolValue = g.Suavizado
                }
                Dim smoothingGroupIndex = item.Key.GroupIndex
                smoothProp.ApplyBooleanToModel =
                        Sub(value As Boolean)
                            ApplyTriangleSmoothing(smoothingGroupIndex, value)
                        End Sub
                result.Add(smoothProp)

                If g.Suavizado Then

                    Dim smoothingModeProp As New PropVM With {
                        .Name = TranslateDrawView("Property.SmoothingMode"),
                        .IsSelectionEditor = True,
                        .SelectedIntegerValue = CInt(g.SmoothingMode)
                    }

                    ' The smoothing mode options come from a fixed builder. SelectedIntegerValue
                    ' holds SmoothingMode converted with CInt.
                    For Each opt In CreateTriangleSmoothingModeOptions()
                        smoothingModeProp.Options.Add(opt)
                    Next

                    Dim smoothingModeGroupIndex = item.Key.GroupIndex
                    smoothingModeProp.ApplyIntegerToModel =
                                Sub(value As Integer)
                                    ApplyTriangleSmoothingMode(smoothingModeGroupIndex, value)
                                End Sub
                    result.Add(smoothingModeProp)

                    ' The angle row appears only in Angle mode and accepts whole degrees from 0 to
                    ' 180. Other modes take no angle.
                    If g.SmoothingMode = TriangleSmoothingMode.Angle Then
                        Dim smoothingAngleProp As New PropVM With {
                            .Name = TranslateDrawView("Property.SmoothingAngle"),
                            .IsNumericEditor = True,
                            .IsSliderEditor = False,
                            .NumericEditorWidth = 45,
                            .NumericDecimals = 0,
                            .NumericMinimum = 0,
                            .NumericMaximum = 180,
                            .SliderWheelChange = 1,
                            .NumericValue = g.SmoothingAngleDeg
                        }
                        Dim smoothingAngleGroupIndex = item.Key.GroupIndex
                        smoothingAngleProp.ApplyNumericToModel =
                                Sub(value As Double)
                                    ApplyTriangleSmoothingAngle(smoothingAngleGroupIndex, value)
                                End Sub
                        result.Add(smoothingAngleProp)
                    End If

                End If

                Dim edgeWidthProp As New PropVM With {
                    .Name = TranslateDrawView("Property.EdgeWidth"),
                    .IsSelectionEditor = True,
                    .SelectedIntegerValue = CInt(g.EdgeWidth)
                }

                ' The selected value is EdgeWidth converted with CInt, while
                ' CreateTriangleEdgeWidthOptions receives the unconverted EdgeWidth.
                For Each opt In CreateTriangleEdgeWidthOptions(g.EdgeWidth)
                    edgeWidthProp.Options.Add(opt)
                Next

                Dim edgeWidthGroupIndex = item.Key.GroupIndex
                edgeWidthProp.ApplyIntegerToModel =
                            Sub(value As Integer)
                                ApplyTriangleEdgeWidth(edgeWidthGroupIndex, value)
                            End Sub
                result.Add(edgeWidthProp)

                ' An edge width of 0 or less hides both edge rows, and any positive width, however
                ' small, shows them. The colour row also needs EdgeSameAsFill to be False.
                If g.EdgeWidth > 0.0F Then

                    Dim edgeSameAsFillProp As New PropVM With {
                        .Name = TranslateDrawView("Property.EdgeSameAsFill"),
                        .IsBooleanEditor = True,
                        .BoolValue = g.EdgeSameAsFill
                    }
                    Dim edgeSameAsFillGroupIndex = item.Key.GroupIndex
                    edgeSameAsFillProp.ApplyBooleanToModel =
                        Sub(value As Boolean)
                            ApplyTriangleEdgeSameAsFill(edgeSameAsFillGroupIndex, value)
                        End Sub
                    result.Add(edgeSameAsFillProp)

                    If Not g.EdgeSameAsFill Then
                        Dim edgeColorProp As New PropVM With {
                            .Name = TranslateDrawView("Property.EdgeColor"),
                            .IsColorEditor = True,
                            .ColorArgb = g.EdgeColorArgb
                        }
                        Dim edgeColorGroupIndex = item.Key.GroupIndex
                        edgeColorProp.ApplyColorToModel =
                            Sub(value As Integer)
                                ApplyTriangleEdgeColor(edgeColorGroupIndex, value)
                            End Sub
                        result.Add(edgeColorProp)
                    End If

                End If

                ' Texture opacity is offered only when a raster path is set. A Nothing, empty or
                ' blank path adds no row.
                If Not String.IsNullOrWhiteSpace(g.TextureRasterPath) Then
                    ' TextureOpacity is clamped to 0..1 and scaled to a whole percent with CInt:
                    ' 0.8 gives 80 and -0.2 gives 0. That same percent is both the selected value
                    ' and the option builder's input.
                    Dim opacityPercent As Integer = CInt(Math.Max(0.0#, Math.Min(1.0#, g.TextureOpacity)) * 100.0#)
                    Dim textureOpacityProp As New PropVM With {
                        .Name = TranslateDrawView("Property.TextureOpacity"),
                        .IsSelectionEditor = True,
                        .SelectedIntegerValue = opacityPercent
                    }

                    For Each opt In CreateTextureOpacityOptions(opacityPercent)
                        textureOpacityProp.Options.Add(opt)
                    Next

                    Dim textureOpacityGroupIndex = item.Key.GroupIndex
                    textureOpacityProp.ApplyIntegerToModel =
                            Sub(value As Integer)
                                ApplyTriangleTextureOpacity(textureOpacityGroupIndex, value)
                            End Sub
                    result.Add(textureOpacityProp)
                End If

                ' An inactive triangle group has every row locked except Active, including the
                ' read-only ellipsoid rows and the status row.
                If Not g.Active Then
                    For Each prop In result
                        If activeProp IsNot Nothing AndAlso ReferenceEquals(prop, activeProp) Then
                            Continue For
                        End If
                        prop.IsEnabled = False
                    Next
                End If

            Case TipoEntidad.SONDEO

                Dim g = _proyecto.Sondeos.Groups(item.Key.GroupIndex)
                ' This runs before any assay field is read, so every row below sees the group as
                ' left by EnsureSondeoAssayFieldCompatibility.
                EnsureSondeoAssayFieldCompatibility(g)
                ' The upper bound is at least 50 and grows to the current width, so a stored width
                ' never falls outside the range. A width of 12 gives 0.1..50, and 80 gives
                ' 0.1..80.
                Dim lithologyWidthSliderMaximum As Double = Math.Max(50.0#, g.LithologyWidth)

                ' Unlike the other numeric rows, this one is also a slider. It uses two decimals,
                ' a lower bound of 0.1 and wheel steps of 0.1.
                Dim lithologyWidthProp As New PropVM With {
                    .Name = TranslateDrawView("Property.LithologyWidth"),
                    .IsNumericEditor = True,
                    .IsSliderEditor = True,
                    .NumericDecimals = 2,
                    .NumericMinimum = 0.1,
                    .NumericMaximum = lithologyWidthSliderMaximum,
                    .SliderMinimum = 0.1,
                    .SliderMaximum = lithologyWidthSliderMaximum,
                    .SliderSmallChange = 0.5,
                    .SliderLargeChange = 2.5,
                    .SliderWheelChange = 0.1,
                    .NumericValue = g.LithologyWidth
                }
                Dim lithologyWidthGroupIndex As Integer = item.Key.GroupIndex
                ' Two callbacks share the index. ApplyNumericPreviewToModel forwards to
                ' PreviewSondeoLithologyWidth, and ApplyNumericToModel forwards to
                ' ApplySondeoLithologyWidth.
                lithologyWidthProp.ApplyNumericPreviewToModel =
                    Sub(value As Double)
                        PreviewSondeoLithologyWidth(lithologyWidthGroupIndex, value)
                    End Sub
                lithologyWidthProp.ApplyNumericToModel =
                    Sub(value As Double)
                        ApplySondeoLithologyWidth(lithologyWidthGroupIndex, value)
                    End Sub
                result.Add(lithologyWidthProp)

                ' For Sondeo groups the Active row comes after lithology width, so width is the
                ' first row in the list.
                Dim activeProp As PropVM = Nothing
                If Not _showActiveInTree Then
                    activeProp = New PropVM With {
                        .Name = TranslateDrawView("Property.Active"),
                        .IsBooleanEditor = True,
                        .BoolValue = g.Active,
                        .IsEnabled = True
                    }
                    Dim activeGroupIndex As Integer = item.Key.GroupIndex
                    activeProp.ApplyBooleanToModel =
                        Sub(value As Boolean)
                            ApplySondeoActiveState(activeGroupIndex, value)
                        End Sub
                    result.Add(activeProp)
                End If

                Dim namesProp As New PropVM With {
                    .Name = TranslateDrawView("Property.DrawSondeoNames"),
                    .IsBooleanEditor = True,
                    .BoolValue = g.DrawNames
                }
                Dim namesGroupIndex As Integer = item.Key.GroupIndex
                namesProp.ApplyBooleanToModel =
                    Sub(value As Boolean)
                        ' The generic helper gets a getter, a setter, the new value and a key
                        ' string. Reading and writing DrawNames therefore happen in these lambdas,
                        ' not in a dedicated Apply method.
                        ApplySondeoBooleanProperty(namesGroupIndex, Function(group) group.DrawNames, Sub(group, newValue) group.DrawNames = newValue, value, "Command.ChangeSondeoNames")
                    End Sub
                result.Add(namesProp)

                ' The name position row exists only while names are drawn, and it is built with
                ' the same captured index.
                If g.DrawNames Then
                    AddSondeoNamePositionProperty(result, namesGroupIndex, g)
                End If

                Dim axisProp As New PropVM With {
                    .Name = TranslateDrawView("Property.DrawAxis"),
                    .IsBooleanEditor = True,
                    .BoolValue = g.DrawAxis
                }
                Dim axisGroupIndex As Integer = item.Key.GroupIndex
                axisProp.ApplyBooleanToModel =
                    Sub(value As Boolean)
                        ApplySondeoDrawAxis(axisGroupIndex, value)
                    End Sub
                result.Add(axisProp)

                ' Collar colour and collar radius rows are shown only while the axis is drawn.
                If g.DrawAxis Then
                    Dim collarColorProp As New PropVM With {
                        .Name = TranslateDrawView("Property.CollarColor"),
                        .IsColorEditor = True,
                        .ColorArgb = g.ColorArgbInicio
                    }
                    Dim startColorGroupIndex As Integer = item.Key.GroupIndex
                    collarColorProp.ApplyColorToModel =
                        Sub(value As Integer)
                            ApplySondeoStartColor(startColorGroupIndex, value)
                        End Sub
                    result.Add(collarColorProp)

                    ' CreateSondeoCollarRadiusProperty returns a finished row, which is added
                    ' directly without further setup here.
                    result.Add(CreateSondeoCollarRadiusProperty(item.Key.GroupIndex, g))
                End If

                Dim lithologyProp As New PropVM With {
                    .Name = TranslateDrawView("Property.DrawLithology"),
                    .IsBooleanEditor = True,
                    .BoolValue = g.DrawLithology
                }
                Dim lithologyGroupIndex As Integer = item.Key.GroupIndex
                lithologyProp.ApplyBooleanToModel =
                    Sub(value As Boolean)
                        ApplySondeoDrawLithology(lithologyGroupIndex, value)
                    End Sub
                result.Add(lithologyProp)

                Dim assaysProp As New PropVM With {
                    .Name = TranslateDrawView("Property.DrawAssays"),
                    .IsBooleanEditor = True,
                    .BoolValue = g.DrawAssays
                }
                Dim assaysGroupIndex As Integer = item.Key.GroupIndex
                assaysProp.ApplyBooleanToModel =
                    Sub(value As Boolean)
                        ApplySondeoDrawAssays(assaysGroupIndex, value)
                    End Sub
                result.Add(assaysProp)

                ' The zone rows come before the assay rows and are appended to the same list.
                AddSondeoZoneProperties(result, item.Key.GroupIndex, g)

                ' Legend previews are fetched once and reused for both sides. Each side still
                ' wraps every preview in its own LegendOptionVM.
                Dim legendPreviews As List(Of LegendPreviewData) = GetNumericLegendPreviews()

                ' The right-side field row (True) is added unconditionally. The rows below it need
                ' the side to be Enabled with a non-blank FieldName.
                result.Add(CreateSondeoAssayFieldProperty(item.Key.GroupIndex, g, True))

                If g.RightAssayDisplay.Enabled AndAlso Not String.IsNullOrWhiteSpace(g.RightAssayDisplay.FieldName) Then
                    ' The min/max row shows the formatted range only when
                    ' UpdateSondeoAssayStatistics returns True. Otherwise its value is a single
                    ' dash.
                    Dim statisticsUpdated As Boolean = UpdateSondeoAssayStatistics(item.Key.GroupIndex, g.RightAssayDisplay)
                    result.Add(New PropVM With {
                        .Name = TranslateDrawView("Property.RightAssayMinMax"),
                        .Value = If(statisticsUpdated,
                                    FormatSondeoAssayValue(g, g.RightAssayDisplay.FieldName, g.RightAssayDisplay.MinimumValue) &
                                    " / " &
                                    FormatSondeoAssayValue(g, g.RightAssayDisplay.FieldName, g.RightAssayDisplay.MaximumValue),
                                    "-")
                    })

                    ' Radius rows are added whenever the side is shown. Scale rows also need fresh
                    ' statistics and a variable radius, so UseFixedRadius leaves them out.
                    AddSondeoAssayRadiusProperties(result, item.Key.GroupIndex, g.RightAssayDisplay, True)
                    If statisticsUpdated AndAlso Not g.RightAssayDisplay.UseFixedRadius Then
                        AddSondeoAssayScaleProperties(result, item.Key.GroupIndex, g, g.RightAssayDisplay, True)
                    End If

                    Dim rightLegendProp As New PropVM With {
                        .Name = TranslateDrawView("Property.RightAssayLegend"),
                        .IsLegendSelectionEditor = True,
                        .SelectedStringValue = g.RightAssayDisplay.LegendName
                    }

                    For Each legendPreview As LegendPreviewData In legendPreviews
                        rightLegendProp.LegendOptions.Add(New LegendOptionVM(legendPreview))
                    Next

                    ' Declared inside this If block, so this groupIndex is separate from the one
                    ' in the left-side block below.
                    Dim groupIndex As Integer = item.Key.GroupIndex
                    rightLegendProp.ApplyStringToModel =
                        Sub(value As String)
                            ApplySondeoAssayLegend(groupIndex, True, value)
                        End Sub
                    result.Add(rightLegendProp)
                End If

                ' The left side repeats the right-side layout with False as the side flag, in the
                ' same order: field, min/max, radius, scale, legend.
                result.Add(CreateSondeoAssayFieldProperty(item.Key.GroupIndex, g, False))

                If g.LeftAssayDisplay.Enabled AndAlso Not String.IsNullOrWhiteSpace(g.LeftAssayDisplay.FieldName) Then
                    Dim statisticsUpdated As Boolean = UpdateSondeoAssayStatistics(item.Key.GroupIndex, g.LeftAssayDisplay)
                    result.Add(New PropVM With {
                        .Name = TranslateDrawView("Property.LeftAssayMinMax"),
                        .Value = If(statisticsUpdated,
                                    FormatSondeoAssayValue(g, g.LeftAssayDisplay.FieldName, g.LeftAssayDisplay.MinimumValue) &
                                    " / " &
                                    FormatSondeoAssayValue(g, g.LeftAssayDisplay.FieldName, g.LeftAssayDisplay.MaximumValue),
                                    "-")
                    })

                    AddSondeoAssayRadiusProperties(result, item.Key.GroupIndex, g.LeftAssayDisplay, False)
                    If statisticsUpdated AndAlso Not g.LeftAssayDisplay.UseFixedRadius Then
                        AddSondeoAssayScaleProperties(result, item.Key.GroupIndex, g, g.LeftAssayDisplay, False)
                    End If

                    Dim leftLegendProp As New PropVM With {
                        .Name = TranslateDrawView("Property.LeftAssayLegend"),
                        .IsLegendSelectionEditor = True,
                        .SelectedStringValue = g.LeftAssayDisplay.LegendName
                    }

                    For Each legendPreview As LegendPreviewData In legendPreviews
                        leftLegendProp.LegendOptions.Add(New LegendOptionVM(legendPreview))
                    Next

                    Dim groupIndex As Integer = item.Key.GroupIndex
                    leftLegendProp.ApplyStringToModel =
                        Sub(value As String)
                            ApplySondeoAssayLegend(groupIndex, False, value)
                        End Sub
                    result.Add(leftLegendProp)
                End If

                ' An inactive Sondeo group has every row locked except Active, including lithology
                ' width, the zone rows and both assay blocks.
                If Not g.Active Then
                    For Each prop In result
                        If activeProp IsNot Nothing AndAlso ReferenceEquals(prop, activeProp) Then
                            Continue For
                        End If
                        prop.IsEnabled = False
                    Next
                End If

            Case TipoEntidad.BLOQUE

                Dim groupIndex As Integer = item.Key.GroupIndex
                Dim g = _proyecto.Bloques.Groups(groupIndex)
                ' A group in _blockGroupsUpdating has its editors disabled at construction, Active
                ' included, and gets a status row. Unlike triangles, the lock covers every block
                ' editor.
                Dim blockUpdating As Boolean = _blockGroupsUpdating.Contains(groupIndex)

                Dim activeProp As PropVM = Nothing
                ' This uses the same clamp and percent conversion as for triangles: Opacity 0.6
                ' gives 40.
                Dim transparency = ((1.0# - Math.Max(0.0#, Math.Min(1.0#, g.Opacity))) * 100.0#)
                Dim transparencyProp As New PropVM With {
                    .Name = TranslateDrawView("Property.Transparency"),
                    .IsNumericEditor = True,
                    .IsSliderEditor = False,
                    .NumericEditorWidth = 45,
                    .NumericDecimals = 0,
                    .NumericMinimum = 0,
                    .NumericMaximum = 100,
                    .SliderWheelChange = 10,
                    .NumericValue = Math.Round(transparency),
                    .IsEnabled = g.Active AndAlso Not blockUpdating
                }
                transparencyProp.ApplyNumericToModel =
                    Sub(value As Double)
                        ApplyBlockTransparency(groupIndex, value)
                    End Sub
                result.Add(transparencyProp)

                ' Draw size is a whole percent from 1 to 100, rounded half to even from
                ' DrawSizePercent, so 50.5 shows as 50.
                Dim drawSizeProp As New PropVM With {
                    .Name = TranslateDrawView("Property.BlockDrawSizePercent"),
                    .IsNumericEditor = True,
                    .IsSliderEditor = False,
                    .NumericEditorWidth = 45,
                    .NumericDecimals = 0,
                    .NumericMinimum = 1,
                    .NumericMaximum = 100,
                    .SliderWheelChange = 10,
                    .NumericValue = Math.Round(g.DrawSizePercent),
                    .IsEnabled = g.Active AndAlso Not blockUpdating
                }
                drawSizeProp.ApplyNumericToModel =
                    Sub(value As Double)
                        ApplyBlockDrawSizePercent(groupIndex, value)
                    End Sub
                result.Add(drawSizeProp)

                ' Active is enabled unless the block is updating, so an update also prevents
                ' switching the group on or off. The row is still exempt from the inactive pass
                ' below.
                If Not _showActiveInTree Then
                    activeProp = New PropVM With {
                        .Name = TranslateDrawView("Property.Active"),
                        .IsBooleanEditor = True,
                        .BoolValue = g.Active,
                        .IsEnabled = Not blockUpdating
                    }
                    activeProp.ApplyBooleanToModel =
                        Sub(value As Boolean)
                            ApplyBlockActiveState(groupIndex, value)
                        End Sub
                    result.Add(activeProp)
                End If

                If blockUpdating Then
                    result.Add(New PropVM With {
                        .Name = TranslateDrawView("Property.UpdatingBlockData"),
                        .Value = String.Empty,
                        .IsEnabled = True,
                        .IsStatusMessage = True
                    })
                End If

                Dim blockFieldProp As New PropVM With {
                    .Name = TranslateDrawView("Property.BlockColourField"),
                    .IsStringSelectionEditor = True,
                    .SelectedStringValue = g.ColorFieldName,
                    .IsEnabled = g.Active AndAlso Not blockUpdating
                }
                ' Colour field options skip Nothing entries, hidden fields and blank names, then
                ' sort by Name. Duplicate names are kept and, unlike for points, no empty choice
                ' is offered.
                For Each f In g.Fields _
                    .Where(Function(fieldDefinition) fieldDefinition IsNot Nothing AndAlso
                                                    fieldDefinition.IsVisible AndAlso
                                                    Not String.IsNullOrWhiteSpace(fieldDefinition.Name)) _
                    .OrderBy(Function(fieldDefinition) fieldDefinition.Name)
                    blockFieldProp.StringOptions.Add(f.Name)
                Next
                blockFieldProp.ApplyStringToModel =
                    Sub(value As String)
                        ApplyBlockColourField(groupIndex, value)
                    End Sub
                result.Add(blockFieldProp)

                ' The min/max row appears only when the colour field resolves to a numeric field,
                ' and it shows a dash when no statistics exist.
                Dim selectedBlockField As BlockFieldDef = GetBlockField(g, g.ColorFieldName)
                If selectedBlockField IsNot Nothing AndAlso IsNumericBlockField(selectedBlockField) Then
                    Dim minMaxText As String = "-"
                    If g.ColorFieldHasStatistics Then
                        ' The format 0.### keeps up to three decimals and drops trailing zeros,
                        ' using the current culture's separator: 12.34567 becomes 12.346, and 5
                        ' stays 5.
                        minMaxText =
                            g.ColorFieldMinimum.ToString("0.###", System.Globalization.CultureInfo.CurrentCulture) &
                            " / " &
                            g.ColorFieldMaximum.ToString("0.###", System.Globalization.CultureInfo.CurrentCulture)
                    End If
                    result.Add(New PropVM With {
                        .Name = TranslateDrawView("Property.BlockMinMax"),
                        .Value = minMaxText
                    })
                End If

                Dim blockLegendProp As New PropVM With {
                    .Name = TranslateDrawView("Property.BlockColourLegend"),
                    .IsLegendSelectionEditor = True,
                    .SelectedStringValue = g.ColorLegendName,
                    .IsEnabled = g.Active AndAlso Not blockUpdating
                }
                ' Legend choices are built from the group and its current colour field, so a
                ' different field can list different legends the next time the rows are built.
                For Each legendPreview As LegendPreviewData In GetBlockLegendPreviews(g, g.ColorFieldName)
                    blockLegendProp.LegendOptions.Add(New LegendOptionVM(legendPreview))
                Next
                blockLegendProp.ApplyStringToModel =
                    Sub(value As String)
                        ApplyBlockLegend(groupIndex, value)
                    End Sub
                result.Add(blockLegendProp)

                ' Besides the editors already disabled at construction, this also disables the
                ' read-only min/max and status rows of an inactive block group.
                If Not g.Active Then
                    For Each prop In result
                        If activeProp IsNot Nothing AndAlso ReferenceEquals(prop, activeProp) Then
                            Continue For
                        End If
                        prop.IsEnabled = False
                    Next
                End If

        End Select

        ' CAPA and NOTA have already returned, and every other path returns this list.
        Return result

    End Function

    ''' <summary>
    ''' The colour field of a point group with data fields: one choice among its named fields,
    ''' empty for the group colour. Groups without fields get no row.
    ''' </summary>
    Private Sub AddPointFieldProperties(result As List(Of PropVM), groupIndex As Integer)
        Dim g = _proyecto.Puntos.Groups(groupIndex)
        ' A Nothing or empty field list ends here, before any row is added.
        If g.Fields Is Nothing OrElse g.Fields.Count = 0 Then Return
        ' The row starts enabled only for an active group. For an inactive one, the pass in
        ' BuildProps disables it again anyway.
        Dim fieldProp As New PropVM With {
            .Name = TranslateDrawView("Property.PointColourField"),
            .IsStringSelectionEditor = True,
            .SelectedStringValue = g.ColorFieldName,
            .IsEnabled = g.Active}
        ' The empty string is listed first and stands for the group colour rather than a field.
        fieldProp.StringOptions.Add(String.Empty)
        ' Only blank names are filtered out here. Hidden fields are listed too, in the order of
        ' g.Fields.
        For Each f In g.Fields.Where(Function(fieldDefinition) Not String.IsNullOrWhiteSpace(fieldDefinition.Name))
            fieldProp.StringOptions.Add(f.Name)
        Next
        ' A chosen field draws the group by it; the empty choice goes back to the group colour.
        fieldProp.ApplyStringToModel =
            Sub(value As String) ChangePointDisplay(groupIndex,
                Sub(group)
                    ' A Nothing value is stored as an empty name.
                    group.ColorFieldName = If(value, String.Empty)
                    ' Both Nothing and empty switch UseGroupColor on, and any other name switches
                    ' it off, so the flag and the stored name always agree.
                    group.UseGroupColor = String.IsNullOrEmpty(value)
                End Sub)
        result.Add(fieldProp)
    End Sub

End Class
