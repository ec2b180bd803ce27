' Serves a minimal HTTP status page on TCP port 4040 that reports whether oMain's replication is
' active. The constructor binds and listens on the given IPv4 address. IniciarProcesso then starts
' a one-second timer whose tick disables itself and runs the background worker. The worker blocks
' in Accept, answers one client, closes it and re-enables the timer on completion, so clients are
' served one at a time. clientSocket, cRet and htmlByte are fields used by that single request.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports maxUtilitarios.Extensoes


Public Class csServerSocket

    Dim oMain As frmMain

    Dim bwRequest As BackgroundWorker
    Dim tmRequest As Timer

    Dim clientSocket As System.Net.Sockets.Socket
	Dim serverSocket As System.Net.Sockets.Socket
	Dim html As String = "<html><head><title>Web Server Test</title></head><body>{0}</body></html>"
	Dim htmlHeader As String = "HTTP/1.0 200 OK" & vbCrLf & "Server: WebServer 1.0" & vbCrLf & "Content-Length: {0}" & vbCrLf & "Content-Type: text/html" & vbCrLf & vbCrLf
	Dim htmlByte() As Byte = Nothing
    Dim cRet As String = ""

    Private Sub bwRequest_DoWork(sender As Object, e As DoWorkEventArgs)
        ' Stays the reply when the request mentions "Replica" but oMain.Replication is Nothing.
        cRet = "Desativado"

        clientSocket = serverSocket.Accept()

        Try
            ' VB array bounds are inclusive, so this holds 1025 bytes, and a single Receive reads
            ' only the start of the request.
            Dim receivedBytes(1024) As Byte
            Dim cTokRec As String

            clientSocket.Receive(receivedBytes, receivedBytes.Length, SocketFlags.None)

            cTokRec = Encoding.ASCII.GetString(receivedBytes)

            If cTokRec.Contains("Replica") Then
                If oMain.Replication IsNot Nothing Then
                    If oMain.Replication.mxEnabled Then
                        cRet = "Replicacao ativa"
                    Else
                        cRet = "Replicacao inativa"
                    End If
                End If
            Else
                cRet = "Chave invalida."
            End If

        Catch ex As Exception
            cRet = ex.Message
        End Try

        Dim cHtml = htmlHeader & " " & String.Format(html, cRet)
        ' The Content-Length placeholder gets the number of characters after the header, that is,
        ' the leading space plus the page; the header's own "{0}" cancels out because both lengths
        ' contain it.
        cHtml = String.Format(cHtml, cHtml.Length - htmlHeader.Length)
        htmlByte = System.Text.Encoding.ASCII.GetBytes(cHtml)
        clientSocket.Send(htmlByte, 0, htmlByte.Length, SocketFlags.DontRoute)
        ' This will disconnect from the client and make the browser fill the page.
        clientSocket.Disconnect(False)
        clientSocket.Close()

        clientSocket = Nothing
    End Sub

    Private Sub bwRequest_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        ' Re-arming the timer only after the worker finishes keeps Tick from calling
        ' RunWorkerAsync while the worker is still busy.
        tmRequest.Enabled = True
    End Sub

    Private Sub tmRequest_Tick(sender As Object, e As EventArgs)
        tmRequest.Enabled = False

        bwRequest.RunWorkerAsync()
    End Sub

    Public Sub New(cIP As String, oForm As Form)
		Try
            ' Implicit conversion to frmMain; a form of another type throws here, and the Catch
            ' sets the title to "csUtility".
            oMain = oForm
            serverSocket = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

            serverSocket.Bind(New IPEndPoint(IPAddress.Parse(cIP), 4040))
            serverSocket.Listen(100)

            serverSocket.ReceiveTimeout = 5000
            serverSocket.SendTimeout = 5000

            oForm.Text = "csUtility - Web Server Started ..." & "[" & cIP & ":" & "4040" & "]"
        Catch ex As Exception
            oForm.Text = "csUtility"
        End Try
    End Sub

    Public Sub IniciarProcesso()
        ' Under a debugger the listener is never polled, so nothing answers on port 4040.
        If Not Debugger.IsAttached Then
            tmRequest = New Timer
            bwRequest = New BackgroundWorker()

            tmRequest.Interval = 1000
            AddHandler tmRequest.Tick, AddressOf tmRequest_Tick
            AddHandler bwRequest.DoWork, AddressOf bwRequest_DoWork
            AddHandler bwRequest.RunWorkerCompleted, AddressOf bwRequest_RunWorkerCompleted

            tmRequest.Start()
        End If
    End Sub
End Class
