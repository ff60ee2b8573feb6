' A number-entry dialog: a label holds the value, and a three-by-four grid of buttons and the
' keyboard can append digits, flip the sign or delete the last character. Each of these edits goes
' through ValidateText, which turns the label back into a parsed Decimal string. OnResize lays out
' the label and buttons from the client size, scaled by a factor that the constructor sets before
' it forces a first layout. After OK or Cancel sets DialogResult and closes the form, callers read
' the value through Text, ValueInteger or ValueDecimal.
#Region "Imports"

Imports MobilePrettyGui
Imports ErrorLog.ErrorLog
Imports Language.Language
Imports Skin.Skin
Imports Settings.Settings

#End Region

Public Class NumPad

#Region "Fields"

    ''' <summary>
    ''' The ratio of the form's AutoScaleDimensions height to 192. It stays 1 until the constructor
    ''' sets it. A height of 96 gives 0.5, which halves the 70-pixel header and the 6-pixel gap.
    ''' </summary>
    Private _dpiFactor As Single = 1F

#End Region

#Region "Constructors"

    Public Sub New()

        InitializeComponent()

        _dpiFactor = Me.AutoScaleDimensions.Height / 192F

        ' Menu captions come from the language lookup, not from the designer.
        MenuItemOK.Text = GetLanguageString("OK")
        MenuItemMenu.Text = GetLanguageString("Menu")
        MenuItemClear.Text = GetLanguageString("Clear")
        MenuItemCancel.Text = GetLanguageString("Cancel")

        OnResize(EventArgs.Empty)

    End Sub

#End Region

#Region "Methods"

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)

        ' The header band above the grid. With a factor of 1 it is 70 pixels high and the gaps are
        ' 6 pixels.
        Dim intButtonHeight As Integer = CInt(70F * Me._dpiFactor)
        Dim intButtonGap As Integer = CInt(6F * Me._dpiFactor)

        ' Three columns share the client width minus four gaps. A width of 240 with a 3-pixel gap
        ' gives (240 - 12) / 3 = 76. The client size leaves out the menu bar and borders, which
        ' the form's size counts on the desktop.
        Dim intButtonWidth As Integer = CInt((Me.ClientSize.Width - 4 * intButtonGap) / 3)
        ' Four rows share the height left after the header and five gaps. A client height of 400
        ' at factor 1 gives (400 - (70 + 30)) / 4 = 75.
        Dim intButtonHeightFull As Integer = CInt((Me.ClientSize.Height - (intButtonHeight + 5 * intButtonGap)) / 4)

        ' The label is at least as high as its font needs, as a line that does not fit is not drawn.
        LabelTop.Size = New Size(Me.ClientSize.Width, Math.Max(CInt(50F * Me._dpiFactor), LabelTop.PreferredHeight))
        ' Shifting right by one halves the spare space, which centres the label in the header
        ' band. A 70-pixel band with a 50-pixel label puts it at y = 10. The value goes negative
        ' if the label is taller than the band.
        LabelTop.Location = New Point(0, (intButtonHeight - LabelTop.Height) >> 1)

        ' Rows run top down as 7 8 9, 4 5 6, 1 2 3, then sign, 0 and back. Column n starts at (n +
        ' 1) gaps plus n button widths, and row r starts at the header plus (r + 1) gaps plus r
        ' row heights.
        WP7Button7.Location = New Point(intButtonGap, intButtonHeight + intButtonGap)
        WP7Button7.Size = New Size(intButtonWidth, intButtonHeightFull)

        WP7Button8.Location = New Point(2 * intButtonGap + intButtonWidth, intButtonHeight + intButtonGap)
        WP7Button8.Size = New Size(intButtonWidth, intButtonHeightFull)

        WP7Button9.Location = New Point(3 * intButtonGap + 2 * intButtonWidth, intButtonHeight + intButtonGap)
        WP7Button9.Size = New Size(intButtonWidth, intButtonHeightFull)

        WP7Button4.Location = New Point(intButtonGap, intButtonHeight + 2 * intButtonGap + intButtonHeightFull)
        WP7Button4.Size = New Size(intButtonWidth, intButtonHeightFull)

        WP7Button5.Location = New Point(2 * intButtonGap + intButtonWidth, intButtonHeight + 2 * intButtonGap + intButtonHeightFull)
        WP7Button5.Size = New Size(intButtonWidth, intButtonHeightFull)

        WP7Button6.Location = New Point(3 * intButtonGap + 2 * intButtonWidth, intButtonHeight + 2 * intButtonGap + intButtonHeightFull)
        WP7Button6.Size = New Size(intButtonWidth, intButtonHeightFull)

        WP7Button1.Location = New Point(intButtonGap, intButtonHeight + 3 * intButtonGap + 2 * intButtonHeightFull)
        WP7Button1.Size = New Size(intButtonWidth, intButtonHeightFull)

        WP7Button2.Location = New Point(2 * intButtonGap + intButtonWidth, intButtonHeight + 3 * intButtonGap + 2 * intButtonHeightFull)
        WP7Button2.Size = New Size(intButtonWidth, intButtonHeightFull)

        WP7Button3.Location = New Point(3 * intButtonGap + 2 * intButtonWidth, intButtonHeight + 3 * intButtonGap + 2 * intButtonHeightFull)
        WP7Button3.Size = New Size(intButtonWidth, intButtonHeightFull)

        WP7ButtonPM.Location = New Point(intButtonGap, intButtonHeight + 4 * intButtonGap + 3 * intButtonHeightFull)
        WP7ButtonPM.Size = New Size(intButtonWidth, intButtonHeightFull)

        WP7Button0.Location = New Point(2 * intButtonGap + intButtonWidth, intButtonHeight + 4 * intButtonGap + 3 * intButtonHeightFull)
        WP7Button0.Size = New Size(intButtonWidth, intButtonHeightFull)

        WP7ButtonBack.Location = New Point(3 * intButtonGap + 2 * intButtonWidth, intButtonHeight + 4 * intButtonGap + 3 * intButtonHeightFull)
        WP7ButtonBack.Size = New Size(intButtonWidth, intButtonHeightFull)

        ' The base call comes last, so Resize handlers see the finished layout.
        MyBase.OnResize(e)

    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)

        ' Any other key, including a decimal separator, is neither handled nor inserted.
        Select Case e.KeyChar

            Case "0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c
                LabelTop.Text &= e.KeyChar.ToString
                ValidateText()
                e.Handled = True

            ' Both keys toggle the sign rather than setting it, so "-" on a negative value makes
            ' it positive.
            Case "+"c, "-"c
                WP7ButtonPM_Click(Me, EventArgs.Empty)
                e.Handled = True

            Case ControlChars.Back
                WP7ButtonBack_Click(Me, EventArgs.Empty)
                e.Handled = True

        End Select

        ' The base still raises KeyPress, with Handled already set for the keys consumed above.
        MyBase.OnKeyPress(e)

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Text holds the entered number, not the window caption, and a set never reaches MyBase. The
    ''' designer's title assignment therefore lands in the label, and ValidateText turns it into 0.
    ''' Before InitializeComponent has made the label (the base Form constructor reads Text), the
    ''' getter gives the base caption.
    ''' </summary>
    Public Overrides Property Text() As String
        Get
            If LabelTop Is Nothing Then Return MyBase.Text
            Return LabelTop.Text
        End Get
        Set(ByVal value As String)
            LabelTop.Text = value
            ValidateText()
        End Set
    End Property

    Public Property ValueInteger() As Integer
        Get
            Try
                Dim dec As Decimal = Decimal.Parse(LabelTop.Text)
                ' Out-of-range values are clamped instead of throwing. Decimal.ToInt32 truncates
                ' toward zero, so "12.7" gives 12 and "-12.7" gives -12.
                If dec > Integer.MaxValue Then Return Integer.MaxValue
                If dec < Integer.MinValue Then Return Integer.MinValue
                Return Decimal.ToInt32(dec)

            Catch ex As Exception
                ' A parse failure normalizes the label and returns 0.
                ValidateText()
                Return 0
            End Try
        End Get
        Set(ByVal value As Integer)
            ' Unlike the Text setter, this assignment skips ValidateText.
            LabelTop.Text = value.ToString
        End Set
    End Property

    Public Property ValueDecimal() As Decimal
        Get
            Try
                Return Decimal.Parse(LabelTop.Text)

            Catch ex As Exception
                ValidateText()
                Return 0
            End Try
        End Get
        Set(ByVal value As Decimal)
            LabelTop.Text = value.ToString
        End Set
    End Property

#End Region

#Region "Events"

    ''' <summary>
    ''' These handlers run on MouseDown, so a digit appears on press. Appending and then reparsing
    ''' drops leading zeros: "0" plus "7" becomes "07", which becomes "7".
    ''' </summary>
    Private Sub WP7Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WP7Button7.MouseDown
        LabelTop.Text &= "7"
        ValidateText()
    End Sub

    Private Sub WP7Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WP7Button8.MouseDown
        LabelTop.Text &= "8"
        ValidateText()
    End Sub

    Private Sub WP7Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WP7Button9.MouseDown
        LabelTop.Text &= "9"
        ValidateText()
    End Sub

    Private Sub WP7Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WP7Button4.MouseDown
        LabelTop.Text &= "4"
        ValidateText()
    End Sub

    Private Sub WP7Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WP7Button5.MouseDown
        LabelTop.Text &= "5"
        ValidateText()
    End Sub

    Private Sub WP7Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WP7Button6.MouseDown
        LabelTop.Text &= "6"
        ValidateText()
    End Sub

    Private Sub WP7Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WP7Button1.MouseDown
        LabelTop.Text &= "1"
        ValidateText()
    End Sub

    Private Sub WP7Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WP7Button2.MouseDown
        LabelTop.Text &= "2"
        ValidateText()
    End Sub

    Private Sub WP7Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WP7Button3.MouseDown
        LabelTop.Text &= "3"
        ValidateText()
    End Sub

    Private Sub WP7ButtonPM_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles WP7ButtonPM.MouseDown
        Try
            ' Negates the parsed value, so "0" stays "0". Text that will not parse becomes "0".
            LabelTop.Text = (0 - Decimal.Parse(LabelTop.Text)).ToString
        Catch
            LabelTop.Text = "0"
        End Try
        ValidateText()
    End Sub

    Private Sub WP7Button0_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WP7Button0.MouseDown
        LabelTop.Text &= "0"
        ValidateText()
    End Sub

    Private Sub WP7ButtonBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles WP7ButtonBack.MouseDown
        ' Dropping the last character of "5" leaves "", and of "-5" leaves "-". ValidateText turns
        ' both into "0".
        LabelTop.Text = Strings.Left(LabelTop.Text, LabelTop.Text.Length - 1)
        ValidateText()
    End Sub

    Private Sub MenuItemOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItemOK.Click
        ' DialogResult is set before Close, so the code that showed the dialog sees OK.
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub MenuItemCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Sub MenuItemClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemClear.Click
        LabelTop.Text = "0"
        ValidateText()
    End Sub

    ''' <summary>
    ''' Empty text becomes "0". Text longer than 18 characters keeps only its first 18, so a
    ''' nineteenth typed digit is discarded. The result is then parsed and written back in Decimal's
    ''' own format, and text that fails to parse becomes "0".
    ''' </summary>
    Private Sub ValidateText()

        If LabelTop.Text.Length <= 0 Then LabelTop.Text = "0"
        If LabelTop.Text.Length > 18 Then LabelTop.Text = Strings.Left(LabelTop.Text, 18)

        Try
            LabelTop.Text = Decimal.Parse(LabelTop.Text).ToString
        Catch
            LabelTop.Text = "0"
        End Try

    End Sub

#End Region

End Class
