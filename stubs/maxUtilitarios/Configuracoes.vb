' Stand-in for the settings of maxUtilitarios, the maker's own library, which cannot be had: the
' settings file csReplication.ini beside the program, the registry, and the store's MXCTRCFI and
' MXCFGCFI tables.
Imports System.Data
Imports maxUtilitarios.Componentes.BancoDados

Namespace Componentes
    Public Class maxWinReg
        ''' <summary>The value under HKEY_CURRENT_USER\Software\csReplication, or Nothing.</summary>
        Public Shared Function csGetValue(cName As String) As Object
            Using oKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\csReplication")
                Return oKey?.GetValue(cName)
            End Using
        End Function
    End Class

    Public Class maxLojAux
        Public Class maxCFGINI
            Private Shared dicINI As Dictionary(Of String, String)

            ''' <summary>Reads the "KEY=value" lines of csReplication.ini.</summary>
            Public Shared Sub StartReadINI()
                Dim dic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Dim cFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "csReplication.ini")
                If IO.File.Exists(cFile) Then
                    For Each cLine In IO.File.ReadAllLines(cFile)
                        Dim n = cLine.IndexOf("="c)
                        If n > 0 AndAlso Not cLine.StartsWith(";") Then dic(cLine.Substring(0, n).Trim) = cLine.Substring(n + 1).Trim
                    Next
                End If
                dicINI = dic
            End Sub

            Friend Shared Function Valor(cKey As String) As String
                If dicINI Is Nothing Then StartReadINI()
                Dim cValor As String = ""
                dicINI.TryGetValue(cKey, cValor)
                Return If(cValor, "")
            End Function
        End Class
    End Class
End Namespace

Namespace Componentes.Configuracoes
    Public Class maxSTD
        Public Shared ReadOnly Property lModoTeste As Boolean
            Get
                Return maxLojAux.maxCFGINI.Valor("MODO_TESTE") = "1"
            End Get
        End Property

        Public Shared ReadOnly Property CNX_MASTER As Boolean
            Get
                Return maxLojAux.maxCFGINI.Valor("CNX_MASTER") = "1"
            End Get
        End Property

        Public Shared ReadOnly Property CNX_ONLINE As Boolean
            Get
                Return maxLojAux.maxCFGINI.Valor("CNX_ONLINE") = "1"
            End Get
        End Property

        Public Shared ReadOnly Property USA_REPLICACAO As Boolean
            Get
                Return maxLojAux.maxCFGINI.Valor("USA_REPLICACAO") = "1"
            End Get
        End Property

        Public Shared ReadOnly Property CS_SENHA As String
            Get
                Return maxLojAux.maxCFGINI.Valor("CS_SENHA")
            End Get
        End Property

        ''' <summary>The stored switch, row CFIRPLCFG of the store's MXCFGCFI ("S" is on), read fresh each time.</summary>
        Public Shared Property mxIntegraReplicacao_Ativo As Boolean
            Get
                Using oConn As New maxConexao(eConnection.Local, "maxSTD") With {.mxSendError = maxConexao.eSendError.Log}
                    Return CStr(oConn.mxGetField("CFG", "CFIVALCFG", "CFICMPCFG = 'CFIRPLCFG'")) = "S"
                End Using
            End Get
            Set(value As Boolean)
                Using oConn As New maxConexao(eConnection.Local, "maxSTD") With {.mxSendError = maxConexao.eSendError.Log}
                    oConn.Executa("UPDATE MXCFGCFI SET CFIVALCFG = @p0 WHERE CFICMPCFG = 'CFIRPLCFG'", Nothing, If(value, "S", "N"))
                End Using
            End Set
        End Property
    End Class

    ''' <summary>The store's control data, the single row of MXCTRCFI.</summary>
    Public Class maxCFG
        Public Shared CFINLJCTR As Integer, CFIRPOCTR As Integer
        Public Shared CFINOMCTR As String = "", CFIRBDCTR As String = "", CFIRENCTR As String = "", CFISERCTR As String = ""

        Public Sub StartCFG()
            Dim dr As DataRow = Nothing
            Using oConn As New maxConexao(eConnection.Local, "maxCFG")
                If Not oConn.ExecuteSQL("SELECT * FROM MXCTRCFI LIMIT 1", dr) OrElse dr Is Nothing Then Return
            End Using
            CFINLJCTR = dr("CFINLJCTR") : CFINOMCTR = dr("CFINOMCTR") : CFISERCTR = dr("CFISERCTR")
            CFIRENCTR = dr("CFIRENCTR") : CFIRPOCTR = dr("CFIRPOCTR") : CFIRBDCTR = dr("CFIRBDCTR")
        End Sub
    End Class
End Namespace
