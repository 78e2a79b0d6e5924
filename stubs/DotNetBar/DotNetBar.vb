' Stand-in for DevComponents DotNetBar (namespaces DevComponents.DotNetBar and
' DevComponents.DotNetBar.Controls): small working controls on Windows Forms with only the members
' 1ClickFixer uses.
Imports System.ComponentModel

Namespace DevComponents.DotNetBar

    Public Class ButtonX
        Inherits Button
    End Class

    Public Class PanelEx
        Inherits Panel
    End Class

    ''' <summary>
    ''' A panel under a title bar. Collapsed it shows only the title bar; a click on the title
    ''' toggles it.
    ''' </summary>
    Public Class ExpandablePanel
        Inherits Panel

        Private ReadOnly title As New Label With {.Dock = DockStyle.Top, .Height = 24, .TextAlign = ContentAlignment.MiddleLeft, .BackColor = SystemColors.ActiveCaption, .ForeColor = SystemColors.ActiveCaptionText}
        Private expandedHeight As Integer
        Private isExpanded As Boolean = True

        Public Sub New()
            Controls.Add(title)
            AddHandler title.Click, Sub() Expanded = Not Expanded
        End Sub

        ''' <summary>
        ''' Keeps the title docked above the panel's other controls.
        ''' </summary>
        Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            If e.Control IsNot title Then title.SendToBack()
        End Sub

        Public Property TitleText As String
            Get
                Return title.Text
            End Get
            Set(value As String)
                title.Text = value
            End Set
        End Property

        Public Property Expanded As Boolean
            Get
                Return isExpanded
            End Get
            Set(value As Boolean)
                If value = isExpanded Then Return
                isExpanded = value
                If value Then Height = expandedHeight Else expandedHeight = Height
                ' The content is hidden rather than squeezed to no height, which Mono does not redraw.
                For Each content In Controls.Cast(Of Control)().Where(Function(control) control IsNot title)
                    content.Visible = value
                Next
                If Not value Then Height = title.Height
            End Set
        End Property
    End Class

    Public Class ExpandableSplitter
        Inherits Splitter
    End Class

    ''' <summary>
    ''' The look of a tree's rows; only the text colour is used.
    ''' </summary>
    Public Class ElementStyle
        Inherits Component

        Public Property Name As String
        Public Property TextColor As Color = SystemColors.ControlText
    End Class

End Namespace

Namespace DevComponents.DotNetBar.Controls

    ''' <summary>
    ''' Shows one symbol character centred in its bounds.
    ''' </summary>
    Public Class SymbolBox
        Inherits Control

        Public Property Symbol As String = "?"

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            TextRenderer.DrawText(e.Graphics, Symbol, Font, ClientRectangle, ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End Sub
    End Class

End Namespace
