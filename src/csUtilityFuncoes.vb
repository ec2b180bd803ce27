' Shared helpers for csUtility: panel styling, a grid message log, a timed popup and the startup
' check. utiInit first needs a lock file that can be deleted, then recreates it and holds it open.
' It records or verifies this copy's identity (machine name and working folder) in MXCIICFI under
' code "UTI", then writes a reference value and touches the control file. It returns True only
' when all of that completes. utiUpdControl rewrites MXUTICFI.CTR, throttled to once every ten
' seconds unless a transaction line is given.
Imports maxUtilitarios.Componentes.Configuracoes
Imports maxUtilitarios.Componentes.BancoDados
Imports maxUtilitarios.Extensoes
Imports System.IO
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.DotNetBar
Imports System.Drawing
Imports System.Windows.Forms
Imports Tulpep.NotificationWindow

Module csUtilityFuncoes
    Const cAppName As String = "UTI"

    Public Sub DefPadraoComponents(oControl As Control)
        Dim oCor As Color = Color.FromArgb(227, 235, 246)
        Dim oCorFont As Color = Color.FromArgb(43, 43, 43)

        With CType(oControl, ExpandablePanel)
            .TitleHeight = 40
            .TitleStyle.Border = eBorderType.None
            .TitleStyle.BackColor1.Color = oCor
            .TitleStyle.BackColor2.Color = oCor
            .TitleStyle.ForeColor.Color = oCorFont
            .TitleStyle.MarginLeft = 10
            .TitleStyle.Alignment = StringAlignment.Near

            .TitleStyle.Font = New Font("Segoe UI Semibold", 12, FontStyle.Regular)

            .Style.BackColor1.Color = Color.White
            .Style.BackColor2.Color = Color.White
            .ExpandButtonVisible = False

            ' A non-empty Tag is what gives the panel a sunken border.
            If Empty(.Tag) Then
                .Style.Border = eBorderType.None
            Else
                .Style.Border = eBorderType.Sunken
            End If
        End With
    End Sub

    Public Sub AtualizaGrid(grAux As DataGridViewX, cMsg As String)
        ' Expects a DataTable with a DES column; inserting at index 0 keeps the newest message on
        ' top, and row 0 is then selected.
        Dim dt As DataTable = grAux.DataSource
        Dim dr As DataRow

        dr = dt.NewRow

        dr("DES") = cMsg

        dt.Rows.InsertAt(dr, 0)
        grAux.DataSource = dt

        If grAux.Rows.Count > 0 Then
            grAux.ClearSelection()

            grAux.Rows(0).Selected = True

            grAux.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        End If
    End Sub

    Public Sub MostraNotificacao(cTxt As String)
        Dim popup As New PopupNotifier With {
        .TitleText = "Cysania Menu - IFood",
        .ContentText = ControlChars.CrLf & cTxt,
        .IsRightToLeft = False,
        .ShowCloseButton = True,
        .Image = My.Resources.cysania_adm,
        .BodyColor = Color.Black
    }

        popup.ContentFont = New Font(popup.ContentFont.Name, 11)
        popup.TitleFont = New Font(popup.TitleFont.Name, 12, FontStyle.Bold)

        popup.ShowGrip = False

        popup.TitleColor = Color.White
        popup.ContentColor = Color.Gray

        popup.BorderColor = Color.Black
        popup.ImageSize = New Size(110, 70)
        popup.ImagePadding = New System.Windows.Forms.Padding(10)
        popup.ContentHoverColor = Color.Gray
        popup.HeaderHeight = 1

        popup.Delay = 10000

        popup.Popup()

        ' Pumps the message loop for about 2.5 seconds (5 × 500 ms) so the popup can paint while
        ' the caller waits.
        For i = 1 To 5
            Application.DoEvents()
            mxSleep(500)
        Next

        My.Computer.Audio.Stop()

    End Sub

    ''' <summary>
    ''' nFile returns the open lock file for the caller to keep; whenever the result is False, the
    ''' Finally closes it, including after Exit Function inside the Try.
    ''' </summary>
    Function utiInit(ByRef nFile As FileStream, ByVal mxConn As maxConexao) As Boolean
        Dim lOk As Boolean = False

        Dim cCmd As String = "INSERT INTO MXCIICFI ( CFICODCII, CFINIDCII ) VALUES ( '{0}', '{1}' )"
        Dim cUpd As String = "UPDATE MXCIICFI SET CFINIDCII = '{1}' WHERE CFICODCII = '{0}'"

        nFile = Nothing

        Try
            Dim cFile As String

            Dim cAux As String
            Dim cID As String

            ' ---------
            ' Se estiver cancelando...
            Dim cArg() As String = Environment.GetCommandLineArgs

            ' Index 0 of GetCommandLineArgs is the executable, so the first user argument, or
            ' Nothing, is stored as parameter 1.
            csParametro(1, If(cArg.Length >= 2, cArg(1), Nothing))

            If Not csConfParametro("/SID") Then
                ' ---------
                ' Se não estiver cancelando...
                cFile = String.Format("MXUTI{0}.CNX", StrZero(maxCFG.CFINLJCTR, 3))

                Do While True
                    ' If the lock file survives deletion, another instance is assumed to own it;
                    ' Cancel makes utiInit return False.
                    mxFDel(cFile)

                    If Not File.Exists(cFile) Then
                        Exit Do
                    End If

                    cAux = String.Format("Atenção !" & "{0}" & "{1}" &
                              "Outro terminal está configurado" & "{2}" &
                              "para operar como roteador" & "{3}" &
                              "do módulo ", ControlChars.CrLf, ControlChars.CrLf, ControlChars.CrLf, ControlChars.CrLf)

                    cAux &= If(maxSTD.CNX_MASTER, "Master.", "On-line.")

                    If MsgBox(cAux, MsgBoxStyle.RetryCancel) = MsgBoxResult.Cancel Then
                        Exit Function
                    End If
                Loop

                nFile = mxFCreate(cFile)
            End If

            cID = mxConn.mxGetField("MXCIICFI", "TRIM( CFINIDCII )", String.Format("CFICODCII = '{0}'", cAppName))

            ' /ID mode only registers the identity and returns False, so startup does not
            ' continue; /ID /INFO just shows the stored ID.
            If csConfParametro("/ID") Then
                If csConfParametro(, 2) AndAlso csParametro(2).ToUpper = "/INFO" Then
                    MsgBox("ID: " & uti_IDInfo(cID))
                    Exit Function
                End If

                If Empty(cID) Then
                    mxConn.ExecuteSQL(String.Format(cCmd, cAppName, uti_SqlStr(uti_ID())))
                Else
                    mxConn.ExecuteSQL(String.Format(cUpd, cAppName, uti_SqlStr(uti_ID())))
                End If

                MsgBox("ID criado para o csUtility.")

            Else
                If Empty(cID) Then
                    cID = uti_ID()
                    mxConn.ExecuteSQL(String.Format(cCmd, cAppName, uti_SqlStr(cID)))
                Else
                    ' A stored ID from another machine or folder is replaced only if strToArray
                    ' splits it into three "|" parts; otherwise startup stops with the message
                    ' below.
                    If Not (cID = uti_ID()) Then
                        If strToArray(uti_IDInfo(cID), "|").GetLength(0) = 3 Then
                            mxConn.ExecuteSQL(String.Format(cUpd, cAppName, uti_SqlStr(uti_ID())))
                        Else
                            MsgBox(String.Format("ID do csUtility não é válido!" & "{0}" &
                                  "{1}" &
                                  "O csUtility já está sendo executado ou configurado em outra pasta." & "{2}" &
                                  "Utilize csUtility /ID para criar a definição.", ControlChars.CrLf, ControlChars.CrLf, ControlChars.CrLf))

                            Exit Function
                        End If
                    End If
                End If

                uti_StartReference(mxConn)
                utiUpdControl()

                lOk = True
            End If

        Finally
            If Not lOk AndAlso Not nFile Is Nothing Then
                nFile.Close()
            End If
        End Try

        Return lOk
    End Function

    Private Sub uti_StartReference(ByVal mxConn As maxConexao)
        ' Keeps the last 12 characters of DateInSeconds(Now)*1000 as text (Trim drops the sign
        ' space from Str), so 1234567890123456 becomes 567890123456.
        Dim nRef As Double = Val(Right(Trim(Str(DateInSeconds(Now()) * 1000)), 12))

        mxConn.ExecuteSQL("UPDATE MXCIICFI SET CFIREFCII = " & NumToStr(nRef) & String.Format(" WHERE CFICODCII = '{0}'", cAppName))
    End Sub

    Private Function uti_ID() As String
        ' Two copies on one machine differ only by working folder, so the ID is per folder.
        Return Trim(Environment.MachineName & "|" & Directory.GetCurrentDirectory())
    End Function

    Private Function uti_SqlStr(cAux As String) As String
        ' Doubles apostrophes so that C:\a'b is written as 'C:\a''b' inside the SQL literal.
        Return cAux.Replace("'", "''")
    End Function

    Private Function uti_IDInfo(cAux) As String
        Return cAux
    End Function


    Public cControl As String = "MXUTICFI.CTR"
    ''' <summary>
    ''' The default value makes the first utiUpdControl call always write.
    ''' </summary>
    Private cCSW_Control As DateTime = Nothing

    Public Sub utiUpdControl(Optional cTrans As String = Nothing)
        ' Without cTrans the file is only recreated empty, at most once per ten seconds by
        ' ElapTime; with cTrans it is always replaced by that single line.
        If cCSW_Control = Nothing OrElse Not (cTrans Is Nothing) OrElse ElapTime(cCSW_Control, Now()) > "00:00:10" Then
            If cTrans Is Nothing Then
                mxFCreate(cControl).Close()
            Else
                mxFDel(cControl)
                mxFAddLine(cControl, cTrans)
            End If

            cCSW_Control = Now()
        End If
    End Sub
End Module
