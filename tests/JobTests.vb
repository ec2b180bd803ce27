Imports System.Windows.Forms
Imports System.Net
Imports maxUtilitarios.Componentes.BancoDados
Imports maxUtilitarios.Componentes.Configuracoes
Imports Xunit

''' <summary>One test for each job of the program, through its own code as it joins it.</summary>
Public Class JobTests
    <Fact>
    Public Sub Start_RefusesASecondCopyOnTheSameDatabase()
        ResetDatabases()
        ' Keeps an open connection created with "csReplication" as its second argument for the
        ' whole test, so the program started below finds a copy already on the store database.
        Using oFirstCopy As New maxConexao(, "csReplication")
            Assert.True(oFirstCopy.ExecuteSQL("SELECT 1"))
            ' Starts the built program under mono from the test directory. The path is quoted
            ' because that directory may contain spaces.
            Using oCopy = Process.Start("mono", $"""{IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "csReplication.exe")}""")
                ' An exit within 30 seconds counts as a refusal. A copy still running is killed,
                ' so it cannot outlive the test and keep the database busy.
                Dim lRefused = oCopy.WaitForExit(30000)
                If Not lRefused Then oCopy.Kill()
                Assert.True(lRefused, "a second copy started")
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub MainWindow_ShowsTheStoreAndKeepsTheControlFileUntilClosed()
        ResetDatabases()
        ' Deleting the control file first makes the later existence check prove that the window
        ' wrote it.
        IO.File.Delete(csUtilityFuncoes.cControl)
        Main.LocalIp = "" ' the status server has its own test
        RunUI(Sub()
                  Dim frm As New frmMain With {.DatabaseName = Loja}
                  frm.Show()
                  ' Registers the window's own replication process, so RunUI stops its timers once
                  ' the action ends.
                  AddProcess(frm.Replication)
                  Assert.Equal("csReplication - Loja Centro", frm.Text)
                  Assert.Equal("Replicando de 'cs_cardapio' para 'cs_replica'", frm.NotifyIcon1.Text)
                  Assert.Equal("Replicação de dados do Control Shop - Replicando de 'cs_cardapio' para 'cs_replica'", frm.pnTitulo.Text)
                  ' The control file appears some time after Show, so the test polls for up to 15
                  ' seconds while pumping the UI thread's messages.
                  Assert.True(WaitFor(Function() IO.File.Exists(csUtilityFuncoes.cControl), 15))

                  Dim lAsked As Boolean
                  ' The answerer is armed before Close because closing asks in a modal message
                  ' box. Its timer keeps ticking inside that modal loop, clicks Yes and records
                  ' that the question came. Under Mono's WinForms the box's type is matched by
                  ' name.
                  AnswerDialogs(Sub(f) If f.GetType.Name = "MessageBoxForm" AndAlso ClickButton(f, "Yes") Then lAsked = True)
                  frm.Close()
                  Assert.True(lAsked)
              End Sub)
        ' Checked after RunUI has stopped the processes, so the file is gone only because the
        ' window was closed.
        Assert.False(IO.File.Exists(csUtilityFuncoes.cControl))
    End Sub

    <Fact>
    Public Sub StatusServer_AnswersTheStateRequestAfterRequest()
        ResetDatabases(lAtivo:=True)
        RunUI(Sub()
                  ' The form is never shown. The server only gets it with a replication process
                  ' built on a bare panel.
                  Dim frm As New frmMain With {.Replication = New csReplicacaoDados(New Panel)}
                  Call New csServerSocket("127.0.0.1", frm).IniciarProcesso()
                  ' Each case gives the path key, the switch value and the expected body. The
                  ' unknown key "Outra" gets "Chave invalida." with the switch off.
                  For Each oCase In {("Replica", True, "Replicacao ativa"), ("Replica", False, "Replicacao inativa"), ("Outra", False, "Chave invalida.")}
                      maxSTD.mxIntegraReplicacao_Ativo = oCase.Item2
                      Dim oClient As New WebClient
                      ' The blocking download runs on a worker, so WaitFor can keep pumping the UI
                      ' thread while the server answers.
                      Dim tReply = Task.Run(Function() oClient.DownloadString($"http://127.0.0.1:4040/{oCase.Item1}"))
                      Assert.True(WaitFor(Function() tReply.IsCompleted, 10), $"no reply to /{oCase.Item1}")
                      Assert.Contains($"<body>{oCase.Item3}</body>", tReply.Result)
                      Assert.Equal("text/html", oClient.ResponseHeaders("Content-Type"))
                  Next
              End Sub)
    End Sub

    <Fact>
    Public Sub Replication_ReplaysTheStoreChangesOnTheReplica()
        ' The triggers log every store change in MXRPLCFI, and the switch lets the process replay
        ' them.
        ResetDatabases(lTriggers:=True, lAtivo:=True)
        ' The net result should be one product A priced 11. B is inserted and deleted, so nothing
        ' of it should reach the replica. A list row and an image row cover the other tables.
        Sql(Loja, "INSERT INTO MXPRDCFI (CFICODPRD, CFIDESPRD, CFIPREPRD) VALUES ('A', 'Arroz', 10.5), ('B', 'Feijao', 7);
                   UPDATE MXPRDCFI SET CFIPREPRD = 11 WHERE CFICODPRD = 'A'; DELETE FROM MXPRDCFI WHERE CFICODPRD = 'B';
                   INSERT INTO MXLISCFI (CFICODLIS, CFIESPLIS) VALUES ('L1', 'Lista especial');
                   INSERT INTO MXIMACFI (CFICODIMA, CFIBINIMA) VALUES ('I1', '\x89504e47');")
        RunUI(Sub()
                  Dim oRP As csPanelService = Nothing
                  NewPanel(oRP).IniciarProcesso()
                  ' "%" makes Pendentes match every table name, so zero means every log row has
                  ' reached status 'P'.
                  Assert.True(WaitFor(Function() Pendentes("%") = 0, 30))
                  Assert.Equal("A Arroz 11.00", Sql(Replica, "SELECT string_agg(CFICODPRD || ' ' || CFIDESPRD || ' ' || CFIPREPRD, ',') FROM MXPRDCFI"))
                  Assert.Equal("Lista especial", Sql(Replica, "SELECT CFIESPLIS FROM MXLISCFI"))
                  ' The bytea column is compared through its text form, so the bytes must arrive
                  ' unchanged.
                  Assert.Equal("\x89504e47", Sql(Replica, "SELECT CFIBINIMA::text FROM MXIMACFI"))

                  ' A TRUNCATE must be replayed as well, and it is counted with the default table
                  ' MXPRDCFI.
                  Sql(Loja, "TRUNCATE MXPRDCFI")
                  Assert.True(WaitFor(Function() Pendentes() = 0, 30))
                  Assert.Equal(0L, Sql(Replica, "SELECT COUNT(*) FROM MXPRDCFI"))
                  Assert.Contains("Registros atualizados.", oRP.TextBox1.Text)
              End Sub)
        ' Afterwards every log row is processed, and none has a processing time older than a
        ' minute.
        Assert.Equal(0L, Sql(Loja, "SELECT COUNT(*) FROM MXRPLCFI WHERE CFISTARPL <> 'P' OR CFIDTPRPL::timestamp < NOW() - INTERVAL '1 minute'"))
    End Sub

    <Fact>
    Public Sub Config_OkSavesTheReplicaSettingsAndCreatesTheTriggers()
        ' Triggers are off here, so any trigger found later was created by the dialog's OK.
        ResetDatabases()
        Dim lClosingMsg As Boolean
        RunUI(Sub()
                  Dim oRP As csPanelService = Nothing
                  NewPanel(oRP)
                  ' The answerer fills and confirms the config dialog first, then acknowledges the
                  ' message box that follows with OK.
                  AnswerDialogs(Sub(f)
                                    Dim frm = TryCast(f, frmConfigReplica)
                                    If frm IsNot Nothing Then
                                        frm.txHost.Text = "localhost"
                                        frm.txBanco.Text = "cs_replica"
                                        frm.ckAtivo.Checked = True
                                        frm.btOK.PerformClick()
                                    ElseIf f.GetType.Name = "MessageBoxForm" Then
                                        If ClickButton(f, "OK") Then lClosingMsg = True
                                    End If
                                End Sub)
                  oRP.btConfig.PerformClick()
                  Assert.True(WaitFor(Function() lClosingMsg, 30))
              End Sub)
        ' The port 5432 was not typed, so the stored port is the one the dialog already held.
        Assert.Equal("localhost 5432 cs_replica", Sql(Loja, "SELECT CFIRENCTR || ' ' || CFIRPOCTR || ' ' || CFIRBDCTR FROM MXCTRCFI"))
        Assert.True(maxSTD.mxIntegraReplicacao_Ativo)
        Sql(Loja, "INSERT INTO MXPRDCFI (CFICODPRD) VALUES ('C')")
        ' One pending row proves the OK created the triggers that ResetDatabases skipped.
        Assert.Equal(1L, Pendentes())
    End Sub

    <Fact>
    Public Sub Monitor_PostsTheStatusToTheApi()
        ' The switch stays off but a change is logged, so the monitor has one pending record to
        ' report.
        ResetDatabases(lTriggers:=True)
        Sql(Loja, "INSERT INTO MXPRDCFI (CFICODPRD) VALUES ('M')")
        Dim cBody As String = Nothing
        Using oApi As New HttpListener
            ' The listener takes its prefix from the ini's API_REPLICACAO line, the address the
            ' API client posts to. Substring(15) drops the 15-character "API_REPLICACAO=" key.
            oApi.Prefixes.Add(IO.File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "csReplication.ini")).First(Function(c) c.StartsWith("API_REPLICACAO=")).Substring(15))
            oApi.Start()
            ' Listening starts before the panel, so the first status post cannot be missed.
            Dim tPost = oApi.GetContextAsync()
            RunUI(Sub()
                      Dim oRP As csPanelService = Nothing
                      NewPanel(oRP).IniciarProcesso()
                      Assert.True(WaitFor(Function() tPost.IsCompleted, 15))
                      cBody = New IO.StreamReader(tPost.Result.Request.InputStream).ReadToEnd()
                      oApi.Stop()
                  End Sub)
        End Using
        Assert.Contains("""serie"":""CS-000123""", cBody)
        Assert.Contains("""replicaAtivo"":false", cBody)
        ' The pending count arrives serialized as a floating number, 1.0.
        Assert.Contains("""qtdeRegReplicar"":1.0", cBody)
    End Sub
End Class
