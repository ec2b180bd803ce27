Imports maxUtilitarios.Componentes.BancoDados
Imports maxUtilitarios.Componentes.Configuracoes

''' <summary>
''' The replication settings: the replica's host, port and database, saved to MXCTRCFI, and the
''' stored switch that turns replication on. OK returns DialogResult.OK; Cancel changes nothing.
''' </summary>
Public Class frmConfigReplica
    Inherits Form

    ''' <summary>
    ''' The boxes start from the shared maxCFG fields at the moment the form is built, so each new
    ''' form shows whatever was last loaded or saved there.
    ''' </summary>
    Friend ReadOnly txHost As New TextBox With {.Text = maxCFG.CFIRENCTR.Trim, .Width = 200}
    Friend ReadOnly txPorta As New TextBox With {.Text = CStr(maxCFG.CFIRPOCTR), .Width = 80}
    Friend ReadOnly txBanco As New TextBox With {.Text = maxCFG.CFIRBDCTR.Trim, .Width = 200}
    Friend ReadOnly ckAtivo As New CheckBox With {.Text = "Replicação ativa", .Checked = maxSTD.mxIntegraReplicacao_Ativo, .AutoSize = True}
    Friend WithEvents btOK As New Button With {.Text = "OK"}

    Public Sub New()
        Dim btCancelar As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel}
        Dim tlCampos As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Padding = New Padding(10)}
        ' With two columns the panel fills row by row, so each label lands in column 0 and its box
        ' in column 1 of rows 0 to 2; the check box and the buttons are then placed by cell in
        ' rows 3 and 4, under the boxes.
        For Each oCampo In {("Servidor", txHost), ("Porta", txPorta), ("Banco de dados", txBanco)}
            tlCampos.Controls.Add(New Label With {.Text = oCampo.Item1, .AutoSize = True, .Anchor = AnchorStyles.Left})
            tlCampos.Controls.Add(oCampo.Item2)
        Next
        tlCampos.Controls.Add(ckAtivo, 1, 3)
        Dim pnBotoes As New FlowLayoutPanel With {.AutoSize = True}
        pnBotoes.Controls.AddRange({btOK, btCancelar})
        tlCampos.Controls.Add(pnBotoes, 1, 4)
        Text = "Replicação de dados - Configuração"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(340, 190)
        AcceptButton = btOK
        CancelButton = btCancelar
        Controls.Add(tlCampos)
    End Sub

    Private Sub btOK_Click(sender As Object, e As EventArgs) Handles btOK.Click
        maxCFG.CFIRENCTR = txHost.Text.Trim
        ' Val reads only the leading number, so "5432x" gives 5432 and text with no digits gives
        ' 0.
        maxCFG.CFIRPOCTR = CInt(Val(txPorta.Text))
        maxCFG.CFIRBDCTR = txBanco.Text.Trim
        ' The UPDATE has no WHERE, so the three values are written into every row of MXCTRCFI; the
        ' values go as parameters, not as part of the SQL text.
        Using oConn As New Npgsql.NpgsqlConnection(New maxConexao().mxSqlConn.ConnectionString),
              cmd As New Npgsql.NpgsqlCommand("UPDATE MXCTRCFI SET CFIRENCTR = @host, CFIRPOCTR = @porta, CFIRBDCTR = @banco", oConn)
            cmd.Parameters.AddWithValue("host", maxCFG.CFIRENCTR)
            cmd.Parameters.AddWithValue("porta", maxCFG.CFIRPOCTR)
            cmd.Parameters.AddWithValue("banco", maxCFG.CFIRBDCTR)
            oConn.Open()
            cmd.ExecuteNonQuery()
        End Using
        ' The switch is stored only after the table update returns; if opening the connection or
        ' the UPDATE throws, the switch and DialogResult stay as they were and the form stays
        ' open.
        maxSTD.mxIntegraReplicacao_Ativo = ckAtivo.Checked
        DialogResult = DialogResult.OK
    End Sub
End Class
