Imports DevComponents.DotNetBar

''' <summary>
''' The service panel that csReplicacaoDados puts into a cell of frmMain: the titled panel pnService
''' with the config and service buttons, a toolbar, the message log and a status line.
''' </summary>
Public Class csPanelService
    Inherits UserControl

    Public ReadOnly pnService As New ExpandablePanel With {.Dock = DockStyle.Fill}
    Public ReadOnly btConfig As New Button With {.Text = "Configurar", .AutoSize = True}
    Public ReadOnly btService As New Button With {.Text = "Ativar", .AutoSize = True}
    Public ReadOnly TextBox1 As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
    Public ReadOnly ToolStripStatusLabel1 As New ToolStripStatusLabel
    Private ReadOnly tsBarra As New ToolStrip With {.GripStyle = ToolStripGripStyle.Hidden}

    Public Sub New()
        Dim pnBotoes As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft, .BackColor = Color.White}
        Dim ssStatus As New StatusStrip
        ssStatus.Items.Add(ToolStripStatusLabel1)
        pnBotoes.Controls.AddRange({btService, btConfig})
        pnService.Controls.AddRange({TextBox1, tsBarra, pnBotoes, ssStatus})
        DefPadraoComponents(pnService)
        Controls.Add(pnService)
    End Sub

    Public Property mxHeader As String
        Get
            Return pnService.Text
        End Get
        Set(value As String)
            pnService.Text = value
        End Set
    End Property

    Public Property mxToolBarVisible As Boolean
        Get
            Return tsBarra.Visible
        End Get
        Set(value As Boolean)
            tsBarra.Visible = value
        End Set
    End Property

    ''' <summary>Adds a line to the message log; the replication worker calls it from its own thread.</summary>
    Public Sub AddMsg(cMsg As String, oAux As Object)
        If InvokeRequired Then
            BeginInvoke(New Action(Of String, Object)(AddressOf AddMsg), cMsg, oAux)
            Return
        End If
        TextBox1.AppendText($"{Now:HH:mm:ss} {cMsg}{vbCrLf}")
    End Sub
End Class
