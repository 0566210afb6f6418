' Prepares the block data for an economic mining box run and turns it into weighted samples.
' Prepare first builds a plan from the input blocks alone. When the metadata has a database
' source, it reads a key range around those blocks, widened per axis by the box size, and rebuilds
' the plan with that data. Samples then reads weight and ore values from the plan's available
' blocks.
Imports System.Globalization
Imports System.Threading
Imports GalvaRo.Blocks
Imports RMFreeCore.Data.Blocks
Imports RMFreeCore.Models
Imports GarmeRen

Public NotInheritable Class EconomicMiningPopulation
	Public Shared Function Prepare(
			metadata As BlockGroup,
			source As List(Of EconomicBlockInput),
			options As EconomicBoxOptions,
			minimum As EconomicBlockMinimums,
			database As BlockDatabaseUpdater,
			token As CancellationToken) As BlockMiningNodePlan
		Dim blocks = source.Select(Function(i) i.Block).ToArray()
		Dim plan = BlockMiningNodePlan.Create(metadata, blocks, Nothing)
		Dim block = TryCast(metadata.DataSourceContext, BlockDataSourceContext)
		' Without a database source, the plan built without data is returned unchanged.
		If Not BlockDatabaseUpdater.HasSource(block) Then Return plan
		' The read range starts as the bounding box of the input blocks' keys on each axis.
		Dim keys = blocks.Select(Function(b) plan.Key(b.Center)).ToArray()
		Dim lower = {
               keys.Min(Function(k) k.X),
               keys.Min(Function(k) k.Y),
               keys.Min(Function(k) k.Z)
           }
		Dim upper = {
               keys.Max(Function(k) k.X),
               keys.Max(Function(k) k.Y),
               keys.Max(Function(k) k.Z)
           }
		Dim blockSize As Double() = {plan.SizeX, plan.SizeY, plan.SizeZ}
		Dim maximumSize As Double() = {options.MaximumX, options.MaximumY, options.Height}
		Dim offset As Integer() = {minimum.X, minimum.Y, minimum.Z}
		' An axis is left unbounded when final sizes are optimised or no maximum is set. Otherwise
		' the maximum must be a whole number of blocks, and the range grows on each side by that
		' count plus the minimum minus two. For example, a maximum of 30 over 10-unit blocks with
		' a minimum of 1 widens the range by 2 keys.
		For axis = 0 To 2
			If options.OptimizeFinalSizes OrElse maximumSize(axis) = 0 Then
				lower(axis) = Integer.MinValue
				upper(axis) = Integer.MaxValue
				Continue For
			End If
			Dim steps = maximumSize(axis) / blockSize(axis)
			Dim roundedSteps = Math.Round(steps)
			If Not IsFinite(steps) OrElse roundedSteps < 1 OrElse roundedSteps > 1000000 OrElse Math.Abs(steps - roundedSteps) > 0.000001 Then
				Throw New ArgumentException("MiningInvalidSize")
			End If
			Dim count = CLng(roundedSteps) + offset(axis) - 2
			' Long arithmetic with clamping keeps the widened bounds inside the Integer range.
			lower(axis) = CInt(Math.Max(Integer.MinValue, CLng(lower(axis)) - count))
			upper(axis) = CInt(Math.Min(Integer.MaxValue, CLng(upper(axis)) + count))
		Next
		Dim data = database.ReadMining(BlockTableDefinition.Copy(block), New BlockMiningBounds(
                                          New BlockDatabaseKey(lower(0), lower(1), lower(2)),
			                           New BlockDatabaseKey(upper(0), upper(1), upper(2))), token)
		Return BlockMiningNodePlan.Create(metadata, blocks, data)
	End Function

	Public Shared Function Samples(plan As BlockMiningNodePlan) As List(Of EconomicBlockInput)
		' Both the weight field and the colour field must exist, or no samples are produced.
		Dim weight = EconomicBlockOperations.WeightField(plan.Metadata)
		Dim color = plan.Metadata.GetFieldIndex(plan.Metadata.ColorFieldName)
		If weight Is Nothing OrElse color < 0 Then Throw New ArgumentException("NoWeight")
		' Any available block without a weight aborts the run, while a missing ore value counts as
		' 0. Both values are parsed with the invariant culture.
		Return plan.Available.Select(Function(block)
										 Dim value = block.Values(weight.Index)
										 Dim ore = block.Values(color)
										 If value Is Nothing OrElse value Is DBNull.Value Then Throw New ArgumentException("MissingWeight")
										 Return New EconomicBlockInput(block, If(ore Is Nothing OrElse ore Is DBNull.Value, 0.0, Convert.ToDouble(ore, CultureInfo.InvariantCulture)), Convert.ToDouble(value, CultureInfo.InvariantCulture))
									 End Function).ToList()
	End Function
End Class
