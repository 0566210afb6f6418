' Holds per-axis lists of slice positions built from the centres of active blocks, plus the
' current axis and row that make up Filter. Refresh rebuilds the lists and, only when they change,
' reselects the row nearest the anchor point. SelectAxis and Move change the axis or row and raise
' Changed. The constructor's successful Refresh is what makes Count, Filter and SelectAxis usable.
Imports GarmeRen

Public NotInheritable Class BlockSliceSession

    Private ReadOnly _rows As New Dictionary(Of BlockSliceAxis, Double())
    Private ReadOnly _tolerances As New Dictionary(Of BlockSliceAxis, Double)
    Private _anchor As Point3D

    Public Sub New(blocks As IEnumerable(Of BlockEntity), anchor As BlockEntity)
        _anchor = anchor.Center
        _Axis = BlockSliceAxis.Z
        ' The axis is set before Refresh because Refresh ends by calling SelectAxis(Axis).
        If Not Refresh(blocks) Then Throw New ArgumentException("EmptyBlocks")
    End Sub

    Public Event Changed()

    Public ReadOnly Property Axis As BlockSliceAxis
    Public ReadOnly Property RowIndex As Int32

    Public ReadOnly Property Count As Int32
        Get
            Return _rows(Axis).Length
        End Get
    End Property

    Public ReadOnly Property Filter As BlockDisplaySlice
        Get
            Return New BlockDisplaySlice(Axis, _rows(Axis)(RowIndex), _tolerances(Axis))
        End Get
    End Property

    Public Function Refresh(blocks As IEnumerable(Of BlockEntity)) As Boolean
        Dim shown = blocks.Where(Function(b) b.Active).ToArray
        If shown.Length = 0 Then Return False

        Dim rows = New Dictionary(Of BlockSliceAxis, Double())
        Dim tolerances As New Dictionary(Of BlockSliceAxis, Double)
        For Each direction In {BlockSliceAxis.X, BlockSliceAxis.Y, BlockSliceAxis.Z}
            Dim thick = shown.Select(Function(b) If(direction = BlockSliceAxis.X, b.SizeX,
                                                If(direction = BlockSliceAxis.Y, b.SizeY, b.SizeZ))).
                               Where(Function(v) v > 0).DefaultIfEmpty(1).Min
            ' The merge tolerance scales with the thinnest positive block size on the axis, with a
            ' floor of 1e-7. For example, a thinnest size of 10 gives 1e-5, and no positive sizes
            ' gives 1e-6.
            Dim [step] = Math.Max(0.0000001, thick * 0.000001)
            tolerances(direction) = [step]

            Dim values As New List(Of Double)
            For Each coordinate In shown.Select(Function(b) BlockDisplaySlice.Position(b.Center, direction)).
                    Where(Function(v) IsFinite(v)).Distinct.OrderBy(Function(v) v)
                ' Each coordinate is compared with the last kept value, not the previous one. With
                ' a step of 1e-5, the values 0, 4e-6 and 1.2e-5 keep only 0 and 1.2e-5.
                If values.Count = 0 OrElse coordinate - values(values.Count - 1) > [step] Then values.Add(coordinate)
            Next
            ' When an axis has no finite centres, Refresh returns False and leaves the stored rows
            ' and tolerances untouched.
            If values.Count = 0 Then Return False
            rows(direction) = values.ToArray
        Next

        ' OrElse keeps the first call, when _rows is empty, from indexing missing keys. An
        ' unchanged refresh raises no event.
        If _rows.Count = 0 OrElse rows.Any(Function(pair) Not _rows(pair.Key).SequenceEqual(pair.Value) OrElse
                                               _tolerances(pair.Key) <> tolerances(pair.Key)) Then
            For Each row In rows.Keys
                _rows(row) = rows(row)
                _tolerances(row) = tolerances(row)
            Next
            SelectAxis(Axis)
        End If
        Return True
    End Function

    Public Sub SelectAxis(direction As BlockSliceAxis)
        If Not _rows.ContainsKey(direction) Then Throw New ArgumentOutOfRangeException("direction")
        _Axis = direction
        Dim value = BlockDisplaySlice.Position(_anchor, direction)
        ' OrderBy is stable, so when two rows are equally close the lower index wins.
        _RowIndex = Enumerable.First(Enumerable.OrderBy(Enumerable.Range(0, Count),
                                                        Function(i) Math.Abs(_rows(direction)(i) - value)))
        RaiseEvent Changed()
    End Sub

    Public Sub Move(offset As Int32)
        ' The sum is formed as Long so that an extreme offset cannot overflow Int32 before it is
        ' bounded to 0..Count-1.
        Dim value = CInt(Clamp(CLng(RowIndex) + offset, 0L, CLng(Count - 1)))
        If value = RowIndex Then Return
        _RowIndex = value
        ' The anchor follows the chosen row on this axis, so a later Refresh or SelectAxis lands
        ' on the same slice.
        Select Case Axis
            Case BlockSliceAxis.X
                _anchor.X = Filter.Coordinate
            Case BlockSliceAxis.Y
                _anchor.Y = Filter.Coordinate
            Case BlockSliceAxis.Z
                _anchor.Z = Filter.Coordinate
        End Select
        RaiseEvent Changed()
    End Sub

End Class
