' Registers the component licenses, then defines a custom Office colorful theme and makes it
' current inside one BeginUpdate/EndUpdate pair, so the changes apply together.
Imports SolbeLia.Library
Imports ActiproSoftware.Products
Imports ActiproSoftware.Windows.Themes
Imports ActiproSoftware.Windows.Themes.Generation
Imports System.Windows.Media

Public Class ApplicationTheme

    Friend Shared Sub DefineApplicationTheme()

        Licenses.RegisterLicenses()

        ' EndUpdate sits in the Finally, so the theme manager leaves update mode even if
        ' registration throws.
        ThemeManager.BeginUpdate()
        Try

            Const themeName As String = "Custom"

            Dim themeDefinition As New OfficeColorfulThemeDefinition(themeName)
            ' Alpha 255 makes the color fully opaque. Because Orange is the primary accent family,
            ' this color becomes the accent base.
            themeDefinition.BaseColorOrange = Color.FromArgb(255, 236, 113, 119)
            themeDefinition.PrimaryAccentColorFamilyName = ColorFamilyName.Orange
            themeDefinition.WindowColorFamilyName = ColorFamilyName.Yellow
            ThemeManager.RegisterThemeDefinition(themeDefinition)

            ThemeManager.AreNativeThemesEnabled = True
            ThemeManager.CurrentTheme = themeName

        Finally

            ThemeManager.EndUpdate()

        End Try

    End Sub

End Class
