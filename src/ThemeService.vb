''' <summary>
''' Recolors a WinForms control tree for dark or light mode, starting at the given root and
''' recursing through every child collection. Each control gets colors chosen by its type. Light
''' mode restores system colors and standard button styling, so toggling back undoes the dark
''' settings.
''' </summary>
Friend NotInheritable Class ThemeService
    Private Sub New()
    End Sub

    Public Shared Sub ApplyTheme(root As Control, darkMode As Boolean)
        If root Is Nothing Then Return
        ApplyToControl(root, darkMode)
    End Sub

    Private Shared Sub ApplyToControl(control As Control, darkMode As Boolean)
        ' Light mode uses system colors so its look follows the Windows palette; the three colors
        ' are computed again on every call.
        Dim backColor As Color = If(darkMode, Color.FromArgb(31, 31, 31), SystemColors.Control)
        Dim panelColor As Color = If(darkMode, Color.FromArgb(40, 40, 40), SystemColors.Window)
        Dim textColor As Color = If(darkMode, Color.Gainsboro, SystemColors.ControlText)

        ' The type checks run in order and the first match wins. A control that matches no branch,
        ' such as a PictureBox, keeps its colors, but its children are still visited.
        If TypeOf control Is Form OrElse
           TypeOf control Is Panel OrElse
           TypeOf control Is TableLayoutPanel OrElse
           TypeOf control Is FlowLayoutPanel OrElse
           TypeOf control Is GroupBox Then
            control.BackColor = backColor
            control.ForeColor = textColor
        ElseIf TypeOf control Is TextBox OrElse
               TypeOf control Is ListBox OrElse
               TypeOf control Is ComboBox OrElse
               TypeOf control Is NumericUpDown Then
            control.BackColor = panelColor
            control.ForeColor = textColor
        ElseIf TypeOf control Is Label OrElse
               TypeOf control Is CheckBox OrElse
               TypeOf control Is RadioButton Then
            control.ForeColor = textColor
        ElseIf TypeOf control Is Button Then
            Dim button = DirectCast(control, Button)
            ' A button drawn with visual-style background ignores BackColor, so that style is
            ' turned off and flat style is used for the dark color to show.
            button.UseVisualStyleBackColor = Not darkMode
            If darkMode Then
                button.BackColor = Color.FromArgb(55, 55, 55)
                button.ForeColor = textColor
                button.FlatStyle = FlatStyle.Flat
            Else
                button.BackColor = SystemColors.Control
                button.ForeColor = SystemColors.ControlText
                button.FlatStyle = FlatStyle.Standard
            End If
        ElseIf TypeOf control Is DataGridView Then
            Dim grid = DirectCast(control, DataGridView)
            grid.BackgroundColor = panelColor
            grid.DefaultCellStyle.BackColor = panelColor
            grid.DefaultCellStyle.ForeColor = textColor
            grid.DefaultCellStyle.SelectionBackColor = If(darkMode, Color.FromArgb(0, 90, 158), SystemColors.Highlight)
            grid.DefaultCellStyle.SelectionForeColor = Color.White
            grid.ColumnHeadersDefaultCellStyle.BackColor = If(darkMode, Color.FromArgb(48, 48, 48), SystemColors.Control)
            grid.ColumnHeadersDefaultCellStyle.ForeColor = textColor
            ' Header visual styles override the header cell colors, so they are disabled in dark
            ' mode for the colors set above to take effect.
            grid.EnableHeadersVisualStyles = Not darkMode
            grid.GridColor = If(darkMode, Color.FromArgb(70, 70, 70), SystemColors.ControlDark)
        End If

        ' Recursion reaches nested containers at any depth; controls added later stay unthemed
        ' until ApplyTheme runs again.
        For Each child As Control In control.Controls
            ApplyToControl(child, darkMode)
        Next
    End Sub
End Class
