' Stand-in for the database layer of maxUtilitarios, the maker's own library, which cannot be had.
' It does the real work on PostgreSQL through Npgsql, with only the members that csReplication calls.
Imports System.Data
Imports System.Globalization
Imports maxUtilitarios.Componentes.Configuracoes
Imports maxUtilitarios.Extensoes
Imports Npgsql

Namespace Componentes.BancoDados
    Public Enum eConnection
        Local = 0
        RemoteRepli = 1
    End Enum

    ''' <summary>One parameter set per connection. An empty password means the settings' CS_SENHA.</summary>
    Public Class maxConexaoParametros
        Public Shared Values As maxConexaoParametros() = {New Loja, New maxConexaoParametros}

        Public Host As String, Port As String, Database As String, User As String, Password As String

        Public Sub New()
            SetDefault()
        End Sub

        Public Overridable Sub SetDefault()
            Host = "" : Port = "5432" : Database = "" : User = "postgres" : Password = ""
        End Sub

        ''' <summary>Takes "host|port|database|user|password".</summary>
        Public Sub Convert(cParametros As String)
            Dim a = cParametros.Split("|"c)
            Host = a(0) : Port = a(1) : Database = a(2) : User = a(3) : Password = a(4)
        End Sub

        ''' <summary>The store's own database, whose host and database the program's start sets.</summary>
        Public Class Loja
            Inherits maxConexaoParametros

            Public Overrides Sub SetDefault()
                MyBase.SetDefault()
                Host = "127.0.0.1" : Database = "cs_cardapio"
            End Sub
        End Class
    End Class

    ''' <summary>Holds the connection string exactly as it was set; each open connects with it.</summary>
    Public Class maxSqlConn
        Public Property ConnectionString As String
    End Class

    ''' <summary>A DataTable whose rows are reached by number.</summary>
    Public Class DataTable
        Inherits System.Data.DataTable

        Default Public ReadOnly Property Item(nRow As Integer) As DataRow
            Get
                Return Rows(nRow)
            End Get
        End Property
    End Class

    Public Class maxConexao
        Implements IDisposable

        Public Enum eSendError
            Show
            Log
        End Enum

        Public Property mxSendError As eSendError = eSendError.Show
        Public Property mxErro As Boolean
        Public Property mxErroMsg As String = ""
        Public Property mxTransMode As Boolean = True
        Public ReadOnly Property mxSqlConn As New maxSqlConn
        Private oConn As NpgsqlConnection
        Private ReadOnly lNovo As Boolean

        ''' <summary>
        ''' The connection opens on first use. A new one (lNew) that mxOpen did not open is closed
        ''' again after each command; any other stays open until mxClose or Dispose.
        ''' </summary>
        Public Sub New(Optional nConnection As eConnection = eConnection.Local, Optional cAppName As String = "", Optional oOwner As Object = Nothing, Optional lNew As Boolean = False)
            lNovo = lNew
            With maxConexaoParametros.Values(nConnection)
                mxSqlConn.ConnectionString = $"Server={ .Host };Port={ .Port };Database={ .Database };ApplicationName={cAppName};User Id={ .User };Password={If(Empty(.Password), maxSTD.CS_SENHA, .Password)};"
            End With
        End Sub

        Public Sub mxOpen()
            mxClose()
            oConn = New NpgsqlConnection(mxSqlConn.ConnectionString)
            oConn.Open()
        End Sub

        Public Sub mxClose()
            If oConn IsNot Nothing Then oConn.Dispose()
            oConn = Nothing
        End Sub

        Public Function mxIsConnected() As Boolean
            Return oConn IsNot Nothing AndAlso oConn.State = ConnectionState.Open
        End Function

        Public Function mxRetDbName() As String
            Return New NpgsqlConnectionStringBuilder(mxSqlConn.ConnectionString).Database
        End Function

        ''' <summary>Runs the text (one or more statements), filling dt when given; values go as @p0, @p1 ….</summary>
        Friend Function Executa(cSql As String, dt As System.Data.DataTable, ParamArray aValores() As Object) As Boolean
            mxErro = False
            mxErroMsg = ""
            Dim lFechar = lNovo AndAlso Not mxIsConnected()
            Try
                If Not mxIsConnected() Then mxOpen()
                Using cmd As New NpgsqlCommand(cSql, oConn)
                    For i = 0 To aValores.Length - 1
                        cmd.Parameters.AddWithValue($"p{i}", aValores(i))
                    Next
                    If dt Is Nothing Then
                        cmd.ExecuteNonQuery()
                    Else
                        Using da As New NpgsqlDataAdapter(cmd)
                            da.Fill(dt)
                        End Using
                    End If
                End Using
            Catch ex As Exception
                mxErro = True
                mxErroMsg = ex.Message
                If mxSendError = eSendError.Log Then
                    SetWinLog("maxConexao", $"{ex.Message}{vbCrLf}{cSql}", EventLogEntryType.Error)
                Else
                    ShowMsg(ex.Message, False)
                End If
            Finally
                If lFechar Then mxClose()
            End Try
            Return Not mxErro
        End Function

        Public Function ExecuteSQL(cSql As String) As Boolean
            Return Executa(cSql, Nothing)
        End Function

        Public Function ExecuteSQL(cSql As String, ByRef dr As DataRow) As Boolean
            Dim dt As New DataTable
            dr = Nothing
            If Not Executa(cSql, dt) Then Return False
            If dt.Rows.Count > 0 Then dr = dt(0)
            Return True
        End Function

        Public Function ExecuteSQL(cSql As String, ByRef dt As DataTable) As Boolean
            dt = New DataTable
            Return Executa(cSql, dt)
        End Function

        Public Function ExecuteSQL(cSql As String, ByRef cErr As String, nOpcao As Integer) As Boolean
            Dim lOk = Executa(cSql, Nothing)
            cErr = mxErroMsg
            Return lOk
        End Function

        Public Function ExecuteSQL_DT(cSql As String) As DataTable
            Dim dt As DataTable = Nothing
            ExecuteSQL(cSql, dt)
            Return dt
        End Function

        ''' <summary>The field's value in the first row found, or Nothing. A three-letter table is an alias: "CFG" is MXCFGCFI.</summary>
        Public Function mxGetField(cTable As String, cField As String, cWhere As String, Optional oAux1 As Object = Nothing, Optional oAux2 As Object = Nothing) As Object
            Dim dr As DataRow = Nothing
            If cTable.Length = 3 Then cTable = $"MX{cTable}CFI"
            ExecuteSQL($"SELECT {cField} FROM {cTable} WHERE {cWhere} LIMIT 1", dr)
            If dr Is Nothing OrElse IsDBNull(dr(0)) Then Return Nothing
            Return dr(0)
        End Function

        ''' <summary>Logs every insert, update, delete and truncate of the tables that have SR_RECNO into MXRPLCFI.</summary>
        Public Sub CriaTriggers()
            ExecuteSQL("CREATE OR REPLACE FUNCTION mxrpl_log() RETURNS trigger LANGUAGE plpgsql AS $$ BEGIN
                INSERT INTO MXRPLCFI (CFITABRPL, CFIKEYRPL, CFIOPERPL, CFISTARPL, CFIDTPRPL)
                VALUES (UPPER(TG_TABLE_NAME), CASE TG_OP WHEN 'DELETE' THEN OLD.SR_RECNO WHEN 'TRUNCATE' THEN 0 ELSE NEW.SR_RECNO END, LEFT(TG_OP, 1), '', '');
                RETURN NULL; END $$")
            Dim dt As New DataTable
            Executa("SELECT table_name FROM information_schema.columns WHERE table_schema = 'public' AND column_name = 'sr_recno' AND table_name <> 'mxrplcfi'", dt)
            For Each dr As DataRow In dt.Rows
                ExecuteSQL($"DROP TRIGGER IF EXISTS mxrpl_row ON {dr(0)}; DROP TRIGGER IF EXISTS mxrpl_truncate ON {dr(0)};
                    CREATE TRIGGER mxrpl_row AFTER INSERT OR UPDATE OR DELETE ON {dr(0)} FOR EACH ROW EXECUTE FUNCTION mxrpl_log();
                    CREATE TRIGGER mxrpl_truncate AFTER TRUNCATE ON {dr(0)} FOR EACH STATEMENT EXECUTE FUNCTION mxrpl_log()")
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mxClose()
        End Sub
    End Class

    ''' <summary>A query's rows with a current row, and the SQL that saves a row copied into it.</summary>
    Public Class maxDataSet
        Private ReadOnly oConn As maxConexao
        Private dt As New DataTable
        Private nPos As Integer
        Private oRow As DataRow
        Private lNovo As Boolean
        Private ReadOnly lstCampos As New List(Of String)

        Public Property mxGrava_ESTLIS As Boolean

        Public Sub New(oConexao As maxConexao, nConnection As eConnection, oOwner As Object, nOpcao As Integer, lFlag As Boolean)
            oConn = oConexao
        End Sub

        ''' <summary>The table is named "MX" &amp; alias &amp; "CFI", and its columns are upper case.</summary>
        Public Sub mxOpenQuery(cAlias As String, cSql As String)
            dt = New DataTable With {.TableName = $"MX{cAlias}CFI"}
            oConn.Executa(cSql, dt)
            For Each c As DataColumn In dt.Columns
                c.ColumnName = c.ColumnName.ToUpper
            Next
            nPos = 0
            setRow(If(dt.Rows.Count > 0, dt(0), Nothing))
        End Sub

        Public ReadOnly Property mxRetTable As DataTable
            Get
                Return dt
            End Get
        End Property

        Public ReadOnly Property mxRetRow As DataRow
            Get
                Return oRow
            End Get
        End Property

        Public Function mxEof() As Boolean
            Return nPos >= dt.Rows.Count
        End Function

        Public Sub mxSkip(nRows As Integer)
            nPos += nRows
            setRow(If(nPos < dt.Rows.Count, dt(nPos), Nothing))
        End Sub

        Public Function mxFieldValue(cField As String) As Object
            Return oRow(cField)
        End Function

        Public Sub setRow(dr As DataRow)
            oRow = dr
            lNovo = False
            lstCampos.Clear()
        End Sub

        ''' <summary>
        ''' Copies the row's fields into a new row (lAppend) or the current one. A field that this
        ''' table lacks throws the DataRow's own "Column 'X' does not belong to table MX…CFI.".
        ''' </summary>
        Public Sub Repl_Field(drOrigem As DataRow, lAppend As Boolean, oAux As Object, lstExcluir As List(Of String), lSkipRecno As Boolean)
            If lAppend Then
                setRow(dt.NewRow)
                dt.Rows.Add(oRow)
                lNovo = True
            End If
            For Each c As DataColumn In drOrigem.Table.Columns
                Dim cCampo = c.ColumnName.ToUpper
                If lstExcluir.Contains(cCampo) OrElse (lSkipRecno AndAlso cCampo = "SR_RECNO") Then Continue For
                oRow(cCampo) = drOrigem(c)
                lstCampos.Add(cCampo)
            Next
        End Sub

        Public Sub setRecnoReplicacao(nRecno As Long)
            oRow("SR_RECNO") = nRecno
            If Not lstCampos.Contains("SR_RECNO") Then lstCampos.Add("SR_RECNO")
        End Sub

        ''' <summary>
        ''' The statement that saves the current row, not run: INSERT … RETURNING SR_RECNO for a
        ''' new row, UPDATE … WHERE SR_RECNO for a changed one. Images (bytea) are copied apart.
        ''' </summary>
        Public Function mxUnlock(cAux As String) As String
            Dim aCampos = lstCampos.Where(Function(c) Not TypeOf oRow(c) Is Byte()).ToList
            If lNovo Then
                Return $"INSERT INTO {dt.TableName} ({String.Join(",", aCampos)}) VALUES ({String.Join(",", aCampos.Select(Function(c) SqlValor(oRow(c))))}) RETURNING SR_RECNO"
            End If
            Dim aSet = aCampos.Where(Function(c) c <> "SR_RECNO").Select(Function(c) $"{c} = {SqlValor(oRow(c))}")
            Return $"UPDATE {dt.TableName} SET {String.Join(",", aSet)} WHERE SR_RECNO = {SqlValor(oRow("SR_RECNO"))}"
        End Function

        Private Shared Function SqlValor(oValor As Object) As String
            If IsDBNull(oValor) Then Return "NULL"
            If TypeOf oValor Is String Then Return $"'{oValor.Replace("'", "''")}'"
            If TypeOf oValor Is Date Then Return $"'{oValor:yyyy-MM-dd HH:mm:ss}'"
            Return System.Convert.ToString(oValor, CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class maxNet
        Public Shared Function dbSchemaExists(cSchema As String, nConnection As eConnection, oConn As maxConexao) As Boolean
            Dim dt As New DataTable
            Return oConn.Executa("SELECT 1 FROM information_schema.schemata WHERE schema_name = @p0", dt, cSchema) AndAlso dt.Rows.Count > 0
        End Function

        Public Shared Function dbTableExists(cTable As String, oAux As Object, nConnection As eConnection, oConn As maxConexao) As Boolean
            Dim dt As New DataTable
            Return oConn.Executa("SELECT 1 FROM information_schema.tables WHERE table_name = LOWER(@p0)", dt, cTable) AndAlso dt.Rows.Count > 0
        End Function
    End Class

    Public Class maxDIC
        ''' <summary>The table's fields on the store's database, in order, SR_RECNO included.</summary>
        Public Shared Function dicRetFields(cTable As String, oAux1 As Object, oAux2 As Object, cAux As String) As String
            Dim dt As New DataTable
            Using oConn As New maxConexao(eConnection.Local, "maxDIC") With {.mxSendError = maxConexao.eSendError.Log}
                oConn.Executa("SELECT UPPER(column_name) FROM information_schema.columns WHERE table_schema = 'public' AND table_name = LOWER(@p0) ORDER BY ordinal_position", dt, cTable)
            End Using
            Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(dr) dr(0)))
        End Function
    End Class
End Namespace
