Imports maxUtilitarios.Componentes
Imports maxUtilitarios.Componentes.Configuracoes
Imports maxUtilitarios.Extensoes

Module Main
    Public Configuration As maxCFG
    Public LocalIp As String = ""
    Sub Main()
        StartApplication()
    End Sub
    <STAThread>
    Sub StartApplication()
        Dim cIpLoja = CType(maxWinReg.csGetValue("UnidadePadrao"), String)
        Dim cBDLoja = CType(maxWinReg.csGetValue("BDPadrao"), String)
        cIpLoja = vDef(cIpLoja, "127.0.0.1")
        cBDLoja = vDef(cBDLoja, "cs_cardapio")

        Dim aMyIps = GetIpInterno()

        If maxSTD.lModoTeste Then
            aAdd(aMyIps, "127.0.0.1")
            aAdd(aMyIps, "localhost")
        End If

        Dim oLoja As BancoDados.maxConexaoParametros.Loja = CType(BancoDados.maxConexaoParametros.Values(BancoDados.eConnection.Local), BancoDados.maxConexaoParametros.Loja)
        With oLoja
            .Host = If(
            cIpLoja.Contains("="),
            cIpLoja.Split("="c)(1),
            cIpLoja)
            .Database = If(
            cBDLoja.Contains("="),
            cBDLoja.Split("="c)(1),
            cBDLoja)
        End With

        ' A UNC-style value is cut down to its machine name, so "\\srv\share" becomes "srv".
        If oLoja.Host.Substring(0, 2) = "\\" Then
            oLoja.Host = oLoja.Host.Substring(2)
            If oLoja.Host.Contains("\") Then oLoja.Host = oLoja.Host.Split("\"c)(0)
        End If

        ' LocalIp is the local address that Host names. It stays "" when none matches.
        For nIp = 0 To aMyIps.Length - 1
            If oLoja.Host = aMyIps(nIp) Then
                LocalIp = aMyIps(nIp)
                Exit For
            End If
        Next

        maxLojAux.maxCFGINI.StartReadINI()
        Configuration = New maxCFG
        Configuration.StartCFG()

        Dim drRegAtividade As DataRow = Nothing
        ' Single quotes in the name are doubled so the name stays inside the SQL string literal.
        mxConn.ExecuteSQL(
            String.Format("SELECT COUNT(1) AS QTD FROM pg_stat_activity WHERE datname='{0}' AND application_name='csReplication'", mxConn.mxRetDbName.Replace("'", "''")),
            drRegAtividade)

        ' A count above 1 means another session with this name is active on the same database, so
        ' the application ends without opening the form.
        If ContemDados(drRegAtividade) AndAlso drRegAtividade("QTD") > 1 Then
            Application.Exit()
        Else
            frmMain.DatabaseName = mxConn.mxRetDbName
            Application.Run(frmMain)
        End If
    End Sub

    ''' <summary>
    ''' The connection is created lazily on first use, and later reads share that one instance.
    ''' </summary>
    Private ReadOnly Property mxConn As BancoDados.maxConexao
        Get
            If _Conn Is Nothing Then
                _Conn = New BancoDados.maxConexao(, "csReplication")
            End If
            Return _Conn
        End Get
    End Property

    Private _Conn As BancoDados.maxConexao
End Module
