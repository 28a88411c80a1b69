' Stand-in for the DevComponents DotNetBar controls 009's FrmEdit uses (tabs, label, button, text box, progress bar),
' on plain Windows Forms controls. Properties that only style keep their value.

Public Enum eStyleBorderType
    None
    Solid
End Enum

Public Enum eColorSchemePart
    None
    ItemBorder
End Enum

Public Enum eCornerType
    Square
End Enum

Public Enum eButtonColor
    BlueWithBackground
End Enum

Public Enum eDotNetBarStyle
    StyleManagerControlled
End Enum

''' <summary>Border and background settings of a control (styling only).</summary>
Public Class ElementStyle
    Public Property [Class] As String
    Public Property CornerType As eCornerType
    Public Property BorderTop As eStyleBorderType
    Public Property BorderLeft As eStyleBorderType
    Public Property BorderRight As eStyleBorderType
    Public Property BorderBottom As eStyleBorderType
    Public Property BorderTopWidth As Integer
    Public Property BorderLeftWidth As Integer
    Public Property BorderRightWidth As Integer
    Public Property BorderBottomWidth As Integer
    Public Property BorderColorSchemePart As eColorSchemePart
    Public Property BorderLeftColorSchemePart As eColorSchemePart
    Public Property BorderBottomColorSchemePart As eColorSchemePart
End Class

Public Class BaseItem
    Inherits System.ComponentModel.Component
    Public Property Name As String
    Public Overridable Property Text As String
    Public ReadOnly Property SubItems As New List(Of BaseItem)
    Public Property GlobalItem As Boolean
End Class

''' <summary>A tab: its AttachedControl is the page shown when the tab is selected.</summary>
Public Class SuperTabItem
    Inherits BaseItem
    Public Property AttachedControl As Control

    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            MyBase.Text = value
            If AttachedControl IsNot Nothing Then AttachedControl.Text = value
        End Set
    End Property
End Class

Public Class SuperTabControlBox
    Inherits BaseItem
    Public ReadOnly Property MenuBox As New BaseItem
    Public ReadOnly Property CloseBox As New BaseItem
End Class

''' <summary>Tab control: each SuperTabControlPanel added to Controls is one tab page.</summary>
Public Class SuperTabControl
    Inherits TabControl
    Implements System.ComponentModel.ISupportInitialize

    Public ReadOnly Property ControlBox As New SuperTabControlBox
    Public ReadOnly Property Tabs As New List(Of BaseItem)
    Public Property ReorderTabsEnabled As Boolean
    Public Property SelectedTabFont As Font
    Public Property TabFont As Font

    Public Property SelectedTabIndex As Integer
        Get
            Return SelectedIndex
        End Get
        Set(value As Integer)
            SelectedIndex = value
        End Set
    End Property

    Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
    End Sub
End Class

Public Class SuperTabControlPanel
    Inherits TabPage
    Public Property TabItem As SuperTabItem
End Class

Public Class LabelX
    Inherits Label
    Public ReadOnly Property BackgroundStyle As New ElementStyle

    Public Property TextAlignment As StringAlignment
        Get
            Select Case TextAlign
                Case ContentAlignment.MiddleCenter : Return StringAlignment.Center
                Case ContentAlignment.MiddleRight : Return StringAlignment.Far
                Case Else : Return StringAlignment.Near
            End Select
        End Get
        Set(value As StringAlignment)
            ' Setting TextAlignment also sets the vertical alignment to middle, and the getter
            ' reads only the middle row of TextAlign. The real LabelX keeps vertical placement in
            ' a separate TextLineAlignment property.
            TextAlign = If(value = StringAlignment.Center, ContentAlignment.MiddleCenter, If(value = StringAlignment.Far, ContentAlignment.MiddleRight, ContentAlignment.MiddleLeft))
        End Set
    End Property
End Class

Public Class ButtonX
    Inherits Button
    Public Property ColorTable As eButtonColor
    Public Property Style As eDotNetBarStyle
End Class

Namespace Controls

    Public Class TextBoxX
        Inherits TextBox
        Public ReadOnly Property Border As New ElementStyle
    End Class

    Public Class ProgressBarX
        Inherits ProgressBar
        Public ReadOnly Property BackgroundStyle As New ElementStyle
    End Class

End Namespace
