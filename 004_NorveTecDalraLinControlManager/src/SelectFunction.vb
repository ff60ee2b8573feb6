''' <summary>
''' Lets the user pick a control code from a drop-down and enter an integer argument for it. Each
''' entry reads as a three-digit code followed by its localized name. SelectedFunction reads and
''' writes the code through those first three characters. The parameter input is enabled only for
''' codes that IsControlFunctionWithParamter reports as taking one.
''' </summary>
Public Class SelectFunction

	Private Shared _funcs As List(Of String) = Nothing

	Public Sub New()
		InitializeComponent()

		' The full Int32 range lets any stored parameter be shown, and CInt in SelectedParameter
		' cannot overflow.
		NumericUpDownArgument.Minimum = Int32.MinValue
		NumericUpDownArgument.Maximum = Int32.MaxValue

		' The shared list is built once for all instances. For example, 7 becomes "007" followed
		' by the text stored under "Control007".
		If _funcs Is Nothing Then
			_funcs = New List(Of String)
			For Each f As Integer In ControlFunctions.GetAllValidButtons
				Dim num As String = f.ToString("000")
				_funcs.Add(num & " " & Language.GetLanguageString("Control" & num))
			Next
		End If

		ComboBoxFunction.Items.Clear()
		For Each cf As String In _funcs
			ComboBoxFunction.Items.Add(cf)
		Next

		' After Items.Clear the index is -1, so this raises SelectedIndexChanged and sets the
		' parameter controls for the first entry.
		ComboBoxFunction.SelectedIndex = 0

		LabelFunction.Text = Language.GetLanguageString("Control")
		LabelParameter.Text = Language.GetLanguageString("Parameter")

	End Sub

	Public Overrides Property BackColor() As Color
		Get
			Return MyBase.BackColor
		End Get
		Set(ByVal value As Color)
			MyBase.BackColor = value
			LabelFunction.BackColor = value
			LabelParameter.BackColor = value
		End Set
	End Property

	Public Overrides Property ForeColor() As Color
		Get
			Return MyBase.ForeColor
		End Get
		Set(ByVal value As Color)
			MyBase.ForeColor = value
			LabelFunction.ForeColor = value
			LabelParameter.ForeColor = value
			ComboBoxFunction.ForeColor = value
			NumericUpDownArgument.ForeColor = value
		End Set
	End Property

	Public Property BackColorTextbox() As Color
		Get
			Return ComboBoxFunction.BackColor
		End Get
		Set(ByVal value As Color)
			ComboBoxFunction.BackColor = value
			NumericUpDownArgument.BackColor = value
		End Set
	End Property

	Public Property SelectedFunction() As Integer
		Get
			Dim result As Integer
			Dim s As String = Me.ComboBoxFunction.SelectedItem.ToString.Substring(0, 3)
			result = Integer.Parse(s)
			Return result
		End Get
		Set(ByVal value As Integer)
			Dim s As String = value.ToString("000")
			For i As Integer = 0 To ComboBoxFunction.Items.Count - 1
				' A code with no matching entry leaves the current selection unchanged.
				If s = Me.ComboBoxFunction.Items(i).ToString.Substring(0, 3) Then ComboBoxFunction.SelectedIndex = i : Exit For
			Next
		End Set
	End Property

	Public Property SelectedParameter() As Integer
		Get
			Return CInt(Me.NumericUpDownArgument.Value)
		End Get
		Set(ByVal value As Integer)
			Me.NumericUpDownArgument.Value = value
		End Set
	End Property

	Private Sub ComboBoxFunction_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxFunction.SelectedIndexChanged
		Dim hasParameter As Boolean = ControlFunctions.IsControlFunctionWithParamter(CType(SelectedFunction, ControlFunctions.Functions))
		NumericUpDownArgument.Enabled = hasParameter
		LabelParameter.Enabled = hasParameter
	End Sub

End Class
