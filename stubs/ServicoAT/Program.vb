' STAND-IN do webservice de séries da AT (modo de teste), só para correr e testar o SeriesAT sem
' acesso à AT. HTTPS em 127.0.0.1:722 com certificado de cliente obrigatório, emitido pela AC que
' este programa cria no primeiro arranque, tal como o certificado do servidor, o certificado de
' cliente TesteWebservices.pfx e a chave de cifra ChaveCifraPublicaAT2027.cer (a chave privada fica
' só aqui). Decifra o UsernameToken do WS-Security e trata registarSerie, anularSerie,
' finalizarSerie e consultarSeries sobre as séries guardadas em series.txt na pasta dos dados.
' Uso: ServicoAT <pasta dos dados> <utilizador NIF/subutilizador> <password> <pasta do programa>...
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Server.Kestrel.Https
Imports Microsoft.Extensions.Logging

Module ServicoAT

    Private Const SENHA_CLIENTE As String = "TESTEwebservice"

    Private Class Serie
        Public Nif, Serie, TipoSerie, ClasseDoc, TipoDoc, NumInicialSeq, DataInicio, CodValidacao, Estado, SeqUltimoDoc As String
    End Class

    Private m_PastaDados As String
    Private m_Utilizador As String
    Private m_Password As String
    Private m_CA As X509Certificate2
    Private m_Cifra As X509Certificate2
    Private m_Series As New List(Of Serie)
    Private ReadOnly m_Bloqueio As New Object

    Sub Main(args As String())
        If args.Length < 4 Then
            System.Console.Error.WriteLine("Uso: ServicoAT <pasta dos dados> <utilizador NIF/subutilizador> <password> <pasta do programa>...")
            Environment.Exit(2)
        End If
        m_PastaDados = args(0)
        m_Utilizador = args(1)
        m_Password = args(2)
        Directory.CreateDirectory(m_PastaDados)
        If Not File.Exists(Ficheiro("ca.crt")) Then CriarCertificados()
        For Each sPasta As String In args.Skip(3)
            File.Copy(Ficheiro("TesteWebservices.pfx"), Path.Combine(sPasta, "TesteWebservices.pfx"), True)
            File.Copy(Ficheiro("ChaveCifraPublicaAT2027.cer"), Path.Combine(sPasta, "ChaveCifraPublicaAT2027.cer"), True)
        Next
        m_CA = X509CertificateLoader.LoadCertificateFromFile(Ficheiro("ca.crt"))
        m_Cifra = X509CertificateLoader.LoadPkcs12FromFile(Ficheiro("cifra.pfx"), "")
        Dim oServidor As X509Certificate2 = X509CertificateLoader.LoadPkcs12FromFile(Ficheiro("servidor.pfx"), "")
        If File.Exists(Ficheiro("series.txt")) Then
            For Each sLinha As String In File.ReadAllLines(Ficheiro("series.txt"))
                Dim s As String() = sLinha.Split(";"c)
                m_Series.Add(New Serie With {.Nif = s(0), .Serie = s(1), .TipoSerie = s(2), .ClasseDoc = s(3), .TipoDoc = s(4),
                             .NumInicialSeq = s(5), .DataInicio = s(6), .CodValidacao = s(7), .Estado = s(8), .SeqUltimoDoc = s(9)})
            Next
        End If

        Dim oConstrutor As WebApplicationBuilder = WebApplication.CreateBuilder()
        oConstrutor.Logging.ClearProviders()
        oConstrutor.WebHost.ConfigureKestrel(
            Sub(k) k.Listen(IPAddress.Loopback, 722,
                Sub(l) l.UseHttps(
                    Sub(h)
                        h.ServerCertificate = oServidor
                        h.ClientCertificateMode = ClientCertificateMode.RequireCertificate
                        h.ClientCertificateValidation = Function(c, cadeia, erros) ClienteValido(c)
                    End Sub)))
        Dim oServico As WebApplication = oConstrutor.Build()
        oServico.MapPost("/SeriesWSService", New RequestDelegate(AddressOf Atender))
        System.Console.WriteLine("ServicoAT à escuta em https://127.0.0.1:722/SeriesWSService")
        oServico.Run()
    End Sub

    Private Function Ficheiro(sNome As String) As String
        Return Path.Combine(m_PastaDados, sNome)
    End Function

    ' Só são aceites certificados de cliente emitidos pela AC deste programa.
    Private Function ClienteValido(oCliente As X509Certificate2) As Boolean
        Using oCadeia As New X509Chain()
            oCadeia.ChainPolicy.TrustMode = X509ChainTrustMode.CustomRootTrust
            oCadeia.ChainPolicy.CustomTrustStore.Add(m_CA)
            oCadeia.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
            Return oCadeia.Build(oCliente)
        End Using
    End Function

    Private Sub CriarCertificados()
        Dim dInicio As DateTimeOffset = DateTimeOffset.UtcNow.AddDays(-1)
        Dim dFim As DateTimeOffset = dInicio.AddYears(5)
        Using oChaveCA As RSA = RSA.Create(2048)
            ' Cada AC tem um nome novo, para que o Mono confie nela mesmo que já conheça uma anterior.
            Dim oPedido As New CertificateRequest("CN=AC de teste do ServicoAT " & dInicio.ToString("yyyyMMddHHmmss"), oChaveCA, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            oPedido.CertificateExtensions.Add(New X509BasicConstraintsExtension(True, False, 0, True))
            oPedido.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.KeyCertSign Or X509KeyUsageFlags.CrlSign, True))
            oPedido.CertificateExtensions.Add(New X509SubjectKeyIdentifierExtension(oPedido.PublicKey, False))
            Using oCA As X509Certificate2 = oPedido.CreateSelfSigned(dInicio, dFim)
                Dim oNome As New SubjectAlternativeNameBuilder()
                oNome.AddDnsName("servicos.portaldasfinancas.gov.pt")
                Emitir(oCA, "CN=servicos.portaldasfinancas.gov.pt", {New X509BasicConstraintsExtension(False, False, 0, True),
                       New X509KeyUsageExtension(X509KeyUsageFlags.DigitalSignature Or X509KeyUsageFlags.KeyEncipherment, True),
                       New X509EnhancedKeyUsageExtension(New OidCollection From {New Oid("1.3.6.1.5.5.7.3.1")}, False), oNome.Build()},
                       "servidor.pfx", "")
                ' Sem extensões: o HttpClient do Mono não envia um certificado de cliente que as tenha.
                Emitir(oCA, "CN=TesteWebservices", {}, "TesteWebservices.pfx", SENHA_CLIENTE)
                Dim oCifra As X509Certificate2 = Emitir(oCA, "CN=ChaveCifraPublicaAT2027", {}, "cifra.pfx", "")
                File.WriteAllBytes(Ficheiro("ChaveCifraPublicaAT2027.cer"), oCifra.Export(X509ContentType.Cert))
                File.WriteAllText(Ficheiro("ca.crt"), oCA.ExportCertificatePem())
            End Using
        End Using
    End Sub

    Private Function Emitir(oCA As X509Certificate2, sNome As String, oExtensoes As X509Extension(), sFicheiro As String, sSenha As String) As X509Certificate2
        Using oChave As RSA = RSA.Create(2048)
            Dim oPedido As New CertificateRequest(sNome, oChave, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            For Each oExtensao As X509Extension In oExtensoes
                oPedido.CertificateExtensions.Add(oExtensao)
            Next
            Dim bSerie As Byte() = RandomNumberGenerator.GetBytes(16)
            bSerie(0) = bSerie(0) And &H7F
            Using oEmitido As X509Certificate2 = oPedido.Create(oCA, oCA.NotBefore, oCA.NotAfter, bSerie)
                Dim oComChave As X509Certificate2 = oEmitido.CopyWithPrivateKey(oChave)
                File.WriteAllBytes(Ficheiro(sFicheiro), oComChave.Export(X509ContentType.Pkcs12, sSenha))
                Return oComChave
            End Using
        End Using
    End Function

    Private Async Function Atender(oContexto As HttpContext) As Task
        Dim sPedido As String
        Using oLeitor As New StreamReader(oContexto.Request.Body, Encoding.UTF8)
            sPedido = Await oLeitor.ReadToEndAsync()
        End Using
        Dim sResposta As String
        SyncLock m_Bloqueio
            sResposta = Responder(XDocument.Parse(sPedido))
        End SyncLock
        oContexto.Response.ContentType = "text/xml; charset=utf-8"
        Await oContexto.Response.WriteAsync(sResposta, Encoding.UTF8)
    End Function

    Private Function Valor(xPai As XContainer, sNome As String) As String
        Dim xElemento As XElement = xPai.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = sNome)
        Return If(xElemento Is Nothing, "", xElemento.Value.Trim())
    End Function

    ' Decifra o UsernameToken: o Nonce é a chave AES-128 cifrada com RSA PKCS#1 v1.5; Password e
    ' Created vêm cifrados com essa chave em AES ECB com PKCS7, tudo em Base64.
    Private Function Autenticado(xPedido As XDocument) As Boolean
        Try
            Dim bChave As Byte() = m_Cifra.GetRSAPrivateKey().Decrypt(Convert.FromBase64String(Valor(xPedido, "Nonce")), RSAEncryptionPadding.Pkcs1)
            Using oAes As Aes = Aes.Create()
                oAes.Key = bChave
                Dim sPassword As String = Encoding.UTF8.GetString(oAes.DecryptEcb(Convert.FromBase64String(Valor(xPedido, "Password")), PaddingMode.PKCS7))
                Dim sCriado As String = Encoding.UTF8.GetString(oAes.DecryptEcb(Convert.FromBase64String(Valor(xPedido, "Created")), PaddingMode.PKCS7))
                Return Valor(xPedido, "Username") = m_Utilizador And sPassword = m_Password And DateTime.TryParse(sCriado, Nothing)
            End Using
        Catch ex As CryptographicException
            Return False
        Catch ex As FormatException
            Return False
        End Try
    End Function

    Private Function Responder(xPedido As XDocument) As String
        Dim xOperacao As XElement = xPedido.Root.Elements().First(Function(e) e.Name.LocalName = "Body").Elements().First()
        Dim sOperacao As String = xOperacao.Name.LocalName
        If Not Autenticado(xPedido) Then
            Return Envelope(sOperacao, "1003", "ServiçoAutenticacao: utilizador ou senha inválidos.", {})
        End If
        Dim sNif As String = m_Utilizador.Split("/"c)(0)
        Dim oSerie As Serie = m_Series.FirstOrDefault(Function(s) s.Nif = sNif And s.Serie = Valor(xOperacao, "serie") And
                                                          s.TipoDoc = Valor(xOperacao, "tipoDoc") And s.ClasseDoc = Valor(xOperacao, "classeDoc"))
        Select Case sOperacao
            Case "registarSerie"
                If oSerie IsNot Nothing Then
                    Return Envelope(sOperacao, "3001", "A série indicada já se encontra registada.", {oSerie})
                End If
                oSerie = New Serie With {.Nif = sNif, .Serie = Valor(xOperacao, "serie"), .TipoSerie = Valor(xOperacao, "tipoSerie"),
                                         .ClasseDoc = Valor(xOperacao, "classeDoc"), .TipoDoc = Valor(xOperacao, "tipoDoc"),
                                         .NumInicialSeq = Valor(xOperacao, "numInicialSeq"), .DataInicio = Valor(xOperacao, "dataInicioPrevUtiliz"),
                                         .CodValidacao = NovoCodigoValidacao(), .Estado = "A", .SeqUltimoDoc = ""}
                m_Series.Add(oSerie)
                GuardarSeries()
                Return Envelope(sOperacao, "2001", "Série registada com sucesso.", {oSerie})
            Case "anularSerie", "finalizarSerie"
                If oSerie Is Nothing OrElse oSerie.CodValidacao <> Valor(xOperacao, "codValidacaoSerie") Then
                    Return Envelope(sOperacao, "3002", "Série não encontrada ou código de validação incorreto.", {})
                End If
                If oSerie.Estado <> "A" Then
                    Return Envelope(sOperacao, "3003", "A série não está ativa.", {oSerie})
                End If
                If sOperacao = "anularSerie" Then
                    oSerie.Estado = "N"
                    GuardarSeries()
                    Return Envelope(sOperacao, "2003", "Série anulada com sucesso.", {oSerie})
                End If
                oSerie.Estado = "F"
                oSerie.SeqUltimoDoc = Valor(xOperacao, "seqUltimoDocEmitido")
                GuardarSeries()
                Return Envelope(sOperacao, "2004", "Série finalizada com sucesso.", {oSerie})
            Case "consultarSeries"
                Dim sEstado As String = Valor(xOperacao, "estado")
                Dim oLista As Serie() = m_Series.Where(Function(s) s.Nif = sNif And (sEstado = "" Or s.Estado = sEstado)).ToArray()
                Return Envelope(sOperacao, "2002", "Foram encontradas " & oLista.Length & " séries.", oLista)
            Case Else
                Return Envelope(sOperacao, "1000", "Operação desconhecida.", {})
        End Select
    End Function

    Private Function NovoCodigoValidacao() As String
        Dim sCodigo As String
        Do
            sCodigo = RandomNumberGenerator.GetString("ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789", 10)
        Loop While m_Series.Any(Function(s) s.CodValidacao = sCodigo)
        Return sCodigo
    End Function

    Private Sub GuardarSeries()
        File.WriteAllLines(Ficheiro("series.txt"), m_Series.Select(Function(s) String.Join(";", s.Nif, s.Serie, s.TipoSerie, s.ClasseDoc, s.TipoDoc,
                                                                                            s.NumInicialSeq, s.DataInicio, s.CodValidacao, s.Estado, s.SeqUltimoDoc)))
    End Sub

    Private Function Envelope(sOperacao As String, sCodigo As String, sMensagem As String, oSeries As IEnumerable(Of Serie)) As String
        Dim xEnvelope = <S:Envelope xmlns:S="http://schemas.xmlsoap.org/soap/envelope/">
                            <S:Body>
                                <<%= XName.Get(sOperacao & "Resp", "http://at.gov.pt/") %>>
                                    <codResultOper><%= sCodigo %></codResultOper>
                                    <msgResultOper><%= sMensagem %></msgResultOper>
                                    <%= From s In oSeries Select
                                        <infoSerie>
                                            <serie><%= s.Serie %></serie>
                                            <tipoSerie><%= s.TipoSerie %></tipoSerie>
                                            <classeDoc><%= s.ClasseDoc %></classeDoc>
                                            <tipoDoc><%= s.TipoDoc %></tipoDoc>
                                            <numInicialSeq><%= s.NumInicialSeq %></numInicialSeq>
                                            <dataInicioPrevUtiliz><%= s.DataInicio %></dataInicioPrevUtiliz>
                                            <codValidacaoSerie><%= s.CodValidacao %></codValidacaoSerie>
                                            <estado><%= s.Estado %></estado>
                                            <seqUltimoDocEmitido><%= s.SeqUltimoDoc %></seqUltimoDocEmitido>
                                        </infoSerie> %>
                                </>
                            </S:Body>
                        </S:Envelope>
        Return xEnvelope.ToString(SaveOptions.DisableFormatting)
    End Function

End Module
