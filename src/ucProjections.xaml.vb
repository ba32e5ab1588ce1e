' A WPF control for editing a map projection and its datum shift to WGS84. It fills its combo
' boxes from the library lists, shows the current Projections object's parameters in text boxes,
' and rebuilds that object whenever an edit is committed. UpdateUI pushes iProj into the controls.
' The selection handlers lay out the fields from the shared ProjParams and DatumParams lists. The
' LostFocus and Click handlers write parsed text back into those lists and call UpdateProjection,
' which replaces iProj with a newly built projection and transformation. Combo indexes double as
' enum values and as indexes into the EPSG ellipsoid list.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports ValrelioDatum
Imports ValrelioMathLib
Imports ValrelioStringFormats


Public Class ucProjections

	''' <summary>
	''' The member order matches the three cbxRotUnit items added in Loaded, so a combo index casts
	''' straight to a member.
	''' </summary>
	Private Enum RotationUnits
		Radians
		Degrees
		Seconds
	End Enum

	''' <summary>
	''' Assigning reloads every control from the new object through UpdateUI. Reading returns
	''' whatever object UpdateProjection built last, or the one assigned if no edit has happened
	''' since.
	''' </summary>
	Public Property ActiveProjection() As Projections
		Get
			Return Me.iProj
		End Get
		Set(value As Projections)
			Me.iProj = value
			UpdateUI()
		End Set
	End Property

	''' <summary>
	''' The backing object is replaced as a whole by UpdateProjection, never edited in place, so
	''' references taken earlier keep the old projection.
	''' </summary>
	Private iProj As Projections

	''' <summary>
	''' False while the code itself fills controls. The handlers still lay out fields, but they skip
	''' UpdateProjection. UpdateUI sets it back to True as its last step.
	''' </summary>
	Private IsEventEnabled As Boolean

	Private RotUnits As RotationUnits

	Private LatLonFormat As Formattings.DmsFormat
	Private LatLonSign As Formattings.DmsSign
	''' <summary>
	''' This is the working projection parameter list. Entry k feeds ValueProjParam(k+1), and the
	''' whole list is replaced each time the method handler runs.
	''' </summary>
	Private ProjParams As List(Of ParamNameValue)
	''' <summary>
	''' This is the working datum parameter list, padded to at least 11 entries. Entries 0–2 are
	''' shifts, 3–5 rotations, 6 scale, 7 the rotation-convention flag, and 8–10 the pivot.
	''' </summary>
	Private DatumParams As List(Of ParamNameValue)
	''' <summary>
	''' Displayed rotation equals stored value times this factor, and edited text is divided by it.
	''' With the factor at 1.0 (Radians), the boxes show the stored numbers unchanged.
	''' </summary>
	Private RotationScale As Double
	''' <summary>
	''' Holds the cbxRotUnit index while the settings grid is hidden, so UpdateUI and
	''' btnSettings_Click can restore the box when it is shown.
	''' </summary>
	Private SelRotUnit As Integer

	Public Sub New()

		Me.InitializeComponent()

		' Builds a default projection so that iProj and both parameter lists are non-null before
		' Loaded or UpdateUI reads them.
		iProj = New ProjTransverseMercatorUniversal(New Ellipsoid(), "Default", "Default", 31, True)

		' A transformation is attached before DatumParams is read, because GetParams is called on
		' ToWgs84 directly below.
		iProj.BaseEllipsoid.ToWgs84 = New TransfGeocentric3p()
		ProjParams = iProj.GetParams()
		DatumParams = iProj.BaseEllipsoid.ToWgs84.GetParams()

	End Sub

	Private Sub ucProjections_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

		Me.DataContext = Me.ActiveProjection
		' Events stay off for the whole fill below; the UpdateUI call at the end turns them on
		' again.
		IsEventEnabled = False

		' The ellipsoid names are listed from the same EpsgEllipsoids source whose KnownEllipsoids
		' list the handlers index with the combo's SelectedIndex, so both lists must keep one
		' order.
		Dim EllDb As New ValrelioDatum.EpsgEllipsoids()
		Dim ProjList As List(Of String) = ValrelioDatum.Projections.GetAvailableProjections()
		' Items go in list order because cbxProjMethod.SelectedIndex is later cast directly to
		' Projections.Method.
		For i = 0 To ProjList.Count - 1
			Me.cbxProjMethod.Items.Add(ProjList(i))
		Next

		Dim CurrentEll As List(Of String) = EllDb.GetAllNames()
		For i = 0 To CurrentEll.Count - 1
			Me.cbxEllFullName.Items.Add(CurrentEll(i))
		Next

		' An instance is created only to ask for the method names; their order must match
		' Transformations.Methods, because the selected index is cast to that enum.
		Dim CurrentDatumParams As Transformations = New TransfGeocentric3p()
		Dim CurrentDatum As List(Of String) = CurrentDatumParams.GetAllMethodNames()
		For i = 0 To CurrentDatum.Count - 1
			Me.cbxDatumMethod.Items.Add(CurrentDatum(i))
		Next

		' Format and sign names are added in list order, so their indexes cast to
		' Formattings.DmsFormat and Formattings.DmsSign.
		Dim DmsFormats As List(Of String) = Formattings.ListDmsFormats()
		For i = 0 To DmsFormats.Count - 1
			Me.cbxLatLonFormat.Items.Add(DmsFormats(i))
		Next

		Dim DmsSigns As List(Of String) = Formattings.ListDmsSigns()
		For i = 0 To DmsSigns.Count - 1
			Me.cbxLatLonSign.Items.Add(DmsSigns(i))
		Next

		Me.cbxRotUnit.Items.Add("Radians")
		Me.cbxRotUnit.Items.Add("Degrees")
		Me.cbxRotUnit.Items.Add("Seconds")

		' These DMS defaults are used for every angular parameter until the user picks others in
		' the settings grid.
		Me.LatLonFormat = Formattings.DmsFormat.Dms
		Me.LatLonSign = Formattings.DmsSign.DegreeSign
		' Seconds matches the "[sec]" labels of the rotation boxes.
		Me.SelRotUnit = RotationUnits.Seconds
		' This factor turns the stored rotation into seconds. For example, a stored 0.00001 shows
		' as about 2.0626, and typing 2 stores 2 / 206264.806… ≈ 0.0000097.
		Me.RotationScale = 206264.80624709636

		' While the grid is collapsed, UpdateUI does not touch the setting combos;
		' btnSettings_Click fills them when the grid is opened.
		Me.gridViewSetting.Visibility = Visibility.Collapsed

		' This first UpdateUI call selects the method, ellipsoid and datum entries and sets
		' IsEventEnabled to True.
		UpdateUI()

	End Sub

	''' <summary>
	''' Copies iProj into every control with events off, so the programmatic selections lay out
	''' fields without rebuilding the projection.
	''' </summary>
	Private Sub UpdateUI()

		IsEventEnabled = False

		' Selecting these combos fires their handlers, which re-run both method handlers; because
		' IsEventEnabled is False here, nothing is rebuilt.
		If Me.gridViewSetting.Visibility = Visibility.Visible Then
			Me.cbxLatLonFormat.SelectedIndex = CInt(LatLonFormat)
			Me.cbxLatLonSign.SelectedIndex = CInt(LatLonSign)
			Me.cbxRotUnit.SelectedIndex = SelRotUnit

		End If

		Me.tbxProjFullName.Text = iProj.FullName
		Me.tbxProjShortName.Text = iProj.ShortName
		' The new list is taken before the method is selected, because the selection handler fills
		' the boxes from ProjParams; it is called here as well, since an unchanged index fires nothing.
		ProjParams = iProj.GetParams()
		Me.cbxProjMethod.SelectedIndex = CInt(iProj.Type)
		cbxProjMethod_SelectionChanged()

		Dim EllDb As New ValrelioDatum.EpsgEllipsoids()
		' The last KnownEllipsoids entry whose EpsgId equals the projection's sets the selection,
		' and that assignment fills the ellipsoid labels through the selection handler.
		For i = 0 To EllDb.KnownEllipsoids.Count - 1
			If EllDb.KnownEllipsoids(i).EpsgId = iProj.BaseEllipsoid.EpsgId Then
				Me.cbxEllFullName.SelectedIndex = i
			End If
		Next
		' Index 0 is used only when the box has no selection at all; a selection left from an
		' earlier call stays when no EpsgId matches.
		If Me.cbxEllFullName.SelectedIndex = -1 Then
			Me.cbxEllFullName.SelectedIndex = 0
		End If

		' A projection without a datum shift gets a default three-parameter transformation, so the
		' datum fields below always have something to read.
		If iProj.BaseEllipsoid.ToWgs84 Is Nothing Then iProj.BaseEllipsoid.ToWgs84 = New TransfGeocentric3p()

		Me.tbxDatumFullName.Text = iProj.BaseEllipsoid.ToWgs84.FullName
		Me.tbxDatumShortName.Text = iProj.BaseEllipsoid.ToWgs84.ShortName
		DatumParams = iProj.BaseEllipsoid.ToWgs84.GetParams()
		' Same pattern as the projection method: DatumParams is refreshed first, then the index is
		' set and the handler is called directly, in case the index did not change.
		Me.cbxDatumMethod.SelectedIndex = CInt(iProj.BaseEllipsoid.ToWgs84.Type)
		cbxDatumMethod_SelectionChanged()

		IsEventEnabled = True

	End Sub

	''' <summary>
	''' Lays out the seven projection parameter boxes for the selected method. A throwaway
	''' projection is built from the current ProjParams, and its GetParams result becomes the new
	''' list. The boxes and ProjParams therefore always describe the same method.
	''' </summary>
	Private Sub cbxProjMethod_SelectionChanged() Handles cbxProjMethod.SelectionChanged

		Dim NewMethod As Projections.Method
		' With no selection (index −1), the method falls back to UserDefined instead of casting
		' −1.
		If Me.cbxProjMethod.SelectedIndex >= 0 Then
			NewMethod = CType(Me.cbxProjMethod.SelectedIndex, Projections.Method)
		Else
			NewMethod = Projections.Method.UserDefined

		End If

		' A default ellipsoid and the names "temp" are enough here, because only the returned
		' parameter list is used.
		Dim SampleProj = Projections.FromParams(NewMethod, New Ellipsoid(), "temp", "temp", ProjParams)
		Dim Params = SampleProj.GetParams()

		' The method's parameter count decides which boxes show. For example, with 3 parameters,
		' boxes 1–3 show and boxes 4–7 collapse. When the list is Nothing, no box is changed.
		If Not Params Is Nothing Then

			' Update ProjparameterX.Visibility and Lable
			If Params.Count >= 1 Then
				Me.LabelProjParam1.Visibility = Visibility.Visible
				Me.ValueProjParam1.Visibility = Visibility.Visible
				Me.LabelProjParam1.Content = Params(0).Name

				' Angular values are shown in the current DMS format and sign, the same pair
				' TextToParam uses to read the text back.
				If Params(0).Type = ParamType.Angular Then
					Me.ValueProjParam1.Text = Formattings.FormatDMS(Params(0).Value, LatLonFormat, LatLonSign, 4, Params(0).IsNorthAxis)
				Else
					' Other values use the invariant culture, matching the invariant TryParse in
					' TextToParam.
					Me.ValueProjParam1.Text = Params(0).Value.ToString(CultureInfo.InvariantCulture)
				End If
			Else
				Me.LabelProjParam1.Visibility = Visibility.Collapsed
				Me.ValueProjParam1.Visibility = Visibility.Collapsed
			End If

			If Params.Count >= 2 Then
				Me.LabelProjParam2.Visibility = Visibility.Visible
				Me.ValueProjParam2.Visibility = Visibility.Visible
				Me.LabelProjParam2.Content = Params(1).Name
				If Params(1).Type = ParamType.Angular Then
					Me.ValueProjParam2.Text = Formattings.FormatDMS(Params(1).Value, LatLonFormat, LatLonSign, 4, Params(1).IsNorthAxis)
				Else
					Me.ValueProjParam2.Text = Params(1).Value.ToString(CultureInfo.InvariantCulture)
				End If
			Else
				Me.LabelProjParam2.Visibility = Visibility.Collapsed
				Me.ValueProjParam2.Visibility = Visibility.Collapsed
			End If

			If Params.Count >= 3 Then
				Me.LabelProjParam3.Visibility = Visibility.Visible
				Me.ValueProjParam3.Visibility = Visibility.Visible
				Me.LabelProjParam3.Content = Params(2).Name
				If Params(2).Type = ParamType.Angular Then
					Me.ValueProjParam3.Text = Formattings.FormatDMS(Params(2).Value, LatLonFormat, LatLonSign, 4, Params(2).IsNorthAxis)
				Else
					Me.ValueProjParam3.Text = Params(2).Value.ToString(CultureInfo.InvariantCulture)
				End If
			Else
				Me.LabelProjParam3.Visibility = Visibility.Collapsed
				Me.ValueProjParam3.Visibility = Visibility.Collapsed
			End If

			If Params.Count >= 4 Then
				Me.LabelProjParam4.Visibility = Visibility.Visible
				Me.ValueProjParam4.Visibility = Visibility.Visible
				Me.LabelProjParam4.Content = Params(3).Name
				If Params(3).Type = ParamType.Angular Then
					Me.ValueProjParam4.Text = Formattings.FormatDMS(Params(3).Value, LatLonFormat, LatLonSign, 4, Params(3).IsNorthAxis)
				Else
					Me.ValueProjParam4.Text = Params(3).Value.ToString(CultureInfo.InvariantCulture)
				End If
			Else
				Me.LabelProjParam4.Visibility = Visibility.Collapsed
				Me.ValueProjParam4.Visibility = Visibility.Collapsed
			End If

			If Params.Count >= 5 Then
				Me.LabelProjParam5.Visibility = Visibility.Visible
				Me.ValueProjParam5.Visibility = Visibility.Visible
				Me.LabelProjParam5.Content = Params(4).Name
				If Params(4).Type = ParamType.Angular Then
					Me.ValueProjParam5.Text = Formattings.FormatDMS(Params(4).Value, LatLonFormat, LatLonSign, 4, Params(4).IsNorthAxis)
				Else
					Me.ValueProjParam5.Text = Params(4).Value.ToString(CultureInfo.InvariantCulture)
				End If
			Else
				Me.LabelProjParam5.Visibility = Visibility.Collapsed
				Me.ValueProjParam5.Visibility = Visibility.Collapsed
			End If

			If Params.Count >= 6 Then
				Me.LabelProjParam6.Visibility = Visibility.Visible
				Me.ValueProjParam6.Visibility = Visibility.Visible
				Me.LabelProjParam6.Content = Params(5).Name
				If Params(5).Type = ParamType.Angular Then
					Me.ValueProjParam6.Text = Formattings.FormatDMS(Params(5).Value, LatLonFormat, LatLonSign, 4, Params(5).IsNorthAxis)
				Else
					Me.ValueProjParam6.Text = Params(5).Value.ToString(CultureInfo.InvariantCulture)
				End If
			Else
				Me.LabelProjParam6.Visibility = Visibility.Collapsed
				Me.ValueProjParam6.Visibility = Visibility.Collapsed
			End If

			If Params.Count >= 7 Then
				Me.LabelProjParam7.Visibility = Visibility.Visible
				Me.ValueProjParam7.Visibility = Visibility.Visible
				Me.LabelProjParam7.Content = Params(6).Name
				If Params(6).Type = ParamType.Angular Then
					Me.ValueProjParam7.Text = Formattings.FormatDMS(Params(6).Value, LatLonFormat, LatLonSign, 4, Params(6).IsNorthAxis)
				Else
					Me.ValueProjParam7.Text = Params(6).Value.ToString(CultureInfo.InvariantCulture)
				End If
			Else
				Me.LabelProjParam7.Visibility = Visibility.Collapsed
				Me.ValueProjParam7.Visibility = Visibility.Collapsed
			End If

		End If

		' The new list replaces ProjParams even when it is Nothing. The ValueProjParam handlers
		' index this list, so it must match the boxes just laid out.
		ProjParams = Params

		' When a user picks a method (events on), the projection is rebuilt at once with the new
		' method's parameters.
		If IsEventEnabled Then
			UpdateProjection()
		End If

	End Sub

	''' <summary>
	''' Shows details of the ellipsoid at the selected index. UpdateProjection later takes the
	''' ellipsoid object from KnownEllipsoids at that same index.
	''' </summary>
	Private Sub cbxEllFullName_SelectionChanged() Handles cbxEllFullName.SelectionChanged
		Dim EllDb As New ValrelioDatum.EpsgEllipsoids()
		Dim CurrentEll As Ellipsoid = EllDb.KnownEllipsoids(Me.cbxEllFullName.SelectedIndex)

		Me.lblEllShortName.Content = CurrentEll.ShortName
		' The semi-major axis is shown with 3 decimals and the inverse flattening with 9, through
		' the library's FormatNumber.
		Me.lblEllSemiMayorAxis.Content = Formattings.FormatNumber(CurrentEll.SemiMayorAxis, 3)
		Me.lblEllInverseFlattening.Content = Formattings.FormatNumber(CurrentEll.InverseFlattening, 9)
		Me.lblEllID.Content = CurrentEll.EpsgId.ToString(CultureInfo.InvariantCulture)

		If IsEventEnabled Then
			UpdateProjection()
		End If

	End Sub

	''' <summary>
	''' Lays out the datum fields for one of three methods. Molodensky shows shifts, rotations,
	''' scale and the rotation convention; Bursa3 adds the pivot point; any other method shows only
	''' the three shifts.
	''' </summary>
	Private Sub cbxDatumMethod_SelectionChanged() Handles cbxDatumMethod.SelectionChanged

		' A short list is padded with 8 zero entries. For example, the 3 entries of a
		' three-parameter shift become 11, so indexes 3–10 exist for the boxes and the LostFocus
		' handlers.
		If DatumParams.Count < 11 Then
			For i = 0 To 7
				DatumParams.Add(New ParamNameValue("Fill", 0.0, ParamType.Scale, True))
			Next
		End If

		' The index is compared with the enum values, which holds only because the combo items
		' were added in Transformations.Methods order.
		If Me.cbxDatumMethod.SelectedIndex = CInt(Transformations.Methods.Molodensky) Then

			Me.lblDatumRotationX.Visibility = Visibility.Visible
			Me.tbxDatumRotationX.Visibility = Visibility.Visible
			Me.lblDatumRotationY.Visibility = Visibility.Visible
			Me.tbxDatumRotationY.Visibility = Visibility.Visible
			Me.lblDatumRotationZ.Visibility = Visibility.Visible
			Me.tbxDatumRotationZ.Visibility = Visibility.Visible
			Me.lblDatumScale.Visibility = Visibility.Visible
			Me.tbxDatumScale.Visibility = Visibility.Visible
			Me.lblDatumRotation.Visibility = Visibility.Visible
			Me.rdbDatumRotationFrame.Visibility = Visibility.Visible
			Me.rdbDatumRotationVector.Visibility = Visibility.Visible

			Me.lblDatumPivotX.Visibility = Visibility.Collapsed
			Me.tbxDatumPivotX.Visibility = Visibility.Collapsed
			Me.lblDatumPivotY.Visibility = Visibility.Collapsed
			Me.tbxDatumPivotY.Visibility = Visibility.Collapsed
			Me.lblDatumPivotZ.Visibility = Visibility.Collapsed
			Me.tbxDatumPivotZ.Visibility = Visibility.Collapsed

			Me.tbxDatumDeltaX.Text = DatumParams(0).Value.ToString(CultureInfo.InvariantCulture)
			Me.tbxDatumDeltaY.Text = DatumParams(1).Value.ToString(CultureInfo.InvariantCulture)
			Me.tbxDatumDeltaZ.Text = DatumParams(2).Value.ToString(CultureInfo.InvariantCulture)
			' Rotations are shown scaled by RotationScale. For example, a stored 0.00001 shows as
			' about 0.000573 in Degrees.
			Me.tbxDatumRotationX.Text = (DatumParams(3).Value * Me.RotationScale).ToString(CultureInfo.InvariantCulture)
			Me.tbxDatumRotationY.Text = (DatumParams(4).Value * Me.RotationScale).ToString(CultureInfo.InvariantCulture)
			Me.tbxDatumRotationZ.Text = (DatumParams(5).Value * Me.RotationScale).ToString(CultureInfo.InvariantCulture)
			Me.tbxDatumScale.Text = DatumParams(6).Value.ToString(CultureInfo.InvariantCulture)

			' Entry 7 holds the convention: 0.0 selects Vector and any other value selects Frame,
			' matching the 0.0 and 1.0 that rdbDatumRotationFrame_Click writes.
			If DatumParams(7).Value = 0.0 Then
				Me.rdbDatumRotationVector.IsChecked = True
			Else
				Me.rdbDatumRotationFrame.IsChecked = True
			End If

		ElseIf Me.cbxDatumMethod.SelectedIndex = CInt(Transformations.Methods.Bursa3) Then

			' Bursa3 uses every entry, including the pivot entries 8–10 shown below.
			Me.lblDatumRotationX.Visibility = Visibility.Visible
			Me.tbxDatumRotationX.Visibility = Visibility.Visible
			Me.lblDatumRotationY.Visibility = Visibility.Visible
			Me.tbxDatumRotationY.Visibility = Visibility.Visible
			Me.lblDatumRotationZ.Visibility = Visibility.Visible
			Me.tbxDatumRotationZ.Visibility = Visibility.Visible
			Me.lblDatumScale.Visibility = Visibility.Visible
			Me.tbxDatumScale.Visibility = Visibility.Visible
			Me.lblDatumRotation.Visibility = Visibility.Visible
			Me.rdbDatumRotationFrame.Visibility = Visibility.Visible
			Me.rdbDatumRotationVector.Visibility = Visibility.Visible
			Me.lblDatumPivotX.Visibility = Visibility.Visible
			Me.tbxDatumPivotX.Visibility = Visibility.Visible
			Me.lblDatumPivotY.Visibility = Visibility.Visible
			Me.tbxDatumPivotY.Visibility = Visibility.Visible
			Me.lblDatumPivotZ.Visibility = Visibility.Visible
			Me.tbxDatumPivotZ.Visibility = Visibility.Visible

			Me.tbxDatumDeltaX.Text = DatumParams(0).Value.ToString(CultureInfo.InvariantCulture)
			Me.tbxDatumDeltaY.Text = DatumParams(1).Value.ToString(CultureInfo.InvariantCulture)
			Me.tbxDatumDeltaZ.Text = DatumParams(2).Value.ToString(CultureInfo.InvariantCulture)
			Me.tbxDatumRotationX.Text = (DatumParams(3).Value * Me.RotationScale).ToString(CultureInfo.InvariantCulture)
			Me.tbxDatumRotationY.Text = (DatumParams(4).Value * Me.RotationScale).ToString(CultureInfo.InvariantCulture)
			Me.tbxDatumRotationZ.Text = (DatumParams(5).Value * Me.RotationScale).ToString(CultureInfo.InvariantCulture)
			Me.tbxDatumScale.Text = DatumParams(6).Value.ToString(CultureInfo.InvariantCulture)

			If DatumParams(7).Value = 0.0 Then
				Me.rdbDatumRotationVector.IsChecked = True
			Else
				Me.rdbDatumRotationFrame.IsChecked = True
			End If

			Me.tbxDatumPivotX.Text = DatumParams(8).Value.ToString(CultureInfo.InvariantCulture)
			Me.tbxDatumPivotY.Text = DatumParams(9).Value.ToString(CultureInfo.InvariantCulture)
			Me.tbxDatumPivotZ.Text = DatumParams(10).Value.ToString(CultureInfo.InvariantCulture)

		Else

			' For other methods, the hidden rotation, scale and pivot entries keep their values in
			' DatumParams and are still passed to Transformations.FromParams.
			Me.lblDatumRotationX.Visibility = Visibility.Collapsed
			Me.tbxDatumRotationX.Visibility = Visibility.Collapsed
			Me.lblDatumRotationY.Visibility = Visibility.Collapsed
			Me.tbxDatumRotationY.Visibility = Visibility.Collapsed
			Me.lblDatumRotationZ.Visibility = Visibility.Collapsed
			Me.tbxDatumRotationZ.Visibility = Visibility.Collapsed
			Me.lblDatumScale.Visibility = Visibility.Collapsed
			Me.tbxDatumScale.Visibility = Visibility.Collapsed
			Me.lblDatumRotation.Visibility = Visibility.Collapsed
			Me.rdbDatumRotationFrame.Visibility = Visibility.Collapsed
			Me.rdbDatumRotationVector.Visibility = Visibility.Collapsed
			Me.lblDatumPivotX.Visibility = Visibility.Collapsed
			Me.tbxDatumPivotX.Visibility = Visibility.Collapsed
			Me.lblDatumPivotY.Visibility = Visibility.Collapsed
			Me.tbxDatumPivotY.Visibility = Visibility.Collapsed
			Me.lblDatumPivotZ.Visibility = Visibility.Collapsed
			Me.tbxDatumPivotZ.Visibility = Visibility.Collapsed

			Me.tbxDatumDeltaX.Text = DatumParams(0).Value.ToString(CultureInfo.InvariantCulture)
			Me.tbxDatumDeltaY.Text = DatumParams(1).Value.ToString(CultureInfo.InvariantCulture)
			Me.tbxDatumDeltaZ.Text = DatumParams(2).Value.ToString(CultureInfo.InvariantCulture)

		End If


		If IsEventEnabled Then
			UpdateProjection()
		End If

	End Sub

	''' <summary>
	''' Changing the DMS format re-runs both layout handlers, so every angular box is redrawn in the
	''' new format. The stored values stay the same.
	''' </summary>
	Private Sub CmbxLatLonFormat_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbxLatLonFormat.SelectionChanged

		' The index is read only when the combo's own Visibility is Visible; otherwise the stored
		' format stays as it is.
		If Me.cbxLatLonFormat.Visibility = Visibility.Visible Then
			LatLonFormat = CType(Me.cbxLatLonFormat.SelectedIndex, Formattings.DmsFormat)
		End If

		' These calls also rebuild the projection when events are on, through the handlers' own
		' UpdateProjection calls.
		cbxProjMethod_SelectionChanged()
		cbxDatumMethod_SelectionChanged()

	End Sub

	Private Sub CmbxLatLonSign_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbxLatLonSign.SelectionChanged

		If Me.cbxLatLonSign.Visibility = Visibility.Visible Then
			LatLonSign = CType(Me.cbxLatLonSign.SelectedIndex, Formattings.DmsSign)
		End If

		cbxProjMethod_SelectionChanged()
		cbxDatumMethod_SelectionChanged()

	End Sub

	''' <summary>
	''' Only the display factor changes; the stored rotations stay the same, and the boxes are
	''' redrawn with the new scale by the two calls below.
	''' </summary>
	Private Sub CmbxRotUnit_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbxRotUnit.SelectionChanged

		If Me.cbxRotUnit.Visibility = Visibility.Visible Then
			SelRotUnit = Me.cbxRotUnit.SelectedIndex
			' The factors are degrees per radian and seconds per radian. Radians (index 0) keeps
			' 1.0.
			If Me.cbxRotUnit.SelectedIndex = CInt(RotationUnits.Degrees) Then
				Me.RotationScale = 57.29577951308232
			ElseIf Me.cbxRotUnit.SelectedIndex = CInt(RotationUnits.Seconds) Then
				Me.RotationScale = 206264.80624709636
			Else
				Me.RotationScale = 1.0
			End If
		End If

		cbxProjMethod_SelectionChanged()
		cbxDatumMethod_SelectionChanged()

	End Sub

	''' <summary>
	''' Text that fails to parse leaves DatumParams unchanged. The box still shows that text until
	''' the next layout rewrites it.
	''' </summary>
	Private Sub tbxDatumDeltaX_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbxDatumDeltaX.LostFocus

		Dim d As Double
		If Double.TryParse(Me.tbxDatumDeltaX.Text, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then DatumParams(0).Value = d

		If IsEventEnabled Then UpdateProjection()

	End Sub

	Private Sub tbxDatumDeltaY_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbxDatumDeltaY.LostFocus

		Dim d As Double
		If Double.TryParse(Me.tbxDatumDeltaY.Text, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then DatumParams(1).Value = d

		If IsEventEnabled Then UpdateProjection()

	End Sub

	Private Sub tbxDatumDeltaZ_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbxDatumDeltaZ.LostFocus

		Dim d As Double
		If Double.TryParse(Me.tbxDatumDeltaZ.Text, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then DatumParams(2).Value = d

		If IsEventEnabled Then UpdateProjection()

	End Sub

	Private Sub tbxDatumPivotX_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbxDatumPivotX.LostFocus

		Dim d As Double
		' Entries 8–10 are written even when the method hides the pivot boxes, but only Bursa3
		' shows them.
		If Double.TryParse(Me.tbxDatumPivotX.Text, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then DatumParams(8).Value = d

		If IsEventEnabled Then UpdateProjection()

	End Sub

	Private Sub tbxDatumPivotY_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbxDatumPivotY.LostFocus

		Dim d As Double
		If Double.TryParse(Me.tbxDatumPivotY.Text, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then DatumParams(9).Value = d

		If IsEventEnabled Then UpdateProjection()

	End Sub

	Private Sub tbxDatumPivotZ_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbxDatumPivotZ.LostFocus

		Dim d As Double
		If Double.TryParse(Me.tbxDatumPivotZ.Text, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then DatumParams(10).Value = d

		If IsEventEnabled Then UpdateProjection()

	End Sub

	''' <summary>
	''' The typed value is divided back into stored units. For example, 2 in Degrees stores 2 /
	''' 57.2957… ≈ 0.0349.
	''' </summary>
	Private Sub tbxDatumRotationX_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbxDatumRotationX.LostFocus

		Dim d As Double
		If Double.TryParse(Me.tbxDatumRotationX.Text, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then DatumParams(3).Value = d / Me.RotationScale

		If IsEventEnabled Then UpdateProjection()

	End Sub

	Private Sub tbxDatumRotationY_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbxDatumRotationY.LostFocus

		Dim d As Double
		If Double.TryParse(Me.tbxDatumRotationY.Text, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then DatumParams(4).Value = d / Me.RotationScale

		If IsEventEnabled Then UpdateProjection()

	End Sub

	Private Sub tbxDatumRotationZ_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbxDatumRotationZ.LostFocus

		Dim d As Double
		If Double.TryParse(Me.tbxDatumRotationZ.Text, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then DatumParams(5).Value = d / Me.RotationScale

		If IsEventEnabled Then UpdateProjection()

	End Sub

	Private Sub tbxDatumScale_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbxDatumScale.LostFocus

		Dim d As Double
		If Double.TryParse(Me.tbxDatumScale.Text, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then DatumParams(6).Value = d

		If IsEventEnabled Then UpdateProjection()

	End Sub

	''' <summary>
	''' The entry is rewritten through TextToParam, which reads the text according to the entry's
	''' Type, and the result is stored back at the same index.
	''' </summary>
	Private Sub ValueProjParam1_LostFocus(sender As Object, e As RoutedEventArgs) Handles ValueProjParam1.LostFocus

		ProjParams(0) = TextToParam(Me.ValueProjParam1.Text, ProjParams(0))
		If IsEventEnabled Then UpdateProjection()

	End Sub

	Private Sub ValueProjParam2_LostFocus(sender As Object, e As RoutedEventArgs) Handles ValueProjParam2.LostFocus

		ProjParams(1) = TextToParam(Me.ValueProjParam2.Text, ProjParams(1))
		If IsEventEnabled Then UpdateProjection()

	End Sub

	Private Sub ValueProjParam3_LostFocus(sender As Object, e As RoutedEventArgs) Handles ValueProjParam3.LostFocus

		ProjParams(2) = TextToParam(Me.ValueProjParam3.Text, ProjParams(2))
		If IsEventEnabled Then UpdateProjection()

	End Sub

	Private Sub ValueProjParam4_LostFocus(sender As Object, e As RoutedEventArgs) Handles ValueProjParam4.LostFocus

		ProjParams(3) = TextToParam(Me.ValueProjParam4.Text, ProjParams(3))
		If IsEventEnabled Then UpdateProjection()

	End Sub

	Private Sub ValueProjParam5_LostFocus(sender As Object, e As RoutedEventArgs) Handles ValueProjParam5.LostFocus

		ProjParams(4) = TextToParam(Me.ValueProjParam5.Text, ProjParams(4))
		If IsEventEnabled Then UpdateProjection()

	End Sub

	Private Sub ValueProjParam6_LostFocus(sender As Object, e As RoutedEventArgs) Handles ValueProjParam6.LostFocus

		ProjParams(5) = TextToParam(Me.ValueProjParam6.Text, ProjParams(5))
		If IsEventEnabled Then UpdateProjection()

	End Sub

	Private Sub ValueProjParam7_LostFocus(sender As Object, e As RoutedEventArgs) Handles ValueProjParam7.LostFocus

		ProjParams(6) = TextToParam(Me.ValueProjParam7.Text, ProjParams(6))
		If IsEventEnabled Then UpdateProjection()

	End Sub

	''' <summary>
	''' The toggle's state becomes the text "North" or "South", which TextToParam maps to 1.0 or
	''' −1.0.
	''' </summary>
	Private Sub ValueProjParam8_Click(sender As Object, e As RoutedEventArgs) Handles ValueProjParam8.Click

		Me.ValueProjParam8.Content = If(Me.ValueProjParam8.IsChecked.GetValueOrDefault(), "North", "South")

		' The toggle is written to entry 1 only when that entry is a Direction parameter, so
		' methods with a different second parameter are left alone.
		If ProjParams(1).Type = ParamType.Direction Then
			ProjParams(1) = TextToParam(Me.ValueProjParam8.Content.ToString(), ProjParams(1))
		End If

		If IsEventEnabled Then UpdateProjection()

	End Sub

	''' <summary>
	''' The entry's Type decides how the text is read. Angular text uses the current DMS format and
	''' sign. Length and plain numbers use Double.TryParse. Direction text becomes 1.0 for exactly
	''' "North" or "1" (as the box shows it) and -1.0 for anything else, with no parse failure.
	''' </summary>
	Private Function TextToParam(ByVal value As String, ByVal RefParam As ParamNameValue) As ParamNameValue
		Dim d As Double

		If RefParam.Type = ParamType.Angular Then

			d = Formattings.DmsParse(value, LatLonFormat, LatLonSign)

			' Only a finite parse result is stored; otherwise the earlier value stays.
			If Values.IsFinite(d) Then RefParam.Value = d

		ElseIf RefParam.Type = ParamType.Length Then

			If Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then RefParam.Value = d

		ElseIf RefParam.Type = ParamType.Direction Then

			' The comparison is exact and case-sensitive, so "north" or "N" yields −1.0.
			If value = "North" OrElse value = "1" Then
				RefParam.Value = 1.0
			Else
				RefParam.Value = -1.0
			End If

		Else

			If Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then RefParam.Value = d

		End If

		Return RefParam
	End Function

	''' <summary>
	''' Builds a new projection from the current controls and lists, then attaches a new
	''' transformation to its BaseEllipsoid. The order matters because the new projection replaces
	''' the object that held the previous transformation.
	''' </summary>
	Private Sub UpdateProjection()

		Dim EllDb As New ValrelioDatum.EpsgEllipsoids()

		' The names come from the text boxes as typed, and the ellipsoid is the KnownEllipsoids
		' entry at the combo's index.
		iProj = Projections.FromParams(CType(Me.cbxProjMethod.SelectedIndex, Projections.Method), EllDb.KnownEllipsoids(Me.cbxEllFullName.SelectedIndex), Me.tbxProjFullName.Text, Me.tbxProjShortName.Text, ProjParams)

		' The transformation receives the same ellipsoid entry and the padded DatumParams list.
		iProj.BaseEllipsoid.ToWgs84 = Transformations.FromParams(CType(Me.cbxDatumMethod.SelectedIndex, Transformations.Methods), EllDb.KnownEllipsoids(Me.cbxEllFullName.SelectedIndex), Me.tbxDatumFullName.Text, Me.tbxDatumShortName.Text, DatumParams)

	End Sub

	''' <summary>
	''' The names are read only inside UpdateProjection, so a rebuild is the only step needed after
	''' one of them is edited.
	''' </summary>
	Private Sub tbxNames_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbxProjFullName.LostFocus, tbxProjShortName.LostFocus, tbxDatumFullName.LostFocus, tbxDatumShortName.LostFocus

		If IsEventEnabled Then UpdateProjection()

	End Sub

	''' <summary>
	''' One handler serves both radio buttons. Vector writes 0.0 and Frame writes 1.0, which the
	''' datum layout reads back from entry 7.
	''' </summary>
	Private Sub rdbDatumRotationFrame_Click(sender As Object, e As RoutedEventArgs) Handles rdbDatumRotationFrame.Click, rdbDatumRotationVector.Click

		If Me.rdbDatumRotationVector.IsChecked.GetValueOrDefault() Then
			DatumParams(7).Value = 0.0
		Else
			DatumParams(7).Value = 1.0
		End If

		If IsEventEnabled Then UpdateProjection()

	End Sub

	''' <summary>
	''' Toggles the settings grid. When it opens, the combos are set from the stored fields, and
	''' their handlers redraw the parameter boxes.
	''' </summary>
	Private Sub btnSettings_Click(sender As Object, e As RoutedEventArgs) Handles btnSettings.Click

		If Me.gridViewSetting.Visibility = Visibility.Collapsed Then
			Me.gridViewSetting.Visibility = Visibility.Visible
			' Setting these indexes fires the settings handlers, which re-run both layout handlers
			' and, with events on, rebuild the projection.
			Me.cbxLatLonFormat.SelectedIndex = CInt(LatLonFormat)
			Me.cbxLatLonSign.SelectedIndex = CInt(LatLonSign)
			Me.cbxRotUnit.SelectedIndex = SelRotUnit
		Else
			Me.gridViewSetting.Visibility = Visibility.Collapsed
		End If

	End Sub

End Class
