Imports System.Text
Imports System.Security.Cryptography

Namespace Cyraren

    ''' <summary>
    ''' Gera o código de segurança de um texto sob uma chave (HMAC-SHA256 em hexadecimal). Só
    ''' cifra: não existe operação inversa.
    ''' </summary>
    Public Class cls2004Criptar

        Private m_Valido As Boolean
        Private m_CodigoSeguranca As String = ""

        Public ReadOnly Property Valido() As Boolean
            Get
                Valido = m_Valido
            End Get
        End Property

        Public ReadOnly Property CodigoSeguranca() As String
            Get
                CodigoSeguranca = m_CodigoSeguranca
            End Get
        End Property

        ' Texto ou chave vazios deixam Valido a False e o código vazio.
        Public Sub DoEncrypta(sTexto As String, sChave As String)
            m_Valido = False
            m_CodigoSeguranca = ""
            If String.IsNullOrEmpty(sTexto) Or String.IsNullOrEmpty(sChave) Then Exit Sub
            Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(sChave))
                Dim bCodigo As Byte() = hmac.ComputeHash(Encoding.UTF8.GetBytes(sTexto))
                m_CodigoSeguranca = BitConverter.ToString(bCodigo).Replace("-", "")
            End Using
            m_Valido = True
        End Sub

    End Class

End Namespace
