' Derives distance, horizontal and vertical separation, azimuth and slope between two 3D points
' once in the constructor. Information formats them as localized text, and CopyAndReport either
' passes that text to a supplied writer or puts it on the Windows Forms clipboard, then appends a
' status line.
Imports RMFreeCore.Localization
Imports GarmeRen

Public NotInheritable Class PointMeasurementResult
	Public ReadOnly Property A As Point3D
	Public ReadOnly Property B As Point3D
	Public ReadOnly Property Distance As Double
	Public ReadOnly Property Horizontal As Double
	Public ReadOnly Property DeltaZ As Double
	Public ReadOnly Property Vertical As Double
	''' <summary>
	''' Azimuth and both slopes stay Nothing when undefined, and Information prints the localized
	''' Undefined text in their place.
	''' </summary>
	Public ReadOnly Property Azimuth As Double?
	Public ReadOnly Property SlopePercent As Double?
	Public ReadOnly Property SlopeDegrees As Double?

	Public Sub New(first As Point3D, second As Point3D)
		_A = first : _B = second
		Dim dx = B.X - A.X, dy = B.Y - A.Y
		_DeltaZ = B.Z - A.Z : _Vertical = Math.Abs(DeltaZ)
		_Horizontal = Math.Sqrt(dx * dx + dy * dy)
		_Distance = Math.Sqrt(Horizontal * Horizontal + DeltaZ * DeltaZ)
		If Horizontal > 0 Then
			' Atan2(dx, dy) measures clockwise from +Y; adding 360 and then taking Mod 360 maps
			' the angle to the range from 0 up to 360, so dx -1 and dy 0 give -90 and then 270.
			_Azimuth = (Math.Atan2(dx, dy) * 180 / Math.PI + 360) Mod 360
			' Slope percent needs a horizontal run, so a purely vertical pair leaves it and
			' Azimuth unset.
			_SlopePercent = 100 * DeltaZ / Horizontal
		End If
		' For A (0,0,0) and B (3,4,5): horizontal 5, distance about 7.071, azimuth about 36.870,
		' slope 100 % and 45°; a purely vertical pair gets plus or minus 90°.
		If Distance > 0 Then _SlopeDegrees = Math.Atan2(DeltaZ, Horizontal) * 180 / Math.PI
	End Sub

	Public Function Information() As String
		Dim undefined = LocalizationService.T("Measurement", "Undefined")
		Return String.Join(Environment.NewLine, {
			LocalizationService.T("Measurement", "PointA", A.X, A.Y, A.Z),
			LocalizationService.T("Measurement", "PointB", B.X, B.Y, B.Z),
			"", LocalizationService.T("Measurement", "Distance", Distance),
			LocalizationService.T("Measurement", "Horizontal", Horizontal),
			LocalizationService.T("Measurement", "Vertical", Vertical),
			LocalizationService.T("Measurement", "DeltaZ", DeltaZ),
			LocalizationService.T("Measurement", "Azimuth",
				If(Azimuth.HasValue, Azimuth.Value.ToString("N3") & "°", undefined)),
			LocalizationService.T("Measurement", "Slope",
				If(SlopePercent.HasValue, SlopePercent.Value.ToString("N3") & " %", undefined),
				If(SlopeDegrees.HasValue, SlopeDegrees.Value.ToString("N3") & "°", undefined)),
			"", LocalizationService.T("Measurement", "Units")})
	End Function

	Public Function CopyAndReport(Optional writer As Func(Of String, Boolean) = Nothing) As String
		Dim content = LocalizationService.T("Measurement", "Title") & Environment.NewLine & Information()
		Dim copied As Boolean
		If writer IsNot Nothing Then
			copied = writer(content)
		Else
			Try
				' SetDataObject keeps the text after the application exits and retries 5 times, 50
				' ms apart; only the three listed exceptions mark the clipboard as unavailable,
				' and any other exception propagates.
				System.Windows.Forms.Clipboard.SetDataObject(content, True, 5, 50)
				copied = True
			Catch ex As Exception When TypeOf ex Is System.Runtime.InteropServices.ExternalException OrElse
					TypeOf ex Is System.Threading.ThreadStateException OrElse
					TypeOf ex Is System.Security.SecurityException
				copied = False
			End Try
		End If
		Return content & Environment.NewLine & Environment.NewLine &
			LocalizationService.T("CalculationClipboard", If(copied, "Copied", "Unavailable"))
	End Function
End Class
