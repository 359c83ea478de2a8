''' <summary>
''' Dialog that shows, for one document ID, the request that was sent and the response that came
''' back. Both are read as plain text from files beside the executable, and a missing or unreadable
''' file shows placeholder text.
''' </summary>
Public Class frmMsg
    Private m_FileResposta As String
    Private m_FileEnvio As String
    Public Sub New(ByVal DocID As String)
        Dim versao As String = ""

        ' Esta chamada é exigida pelo Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        With My.Application.Info.Version
            versao = .Major & "." & .Minor & "." & .Build
        End With
        ' Appends the version to the designer title, so a title "X" with version 1.2.3 becomes "X
        ' v1.2.3".
        versao = Me.Text & " v" & versao
        Me.Text = versao

        Me.Label1.Text = "Análise de Pedidos/Resposta na Comunicação "
        Me.lblDoc.Text = "Doc ID = " & vbCrLf & DocID
        ' Response files use the "R" prefix and sent requests use "S", both as DocID plus ".xml".
        m_FileResposta = Application.StartupPath & "\R" & DocID & ".xml"
        m_FileEnvio = Application.StartupPath & "\S" & DocID & ".xml"

        Try

            ' Plain-text loading shows the XML raw instead of parsing it as rich text.
            Me.eMsg.LoadFile(m_FileEnvio, RichTextBoxStreamType.PlainText)
        Catch ex As Exception
            Me.eMsg.Text = "Documento s/ informação de Envio"
        End Try

        Try
            Me.eResp.LoadFile(m_FileResposta, RichTextBoxStreamType.PlainText)
        Catch ex As Exception
            Me.eResp.Text = "Documento s/ resposta"
        End Try


    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

End Class
