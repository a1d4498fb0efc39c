' Stand-in for Microsoft.VisualBasic.PowerPacks (shapes), which is not on this machine.
' A plain stand-in: a container control that draws its oval shapes and hands clicks on a
' shape to that shape's Click and DoubleClick events.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Microsoft.VisualBasic.PowerPacks

    Public Enum FillStyle
        Transparent
        Solid
    End Enum

    Public Enum BackStyle
        Transparent
        Opaque
    End Enum

    Public MustInherit Class Shape
        Private _visible As Boolean = True

        Public Property Name As String = ""
        Public Property Location As Point
        Public Property Size As Size
        Public Property BorderColor As Color = SystemColors.WindowText
        Public Property BorderWidth As Integer = 1
        Public Property FillColor As Color = Color.Transparent
        Public Property FillStyle As FillStyle = FillStyle.Transparent
        Public Property BackStyle As BackStyle = BackStyle.Transparent
        Public Property BackColor As Color = SystemColors.Control
        Friend Parent As ShapeContainer

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(ByVal value As Boolean)
                _visible = value
                If Parent IsNot Nothing Then Parent.Invalidate()
            End Set
        End Property

        Public Event Click As EventHandler
        Public Event DoubleClick As EventHandler

        Friend Sub OnClick(ByVal e As EventArgs)
            RaiseEvent Click(Me, e)
        End Sub

        Friend Sub OnDoubleClick(ByVal e As EventArgs)
            RaiseEvent DoubleClick(Me, e)
        End Sub

        Friend ReadOnly Property Bounds As Rectangle
            Get
                Return New Rectangle(Location, Size)
            End Get
        End Property

        Friend MustOverride Sub Draw(ByVal g As Graphics)
    End Class

    Public Class OvalShape
        Inherits Shape

        Friend Overrides Sub Draw(ByVal g As Graphics)
            Dim r As Rectangle = Bounds
            If BackStyle = BackStyle.Opaque Then g.FillEllipse(New SolidBrush(BackColor), r)
            If FillStyle = FillStyle.Solid Then g.FillEllipse(New SolidBrush(FillColor), r)
            Using pen As New Pen(BorderColor, BorderWidth)
                g.DrawEllipse(pen, r)
            End Using
        End Sub
    End Class

    Public Class ShapeCollection
        Inherits List(Of Shape)
        Private ReadOnly owner As ShapeContainer

        Friend Sub New(ByVal owner As ShapeContainer)
            Me.owner = owner
        End Sub

        ''' <summary>
        ''' Only AddRange sets each shape's Parent and repaints the container; Add, inherited
        ''' unchanged from List, does neither, unlike the PowerPacks collection.
        ''' </summary>
        Public Overloads Sub AddRange(ByVal shapes As Shape())
            For Each s In shapes
                s.Parent = owner
            Next
            MyBase.AddRange(shapes)
            owner.Invalidate()
        End Sub
    End Class

    Public Class ShapeContainer
        Inherits UserControl

        Public ReadOnly Property Shapes As ShapeCollection

        Public Sub New()
            Shapes = New ShapeCollection(Me)
            SetStyle(ControlStyles.SupportsTransparentBackColor, True)
            BackColor = Color.Transparent
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' The first shape in the list is the topmost, so they are drawn last to first.
            For i As Integer = Shapes.Count - 1 To 0 Step -1
                If Shapes(i).Visible Then Shapes(i).Draw(e.Graphics)
            Next
        End Sub

        Private Function ShapeAt(ByVal p As Point) As Shape
            Return Shapes.FirstOrDefault(Function(s) s.Visible AndAlso s.Bounds.Contains(p))
        End Function

        Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            Dim s = ShapeAt(e.Location)
            If s IsNot Nothing Then s.OnClick(e)
        End Sub

        Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseDoubleClick(e)
            Dim s = ShapeAt(e.Location)
            If s IsNot Nothing Then s.OnDoubleClick(e)
        End Sub
    End Class

End Namespace
