''' <summary>
''' A dialog that steps through a list of document-type IDs and runs one operation, chosen at
''' construction, on each: register, annul or finalize a series, through a shared ClsGerirSeries
''' object. The constructor turns the operation code into one of three flags and sets the button
''' caption. MostraEstaSerie loads the current ID into that object, fills the controls, works out
''' the series state and enables inputs and buttons to match. bt_executa_Click validates, asks for
''' confirmation, calls the matching method and then moves on or closes. The Load handler indexes
''' the list straight away, so the list must hold at least one ID.
''' </summary>
Public Class frmDados

    Private m_ObSerie As ClsGerirSeries
    Private m_Titulo As String
    Private m_TipoDocID As Long
    ''' <summary>
    ''' A 1-based position into m_Lista. m_TotalSeries is read once in the constructor, so the
    ''' counter does not follow later changes to the list's size.
    ''' </summary>
    Private m_CurrentSerie As Integer
    Private m_TotalSeries As Integer

    ''' <summary>
    ''' These four flags are recomputed for every series shown, from its validation code and state
    ''' string. At most one of them can be true.
    ''' </summary>
    Private m_SerieAberta As Boolean
    Private m_SerieRegistada As Boolean
    Private m_SerieAnulada As Boolean
    Private m_SerieFinalizada As Boolean
    ''' <summary>
    ''' The constructor sets one of these flags for codes 0 to 4. Any other code leaves all three
    ''' false, so the execute button can never be enabled.
    ''' </summary>
    Private m_opRegistar As Boolean
    Private m_opAnular As Boolean
    Private m_opFinalizar As Boolean


    Private m_Lista As IList(Of Long)
    Private m_Operacao As Integer

    Public Sub New(ByVal nOp As Integer, ByRef oserie As ClsGerirSeries, ByRef oLista As List(Of Long), ByVal sTitulo As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        m_ObSerie = oserie
        m_Titulo = sTitulo
        m_Lista = oLista
        Me.Text = m_Titulo
        m_CurrentSerie = 1
        m_TotalSeries = oLista.Count
        bt_previous.Visible = False
        bt_next.Visible = False
        m_Operacao = nOp
        m_opAnular = False
        m_opFinalizar = False
        m_opRegistar = False
        Select Case m_Operacao
            Case 0, 1
                Me.bt_executa.Text = "Registar Série"
                m_opRegistar = True
            Case 2

                Me.bt_executa.Text = "Anular Série"
                m_opAnular = True
            Case 3, 4
                Me.bt_executa.Text = "Finalizar Série"
                m_opFinalizar = True

        End Select
    End Sub

    Private Sub frmDados_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        MostraEstaSerie()
    End Sub

    Private Sub MostraEstaSerie()
        ' Converts the 1-based position into the list's 0-based index.
        m_TipoDocID = m_Lista(m_CurrentSerie - 1)
        m_SerieAberta = False
        m_SerieAnulada = False
        m_SerieFinalizada = False
        m_SerieRegistada = False

        ' When the lookup fails, the form shows the raw ID and the object's message and disables
        ' every input and the execute button. The navigation state below is still updated, so the
        ' user can move to another series.
        If Not m_ObSerie.GetInfTipoDocumento(m_TipoDocID) Then
            Info_Nif.Text = m_ObSerie.EmpresaNIF
            Info_Serie.Text = "ID=" & m_TipoDocID
            Info_Tipo.Text = "(ERRO)"
            Ecr_DataInicial.Value = Now()
            Ecr_NumInicial.Value = 0
            Ecr_NumInicial.Enabled = False
            Ecr_DataInicial.Enabled = False
            bt_executa.Enabled = False
            lblMsg.Text = m_ObSerie.Mensagem
        Else
            With m_ObSerie
                Info_Nif.Text = .EmpresaNIF
                Info_Serie.Text = .CodigoSerie & " (" & .DesignInterna & ")"
                Info_Tipo.Text = .TipoDocString & " - " & .TipoDocDesign
                ' With no stored start date the field falls back to now, which also passes the
                ' "not before today" check in bt_executa_Click.
                If .DataIniSerie.Trim.Length > 0 Then
                    Ecr_DataInicial.Value = CDate(.DataIniSerie)
                Else
                    Ecr_DataInicial.Value = Now()
                End If
                If m_opRegistar Then
                    lblNum.Text = "Início da numeração sequencial :"
                    ' Proposes the stored start number, or 1, which is the lowest value
                    ' bt_executa_Click accepts.
                    If .NumIniSerie > 0 Then
                        Ecr_NumInicial.Value = .NumIniSerie
                    Else
                        Ecr_NumInicial.Value = 1
                    End If
                    lblData.Visible = True
                    Ecr_DataInicial.Visible = True
                Else
                    Ecr_NumInicial.Value = .lastNumSerie
                    lblNum.Text = "Número do último documento :"
                    lblData.Visible = False
                    Ecr_DataInicial.Visible = False
                End If

                ' An open series has no validation code and an empty state. The other three states
                ' need a code plus "A", "N" or "F". A series with a code but an empty state sets
                ' no flag and falls through to the "invalid" message below.
                m_SerieAberta = (.CodValidacaoSerie.Length = 0) And (.EstadoSerieString = "")
                m_SerieRegistada = .CodValidacaoSerie.Length > 0 And (.EstadoSerieString = "A")
                m_SerieAnulada = .CodValidacaoSerie.Length > 0 And (.EstadoSerieString = "N")
                m_SerieFinalizada = .CodValidacaoSerie.Length > 0 And (.EstadoSerieString = "F")
                ' Date and number can be edited only for an open series, and only when
                ' registering.
                Ecr_NumInicial.Enabled = (m_SerieAberta And m_opRegistar)
                Ecr_DataInicial.Enabled = (m_SerieAberta And m_opRegistar)

            End With

            If m_SerieRegistada Or m_SerieFinalizada Or m_SerieAnulada Then
                Select Case m_ObSerie.EstadoSerieString
                    Case "F"
                        lblMsg.Text = "Estado [ FINALIZADA ]  -  Código de validação [ " & m_ObSerie.CodValidacaoSerie & " ]"
                    Case "N"
                        lblMsg.Text = "Estado [ ANULADA ] -  Código de validação [ " & m_ObSerie.CodValidacaoSerie & " ]"
                    ' Only "A" reaches this branch, since the enclosing test admits just the three
                    ' coded states.
                    Case Else
                        lblMsg.Text = "Estado [ ATIVA ]  -  Código de validação [ " & m_ObSerie.CodValidacaoSerie & " ]"
                End Select
            Else
                If m_SerieAberta Then
                    If m_opRegistar Then
                        lblMsg.Text = "Indicar data e número previstos para o início da série..."
                    Else
                        lblMsg.Text = "Esta série não está registada..."
                    End If
                Else
                    lblMsg.Text = "Informação sobre estado da série é inválida..."
                End If
            End If
            ' Execute is allowed for an open series when registering, or for an active ("A")
            ' series when annulling or finalizing. Already annulled or finalized series stay
            ' locked.
            bt_executa.Enabled = ((m_SerieAberta) And m_opRegistar) Or (m_SerieRegistada And m_opAnular) Or (m_SerieRegistada And m_opFinalizar)
            If m_opAnular Then
                lblInfo.Text = "ANULAR SÉRIE(S) - " & Me.m_CurrentSerie.ToString & " / " & m_TotalSeries
            Else
                If m_opFinalizar Then
                    lblInfo.Text = "FINALIZAR SÉRIE(S) - " & Me.m_CurrentSerie.ToString & " / " & m_TotalSeries
                Else
                    lblInfo.Text = "REGISTAR SÉRIE(S) - " & Me.m_CurrentSerie.ToString & " / " & m_TotalSeries
                End If
            End If

        End If
        ' Navigation bounds are kept here rather than in the click handlers. For example, with 3
        ' series at position 3, Next is disabled and Previous is enabled.
        Me.bt_previous.Visible = (m_TotalSeries > 1)
        Me.bt_next.Visible = (m_TotalSeries > 1)
        Me.bt_next.Enabled = (m_CurrentSerie <> m_TotalSeries)
        Me.bt_previous.Enabled = (m_CurrentSerie > 1)

    End Sub
    Private Sub bt_Cancel_Click(sender As Object, e As EventArgs) Handles bt_Cancel.Click
        ' Cancel is the only path that closes a multi-series dialog, so callers get Cancel even
        ' after some series were processed successfully.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub bt_executa_Click(sender As System.Object, e As System.EventArgs) Handles bt_executa.Click
        Dim msg As String = ""
        Dim resp As Boolean = False
        Dim cancelado As Boolean = False
        Dim enviado As Boolean = False

        If m_opRegistar Then
            resp = True
            ' Both checks always run. If both fail, the date message overwrites the number
            ' message.
            If Me.Ecr_NumInicial.Value < 1 Then
                resp = False
                msg = "Numero inicial da série tem de ser maior ou igual a 1..."
            End If
            ' Zero-padded yyyy-MM-dd strings sort the same way as the dates they represent, so
            ' this compares calendar days and ignores the time of day.
            If Me.Ecr_DataInicial.Value.ToString("yyyy-MM-dd") < Now.ToString("yyyy-MM-dd") Then
                resp = False
                msg = "Data prevista para o início da série tem de ser supeior ou igual à data de hoje"
            End If
            If resp Then
                cancelado = (MsgBox("Confirma o registo desta série?", MsgBoxStyle.YesNo, Me.m_Titulo) = MsgBoxResult.No)
                If Not cancelado Then
                    m_ObSerie.DefaultDate = Me.Ecr_DataInicial.Value
                    ' Marks that the service was actually called, so a failure afterwards also
                    ' shows the request and reply.
                    enviado = True
                    resp = m_ObSerie.RegistarSerie(Me.Ecr_DataInicial.Value, CLng(Me.Ecr_NumInicial.Value))
                    If resp Then
                        msg = "Série registada com sucesso..."
                    Else
                        msg = m_ObSerie.Mensagem
                    End If
                End If
            End If
        Else
            If m_opFinalizar Then
                If Not m_SerieRegistada Then
                    resp = False
                    msg = "Só podem ser finalizadas as séries ativas..."
                Else
                    cancelado = (MsgBox("Confirma a finalização desta série?", MsgBoxStyle.YesNo, Me.m_Titulo) = MsgBoxResult.No)
                    If Not cancelado Then
                        enviado = True
                        resp = m_ObSerie.FinalizarSerie
                        If resp Then
                            msg = "Série finalizada com sucesso..."
                        Else
                            msg = m_ObSerie.Mensagem
                        End If
                    End If
                End If
            ElseIf m_opAnular Then
                If Not m_SerieRegistada Then
                    resp = False
                    msg = "Só podem ser anuladas as séries ativas..."
                Else
                    cancelado = (MsgBox("Confirma a anulação desta série?", MsgBoxStyle.YesNo, Me.m_Titulo) = MsgBoxResult.No)
                    If Not cancelado Then
                        enviado = True
                        resp = m_ObSerie.AnularSerie
                        If resp Then
                            msg = "Série anulada com sucesso..."
                        Else
                            msg = m_ObSerie.Mensagem
                        End If
                    End If
                End If
            End If
        End If

        ' When the user answers No, nothing is shown and the form stays on the same series.
        If Not cancelado Then
            If Not resp Then
                MsgBox(msg, MsgBoxStyle.Critical, Me.m_Titulo)
                ' After a failed call to the service, show its request and reply files
                ' (S_SERIE_<id>.xml and R_SERIE_<id>.xml).
                If enviado Then
                    Dim fMsg As New frmMsg("_SERIE_" & m_TipoDocID.ToString)
                    fMsg.ShowDialog()
                End If
            Else
                MsgBox(msg, MsgBoxStyle.Information, Me.m_Titulo)
                ' After a success the form advances. On the last series the index does not move,
                ' so the redraw shows the same series in its new state, and execute becomes
                ' disabled.
                If (m_CurrentSerie < m_TotalSeries) Then
                    m_CurrentSerie += 1
                End If
                ' Only a single-series list closes automatically with OK. Longer lists stay open
                ' for the next series.
                If (m_TotalSeries = 1) Then
                    Me.DialogResult = DialogResult.OK
                    Me.Close()
                Else
                    MostraEstaSerie()
                End If
            End If
        End If

    End Sub

    Private Sub bt_next_Click(sender As System.Object, e As System.EventArgs) Handles bt_next.Click
        ' There is no bounds check here. MostraEstaSerie keeps Next disabled at the last position.
        Me.m_CurrentSerie += 1
        MostraEstaSerie()
    End Sub

    Private Sub bt_previous_Click(sender As System.Object, e As System.EventArgs) Handles bt_previous.Click
        ' As with Next, Previous is disabled at position 1, which stops the index going below 1.
        Me.m_CurrentSerie -= 1
        MostraEstaSerie()
    End Sub

End Class
