Imports System.Drawing
Imports System.Windows.Forms
Imports System.Threading
Imports maxUtilitarios.Componentes.BancoDados
Imports maxUtilitarios.Componentes.Configuracoes
Imports Npgsql

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The databases of stubs/db, and the program's windows run on a thread of their own.</summary>
Module Ajuda
    Public Const Loja As String = "cs_cardapio", Replica As String = "cs_replica"

    Public Function Sql(cDb As String, cSql As String) As Object
        Using cn As New NpgsqlConnection($"Host=127.0.0.1;Database={cDb};Username=postgres;Password={maxSTD.CS_SENHA}"),
              cmd As New NpgsqlCommand(cSql, cn)
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Both databases as stubs/db makes them, the store's config loaded, the switch set.</summary>
    Public Sub ResetDatabases(Optional lTriggers As Boolean = False, Optional lAtivo As Boolean = False)
        Dim cSchema = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql"))
        Sql(Loja, cSchema)
        Sql(Replica, "SET ROLE maxrpl;" & cSchema)
        Call New maxCFG().StartCFG()
        maxSTD.mxIntegraReplicacao_Ativo = lAtivo
        If lTriggers Then
            Using oConn As New maxConexao
                oConn.CriaTriggers()
            End Using
        End If
    End Sub

    Public Function Pendentes(Optional cTabela As String = "MXPRDCFI") As Long
        Return Sql(Loja, $"SELECT COUNT(*) FROM MXRPLCFI WHERE CFISTARPL <> 'P' AND CFITABRPL LIKE '{cTabela}'")
    End Function

    Private ReadOnly oFila As New Concurrent.BlockingCollection(Of Action)
    Private ReadOnly lstProcessos As New List(Of csReplicacaoDados)
    Private ReadOnly lstTimers As New List(Of Windows.Forms.Timer)
    Private oUI As Thread

    ''' <summary>
    ''' Runs the action on the one UI thread of the tests (Mono's WinForms posts every worker's
    ''' completion to the first UI thread), then stops the replication processes it started.
    ''' </summary>
    Public Sub RunUI(oAction As Action)
        If oUI Is Nothing Then
            oUI = New Thread(Sub()
                                 SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                                 For Each oItem In oFila.GetConsumingEnumerable()
                                     oItem()
                                 Next
                             End Sub) With {.IsBackground = True}
            oUI.SetApartmentState(ApartmentState.STA)
            oUI.Start()
        End If
        Dim oErro As Exception = Nothing
        Dim oFim As New ManualResetEventSlim
        oFila.Add(Sub()
                      Try
                          oAction()
                      Catch ex As Exception
                          oErro = ex
                      End Try
                      EndProcesses()
                      oFim.Set()
                  End Sub)
        If Not oFim.Wait(120000) Then Throw New TimeoutException("The program's thread did not end.")
        If oErro IsNot Nothing Then Throw New Exception(oErro.Message, oErro)
    End Sub

    Public Sub AddProcess(oRep As csReplicacaoDados)
        lstProcessos.Add(oRep)
    End Sub

    ''' <summary>
    ''' Stops the replication processes started; the program never needs to, as closing it ends
    ''' them. Each timer is swapped for an idle one, so what a run still going restarts does nothing.
    ''' </summary>
    Private Sub EndProcesses()
        Dim oFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        For Each oRep In lstProcessos
            For Each cTimer In {"tmrExecute", "tmrMonitor"}
                Dim oField = GetType(csReplicacaoDados).GetField(cTimer, oFlags)
                CType(oField.GetValue(oRep), Windows.Forms.Timer).Stop()
                oField.SetValue(oRep, New Windows.Forms.Timer)
            Next
            Dim bwExecute = CType(GetType(csReplicacaoDados).GetField("bwExecute", oFlags).GetValue(oRep), System.ComponentModel.BackgroundWorker)
            WaitFor(Function() Not bwExecute.IsBusy, 30)
        Next
        lstProcessos.Clear()
        lstTimers.ForEach(Sub(tm) tm.Dispose())
        lstTimers.Clear()
    End Sub

    ''' <summary>Pumps the UI thread's messages until the condition holds or the time runs out.</summary>
    Public Function WaitFor(oCond As Func(Of Boolean), nSeconds As Integer) As Boolean
        Dim dFim = Now.AddSeconds(nSeconds)
        While Not oCond() AndAlso Now < dFim
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return oCond()
    End Function

    ''' <summary>The replication service panel in a window of its own, as frmMain shows it.</summary>
    Public Function NewPanel(ByRef oRP As csPanelService) As csReplicacaoDados
        Dim frm As New Form With {.Size = New Size(600, 400)}
        Dim pn As New Panel With {.Dock = DockStyle.Fill}
        frm.Controls.Add(pn)
        Dim oRep As New csReplicacaoDados(pn)
        AddProcess(oRep)
        oRP = CType(pn.Controls(0), csPanelService)
        frm.Show()
        Return oRep
    End Function

    ''' <summary>Answers each window that opens, modal ones too, as a user would.</summary>
    Public Sub AnswerDialogs(oAnswer As Action(Of Form))
        Dim tm As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler tm.Tick, Sub()
                                For Each f In Application.OpenForms.Cast(Of Form).ToList
                                    oAnswer(f)
                                Next
                            End Sub
        lstTimers.Add(tm)
        tm.Start()
    End Sub

    Public Function ClickButton(oParent As Control, cText As String) As Boolean
        For Each c As Control In oParent.Controls
            If TypeOf c Is Button AndAlso c.Text.Replace("&", "") = cText Then
                CType(c, Button).PerformClick()
                Return True
            End If
            If ClickButton(c, cText) Then Return True
        Next
        Return False
    End Function
End Module
