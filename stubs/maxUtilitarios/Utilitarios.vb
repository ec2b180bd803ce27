' Stand-in for the alert service and the monitoring API client of maxUtilitarios, the maker's own
' library, which cannot be had. Alerts go to the program's log file; the status goes as JSON to the
' address in the setting API_REPLICACAO (stubs/ApiReceiver stands in for that server).
Imports maxUtilitarios.Extensoes

Namespace Componentes.Utilitarios
    Public Module maxUtility
        Public Sub EnviarNotificacao(cMsg As String, cTitulo As String)
            SetWinLog("Alerta", $"{cTitulo} {cMsg}", EventLogEntryType.Warning)
        End Sub

        Public Sub TimerAlerta(cProcesso As String)
            SetWinLog("Alerta", $"Alertas de '{cProcesso}' ativos.", EventLogEntryType.Information)
        End Sub
    End Module
End Namespace

Public Class maxReplicacaoApi
    Public Sub mxEnviarDadosReplicacao(dicDados As Dictionary(Of String, Object))
        Using wc As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
            wc.Headers(Net.HttpRequestHeader.ContentType) = "application/json"
            wc.UploadString(Componentes.maxLojAux.maxCFGINI.Valor("API_REPLICACAO"), Newtonsoft.Json.JsonConvert.SerializeObject(dicDados))
        End Using
    End Sub
End Class
