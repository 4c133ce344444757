' Stand-in for the Infragistics WinForms controls (Infragistics.Win, UltraWinEditors, Misc and
' UltraWinToolTip), which no registry here serves. It is built on the plain WinForms controls and
' holds only the types and members that frmMantra uses.

Namespace Infragistics.Win

    Public Enum Alpha
        UseAlphaLevel
        Transparent
    End Enum

    Public Enum UIElementBorderStyle
        None
        Rounded4Thick
    End Enum

    Public Enum ToolTipImage
        [Default]
    End Enum

    Public Enum DefaultableBoolean
        [Default]
    End Enum

    Public Class Appearance
        Public Property BackColor As Color
        Public Property BackColor2 As Color
        Public Property BackColorAlpha As Alpha
        Public Property AlphaLevel As Short
        Public Property ForeColor As Color
        Public Property ForegroundAlpha As Alpha
        Public Property TextHAlignAsString As String = "Left"
        Public Property TextVAlignAsString As String = "Top"
    End Class

End Namespace

Namespace Infragistics.Win.UltraWinEditors

    ''' <summary>
    ''' A slider from 0 to 10 (TrackBar's own range) unless MinValue says otherwise.
    ''' </summary>
    Public Class UltraTrackBar
        Inherits TrackBar

        Public Property Appearance As Appearance
        Public Property BackColorInternal As Color

        Sub New()
            MyBase.New()
            SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        End Sub

        Public Property MinValue As Integer
            Get
                Return Minimum
            End Get
            Set(ByVal value As Integer)
                Minimum = value
            End Set
        End Property

    End Class

End Namespace

Namespace Infragistics.Win.Misc

    ''' <summary>
    ''' A label that shows its text with its Appearance's colours and alignment.
    ''' </summary>
    Public Class UltraLabel
        Inherits Label

        Private mAppearance As Appearance

        Public Property BorderStyleInner As UIElementBorderStyle
        Public Property BorderStyleOuter As UIElementBorderStyle

        Public Property Appearance As Appearance
            Get
                Return mAppearance
            End Get
            Set(ByVal value As Appearance)
                mAppearance = value
                ForeColor = value.ForeColor
                BackColor = value.BackColor
                TextAlign = [Enum].Parse(GetType(ContentAlignment), value.TextVAlignAsString & value.TextHAlignAsString)
            End Set
        End Property

    End Class

End Namespace

Namespace Infragistics.Win.UltraWinToolTip

    Public Class UltraToolTipInfo
        Public ReadOnly ToolTipText As String

        Sub New(ByVal ToolTipText As String, ByVal ToolTipImage As ToolTipImage, ByVal ToolTipTitle As String, ByVal Enabled As DefaultableBoolean)
            Me.ToolTipText = ToolTipText
        End Sub
    End Class

    ''' <summary>
    ''' A WinForms ToolTip: SetUltraToolTip makes the info's text the control's tooltip.
    ''' </summary>
    Public Class UltraToolTipManager
        Inherits ToolTip

        Public Property ContainingControl As ContainerControl

        Sub New(ByVal Container As System.ComponentModel.IContainer)
            MyBase.New(Container)
        End Sub

        Public Sub SetUltraToolTip(ByVal Control As Control, ByVal Info As UltraToolTipInfo)
            SetToolTip(Control, Info.ToolTipText)
        End Sub

    End Class

End Namespace
