' Copies changes recorded in the local MXRPLCFI table to a remote replica database, and shows
' progress on a panel placed in the owner control. The execute timer starts Execute on bwExecute.
' Execute reads up to nQtdProc pending changes, turns each one into SQL and passes the batch to
' rpl_Execute, which runs it in one transaction and marks the rows processed. When the worker
' completes, the timer is restarted, so each cycle begins after the previous one ends. A separate
' monitor timer runs AtualizaAPI on its own worker to report queue figures. nQtdProc is shared
' state: it drops to 1 after a failed batch and returns to 100 after a successful one.
Imports maxUtilitarios
Imports maxUtilitarios.Componentes.BancoDados
Imports maxUtilitarios.Componentes.BancoDados.maxConexaoParametros
Imports maxUtilitarios.Componentes.Configuracoes
Imports maxUtilitarios.Componentes.Utilitarios.maxUtility
Imports maxUtilitarios.Extensoes

Public Class csReplicacaoDados
    ''' <summary>
    ''' Reads the stored flag directly. Tick checks the same flag on every cycle, so changing it
    ''' starts or stops replication on the next tick.
    ''' </summary>
    Public ReadOnly Property mxEnabled As Boolean
        Get
            Return maxSTD.mxIntegraReplicacao_Ativo
        End Get
    End Property

    ''' <summary>
    ''' Notification text that Tick and EncerrarProcesso send when the active state changes.
    ''' </summary>
    Private cMsgAlerta As String = "Processo 'replicação de dados'"

    ''' <summary>
    ''' Operation codes stored in CFIOPERPL.
    ''' </summary>
    Private Structure OPERPL
        Public Const Insert As String = "I"
        Public Const Update As String = "U"
        Public Const Delete As String = "D"
        Public Const Truncate As String = "T"
    End Structure
    ''' <summary>
    ''' Status codes for CFISTARPL. Execute rereads every change whose status is not Processado, so
    ''' rows that are not marked are retried on later cycles.
    ''' </summary>
    Private Structure STARPL
        Public Const Processado As String = "P"
        Public Const Falha As String = "F"
    End Structure

    ''' <summary>
    ''' nQtdEnviar is the normal batch size and the value nQtdProc is reset to. nIntEnviar is the
    ''' monitor timer interval in milliseconds.
    ''' </summary>
    Private Const nQtdEnviar As Integer = 100
    Private Const nIntEnviar As Integer = 1000
    ''' <summary>
    ''' Current batch size and query LIMIT. rpl_Execute sets it to 1 after a failed flush, so the
    ''' next cycle handles one change at a time, and sets it back to nQtdEnviar after a successful
    ''' flush.
    ''' </summary>
    Private nQtdProc As Integer = nQtdEnviar

    Private cHeader As String = "Replicação de dados"

    ''' <summary>
    ''' Execute creates both connections again on each cycle and disposes them in Finalizar. They
    ''' are fields so that EncerrarProcesso can close them if they are still open.
    ''' </summary>
    Private oConnLocal As maxConexao
    Private oConnRepli As maxConexao

    Private oRP As csPanelService

    ''' <summary>
    ''' Windows Forms timers raise Tick on the UI thread, which is why Tick can update the panel
    ''' directly.
    ''' </summary>
    Private tmrMonitor As Windows.Forms.Timer
    Private tmrExecute As Windows.Forms.Timer

    ''' <summary>
    ''' bwExecute is created once and reused. bwAux and bwMonitor are replaced by a new worker each
    ''' time they run.
    ''' </summary>
    Private bwExecute As System.ComponentModel.BackgroundWorker
    Private bwAux As System.ComponentModel.BackgroundWorker
    Private bwMonitor As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Ensures the connection header is written to the event log once per instance.
    ''' </summary>
    Private lIniciado As Boolean
    Private nIntervalo As Integer
    ''' <summary>
    ''' The active flag as seen on the previous tick. Comparing it with the current flag sends one
    ''' notification per change of state, in either direction.
    ''' </summary>
    Private lProcessoAtivo As Boolean

    'Variaveis de estado das conexões
    Private lConn_SCHEMA_Ok As Boolean = False
    ''' <summary>
    ''' These flags are set after the first successful schema and table check in Execute, so later
    ''' cycles skip those lookups. Nothing in this class clears them.
    ''' </summary>
    Private lConn_TMXCFG_Ok As Boolean = False
    ''' <summary>
    ''' Stays Nothing until CFIVALCFG is read from the replica's CFG table. Once it has a value, the
    ''' lookup is skipped and Execute goes on to replicate.
    ''' </summary>
    Private cConn_REPLIC_Ok As String = Nothing
    '---

    Private Sub bwExecute_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' e.Argument is the panel passed to RunWorkerAsync in Tick, and Execute logs to it as
        ' pnLog.
        Execute(e.Argument)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after Execute returns. Restarting the timer only here means the next
    ''' cycle cannot begin while Execute is still running.
    ''' </summary>
    Private Sub bwExecute_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        oRP.ToolStripStatusLabel1.Text = ""
        tmrExecute.Start()
    End Sub

    Private Sub Tick(ByVal source As Object, ByVal e As EventArgs)
        ' Stopping first prevents the 1 ms timer from raising more ticks while this cycle is being
        ' prepared.
        tmrExecute.Stop()

        If maxSTD.mxIntegraReplicacao_Ativo Then
            oRP.btService.Text = "Parar"
            oRP.mxHeader = cHeader + " - Ativo"
            oRP.pnService.TitleStyle.ForeColor.Color = Color.Black

            ' BackgroundWorker.RunWorkerAsync throws if the worker is busy, so this waits while
            ' pumping UI messages.
            While bwExecute.IsBusy
                Windows.Forms.Application.DoEvents()
                mxSleep(1, False)
            End While

            bwExecute.RunWorkerAsync(oRP)

            ' Sends a notification only on the first active tick after an inactive one.
            If Not lProcessoAtivo Then EnviarNotificacao(cMsgAlerta, oRP.mxHeader)
        Else
            ' Passing Me skips the closing message, and False leaves the stored flag alone. Both
            ' timers keep running so the panel notices when replication is switched back on; a
            ' report still running restarts the monitor itself when it completes.
            EncerrarProcesso(Me, False)
            tmrExecute.Start()
            If bwMonitor Is Nothing OrElse Not bwMonitor.IsBusy Then tmrMonitor.Start()
        End If

        ' Recorded after EncerrarProcesso has run, so that call still sees the previous state when
        ' deciding whether to notify.
        lProcessoAtivo = maxSTD.mxIntegraReplicacao_Ativo
    End Sub

    ''' <summary>
    ''' Builds the status panel, fills the owner control with it, and wires the timers and workers.
    ''' Nothing runs until IniciarProcesso starts the timers.
    ''' </summary>
    Public Sub New(ByVal Owner As Windows.Forms.Control)
        Owner.Margin = New System.Windows.Forms.Padding(10, 10, 0, 0)

        oRP = New csPanelService
        tmrExecute = New Windows.Forms.Timer
        tmrMonitor = New Windows.Forms.Timer
        bwExecute = New System.ComponentModel.BackgroundWorker

        With oRP
            .Dock = Windows.Forms.DockStyle.Fill
            .mxHeader = cHeader + " - Parado"
            .mxToolBarVisible = False
            .btConfig.Visible = True ' Mostra o botão config
            .btService.Visible = False

            .pnService.TitleStyle.ForeColor.Color = Color.DarkRed
            .btService.Text = If(maxSTD.mxIntegraReplicacao_Ativo, "Parar", "Ativar")
        End With

        TimerAlerta("Replicacao")

        ' Each monitor tick stops the timer and runs AtualizaAPI on a fresh worker. The timer
        ' restarts only when that worker completes, so the next report waits for the previous one
        ' to finish.
        AddHandler tmrMonitor.Tick, Sub()
                                        tmrMonitor.Stop()

                                        bwMonitor = New System.ComponentModel.BackgroundWorker
                                        AddHandler bwMonitor.DoWork, Sub() AtualizaAPI()
                                        AddHandler bwMonitor.RunWorkerCompleted,
                                            Sub()
                                                tmrMonitor.Start()
                                            End Sub

                                        bwMonitor.RunWorkerAsync()
                                    End Sub
        AddHandler tmrExecute.Tick, AddressOf Tick
        AddHandler oRP.btConfig.Click, AddressOf Config

        AddHandler bwExecute.DoWork, AddressOf bwExecute_DoWork
        AddHandler bwExecute.RunWorkerCompleted, AddressOf bwExecute_RunWorkerCompleted

        Owner.Controls.Add(oRP)

    End Sub

    ''' <summary>
    ''' DefineConnectionReplica must run before the first tick, because Execute opens the
    ''' RemoteRepli connection from the values it sets.
    ''' </summary>
    Public Sub IniciarProcesso()
        If maxSTD.mxIntegraReplicacao_Ativo Then
            oRP.mxHeader = $"{cHeader} - Ativo"
            oRP.pnService.TitleStyle.ForeColor.Color = Color.Black

        Else
            oRP.mxHeader = $"{cHeader} - Parado"
            oRP.pnService.TitleStyle.ForeColor.Color = Color.DarkRed
        End If

        DefineConnectionReplica()

        oRP.TextBox1.Text = ""
        ' A 1 ms interval means cycles follow one another almost at once, since the timer is
        ' restarted only when each cycle ends.
        tmrExecute.Interval = 1
        tmrExecute.Start()

        ' The monitor reports about once a second plus the time AtualizaAPI takes.
        tmrMonitor.Interval = nIntEnviar
        tmrMonitor.Start()

    End Sub


    ''' <summary>
    ''' The closing message appears only when the main form calls this while replication is on, and
    ''' DoEvents lets the label repaint before the connections close. lGrava True also clears the
    ''' stored flag, so Tick will not restart replication.
    ''' </summary>
    Public Sub EncerrarProcesso(sender As Object, Optional lGrava As Boolean = False)
        If sender Is My.Forms.m_frmMain AndAlso maxSTD.mxIntegraReplicacao_Ativo Then
            oRP.ToolStripStatusLabel1.Text = "Encerrando processo ..."
            Windows.Forms.Application.DoEvents()
        End If

        If lGrava Then
            maxSTD.mxIntegraReplicacao_Ativo = False
        End If

        oRP.btService.Text = "Ativar"
        oRP.mxHeader = $"{cHeader} - Parado"
        oRP.pnService.TitleStyle.ForeColor.Color = Color.DarkRed

        If oConnLocal IsNot Nothing AndAlso oConnLocal.mxIsConnected Then
            oConnLocal.mxClose()
        End If

        If oConnRepli IsNot Nothing AndAlso oConnRepli.mxIsConnected Then
            oConnRepli.mxClose()
        End If

        ' Notifies only if the last tick saw replication as active.
        If lProcessoAtivo Then EnviarNotificacao(cMsgAlerta, oRP.mxHeader)

    End Sub

    Private Sub Execute(pnLog As csPanelService)

        Dim cModCod As String = ""
        Dim cKey As String = ""
        Dim cFields As String = ""
        ' Caches the field list for each table during one call. The dictionary is local, so it is
        ' rebuilt on each cycle.
        Dim dicModFields As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)

        oConnLocal = New maxConexao(eConnection.Local, "Replicacao_local", Nothing, True)
        oConnRepli = New maxConexao(eConnection.RemoteRepli, "Replicacao_repli", Nothing, True)

        ' Errors on both connections are sent to the log instead of interrupting the loop.
        oConnRepli.mxSendError = maxConexao.eSendError.Log
        oConnLocal.mxSendError = maxConexao.eSendError.Log

        ' Removes the password constant from both connection strings before they are written to
        ' the event log.
        Dim cMsgHead = String.Format("csReplicação - {0} {1}{2}{3}", Now.ToShortDateString(), Now.ToLongTimeString(), vbCrLf, vbCrLf) +
                String.Format("               Banco origem: {0}{1}{2}", oConnLocal.mxSqlConn.ConnectionString.Replace(maxSTD.CS_SENHA, ""), vbCrLf, vbCrLf) +
                String.Format("               Banco destino: {0}", oConnRepli.mxSqlConn.ConnectionString.Replace(maxSTD.CS_SENHA, ""))

        If Not lIniciado Then
            SetWinLog("csReplicaService", cMsgHead, EventLogEntryType.Information)
            lIniciado = True
        End If

        ' Dad reads the change queue, DadMod reads the current source row for each change, and
        ' DadRep, bound to the replica, builds the statements sent to it.
        Dim Dad = New maxDataSet(oConnLocal, eConnection.Local, Nothing, 0, False)
        Dim DadMod = New maxDataSet(oConnLocal, eConnection.Local, Nothing, 0, False)
        Dim DadRep = New maxDataSet(oConnRepli, eConnection.Local, Nothing, 0, True)

        Try
            oConnLocal.mxOpen()
            oConnRepli.mxOpen()

            oConnRepli.mxTransMode = False

            ' Sets the same date style on both sides so that date text copied between them is read
            ' in day-month-year order.
            oConnLocal.ExecuteSQL("SET datestyle TO ISO, DMY;", "", 0)
            oConnRepli.ExecuteSQL("SET datestyle TO ISO, DMY;", "", 0)

            ' Any failure in opening the connections or in these checks jumps to Finalizar, which
            ' closes both connections before the next cycle.
            If Not lConn_SCHEMA_Ok AndAlso Not maxNet.dbSchemaExists("public", eConnection.Local, oConnRepli) Then
                oRP.AddMsg("Schema não encontrado.", Nothing)
                GoTo Finalizar
            End If
            lConn_SCHEMA_Ok = True
            If Not lConn_TMXCFG_Ok AndAlso Not maxNet.dbTableExists("MXCFGCFI", Nothing, eConnection.Local, oConnRepli) Then
                oRP.AddMsg("Uma tabela necessária para o sistema não foi encontrada.", Nothing)
                GoTo Finalizar
            End If
            lConn_TMXCFG_Ok = True

        Catch ex As Exception
            oRP.AddMsg("Banco de dados remoto não encontrado.", Nothing)
            GoTo Finalizar
        End Try

        If cConn_REPLIC_Ok Is Nothing Then
            Try
                cConn_REPLIC_Ok = CStr(oConnRepli.mxGetField("CFG", "CFIVALCFG", "CFICMPCFG = 'CFIURPCFG'", Nothing, Nothing))

            Catch ex As Exception
                oRP.AddMsg(ex.Message, Nothing)
                GoTo Finalizar
            End Try
        End If

        If cConn_REPLIC_Ok IsNot Nothing Then
            oConnRepli.mxClose()
            ' Swaps the user id that DefineConnectionReplica wrote for another one and appends the
            ' password, so the replica is written to under that account. The reopen is needed
            ' because the connection string changes.
            oConnRepli.mxSqlConn.ConnectionString = oConnRepli.mxSqlConn.ConnectionString.Replace(" Id=postgres;", " Id=maxrpl;") + "Password=" + maxSTD.CS_SENHA
            oConnRepli.mxOpen()
            ' Reads at most nQtdProc pending changes in SR_RECNO order and skips MXTRSCFI. After a
            ' failure nQtdProc is 1, so the next cycle retries only the oldest pending change.
            Dad.mxOpenQuery("RPL", $"SELECT * FROM MXRPLCFI WHERE CFITABRPL <> 'MXTRSCFI' AND  CFISTARPL <> '{STARPL.Processado}' ORDER BY SR_RECNO LIMIT {nQtdProc}")

            Dim cSqlIns As String = ""
            If ContemDados(Dad.mxRetTable) Then
                oRP.ToolStripStatusLabel1.Text = "Processando dados ...."
                Dim lErrInsert As Boolean = False
                Dim cRecAll As String = "" 'Registros que serão atualizados
                Dim cSqlAll As New Text.StringBuilder 'Sql para atualizar a central
                Dim lstCFIRecnoImage As Generic.List(Of String) = New Generic.List(Of String) 'Lista dos registros das imagens para atualizar CFIBINIMA
                ' CFIESPLIS is kept out of Repl_Field and added separately by AppendListStatus.
                Dim lstExcluirFields As Generic.List(Of String) = New Generic.List(Of String) From {"CFIESPLIS"}
                Dim cSqlExecute As String = ""
                Dim nQtdRegistros As Long = 0
                Dim cSqlMod As String = ""
                ' Must run after cSqlMod is assigned from mxUnlock, because that assignment
                ' would drop the appended statement. CFIESPLIS is left out of Repl_Field and sent
                ' here after ChrDosToWin, with single quotes removed.
                Dim AppendListStatus As Action = Sub()
                                                     Dim cVal = ChrDosToWin(DadMod.mxFieldValue("CFIESPLIS").ToString).Replace("'", "")
                                                     cSqlMod += $";UPDATE MXLISCFI SET CFIESPLIS = '{cVal}' WHERE {cKey};"
                                                 End Sub

                Try
                    Dim cSqlAux As String = ""
                    ' The loop stops at the first failed flush. Changes not yet sent stay pending
                    ' and are read again on a later cycle.
                    While Not Dad.mxEof AndAlso Not lErrInsert
                        cSqlMod = ""
                        cModCod = CStr(Dad.mxFieldValue("CFITABRPL"))
                        If dicModFields.ContainsKey(cModCod) Then
                            cFields = dicModFields(cModCod)
                        Else
                            cFields = maxDIC.dicRetFields(cModCod, Nothing, Nothing, "")
                            dicModFields.Add(cModCod, cFields)
                        End If
                        ' CFIKEYRPL holds the source row's SR_RECNO. This key condition is reused
                        ' for the SELECT below and for the UPDATE and DELETE statements.
                        cKey = $"SR_RECNO = {Dad.mxFieldValue("CFIKEYRPL")}"
                        cSqlIns = "SELECT " + cFields + " FROM <MOD> WHERE <KEY>".Replace("<MOD>", cModCod).Replace("<KEY>", cKey)
                        ' The alias is characters 3 to 5 of the table name, for example MXLISCFI
                        ' gives LIS.
                        DadMod.mxOpenQuery(cModCod.Substring(2, 3), cSqlIns)

                        Select Case Dad.mxFieldValue("CFIOPERPL")
                            Case OPERPL.Insert, OPERPL.Update
                                'aqui eu tenho que verificar se está full
                                If Not ContemDados(DadMod.mxRetTable) Then Exit Select
                                ' LIMIT 0 loads only the replica table's structure, giving DadRep
                                ' an empty table to fill.
                                DadRep.mxOpenQuery(cModCod.Substring(2, 3), "SELECT * FROM <MOD> LIMIT 0".Replace("<MOD>", cModCod))
                                If cModCod = "MXLISCFI" Then
                                    DadRep.mxGrava_ESTLIS = True
                                End If
                                If Dad.mxFieldValue("CFIOPERPL") = OPERPL.Insert Then
                                    ' Copies the source row into DadRep and gives it the source
                                    ' SR_RECNO before mxUnlock produces the statement text that
                                    ' becomes cSqlMod.
                                    DadRep.Repl_Field(DadMod.mxRetRow, True, False, lstExcluirFields, True)
                                    DadRep.setRecnoReplicacao(CLng(DadMod.mxRetRow("SR_RECNO")))
                                    cSqlMod = DadRep.mxUnlock("")
                                    If cModCod = "MXLISCFI" Then
                                        AppendListStatus.Invoke()
                                    End If
                                    ' This change's statement and recno are appended only after
                                    ' the call, so a flush here sends the changes before it.
                                    If Not rpl_Execute(pnLog, cRecAll, cSqlAll, nQtdRegistros, nQtdProc, False) Then
                                        lErrInsert = True
                                        Exit While
                                    End If
                                ElseIf Dad.mxFieldValue("CFIOPERPL") = OPERPL.Update Then
                                    ' Adds a blank row to fill from the source. mxUnlock's
                                    ' statement is then cut before its first WHERE and aimed at
                                    ' the source SR_RECNO through cKey.
                                    DadRep.setRow(DadRep.mxRetTable.NewRow)
                                    DadRep.mxRetTable.Rows.Add(DadRep.mxRetRow)
                                    DadRep.Repl_Field(DadMod.mxRetRow, False, False, lstExcluirFields, True)

                                    cSqlMod = DadRep.mxUnlock("")
                                    cSqlMod = cSqlMod.Substring(0, cSqlMod.IndexOf("WHERE")) + $" WHERE {cKey}"
                                    If cModCod = "MXLISCFI" Then
                                        AppendListStatus.Invoke()
                                    End If
                                    If Not rpl_Execute(pnLog, cRecAll, cSqlAll, nQtdRegistros, nQtdProc, False) Then
                                        lErrInsert = True
                                        Exit While
                                    End If
                                End If

                            Case OPERPL.Delete
                                cSqlMod = "DELETE FROM <MOD> WHERE <KEY>".Replace("<MOD>", cModCod).Replace("<KEY>", cKey)
                                If Not rpl_Execute(pnLog, cRecAll, cSqlAll, nQtdRegistros, nQtdProc, False) Then
                                    lErrInsert = True
                                    Exit While
                                End If
                            Case OPERPL.Truncate
                                ' Unlike the other cases, no flush is attempted here. The
                                ' statement simply joins the batch below.
                                cSqlMod = $"TRUNCATE {cModCod}"
                            ' cSqlMod stays empty, so only a bare ";" is added and the change is
                            ' still marked processed.
                            Case Else
                                SetWinLog("csReplicaService", $"csReplicação - REGISTRO NÃO ENCONTRADO [{cModCod} / {cKey}]", EventLogEntryType.Information)
                        End Select

                        'Captura os recnos que deverão ser atualizados as imagens
                        If cModCod = "MXIMACFI" AndAlso Not {OPERPL.Delete, OPERPL.Truncate}.Contains(CStr(Dad.mxFieldValue("CFIOPERPL"))) AndAlso Not lErrInsert Then
                            ' Stores the change-queue SR_RECNO, not the image row's. The image
                            ' query later maps it back to MXIMACFI through CFIKEYRPL.
                            lstCFIRecnoImage.Add(Dad.mxFieldValue("SR_RECNO").ToString)
                        End If
                        ' Builds the comma list that rpl_Execute uses to mark these changes as
                        ' processed.
                        cRecAll = strJoin(cRecAll, Dad.mxFieldValue("SR_RECNO").ToString, ",", True, False, False)
                        'Tratamento de exceção
                        If Not (cModCod = "MXRFSCFI" AndAlso cSqlMod = cSqlAux) Then
                            ' An MXRFSCFI statement identical to the last MXRFSCFI statement is
                            ' not added again, but its recno is still marked. For example, two
                            ' identical updates in a row send one statement and mark two changes.
                            cSqlAll.Append($"{cSqlMod};")
                        End If

                        If cModCod = "MXRFSCFI" Then
                            cSqlAux = cSqlMod
                        End If

                        ' Counts every change read, including skipped and empty ones. rpl_Execute
                        ' compares this count with the batch size.
                        nQtdRegistros += 1
                        Dad.mxSkip(1)
                    End While

                    If Not lErrInsert Then
                        ' Sends what remains in the batch. On failure rpl_Execute has already
                        ' notified and set nQtdProc to 1, so its return value is not needed here.
                        rpl_Execute(pnLog, cRecAll, cSqlAll, nQtdRegistros, nQtdProc, True)
                        'Verifica se existe imagem para ser incluída
                        If lstCFIRecnoImage.Count > 0 Then
                            ' Image data is sent after the main batch as text, one UPDATE per
                            ' image. Only changes whose operation is Insert are included, even
                            ' though Update changes were also collected.
                            cSqlExecute = $"SELECT CFIBINIMA::TEXT, SR_RECNO FROM MXIMACFI WHERE SR_RECNO IN (SELECT DISTINCT CFIKEYRPL::INTEGER FROM MXRPLCFI WHERE CFIOPERPL IN ('{OPERPL.Insert}') AND SR_RECNO IN ({String.Join(",", lstCFIRecnoImage)}))"
                            Dim dtExec As DataTable = oConnLocal.ExecuteSQL_DT(cSqlExecute)
                            If ContemDados(dtExec) Then
                                cSqlAll.Clear()
                                For Each dr In dtExec.Rows
                                    cSqlAll.Append($"UPDATE MXIMACFI SET CFIBINIMA = '{dr("CFIBINIMA")}' WHERE SR_RECNO = {dr("SR_RECNO")};")
                                Next
                                ' Runs in its own transaction on the replica and reuses cSqlAll,
                                ' whose previous content was already sent.
                                oConnRepli.ExecuteSQL($"BEGIN TRANSACTION;{cSqlAll}COMMIT", "", 0)
                            End If
                        End If
                    End If

                Catch ex As Exception
                    ' A System.Data error with number 5 goes to CriaCampo, which tries to add the
                    ' column named in the message on the replica. The error is logged only when no
                    ' column and table name can be found in the message.
                    If Err.Source = "System.Data" AndAlso Err.Number = 5 Then
                        If Not CriaCampo(Err.Description) Then
                            SetWinLog("csReplicaService", $"csReplicação - Erro nº {Err.Number}{vbCrLf}{vbCrLf}{ex.ToString}", EventLogEntryType.Error)
                        End If
                    Else
                        SetWinLog("csReplicaService", $"csReplicação - Erro nº {Err.Number}{vbCrLf}{vbCrLf}{ex.ToString}", EventLogEntryType.Error)
                    End If
                    lErrInsert = True
                    ' Batch size 1 makes the next cycle retry the oldest pending change alone.
                    nQtdProc = 1
                End Try
            End If
        End If

' Each connection is closed in its own Try, so a failure on the local one does not leave the
' replica connection open. Both fields are set to Nothing.
Finalizar:
        For i = 1 To 2
            Try
                If i = 1 Then
                    oConnLocal.mxClose()
                    oConnLocal.Dispose()
                    oConnLocal = Nothing
                Else
                    oConnRepli.mxClose()
                    oConnRepli.Dispose()
                    oConnRepli = Nothing
                End If
            Catch
            End Try
        Next
    End Sub

    '01/12/2020 - Pra que a função obrigaba setar uma variável externa? Agora ela joga pra dentro do objeto
    '02/12/2020 - Quando vai pra central tem que limpar a string e jogar tudo pra uma linha só. Isso porque no replicador
    'não aceita passar multiplas linhas com quebras de comando, ela interpreta cada linha como um comando sql. Jogando
    'tudo numa linha só, tem-se transação completa.
    Private Function rpl_Execute(ByRef pnLog As csPanelService, ByRef cRecAll As String, cSqlAll As Text.StringBuilder, nQtdRegistros As Long, nQtdProc As Integer, Optional lForceExecute As Boolean = False)
        ' cRecAll is ByRef and cSqlAll is a shared StringBuilder, so clearing them here also
        ' clears the caller's batch. nQtdRegistros is a copy and is not reset. The parameter
        ' nQtdProc hides the field, which is why the field is set through Me.
        Dim lOk As Boolean = True
        ' Flushes when nQtdRegistros is a whole multiple of nQtdProc. With nQtdProc 100 that is at
        ' nQtdRegistros 100 or 200, and with nQtdProc 1 it is at every nQtdRegistros above 0.
        ' lForceExecute sends whatever remains. Nothing runs while cSqlAll is empty.
        If (lForceExecute OrElse (nQtdRegistros > 0 AndAlso nQtdRegistros / nQtdProc = Math.Round(nQtdRegistros / nQtdProc, 0))) AndAlso cSqlAll.Length > 0 Then
            Dim cErrMsg As String = ""
            Try
                ' The whole batch goes out as one command string wrapped in BEGIN TRANSACTION and
                ' COMMIT, so it is applied all at once or not at all.
                lOk = oConnRepli.ExecuteSQL("BEGIN TRANSACTION;" & cSqlAll.ToString & "COMMIT", cErrMsg, 0)


                'Tratamento para erro de chave duplicada - 21/10/2021
                If Not lOk AndAlso oConnRepli.mxErroMsg.Contains("duplicar valor da chave viola") AndAlso oConnRepli.mxErroMsg.Contains("cfi_sr_recno_key") Then
                    ' On a duplicate key error on cfi_sr_recno_key, the connection is reopened and
                    ' the batch is replayed one statement at a time. INSERTs are turned into
                    ' UPDATEs of the row that already has that SR_RECNO.
                    oConnRepli.mxClose()
                    oConnRepli.mxOpen()
                    ' Splits on semicolons followed by an even number of quotes, so semicolons
                    ' inside quoted text stay in their statement. For example, "UPDATE T SET
                    ' A='x;y';DELETE FROM T" gives two statements.
                    Dim lstSql = Text.RegularExpressions.Regex.Split(cSqlAll.ToString, ";(?=(?:[^']*'[^']*')*[^']*$)")
                    For Each cCmdSql In lstSql
                        If cCmdSql.StartsWith("INSERT") Then
                            ' rplInsertToUpdate returns an empty string when no SR_RECNO column is
                            ' found, and the empty-statement check then skips it.
                            cCmdSql = rplInsertToUpdate(cCmdSql)
                        End If
                        If Not maxValid.Empty(cCmdSql) Then
                            lOk = oConnRepli.ExecuteSQL(cCmdSql, cErrMsg, 0)
                            If Not lOk Then Exit For
                        End If

                    Next

                End If


            Catch ex As Exception
                ' Any exception counts as a failed batch, so the rows stay pending and nQtdProc
                ' drops to 1 in Finally.
                lOk = False

            Finally
                ' With a single-change batch, a duplicate-key error in cErrMsg counts as success,
                ' so that change is marked processed and the queue moves on instead of retrying it
                ' every cycle.
                If nQtdProc = 1 AndAlso Not lOk AndAlso cErrMsg.ToLower.Contains("duplicar valor da chave viola") Then
                    lOk = True
                    oConnRepli.mxErro = False
                End If
                If lOk AndAlso Not oConnRepli.mxErro Then
                    ' Marks every change in cRecAll as Processado with the current time, then
                    ' clears the shared batch so the caller starts a new one.
                    oConnLocal.ExecuteSQL($"UPDATE MXRPLCFI SET CFISTARPL = '{STARPL.Processado}', CFIDTPRPL = TO_CHAR(NOW(),'DD/MM/YYYY HH24:MI:SS') WHERE SR_RECNO IN ({cRecAll})", "", 0)
                    cRecAll = ""
                    cSqlAll.Clear()
                    pnLog.AddMsg($"{nQtdRegistros} Registros atualizados.", Nothing)
                    Me.nQtdProc = nQtdEnviar

                Else
                    ' The panel message appears only for single-change retries, but a notification
                    ' is sent on every failure. Batch size 1 then isolates the failing change on
                    ' the next cycle.
                    If nQtdProc = 1 Then
                        pnLog.AddMsg($"Falha na replicação de dados. {cErrMsg}", Nothing)
                    End If
                    Dim cMsg = $"Falha na replicação de dados. {vbCrLf}{vbCrLf}{cErrMsg}"
                    EnviarNotificacao(cMsg, "")
                    Me.nQtdProc = 1
                    lOk = False

                End If

            End Try
        End If
        Return lOk
    End Function

    'Aqui eu transformo um comando insert em update quando o recno já existe, para evitar que o programa
    'trave com erro de chave duplicada
    Private Function rplInsertToUpdate(cSql As String) As String
        Dim cRet As String = ""
        Dim cSqlUpFields As String = ""
        Dim cSqlUpWhere As String = ""
        ' Splits at "CFI (CFI", so the table name must end in CFI and the first column must start
        ' with CFI. For "INSERT INTO MXLISCFI (CFIA, SR_RECNO) VALUES ('x', 5) RETURNING
        ' SR_RECNO", aParts(0) is "INSERT INTO MXLIS".
        Dim aParts As String() = strToArray(cSql, "CFI (CFI")
        ' Rebuilds "(CFIA, SR_RECNO) VALUES ('x', 5) " and splits it at " VALUES ". Removing the
        ' outer parentheses then gives "CFIA, SR_RECNO" and "'x', 5".
        Dim aVals As String() = strToArray("(CFI" + aParts(1).Replace("RETURNING SR_RECNO", ""), " VALUES ")
        Dim cFields As String, cValues As String
        cFields = aVals(0).Remove(0, 1).Trim
        cValues = aVals(1).Remove(0, 1).Trim
        cFields = cFields.Substring(0, cFields.Length - 1)
        cValues = cValues.Substring(0, cValues.Length - 1)
        Dim aFields As String() = cFields.Split(","c)
        ' Commas inside quoted text do not separate values.
        Dim aValues As String() = Text.RegularExpressions.Regex.Split(cValues, ",(?=(?:[^']*'[^']*')*[^']*$)")

        ' With the example, the result starts as "UPDATE MXLISCFI SET " and ends as "UPDATE
        ' MXLISCFI SET CFIA = 'x' WHERE SR_RECNO =  5".
        cRet = aParts(0).Replace("INSERT INTO", "UPDATE")
        cRet += "CFI SET "
        For i = 0 To aFields.Count - 1

            ' Columns whose name contains SR_RECNO go to the WHERE clause, and only the first of
            ' them is used. All other columns become assignments paired with values by position.
            If Not aFields(i).ToUpper.Contains("SR_RECNO") Then
                cSqlUpFields = strJoin(cSqlUpFields, $"{aFields(i)} = {aValues(i)}", ",", True, False, False)
            Else
                If maxValid.Empty(cSqlUpWhere) Then
                    cSqlUpWhere = $"SR_RECNO = {aValues(i)}"
                End If
            End If
        Next
        ' Without an SR_RECNO column no row can be targeted, so an empty string is returned and
        ' the caller skips the statement.
        If maxValid.Empty(cSqlUpWhere) Then
            cRet = ""
        Else
            cRet += cSqlUpFields + " WHERE " + cSqlUpWhere

        End If
        Return cRet

    End Function

    Private Function strToArray(cDefStr As String, cSep As String) As String()
        Dim aSep As String() = New String() {cSep}
        ' Splits on the whole separator string rather than on its characters, and drops empty
        ' pieces.
        Return cDefStr.Split(aSep, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Function CriaCampo(cMsg As String) As Boolean
        Dim lRet As Boolean = False
        ' Removes quotes and dots, then scans the words. The last 9-character word starting with
        ' CFI becomes the column and the last 8-character word starting with MX becomes the table.
        ' For example, words "CFIABCLIS" and "MXLISCFI" give that column and table.
        Dim abreve = cMsg.Replace("'", "").Replace(".", "").Split(" "c)
        Dim cCodDic As String = ""
        Dim cTabMod As String = ""
        Dim cText As String = ""
        For i = 0 To abreve.Length - 1
            cText = Trim(abreve(i))
            If cText.Length = 9 Then
                If Left(cText, 3).ToUpper = "CFI" Then
                    cCodDic = cText
                End If
            End If
            cText = Trim(abreve(i))
            If cText.Length = 8 Then
                If Left(cText, 2).ToUpper = "MX" Then
                    cTabMod = cText
                End If
            End If
        Next
        If Not maxValid.Empty(cCodDic) AndAlso Not maxValid.Empty(cTabMod) Then
            'Processar
            Dim dr As DataRow = Nothing
            ' Looks up the column's type, size and decimals in MXDICCFI, using only entries whose
            ' CFISTADIC is '2'.
            oConnLocal.ExecuteSQL($"SELECT CFITIPDIC, CFITAMDIC,CFIDECDIC FROM MXDICCFI WHERE CFISTADIC = '2' AND CFINOMDIC = '{cCodDic}'", dr)
            If dr IsNot Nothing Then
                Dim cTipo As String = dr("CFITIPDIC").ToString.Trim
                Dim cErr As String = ""
                ' C becomes varchar with default '', N becomes numeric with default 0, and D, M
                ' and B become date, text and bytea. Other type codes add nothing.
                Select Case cTipo
                    Case "C"
                        oConnRepli.ExecuteSQL($"alter table {cTabMod} add column {cCodDic} varchar({dr("CFITAMDIC")}) not null default ''", cErr, 0)
                    Case "N"
                        oConnRepli.ExecuteSQL($"alter table {cTabMod} add column {cCodDic} numeric({dr("CFITAMDIC")},{dr("CFIDECDIC")}) not null default 0", cErr, 0)
                    Case "D"
                        oConnRepli.ExecuteSQL($"alter table {cTabMod} add column {cCodDic} date", cErr, 0)
                    Case "M"
                        oConnRepli.ExecuteSQL($"alter table {cTabMod} add column {cCodDic} text", cErr, 0)
                    Case "B"
                        oConnRepli.ExecuteSQL($"alter table {cTabMod} add column {cCodDic} bytea", cErr, 0)
                End Select
            End If
            ' Returns True whenever both names were found, even if there was no dictionary entry
            ' or the ALTER failed. The change is simply retried on a later cycle.
            lRet = True
        End If

        Return lRet
    End Function

    Private Sub DefineConnectionReplica()
        ' Host, database and port come from the configuration. If any of them is empty, the
        ' replica connection reverts to its defaults.
        Dim cRetIP = maxCFG.CFIRENCTR.Trim
        Dim cDatabase = maxCFG.CFIRBDCTR.Trim
        Dim cRetPort = CStr(maxCFG.CFIRPOCTR)
        If maxValid.Empty(cRetIP) OrElse maxValid.Empty(cRetPort) OrElse maxValid.Empty(cDatabase) Then
            'Só Set(False), porque a string de conexão sempre é gravada, logo, quando ocorre
            'ou altera alguma config de conexão, o maxConexão detecta se ela foi alterada,
            'então, não há a necessidade de invalidá-la aqui.
            Values(eConnection.RemoteRepli).SetDefault()
        Else
            ' The fields are host, port, database, user and password, separated by pipes. Execute
            ' later swaps this user id for another one.
            Values(eConnection.RemoteRepli).Convert($"{cRetIP}|{cRetPort}|{cDatabase}|postgres|{maxSTD.CS_SENHA}")
        End If

    End Sub

    Private Sub Config(sender As Object, e As EventArgs)
        Dim frm As Windows.Forms.Form = New frmConfigReplica()
        frm.ShowDialog()

        ' Only a confirmed dialog rebuilds the triggers on the local database, on a new background
        ' worker so the UI stays responsive.
        If frm.DialogResult = Windows.Forms.DialogResult.OK Then
            oRP.ToolStripStatusLabel1.Text = "Aguarde, atualizando triggers..."
            bwAux = New System.ComponentModel.BackgroundWorker
            AddHandler bwAux.DoWork, AddressOf bwAux_DoWork
            AddHandler bwAux.RunWorkerCompleted, AddressOf bwAux_RunWorkerCompleted
            bwAux.RunWorkerAsync()

        End If

    End Sub

    Private Sub bwAux_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        ' Using disposes the trigger connection even if CriaTriggers throws.
        Using oCT = New maxConexao(eConnection.Local, "csCriaTrigger", Nothing, True)
            oCT.CriaTriggers()
        End Using

    End Sub

    Private Sub bwAux_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        oRP.ToolStripStatusLabel1.Text = ""
        ShowMsg("Configuração do processo de replicação concluído." + vbCrLf +
                        "Agora faça o backup da sua base de dados e a restaure" + vbCrLf +
                        "no servidor remoto indicado." + vbCrLf +
                        "Após isso a replicação poderá ser ativada.", False)


    End Sub

    ''' <summary>
    ''' Runs on the monitor worker, not on the UI thread. The query returns three rows in pos order:
    ''' 0 is the pending count, 1 is the most recent processing time and 2 is the server's current
    ''' time, which is why dtCtr is read by index 0 to 2.
    ''' </summary>
    Private Sub AtualizaAPI()
        Dim cSql = "select * from (select 0 as pos,count(1)::text as txt from mxrplcfi where cfistarpl <> 'P'
                                                union
                                                select 1 as pos,(select to_char(cfidtprpl::timestamp,'YYYY/MM/DD HH24:MI:SS') from mxrplcfi where cfidtprpl <> '' order by sr_recno desc limit 1) as txt
                                                union
                                                select 2 as pos,(select to_char(now(),'YYYY/MM/DD HH24:MI:SS') as txt)) as a order by 1"
        Dim dtCtr As DataTable = Nothing
        Dim dtEMR As DataTable = Nothing
        Dim dtRepli As DataTable = Nothing
        Dim nQtdRegDivergentes As Short = 0

        'Controle interno
        Dim oConn1 = New maxConexao(eConnection.Local, "AtualizaApiMonitor", Nothing, True)
        oConn1.ExecuteSQL(cSql, dtCtr)
        oConn1.ExecuteSQL("select sum(cfiqtremr+cfiqupemr) AS QTD from mxemrcfi", dtEMR)

        With New maxConexao(eConnection.RemoteRepli, "AtualizaApiMonitor", Nothing, True)
            .ExecuteSQL("select sum(cfiqtremr+cfiqupemr) AS QTD from mxemrcfi", dtRepli)
        End With

        ' Compares total counts summed on each side. A difference sets the divergence figure to 1,
        ' and it stays 0 if either side returns no data.
        If dtEMR.ContemDados AndAlso dtRepli.ContemDados Then
            If dtEMR(0)("QTD") <> dtRepli(0)("QTD") Then
                nQtdRegDivergentes = 1
            End If
        End If

        Dim cnt As New maxReplicacaoApi
        Dim Dadt As New Dictionary(Of String, Object)

        Dadt.Add("serie", maxCFG.CFISERCTR)
        Dadt.Add("replicaAtivo", maxSTD.mxIntegraReplicacao_Ativo)
        ' The count arrives as text from the query and Val turns it into a number.
        Dadt.Add("qtdeRegReplicar", Val(dtCtr(0)("TXT")))
        Dadt.Add("dhUltReplicacao", dtCtr(1)("TXT"))
        Dadt.Add("dhUltAtualizacao", dtCtr(2)("TXT"))
        Dadt.Add("qtdeTabsRegsDivergentes", nQtdRegDivergentes)
        Dadt.Add("qtdeTabsValoressDivergentes", 0)

        ' Sends the collected figures through maxReplicacaoApi on every monitor cycle.
        cnt.mxEnviarDadosReplicacao(Dadt)
    End Sub

End Class
