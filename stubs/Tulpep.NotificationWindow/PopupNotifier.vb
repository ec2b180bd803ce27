' Stand-in for Tulpep.NotificationWindow, which the package registry here does not serve: a small
' window at the screen's lower right that shows the title, text and image for Delay ms.
Imports System.Drawing
Imports System.Windows.Forms
Public Class PopupNotifier
    Public Property TitleText As String
    Public Property ContentText As String
    Public Property IsRightToLeft As Boolean
    Public Property ShowCloseButton As Boolean
    Public Property ShowGrip As Boolean
    Public Property Image As Image
    Public Property ImageSize As New Size(32, 32)
    Public Property ImagePadding As Padding
    Public Property BodyColor As Color = SystemColors.Control
    Public Property BorderColor As Color
    Public Property TitleColor As Color = SystemColors.ControlText
    Public Property ContentColor As Color = SystemColors.ControlText
    Public Property ContentHoverColor As Color
    Public Property TitleFont As Font = SystemFonts.DefaultFont
    Public Property ContentFont As Font = SystemFonts.DefaultFont
    Public Property HeaderHeight As Integer
    Public Property Delay As Integer = 3000

    ''' <summary>
    ''' ShowCloseButton, ShowGrip, IsRightToLeft, BorderColor and ContentHoverColor are kept but
    ''' never used here, while the Tulpep popup draws its close button, grip, border and hover
    ''' colour from them.
    ''' </summary>
    Public Sub Popup()
        Dim frm As New Form With {.FormBorderStyle = FormBorderStyle.None, .ShowInTaskbar = False, .TopMost = True,
            .StartPosition = FormStartPosition.Manual, .BackColor = BodyColor, .Size = New Size(420, ImageSize.Height + ImagePadding.Vertical + HeaderHeight)}
        Dim rArea = Screen.PrimaryScreen.WorkingArea
        frm.Location = New Point(rArea.Right - frm.Width, rArea.Bottom - frm.Height)
        Dim nLeft = ImageSize.Width + ImagePadding.Horizontal
        Dim lbTitulo As New Label With {.Text = TitleText, .Font = TitleFont, .ForeColor = TitleColor, .AutoSize = True, .Location = New Point(nLeft, HeaderHeight + ImagePadding.Top)}
        frm.Controls.Add(New PictureBox With {.Image = Image, .SizeMode = PictureBoxSizeMode.Zoom, .Size = ImageSize, .Location = New Point(ImagePadding.Left, HeaderHeight + ImagePadding.Top)})
        frm.Controls.Add(lbTitulo)
        frm.Controls.Add(New Label With {.Text = ContentText, .Font = ContentFont, .ForeColor = ContentColor, .AutoSize = True, .Location = New Point(nLeft, lbTitulo.Bottom)})
        Dim tm As New Timer With {.Interval = Delay}
        AddHandler tm.Tick, Sub()
                                tm.Dispose()
                                frm.Close()
                            End Sub
        frm.Show()
        tm.Start()
    End Sub
End Class
