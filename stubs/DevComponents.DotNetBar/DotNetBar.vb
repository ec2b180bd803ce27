' Stand-in for DevComponents.DotNetBar, which the package registry here does not serve: plain
' WinForms controls with only the members that csReplication uses, drawing their text and colours.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D

Public Enum eBorderType
    None
    SingleLine
    Sunken
End Enum

Public Enum eDotNetBarStyle
    StyleManagerControlled
End Enum

''' <summary>A colour of a style; changing it repaints the panel that the style belongs to.</summary>
Public Class StyleColor
    Private ReadOnly oOwner As Control
    Private oColor As Color

    Friend Sub New(oOwnerControl As Control)
        oOwner = oOwnerControl
    End Sub

    Public Property Color As Color
        Get
            Return oColor
        End Get
        Set(value As Color)
            oColor = value
            oOwner?.Invalidate()
        End Set
    End Property
End Class

''' <summary>The colours, border, margin, alignment and font that a panel or its title is drawn with.</summary>
Public Class PanelStyle
    Public ReadOnly Property BackColor1 As StyleColor
    Public ReadOnly Property BackColor2 As StyleColor
    Public ReadOnly Property ForeColor As StyleColor
    Public ReadOnly Property BorderColor As StyleColor
    Public Property Border As eBorderType
    Public Property BorderDashStyle As DashStyle
    Public Property GradientAngle As Integer
    Public Property MarginLeft As Integer
    Public Property Alignment As StringAlignment
    Public Property Font As Font

    Friend Sub New(oOwner As Control)
        BackColor1 = New StyleColor(oOwner) : BackColor2 = New StyleColor(oOwner)
        ForeColor = New StyleColor(oOwner) : BorderColor = New StyleColor(oOwner)
    End Sub

    Friend Sub Desenha(g As Graphics, r As Rectangle, cTexto As String, oFont As Font)
        If r.Width <= 0 OrElse r.Height <= 0 Then Return
        If Not BackColor1.Color.IsEmpty Then
            Using br As New LinearGradientBrush(r, BackColor1.Color, If(BackColor2.Color.IsEmpty, BackColor1.Color, BackColor2.Color), GradientAngle)
                g.FillRectangle(br, r)
            End Using
        End If
        If Border <> eBorderType.None Then
            Using pn As New Pen(If(BorderColor.Color.IsEmpty, SystemColors.ControlDark, BorderColor.Color)) With {.DashStyle = BorderDashStyle}
                g.DrawRectangle(pn, r.X, r.Y, r.Width - 1, r.Height - 1)
            End Using
        End If
        If Not String.IsNullOrEmpty(cTexto) Then
            Using br As New SolidBrush(ForeColor.Color), sf As New StringFormat With {.Alignment = Alignment, .LineAlignment = StringAlignment.Center}
                g.DrawString(cTexto, If(Font, oFont), br, New RectangleF(r.X + MarginLeft, r.Y, r.Width - MarginLeft, r.Height), sf)
            End Using
        End If
    End Sub
End Class

Public Class Office2007Form
    Inherits Form

    Public Property EnableGlass As Boolean
End Class

''' <summary>A panel that paints its Text with its Style.</summary>
Public Class PanelEx
    Inherits Panel

    Public ReadOnly Property Style As New PanelStyle(Me)
    Public Property CanvasColor As Color
    Public Property ColorSchemeStyle As eDotNetBarStyle

    Public Sub New()
        DoubleBuffered = True
        ResizeRedraw = True
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Style.Desenha(e.Graphics, ClientRectangle, Text, Font)
    End Sub
End Class

''' <summary>A panel with a title bar of TitleHeight that paints its Text with TitleStyle.</summary>
Public Class ExpandablePanel
    Inherits PanelEx

    Public ReadOnly Property TitleStyle As New PanelStyle(Me)
    Public Property ExpandButtonVisible As Boolean = True

    Public Property TitleHeight As Integer
        Get
            Return Padding.Top
        End Get
        Set(value As Integer)
            Padding = New Padding(0, value, 0, 0)
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Style.Desenha(e.Graphics, ClientRectangle, Nothing, Font)
        TitleStyle.Desenha(e.Graphics, New Rectangle(0, 0, Width, TitleHeight), Text, Font)
    End Sub
End Class

Namespace Controls
    Public Class DataGridViewX
        Inherits DataGridView
    End Class
End Namespace
