' Runs the replication window, which starts hidden and is restored from the tray icon. Load builds
' a cell grid, the server socket on LocalIp and the replication service, and sets up a 10-second
' control timer. Shown then starts the socket and, when enabled, the replication. Closing asks for
' confirmation. Once the form is closed, replication stops, the code waits three seconds, and the
' control file is deleted.
Imports maxUtilitarios.Componentes
Imports maxUtilitarios.Componentes.Configuracoes
Imports maxUtilitarios.Extensoes

Public Class frmMain
    Private oTBL As TableLayoutPanel
    Private oSS As csServerSocket
    Private tmCTR As Timer

    Public Replication As csReplicacaoDados
    Public DatabaseName As String = ""
    Public Shared Property mxNotificacao As NotifyIcon
    Public Sub New()

        ' Chamada necessária para o designer.
        InitializeComponent()
        ' Adicione qualquer inicialização após a chamada InitializeComponent().
        Opacity = 0

        lbVersao.Text = String.Format("Versão {0}", mxDadosVersao.Trim)
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Any answer other than Yes sets Cancel, so the form stays open and FormClosed does not
        ' run.
        If MessageBox.Show(String.Format("Se este aplicativo for fechado a{0}replicação dos dados será interrompida.{1}Deseja mesmo fechar este aplicativo?", ControlChars.CrLf, ControlChars.CrLf), "Control Shop", MessageBoxButtons.YesNo) <> Windows.Forms.DialogResult.Yes Then
            e.Cancel = True
        End If
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        mxNotificacao = NotifyIcon1

        ' Window painting is suspended until LockWindowUpdate(0) below, so the grid and titles are
        ' not drawn while they are being built.
        LockWindowUpdate(Me.Handle)
        Me.BackColor = DefColor()

        If maxSTD.CNX_MASTER Then
            pnTitulo.Text &= " - Master"
        ElseIf maxSTD.CNX_ONLINE Then
            pnTitulo.Text &= String.Format(" - Unid {0}", maxCFG.CFINLJCTR)
        End If

        ' LocalIp comes from Main with any '*' removed, and it is "" when the configured host was
        ' not a local address.
        oSS = New csServerSocket(LocalIp.Replace("*", ""), Me)
        FormataPainel()
        ' This must run after FormataPainel, because GetPanel reads the cells of oTBL.
        CriaServicos()

        Me.Controls.Add(oTBL)

        Me.Text = String.Format("csReplication - {0}", Transf_String(maxCFG.CFINOMCTR).Trim)

        NotifyIcon1.Text = $"Replicando de '{ DatabaseName }' para '{ maxCFG.CFIRBDCTR.Trim }'"
        pnTitulo.Text = $"Replicação de dados do Control Shop - { NotifyIcon1.Text }"

        Utilitarios.maxUtility.TimerAlerta("csReplication")
        Me.Opacity = 100
        LockWindowUpdate(0)

        ' The timer fires every 10000 ms, that is, every 10 seconds.
        tmCTR = New Timer() With {.Interval = 10000}
        AddHandler tmCTR.Tick, AddressOf tmCTR_Tick
        tmCTR.Start()
    End Sub

    Private Sub tmCTR_Tick(sender As Object, e As EventArgs)
        ' The timer is stopped while the work runs so that ticks cannot overlap when the update
        ' takes longer than the interval. Finally restarts it even after an error, which is only
        ' logged.
        tmCTR.Stop()
        Try
            csUtilityFuncoes.utiUpdControl()
        Catch ex As Exception
            mxErrorLog(ex)
        Finally
            tmCTR.Start()
        End Try
    End Sub

    Private Sub frmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' DoEvents lets pending messages for the newly shown window run before the socket and
        ' replication start.
        Application.DoEvents()
        oSS.IniciarProcesso()
        ' Replication exists only when USA_REPLICACAO is set, the same flag that CriaServicos
        ' checks, so this guard prevents a call on Nothing.
        If maxSTD.USA_REPLICACAO Then Replication.IniciarProcesso()
    End Sub

    Private Sub frmMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If (Not mxNotificacao Is Nothing) Then
            ' The tray icon's Tag keeps the last window state. Minimizing hides the form, and a
            ' double-click on the icon brings it back.
            mxNotificacao.Tag = Me.WindowState
        End If
        'Se a form está minimizada, esconda-a
        If Me.WindowState = FormWindowState.Minimized Then
            Me.Hide()
        End If
    End Sub

    Private Sub frmMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Replication is stopped first and given three seconds before the timer stops and the
        ' control file named by cControl is deleted.
        If maxSTD.USA_REPLICACAO Then Replication.EncerrarProcesso(Me)
        mxSleep(3000)
        tmCTR.Stop()
        mxFDel(csUtilityFuncoes.cControl)
    End Sub

    Private Sub NotifyIcon1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon1.DoubleClick
        ' Clearing the balloon title and text removes any pending notice before the window is
        ' restored to its normal state.
        NotifyIcon1.BalloonTipTitle = Nothing
        NotifyIcon1.BalloonTipText = Nothing
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Returns the first cell panel with no child controls, or Nothing when every cell is in use.
    ''' Every cell must hold a control, which FormataPainel ensures.
    ''' </summary>
    Private Function GetPanel() As Panel
        For nRow = 0 To oTBL.RowCount - 1
            For nCol = 0 To oTBL.ColumnCount - 1
                If oTBL.GetControlFromPosition(nCol, nRow).HasChildren = False Then Return oTBL.GetControlFromPosition(nCol, nRow)
            Next
        Next
        Return Nothing
    End Function

    Private Function DefColor() As Color
        ' A master connection gets the darker blue, and any other connection gets the brighter
        ' blue. The form and the grid both use this color.
        If maxSTD.CNX_MASTER Then
            Return Color.FromArgb(35, 58, 82)
        Else
            Return Color.FromArgb(2, 78, 162)
        End If
    End Function

    Private Sub CriaServicos()
        ' The service receives the first empty cell from GetPanel, so the grid must already exist.
        If maxSTD.USA_REPLICACAO Then Replication = New csReplicacaoDados(GetPanel)
    End Sub

    Private Sub FormataPainel()
        oTBL = New TableLayoutPanel() With {.Dock = DockStyle.Fill,
                                            .BackColor = DefColor()}
        oTBL.Margin = New Padding(0)
        Select Case 1
            Case Is < 2
                'Painel 1x1
                oTBL.ColumnCount = 1
                oTBL.RowCount = 1
            Case Is <= 2
                'Painel 1x2
                oTBL.ColumnCount = 2
                oTBL.RowCount = 1
            Case Is <= 4
                'Painel 2x2
                oTBL.ColumnCount = 2
                oTBL.RowCount = 2
            Case Is <= 6
                'Painel 2x3
                oTBL.ColumnCount = 3
                oTBL.RowCount = 2
            Case Is <= 9
                'Painel 3x3
                oTBL.ColumnCount = 3
                oTBL.RowCount = 3
            Case Is <= 12
                'Painel 4x3
                oTBL.ColumnCount = 4
                oTBL.RowCount = 3
            Case Is <= 16
                'Painel 4x4
                oTBL.ColumnCount = 4
                oTBL.RowCount = 4
        End Select

        ' Each column and row gets an equal percentage share, so two columns would get 50 each.
        For nColStyle = 0 To oTBL.ColumnCount - 1
            oTBL.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100 / oTBL.ColumnCount))
        Next
        For nRowStyle = 0 To oTBL.RowCount - 1
            oTBL.RowStyles.Add(New RowStyle(SizeType.Percent, 100 / oTBL.RowCount))
        Next

        ' Every cell gets an empty docked panel, which GetPanel relies on when it reads each
        ' position.
        For nCol = 0 To oTBL.ColumnCount - 1
            For nRow = 0 To oTBL.RowCount - 1
                Dim oPn As New Panel() With {.Dock = DockStyle.Fill,
                                                 .Padding = New Padding(0)}
                oTBL.Controls.Add(oPn, nCol, nRow)
            Next
        Next
    End Sub

End Class
