' Stand-in for the helpers of maxUtilitarios, the maker's own library, which cannot be had. The
' Windows event log is replaced by the plain text file csReplication.log beside the program, and
' user32's LockWindowUpdate by suspending the window's layout.
Imports System.Data
Imports System.Windows.Forms
Imports System.IO
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Text

Namespace Extensoes
    Public Module maxExtensoes
        Private ReadOnly oLogLock As New Object
        Private oLocked As Control
        Private ReadOnly lstParametros As New List(Of String)(Environment.GetCommandLineArgs)

        Public Sub SetWinLog(cSource As String, cMsg As String, nType As EventLogEntryType)
            SyncLock oLogLock
                File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "csReplication.log"), $"{Now:yyyy-MM-dd HH:mm:ss} [{nType}] {cSource}: {cMsg}{vbCrLf}")
            End SyncLock
        End Sub

        Public Sub mxErrorLog(ex As Exception)
            SetWinLog(ex.Source, ex.ToString, EventLogEntryType.Error)
        End Sub

        Public Sub ShowMsg(cMsg As String, lFlag As Boolean)
            MessageBox.Show(cMsg, "csReplication")
        End Sub

        ''' <summary>Suspends the layout of the window given, and resumes it when hWnd is 0.</summary>
        Public Function LockWindowUpdate(hWnd As IntPtr) As Boolean
            ' user32's LockWindowUpdate stops drawing in the window and allows only one locked
            ' window at a time. This stub only suspends layout, so painting goes on, and it always
            ' returns True. A handle that is not a WinForms control gives Nothing, so nothing is
            ' locked.
            If hWnd = IntPtr.Zero Then
                oLocked?.ResumeLayout(True)
                oLocked = Nothing
            Else
                oLocked = Control.FromHandle(hWnd)
                oLocked?.SuspendLayout()
            End If
            Return True
        End Function

        Public Function Empty(xValor As Object) As Boolean
            Return xValor Is Nothing OrElse IsDBNull(xValor) OrElse (TypeOf xValor Is String AndAlso xValor.Trim = "")
        End Function

        Public Function vDef(Of T)(xValor As T, xDefault As T) As T
            Return If(Empty(xValor), xDefault, xValor)
        End Function

        ''' <summary>This machine's IPv4 addresses, loopback left out.</summary>
        Public Function GetIpInterno() As String()
            Return NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().
                SelectMany(Function(n) n.GetIPProperties().UnicastAddresses).Select(Function(u) u.Address).
                Where(Function(a) a.AddressFamily = Sockets.AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(a)).
                Select(Function(a) a.ToString).ToArray
        End Function

        Public Sub aAdd(Of T)(ByRef aArray As T(), xValor As T)
            ReDim Preserve aArray(aArray.Length)
            aArray(aArray.Length - 1) = xValor
        End Sub

        <Extension>
        Public Function ContemDados(dt As System.Data.DataTable) As Boolean
            Return dt IsNot Nothing AndAlso dt.Rows.Count > 0
        End Function

        <Extension>
        Public Function ContemDados(dr As DataRow) As Boolean
            Return dr IsNot Nothing
        End Function

        ''' <summary>Joins two texts with the separator, leaving it out when either is empty.</summary>
        Public Function strJoin(cTexto As String, cAdd As String, cSep As String, lFlag1 As Boolean, lFlag2 As Boolean, lFlag3 As Boolean) As String
            If Empty(cTexto) Then Return cAdd
            If Empty(cAdd) Then Return cTexto
            Return cTexto & cSep & cAdd
        End Function

        Public Function strToArray(cTexto As String, cSep As String) As String()
            Return cTexto.Split({cSep}, StringSplitOptions.RemoveEmptyEntries)
        End Function

        ''' <summary>Text whose bytes were written in code page 850, read back as code page 1252.</summary>
        Public Function ChrDosToWin(cTexto As String) As String
            Return Encoding.GetEncoding(850).GetString(Encoding.GetEncoding(1252).GetBytes(cTexto))
        End Function

        Public Function StrZero(nValor As Object, nLen As Integer) As String
            Return CLng(nValor).ToString.PadLeft(nLen, "0"c)
        End Function

        ''' <summary>The program's parameter at nPos (0 is the program); a value given replaces it.</summary>
        Public Function csParametro(nPos As Integer, Optional cValor As String = Nothing) As String
            While lstParametros.Count <= nPos
                lstParametros.Add("")
            End While
            If cValor IsNot Nothing Then lstParametros(nPos) = cValor
            Return lstParametros(nPos)
        End Function

        ''' <summary>Whether the parameter cName was given, or, without a name, whether nPos was.</summary>
        Public Function csConfParametro(Optional cName As String = Nothing, Optional nPos As Integer = 0) As Boolean
            If cName Is Nothing Then Return Not Empty(csParametro(nPos))
            Return lstParametros.Skip(1).Any(Function(c) String.Equals(c, cName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function DateInSeconds(dData As Date) As Double
            Return (dData - New Date(1970, 1, 1)).TotalSeconds
        End Function

        Public Function NumToStr(nValor As Double) As String
            Return nValor.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The time from dInicio to dFim as "HH:MM:SS".</summary>
        Public Function ElapTime(dInicio As Date, dFim As Date) As String
            Dim ts = dFim - dInicio
            Return $"{Math.Floor(ts.TotalHours):00}:{ts.Minutes:00}:{ts.Seconds:00}"
        End Function

        Public Sub mxSleep(nMs As Integer, Optional lDoEvents As Boolean = True)
            Dim dFim = Now.AddMilliseconds(nMs)
            Do
                If lDoEvents Then Application.DoEvents()
                Threading.Thread.Sleep(Math.Min(nMs, 10))
            Loop While Now < dFim
        End Sub

        Public Function mxFDel(cFile As String) As Boolean
            Try
                File.Delete(cFile)
            Catch ex As IOException
            End Try
            Return Not File.Exists(cFile)
        End Function

        Public Function mxFCreate(cFile As String) As FileStream
            Return File.Create(cFile)
        End Function

        Public Sub mxFAddLine(cFile As String, cLine As String)
            File.AppendAllText(cFile, cLine & vbCrLf)
        End Sub

        Public Function Transf_String(xValor As Object) As String
            Return If(Empty(xValor), "", xValor.ToString)
        End Function

        Public Function mxDadosVersao() As String
            Return Application.ProductVersion
        End Function
    End Module

    Public Class maxValid
        Public Shared Function Empty(xValor As Object) As Boolean
            Return maxExtensoes.Empty(xValor)
        End Function
    End Class
End Namespace
