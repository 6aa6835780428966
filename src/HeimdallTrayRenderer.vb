' Gives the WinForms tray context menu a flat dark theme: the renderer hands
' ToolStripProfessionalRenderer a custom ProfessionalColorTable and turns off rounded edges. The
' table maps each menu surface onto one of four fixed colors. Every gradient's begin, middle and
' end return the same color, so backgrounds, hover and pressed states draw as solid fills rather
' than gradients.
Imports System.Drawing
Imports System.Windows.Forms

Public NotInheritable Class HeimdallTrayRenderer
    Inherits ToolStripProfessionalRenderer

    Public Sub New()
        MyBase.New(New HeimdallTrayColorTable())
        ' Turned off so the menu corners are drawn square, matching the flat fills.
        RoundedEdges = False
    End Sub

    ''' <summary>
    ''' Only the properties overridden here change; every other color falls back to the
    ''' ProfessionalColorTable defaults.
    ''' </summary>
    Private NotInheritable Class HeimdallTrayColorTable
        Inherits ProfessionalColorTable

        Private Shared ReadOnly Navy As Color = Color.FromArgb(17, 27, 45)
        Private Shared ReadOnly Hover As Color = Color.FromArgb(23, 37, 58)
        Private Shared ReadOnly Border As Color = Color.FromArgb(41, 66, 93)
        Private Shared ReadOnly CyanDark As Color = Color.FromArgb(24, 66, 88)

        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return Navy
            End Get
        End Property

        ''' <summary>
        ''' Begin, middle and end all return the same color, so the image margin blends into the
        ''' menu background without a visible strip.
        ''' </summary>
        Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
            Get
                Return Navy
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
            Get
                Return Navy
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
            Get
                Return Navy
            End Get
        End Property

        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                Return Border
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return Border
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return Hover
            End Get
        End Property

        ''' <summary>
        ''' Selected and pressed gradients share the hover color, so a clicked item looks the same
        ''' as a hovered one.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return Hover
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return Hover
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
            Get
                Return Hover
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
            Get
                Return Hover
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorDark As Color
            Get
                Return Border
            End Get
        End Property

        ''' <summary>
        ''' The light separator line matches the background, so each separator shows as a single
        ''' line in the border color.
        ''' </summary>
        Public Overrides ReadOnly Property SeparatorLight As Color
            Get
                Return Navy
            End Get
        End Property

        ''' <summary>
        ''' Plain, hovered and pressed check backgrounds all use one color, so a checked item's mark
        ''' does not change on hover.
        ''' </summary>
        Public Overrides ReadOnly Property CheckBackground As Color
            Get
                Return CyanDark
            End Get
        End Property

        Public Overrides ReadOnly Property CheckSelectedBackground As Color
            Get
                Return CyanDark
            End Get
        End Property

        Public Overrides ReadOnly Property CheckPressedBackground As Color
            Get
                Return CyanDark
            End Get
        End Property
    End Class
End Class
