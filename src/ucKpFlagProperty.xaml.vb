' Edits one FlagKpProperties object through a WPF panel of text boxes, combo boxes and a color
' picker. The object arrives through the ActiveSettings dependency property or its setter, and
' SettingChanged copies its fields into the controls. Each control then writes edits straight back
' into that same object: combo boxes on selection, text boxes when they lose focus. Loaded must
' fill the lists before SettingChanged can select items in them, so Loaded calls SettingChanged
' again once the lists are filled.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports NavManagerCommons

Public Class ucKpFlagProperty
    ''' <summary>
    ''' The metadata default is one FlagKpProperties instance shared by every ucKpFlagProperty. The
    ''' callback runs only on changes, so that default never reaches iSet.
    ''' </summary>
    Public Shared ReadOnly ActiveSettingsProperty As DependencyProperty = DependencyProperty.Register(
        "ActiveSettings", GetType(FlagKpProperties), GetType(ucKpFlagProperty),
        New FrameworkPropertyMetadata(New FlagKpProperties, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ActiveSettings_Changed))

    ''' <summary>
    ''' A binding or XAML sets the dependency property directly; this hands the value on to the
    ''' ActiveSettings setter, so the panel edits that object.
    ''' </summary>
    Private Shared Sub ActiveSettings_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, ucKpFlagProperty).ActiveSettings = CType(e.NewValue, FlagKpProperties)
    End Sub

    ''' <summary>
    ''' This is the object being edited. Handlers write into it directly, so the caller holding it
    ''' sees each edit as soon as the handler runs.
    ''' </summary>
    Private iSet As FlagKpProperties
    ''' <summary>Properties to edit</summary>
    Public Property ActiveSettings() As FlagKpProperties
        Get
            Return iSet
        End Get
        Set(value As FlagKpProperties)
            If value IsNot Nothing Then iSet = value
            SettingChanged()
        End Set
    End Property

    ''' <summary>
    ''' Used to display every number and to parse the Double fields, so the decimal separator is "."
    ''' regardless of the system locale.
    ''' </summary>
    Private InvCult As CultureInfo = CultureInfo.InvariantCulture
    Public Sub New()
        InitializeComponent()
        ' Each control gets its own instance, so handlers that fire before any ActiveSettings
        ' arrives write into this object rather than the shared metadata default.
        iSet = New FlagKpProperties()
    End Sub

    Private Sub ucKpFlagProperty_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Items are plain font names sorted alphabetically, and SettingChanged finds the stored
        ' name by string equality. A name that is not installed leaves nothing selected, and
        ' FontName stays unchanged.
        ' The lists are filled on the first load only: Loaded runs again each time the control is
        ' shown again (a tab switch), and would add every item a second time.
        If cbxShapeType.Items.Count = 0 Then
            For Each Schrift As Media.FontFamily In Media.Fonts.SystemFontFamilies.OrderBy(Function(s) s.Source).ToList
                cbxFontName.Items.Add(Schrift.Source)
            Next

            cbxShapeType.Items.Add(FlagKpProperties.FlagType.Circle)
            cbxShapeType.Items.Add(FlagKpProperties.FlagType.Square)
            cbxShapeType.Items.Add(FlagKpProperties.FlagType.Diamond)
            cbxDecimals.Items.Add("0")
            cbxDecimals.Items.Add("0.1")
            cbxDecimals.Items.Add("0.12")
            cbxDecimals.Items.Add("0.123")
            cbxDecimals.Items.Add("0.1234")
            cbxDecimals.Items.Add("0.12345")
            cbxDrawSide.Items.Add(FlagKpProperties.Sides.right)
            cbxDrawSide.Items.Add(FlagKpProperties.Sides.left)

            cbxRotation.Items.Add(FlagKpProperties.FlagRotations.deg0)
            cbxRotation.Items.Add(FlagKpProperties.FlagRotations.deg90)
            cbxRotation.Items.Add(FlagKpProperties.FlagRotations.deg180)
            cbxRotation.Items.Add(FlagKpProperties.FlagRotations.deg270)
        End If

        SettingChanged()
    End Sub

    ''' <summary>
    ''' Combo boxes are selected by value with IndexOf, so before Loaded fills the lists they get -1
    ''' and nothing is selected. Setting SelectedIndex fires the matching SelectionChanged handler,
    ''' which writes the selection back into iSet.
    ''' </summary>
    Private Sub SettingChanged()
        txtInterval.Text = iSet.Interval.ToString(InvCult)
        txtOffset.Text = iSet.Offset.ToString(InvCult)
        cbxFontName.SelectedIndex = cbxFontName.Items.IndexOf(iSet.FontName)
        txtFontSize.Text = iSet.FontSize.ToString(InvCult)
        cbxShapeType.SelectedIndex = cbxShapeType.Items.IndexOf(iSet.ShapeType)
        txtShapeWidth.Text = iSet.ShapeWidth.ToString(InvCult)
        txtShapeHeight.Text = iSet.ShapeHeight.ToString(InvCult)
        cbxDrawSide.SelectedIndex = cbxDrawSide.Items.IndexOf(iSet.Side)
        ' Rotation and Decimals are used directly as list positions: Decimals 3 selects "0.123".
        ' The item order in Loaded therefore defines what these numbers mean.
        cbxRotation.SelectedIndex = iSet.Rotation
        cbxDecimals.SelectedIndex = iSet.Decimals
        ucpColor.SelectedColor = iSet.FlagColor
    End Sub

    Private Sub cbxDecimals_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cbxDecimals.SelectionChanged
        ' This stores the list position: choosing "0.12" stores 2, the number of decimal places
        ' that item shows.
        iSet.Decimals = cbxDecimals.SelectedIndex
    End Sub

    Private Sub cbxDrawSide_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cbxDrawSide.SelectionChanged
        ' Position 0 is right, the first side added in Loaded. Any other position, -1 included,
        ' gives left.
        iSet.Side = If(cbxDrawSide.SelectedIndex = 0, FlagKpProperties.Sides.right, FlagKpProperties.Sides.left)
    End Sub

    Private Sub cbxFontName_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cbxFontName.SelectionChanged
        If cbxFontName.SelectedItem IsNot Nothing Then
            iSet.FontName = cbxFontName.SelectedItem.ToString
        End If
    End Sub

    Private Sub cbxRotation_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cbxRotation.SelectionChanged
        iSet.Rotation = cbxRotation.SelectedIndex
    End Sub

    Private Sub cbxShapeType_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cbxShapeType.SelectionChanged
        ' This stores the list position, while SettingChanged finds the position by value. The two
        ' directions agree only while the item order in Loaded matches the FlagType values.
        iSet.ShapeType = cbxShapeType.SelectedIndex
    End Sub

    Private Sub ucpColor_SelectedColorChanged(sender As Object, e As ucColorPicker.ColorChangedEventArgs) Handles ucpColor.SelectedColorChanged
        iSet.FlagColor = e.SelectedColor
    End Sub

    Private Sub txtFontSize_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtFontSize.LostFocus
        Dim f As Double
        ' Commits only on losing focus, using Float style and invariant culture: "12.5" and "1e1"
        ' (10) are accepted, but "12,5" fails. On failure the stored size stays, and the box is
        ' rewritten either way, so invalid text reverts to the last valid value.
        If Double.TryParse(txtFontSize.Text, NumberStyles.Float, InvCult, f) Then
            iSet.FontSize = f
        End If
        txtFontSize.Text = iSet.FontSize.ToString(InvCult)
    End Sub

    Private Sub txtInterval_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtInterval.LostFocus
        Dim f As Integer
        ' Unlike the Double fields, this uses Integer.TryParse with the current culture and
        ' accepts no fraction. "12.5" fails and the box reverts to the stored interval.
        If Integer.TryParse(txtInterval.Text, f) Then
            iSet.Interval = f
        End If
        txtInterval.Text = iSet.Interval.ToString(InvCult)
    End Sub

    Private Sub txtOffset_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtOffset.LostFocus
        Dim f As Double
        ' Same parse-or-revert rule as the font size.
        If Double.TryParse(txtOffset.Text, NumberStyles.Float, InvCult, f) Then
            iSet.Offset = f
        End If
        txtOffset.Text = iSet.Offset.ToString(InvCult)
    End Sub

    Private Sub txtShapeHeight_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtShapeHeight.LostFocus
        Dim f As Double
        ' Negative values pass Float parsing and are stored as typed, as with the width below.
        If Double.TryParse(txtShapeHeight.Text, NumberStyles.Float, InvCult, f) Then
            iSet.ShapeHeight = f
        End If
        txtShapeHeight.Text = iSet.ShapeHeight.ToString(InvCult)
    End Sub

    Private Sub txtShapeWidth_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtShapeWidth.LostFocus
        Dim f As Double
        If Double.TryParse(txtShapeWidth.Text, NumberStyles.Float, InvCult, f) Then
            iSet.ShapeWidth = f
        End If
        txtShapeWidth.Text = iSet.ShapeWidth.ToString(InvCult)
    End Sub

End Class
