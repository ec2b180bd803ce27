Imports maxUtilitarios.Componentes.Configuracoes
Imports Xunit

''' <summary>The paths that replication rests on: duplicate keys, missing columns, failures, the switch.</summary>
Public Class RuleTests
    ''' <summary>
    ''' Starts a panel and waits until no MXPRDCFI row is pending, showing the panel's log if that
    ''' fails. Then it runs the check on the UI thread before the processes are stopped.
    ''' </summary>
    Private Shared Sub Replicate(oCheck As Action)
        RunUI(Sub()
                  Dim oRP As csPanelService = Nothing
                  NewPanel(oRP).IniciarProcesso()
                  Assert.True(WaitFor(Function() Pendentes() = 0, 30), oRP.TextBox1.Text)
                  oCheck()
              End Sub)
    End Sub

    <Fact>
    Public Sub DuplicateKeyOnTheReplica_BecomesAnUpdate()
        ResetDatabases(lTriggers:=True, lAtivo:=True)
        ' The replica already holds SR_RECNO 1 with another code. The store's first row takes the
        ' same number, so its insert collides and must become an update. The comma and semicolon
        ' check that the text is not split.
        Sql(Replica, "INSERT INTO MXPRDCFI (CFICODPRD, CFIDESPRD, SR_RECNO) VALUES ('X', 'Antigo', 1)")
        Sql(Loja, "INSERT INTO MXPRDCFI (CFICODPRD, CFIDESPRD) VALUES ('A', 'Novo, 1; 2')")
        Replicate(Sub() Assert.Equal("A Novo, 1; 2", Sql(Replica, "SELECT CFICODPRD || ' ' || CFIDESPRD FROM MXPRDCFI WHERE SR_RECNO = 1")))
    End Sub

    <Fact>
    Public Sub ColumnMissingOnTheReplica_IsAddedFromTheDictionary()
        ResetDatabases(lTriggers:=True, lAtivo:=True)
        ' The store still has CFIOBSPRD, so replaying the insert needs the column added back on
        ' the replica.
        Sql(Replica, "ALTER TABLE MXPRDCFI DROP COLUMN CFIOBSPRD")
        Sql(Loja, "INSERT INTO MXPRDCFI (CFICODPRD, CFIOBSPRD) VALUES ('A', 'Obs')")
        Replicate(Sub() Assert.Equal("Obs", Sql(Replica, "SELECT CFIOBSPRD FROM MXPRDCFI")))
    End Sub

    <Fact>
    Public Sub Failure_RetriesOneAtATime_AndSuccessRestoresTheBatch()
        ResetDatabases(lTriggers:=True, lAtivo:=True)
        ' Five characters fit "Curto" but not "Longo demais" (12), so only B can fail.
        Sql(Replica, "ALTER TABLE MXPRDCFI ALTER COLUMN CFIDESPRD TYPE varchar(5)")
        Sql(Loja, "INSERT INTO MXPRDCFI (CFICODPRD, CFIDESPRD) VALUES ('A', 'Curto'), ('B', 'Longo demais'), ('C', 'Curto'), ('D', 'Curto')")
        RunUI(Sub()
                  Dim oRP As csPanelService = Nothing
                  NewPanel(oRP).IniciarProcesso()
                  ' The batch fails, A goes alone, then B fails alone and blocks C and D.
                  Assert.True(WaitFor(Function() oRP.TextBox1.Text.Contains("Falha na replicação de dados.") AndAlso Pendentes() = 3, 30))
                  ' Only A got through before B blocked the rest.
                  Assert.Equal("A", Sql(Replica, "SELECT string_agg(CFICODPRD, ',') FROM MXPRDCFI"))
                  ' Once the replica takes B, its success lets C and D go in one batch.
                  Sql(Replica, "ALTER TABLE MXPRDCFI ALTER COLUMN CFIDESPRD TYPE varchar(60)")
                  ' Widening the column lets B pass alone, then C and D go together as one batch
                  ' of 2.
                  Assert.True(WaitFor(Function() oRP.TextBox1.Text.Contains("2 Registros atualizados."), 30), oRP.TextBox1.Text)
              End Sub)
    End Sub

    <Fact>
    Public Sub SwitchedOff_TheProcessStops()
        ResetDatabases(lTriggers:=True, lAtivo:=True)
        RunUI(Sub()
                  Dim oRP As csPanelService = Nothing
                  NewPanel(oRP).IniciarProcesso()
                  Assert.True(WaitFor(Function() oRP.mxHeader = "Replicação de dados - Ativo", 10))
                  ' Turning the switch off while the process runs must move the header to
                  ' "Parado".
                  maxSTD.mxIntegraReplicacao_Ativo = False
                  Assert.True(WaitFor(Function() oRP.mxHeader = "Replicação de dados - Parado", 10))
                  Sql(Loja, "INSERT INTO MXPRDCFI (CFICODPRD) VALUES ('A')")
                  ' Three idle seconds give a stopped process time to pick up the new row. It
                  ' stays pending, as checked after cleanup.
                  WaitFor(Function() False, 3)
                  Assert.Equal("Ativar", oRP.btService.Text)
              End Sub)
        Assert.Equal(1L, Pendentes())
    End Sub
End Class
