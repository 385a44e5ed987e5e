' Stand-in for Actipro's WPF themes and licence manager, which no registry serves. It keeps the
' theme definitions the Worker registers and draws nothing; its licence manager refuses.

Imports System.Windows.Media

Namespace ActiproSoftware.Products

    Public NotInheritable Class ActiproLicenseManager

        Public Shared Sub RegisterLicense(licensee As String, licenseKey As String)
            Throw New InvalidOperationException("This stand-in registers no licence.")
        End Sub

    End Class

End Namespace

Namespace ActiproSoftware.Windows.Themes

    Public Enum ColorFamilyName
        Orange
        Yellow
    End Enum

    Public NotInheritable Class ThemeManager

        Private Shared ReadOnly _definitions As New HashSet(Of String)
        Private Shared _currentTheme As String

        ''' <summary>
        ''' This stub does nothing here. In Actipro's themes, BeginUpdate and EndUpdate bracket a
        ''' batch of theme changes that is applied once, at EndUpdate.
        ''' </summary>
        Public Shared Sub BeginUpdate()
        End Sub

        Public Shared Sub EndUpdate()
        End Sub

        Public Shared Sub RegisterThemeDefinition(definition As Generation.OfficeColorfulThemeDefinition)
            _definitions.Add(definition.Name)
        End Sub

        Public Shared Property AreNativeThemesEnabled As Boolean

        Public Shared Property CurrentTheme As String
            Get
                Return _currentTheme
            End Get
            Set(value As String)
                If Not _definitions.Contains(value) Then Throw New ArgumentException("No theme definition is registered as " & value & ".")
                _currentTheme = value
            End Set
        End Property

    End Class

End Namespace

Namespace ActiproSoftware.Windows.Themes.Generation

    Public Class OfficeColorfulThemeDefinition

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public Property BaseColorOrange As Color
        Public Property PrimaryAccentColorFamilyName As ColorFamilyName
        Public Property WindowColorFamilyName As ColorFamilyName

    End Class

End Namespace
