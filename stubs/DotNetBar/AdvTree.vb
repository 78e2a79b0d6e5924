' Stand-in for DevComponents AdvTree (namespace DevComponents.AdvTree): a tree of flat rows drawn
' in columns, with a check box, an image and a tooltip per row and controls hosted in cells. Only
' the members 1ClickFixer uses.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace DevComponents.AdvTree

    ''' <summary>
    ''' NodeConnector has an empty body in this stub and draws nothing, unlike DotNetBar, where a
    ''' connector draws the lines between tree nodes.
    ''' </summary>
    Public Class NodeConnector
        Inherits Component
    End Class

    Public Class ColumnWidth
        Public Property Absolute As Integer = 100
    End Class

    Public Class ColumnHeader
        Inherits Component

        Friend Tree As AdvTree
        Public Property Name As String
        Public Property Text As String = ""
        Public ReadOnly Property Width As New ColumnWidth()

        ''' <summary>
        ''' Sets the width to the widest of the header and this column's cells.
        ''' </summary>
        Public Sub AutoSize()
            If Tree Is Nothing Then Return
            Dim index = Tree.Columns.IndexOf(Me)
            Dim widest = TextRenderer.MeasureText(Text, Tree.Font).Width
            For Each node In Tree.Nodes
                If index < node.Cells.Count Then widest = Math.Max(widest, Tree.CellContentWidth(node, index))
            Next
            Width.Absolute = widest + 10
            Tree.LayoutRows()
        End Sub
    End Class

    Public Class CellImages
        Private ReadOnly owner As Cell
        Private cellImage As Image

        Friend Sub New(owner As Cell)
            Me.owner = owner
        End Sub

        Public Property Image As Image
            Get
                Return cellImage
            End Get
            Set(value As Image)
                cellImage = value
                owner.Repaint()
            End Set
        End Property
    End Class

    Public Class Cell
        Private cellText As String = ""
        Private hosted As Control

        Public Sub New(Optional text As String = "")
            cellText = text
            Images = New CellImages(Me)
        End Sub

        Public Property Parent As Node
        Public ReadOnly Property Images As CellImages

        Public Property Text As String
            Get
                Return cellText
            End Get
            Set(value As String)
                cellText = value
                Repaint()
            End Set
        End Property

        ''' <summary>
        ''' A control shown inside the cell's bounds, in place of its text.
        ''' </summary>
        Public Property HostedControl As Control
            Get
                Return hosted
            End Get
            Set(value As Control)
                Dim tree = Parent?.Tree
                If hosted IsNot Nothing AndAlso tree IsNot Nothing Then tree.Controls.Remove(hosted)
                hosted = value
                If tree IsNot Nothing Then
                    If value IsNot Nothing Then tree.Controls.Add(value)
                    tree.LayoutRows()
                End If
            End Set
        End Property

        Friend Sub Repaint()
            Parent?.Tree?.RepaintFromAnyThread()
        End Sub
    End Class

    Public Class CellCollection
        Inherits Collection(Of Cell)

        Private ReadOnly owner As Node

        Friend Sub New(owner As Node)
            Me.owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As Cell)
            item.Parent = owner
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    ''' <summary>
    ''' A Node here has no child nodes and no expand state, so the stub shows only one flat level of
    ''' rows, unlike DotNetBar, where nodes nest and can be expanded and collapsed.
    ''' </summary>
    Public Class Node
        Private isChecked As Boolean

        Public Sub New(Optional text As String = "")
            Cells = New CellCollection(Me)
            Cells.Add(New Cell(text))
        End Sub

        Friend Property Tree As AdvTree
        ''' <summary>
        ''' Cells(0) is the node's own text and image; further cells fill the further columns.
        ''' </summary>
        Public ReadOnly Property Cells As CellCollection
        Public Property Tag As Object
        Public Property Tooltip As String
        Public Property CheckBoxVisible As Boolean

        Public Property Text As String
            Get
                Return Cells(0).Text
            End Get
            Set(value As String)
                Cells(0).Text = value
            End Set
        End Property

        Public Property Image As Image
            Get
                Return Cells(0).Images.Image
            End Get
            Set(value As Image)
                Cells(0).Images.Image = value
            End Set
        End Property

        ''' <summary>
        ''' A change raises the tree's AfterCheck.
        ''' </summary>
        Public Property Checked As Boolean
            Get
                Return isChecked
            End Get
            Set(value As Boolean)
                If value = isChecked Then Return
                isChecked = value
                Cells(0).Repaint()
                Tree?.RaiseAfterCheck(Cells(0))
            End Set
        End Property
    End Class

    Public Class NodeCollection
        Inherits Collection(Of Node)

        Private ReadOnly owner As AdvTree

        Friend Sub New(owner As AdvTree)
            Me.owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As Node)
            item.Tree = owner
            MyBase.InsertItem(index, item)
            For Each cell In item.Cells
                If cell.HostedControl IsNot Nothing Then owner.Controls.Add(cell.HostedControl)
            Next
            owner.LayoutRows()
        End Sub
    End Class

    Public Class ColumnHeaderCollection
        Inherits Collection(Of ColumnHeader)

        Private ReadOnly owner As AdvTree

        Friend Sub New(owner As AdvTree)
            Me.owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As ColumnHeader)
            item.Tree = owner
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    Public Class AdvTreeCellEventArgs
        Inherits EventArgs

        Public Sub New(cell As Cell)
            Me.Cell = cell
        End Sub

        Public ReadOnly Property Cell As Cell
    End Class

    Public Class AdvTree
        Inherits ScrollableControl

        Private Const CheckBoxSize As Integer = 14
        Private ReadOnly tip As New ToolTip()
        Private tipNode As Node

        Public Event AfterCheck(sender As Object, e As AdvTreeCellEventArgs)

        Public Sub New()
            Columns = New ColumnHeaderCollection(Me)
            Nodes = New NodeCollection(Me)
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
            BackColor = SystemColors.Window
            AutoScroll = True
        End Sub

        Public ReadOnly Property Columns As ColumnHeaderCollection
        Public ReadOnly Property Nodes As NodeCollection
        ''' <summary>
        ''' The stub stores NodesConnector but never reads it when painting, so setting it changes
        ''' nothing on screen.
        ''' </summary>
        Public Property NodesConnector As NodeConnector
        ''' <summary>
        ''' Painting reads only TextColor from NodeStyle; the other style settings have no effect in
        ''' this stub.
        ''' </summary>
        Public Property NodeStyle As DevComponents.DotNetBar.ElementStyle

        Private ReadOnly Property RowHeight As Integer
            Get
                Return Math.Max(Font.Height + 8, 24)
            End Get
        End Property

        Friend Sub RaiseAfterCheck(cell As Cell)
            RaiseEvent AfterCheck(Me, New AdvTreeCellEventArgs(cell))
        End Sub

        ''' <summary>
        ''' Cells may be changed from worker threads; the repaint is then posted to the UI thread.
        ''' </summary>
        Friend Sub RepaintFromAnyThread()
            If IsHandleCreated AndAlso InvokeRequired Then
                BeginInvoke(New MethodInvoker(AddressOf Invalidate))
            ElseIf Not InvokeRequired Then
                Invalidate()
            End If
        End Sub

        Friend Function CellContentWidth(node As Node, index As Integer) As Integer
            Dim cell = node.Cells(index)
            Dim width = TextRenderer.MeasureText(cell.Text, Font).Width
            If cell.Images.Image IsNot Nothing Then width += cell.Images.Image.Width + 4
            If index = 0 Then width += CheckBoxSize + 8
            Return width
        End Function

        Private Function ColumnBounds(row As Integer, index As Integer) As Rectangle
            Dim x = AutoScrollPosition.X
            For i = 0 To index - 1
                x += Columns(i).Width.Absolute
            Next
            Dim width = If(index < Columns.Count, Columns(index).Width.Absolute, ClientSize.Width)
            Return New Rectangle(x, AutoScrollPosition.Y + (row + 1) * RowHeight, width, RowHeight)
        End Function

        ''' <summary>
        ''' Places each hosted control in its cell and sizes the scrolled area.
        ''' </summary>
        Friend Sub LayoutRows()
            Dim totalWidth = Columns.Sum(Function(c) c.Width.Absolute)
            AutoScrollMinSize = New Size(totalWidth, (Nodes.Count + 1) * RowHeight)
            For row = 0 To Nodes.Count - 1
                For index = 0 To Nodes(row).Cells.Count - 1
                    Dim hosted = Nodes(row).Cells(index).HostedControl
                    If hosted IsNot Nothing Then
                        Dim bounds = ColumnBounds(row, index)
                        bounds.Inflate(-2, -1)
                        hosted.Bounds = New Rectangle(bounds.X, bounds.Y + Math.Max(0, (bounds.Height - hosted.Height) \ 2), bounds.Width, Math.Min(hosted.Height, bounds.Height))
                    End If
                Next
            Next
            Invalidate()
        End Sub

        Protected Overrides Sub OnLayout(e As LayoutEventArgs)
            MyBase.OnLayout(e)
            LayoutRows()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g = e.Graphics
            Dim textColor = If(NodeStyle IsNot Nothing, NodeStyle.TextColor, ForeColor)
            Dim header = New Rectangle(0, 0, ClientSize.Width, RowHeight)
            g.FillRectangle(SystemBrushes.Control, header)
            For index = 0 To Columns.Count - 1
                Dim bounds = ColumnBounds(-1, index)
                TextRenderer.DrawText(g, Columns(index).Text, Font, bounds, SystemColors.ControlText, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
                g.DrawLine(SystemPens.ControlDark, bounds.Right - 1, bounds.Top + 2, bounds.Right - 1, bounds.Bottom - 2)
            Next
            For row = 0 To Nodes.Count - 1
                Dim node = Nodes(row)
                For index = 0 To Math.Min(node.Cells.Count, Math.Max(Columns.Count, 1)) - 1
                    Dim cell = node.Cells(index)
                    Dim bounds = ColumnBounds(row, index)
                    If bounds.Bottom <= RowHeight Then Continue For
                    Dim x = bounds.X + 4
                    If index = 0 AndAlso node.CheckBoxVisible Then
                        ControlPaint.DrawCheckBox(g, New Rectangle(x, bounds.Y + (bounds.Height - CheckBoxSize) \ 2, CheckBoxSize, CheckBoxSize), If(node.Checked, ButtonState.Checked, ButtonState.Normal) Or If(Enabled, ButtonState.Normal, ButtonState.Inactive))
                        x += CheckBoxSize + 4
                    End If
                    If cell.HostedControl IsNot Nothing Then Continue For
                    Dim image = cell.Images.Image
                    If image IsNot Nothing Then
                        g.DrawImage(image, x, bounds.Y + (bounds.Height - image.Height) \ 2, image.Width, image.Height)
                        x += image.Width + 4
                    End If
                    TextRenderer.DrawText(g, cell.Text, Font, New Rectangle(x, bounds.Y, bounds.Right - x, bounds.Height), If(Enabled, textColor, SystemColors.GrayText), TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
                Next
            Next
        End Sub

        Private Function NodeAt(location As Point) As Node
            Dim row = (location.Y - AutoScrollPosition.Y) \ RowHeight - 1
            Return If(location.Y >= RowHeight AndAlso row >= 0 AndAlso row < Nodes.Count, Nodes(row), Nothing)
        End Function

        ''' <summary>
        ''' A click on a row's check box toggles it.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Dim node = NodeAt(e.Location)
            If node IsNot Nothing AndAlso node.CheckBoxVisible AndAlso e.X - AutoScrollPosition.X < CheckBoxSize + 8 Then node.Checked = Not node.Checked
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Dim node = NodeAt(e.Location)
            If node IsNot tipNode Then
                tipNode = node
                tip.SetToolTip(Me, node?.Tooltip)
            End If
        End Sub
    End Class

End Namespace
