' Registers, annuls, finalises and queries document-numbering series with the AT series web
' service, and keeps the local TipoDocumento table and its TipoDocAT history in step with each
' outcome. A caller builds the object with the connection string and credentials, then calls
' GetInfTipoDocumento to load one document type's series into the private fields. RegistarSerie,
' AnularSerie and FinalizarSerie each call EncryptAT to fill the WS-Security token, build a SOAP
' envelope from the loaded fields and post it through PrepararSendMsg. The reply code decides
' success, after which EfetuarRegistoSerie or EfetuarAnulacaoFinalizacaoSerie writes the new state
' and a GerarChaveValidacao key to the database. ConsultarSeries and its async twin send a query
' that needs no loaded type, and every step reports through the shared fields read back via
' ErroGrave, Mensagem and ErroNumero rather than by throwing.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Text
Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports SeriesAT.Cyraren
Imports System.Net.Http
Imports System.Windows.Forms

''' <summary>
''' One instance holds the state of one document type at a time: GetInfTipoDocumento, the
''' consultation methods and the write-back routines all read and overwrite m_iTipoDocID and the
''' series fields, so calls made on one instance overwrite each other's data.
''' </summary>
Public Class ClsGerirSeries

    'atributos da classe
#Region "ATRIBUTOS DA CLASSE"

    'CONFIGURAÇÃO DO WEBSERVICE A USAR - ESTE WS VALIDA APENAS FATURAS ELEC.
    Private m_EmpresaNIF As String
    ''' <summary>
    ''' The constructor overwrites m_UserWS, m_UserWsPwd, m_UserApp, m_CaminhoChavePublica,
    ''' m_EnderecoWebService, m_CaminhoCertificado and m_SenhaCertificado, so these initial values
    ''' never reach a request built after construction.
    ''' </summary>
    Private m_UserWS As String = "999999990/1"   ' CAMPO A CONSTRUIR CONFom A EMPRESA emitente
    Private m_UserWsPwd As String = "<WS_PASSWORD>"
    Private m_UserApp As String = "APP"
    ''' <summary>
    ''' These three fields hold the output of EncryptAT or EncryptATasync: the encrypted password,
    ''' the RSA-encrypted symmetric key and the encrypted creation time, placed in the Password,
    ''' Nonce and Created elements of each envelope. They are regenerated before every request and
    ''' emptied when encryption fails.
    ''' </summary>
    Private m_PassFinancasEncriptada As String
    Private m_ChaveSimetricaEncriptada As String
    Private m_DataCriacaoEncriptada As String
    Private m_CaminhoChavePublica As String = Application.StartupPath & "\CertificadoAT2025.cer"     ' *** chave publica para encriptação na rede de teste
    Private m_EnderecoWebService As String = "https://servicos.portaldasfinancas.gov.pt:701/sgdtws/documentosTransporte"
    Private m_CaminhoCertificado As String = Application.StartupPath & "\TesteWebServices.pfx"      ' *** Certificado para validação do SSL *** nova chave a 22/03/2023
    Private m_SenhaCertificado As String = "TESTEwebservice"       ' *** Senha de proteção do certificado *** nova senha a 22/03/2023
    ''' <summary>
    ''' Used twice per request: as the SOAPAction HTTP header in both senders and as the doc
    ''' namespace on every envelope. The constructor leaves it unchanged, so test and production
    ''' mode send the same value.
    ''' </summary>
    Private sSoapAction = "https://servicos.portaldasfinancas.gov.pt/SeriesWSService/"

    'CONFIGURAÇÃO DA EXECUÇÃO DO URL 
    Private m_ConnectString As String               'String para ligar ao SQLServer
    ''' <summary>
    ''' Recreated by GetInfTipoDocumento and by both database write-back routines on each call, and
    ''' closed at the end of each, so no connection stays open between public calls.
    ''' </summary>
    Private m_Conn As SqlConnection                 'Conexão com o SQLServer
    ''' <summary>
    ''' Reset to False at the start of each web operation and set by PrepararSendMsg, the encryption
    ''' routines or any caught exception. The operations test it after the send, so a failed send
    ''' skips reply parsing.
    ''' </summary>
    Private m_ErroGrave As Boolean                  'Regista se ocorreu um erro grave
    ''' <summary>
    ''' Holds position markers rather than line numbers: 100 for database work, -106 at the start of
    ''' a web operation, -101 to -103 for send failures and -105 when handling the reply fails.
    ''' </summary>
    Private m_ErroPos As Integer                    'Posição onde ocorreu o erro (no programa)
    Private m_ErroNoDocumento As Boolean            'Não foi gerado erro GRAVE apenas a validação do documento negativa
    Private m_MensagemErro As String                'Regista a mensagem de erro
    ''' <summary>
    ''' m_XMLMsg is the exact envelope text posted. m_XMLResp first holds the raw reply and, once
    ''' the reply parses without a grave error, its reserialised form, which is also the text stored
    ''' in the TipoDocAT history.
    ''' </summary>
    Private m_XMLMsg As String                      'Registar a mensagem XML
    Private m_XMLResp As String                     'Registar a resposta XML
    Private m_FileEnvio As String                   'Ficheiro com o xml enviado
    Private m_FileResposta As String                'Ficheiro com o XML RECEBIDO
    Private m_bUsoParaTeste As Boolean
    ''' <summary>
    ''' Primary key of the loaded TipoDocumento row, used in every WHERE clause, in the history
    ''' insert, in the file names and as the second argument of the security-key routine. The
    ''' consultation methods overwrite it with 9999.
    ''' </summary>
    Private m_iTipoDocID As Long
    Private m_sDescInterna As String
    Private m_sSerie As String                      'Codigo da série do documento
    ''' <summary>
    ''' SAFTTipoDoc value from the database; GetInfTipoDocumento maps it to m_sTiposDoc,
    ''' m_sClasseDoc and m_sTipoDocDesign, which fill tipoDoc and classeDoc in every request.
    ''' </summary>
    Private m_iTipoDoc As Integer                   'Tipo de documento para registo de séries
    Private m_sTiposDoc As String                   'Tipos de documento 2 digitos
    Private m_sTipoDocDesign As String               'Nome do documento
    Private m_sClasseDoc As String                  'Classe de documento
    ''' <summary>
    ''' Both numbers are loaded from NumUltDoc. The start number is raised to 1 when the stored
    ''' value is zero or negative, while the last number keeps the raw value that FinalizarSerie
    ''' sends as seqUltimoDocEmitido.
    ''' </summary>
    Private m_iNumIniSerie As Long                  'Inicio da numeração de documentos
    Private m_iLastNumSerie As Long                 'Ultimo nº de série utilizado anteriormente
    ''' <summary>
    ''' Held as text; RegistarSerie sets it in yyyy-MM-dd form and sends it unchanged as
    ''' dataInicioPrevUtiliz.
    ''' </summary>
    Private m_sDataIniSerie As String               'Data de inicio de registo de documentos
    Private m_sCodValidacaoAT As String             'Código de validação de série devolvido pela AT em caso de sucesso
    ''' <summary>
    ''' Numeric state shown by EstadoSerieString and written to StSerieTipoDoc. The web operations
    ''' set 1 after registration, 2 after annulment and 3 after finalisation; other values can only
    ''' come from the database.
    ''' </summary>
    Private m_iEstadoSerie As Integer               'Estado da série no campo código de validação
    Private m_sChaveSerie As String                 'Chave de validação da série SWD
    ''' <summary>
    ''' Numeric series type from UseSaftDoc, turned into N or R by TipoSerieString for the
    ''' registration request.
    ''' </summary>
    Private m_iTipoSerie As Integer                 'Tipo do documento 1 normal 2 regularização
    ''' <summary>
    ''' Written to the Ordem column of every TipoDocAT history row.
    ''' </summary>
    Private m_CodigoVB6 As String                   'Codigo do programa vb6 que efetua a chamada
    ''' <summary>
    ''' Fallback start date used when the TipoDocumento row has none. The constructor sets it to the
    ''' current time, and the DefaultDate property can replace it before GetInfTipoDocumento runs.
    ''' </summary>
    Private m_defaultDate As DateTime
    ''' <summary>
    ''' Result code and message read from codResultOper and msgResultOper; each web operation
    ''' compares the code with its own success value.
    ''' </summary>
    Private m_CodResposta As String
    Private m_MsgResposta As String

#End Region

    'Construtor da classe
#Region "CONSTRUTOR"

    ''' <summary>
    ''' Only stores settings and chooses the certificate and endpoint. It neither opens the database
    ''' nor contacts the service, so a bad path, password or connection string surfaces later as
    ''' ErroGrave from the first call that uses it. A Nothing NIF throws here from Replace.
    ''' </summary>
    Public Sub New(sConnection As String, sEmpNIF As String, sUserWS As String, sUserWSPwd As String, _
                   sUserApp As String, bUsoTestes As Boolean, sCodVB6 As String)
        ' The username below uses the cleaned NIF: "123 456.789" and "2" give "123456789/2".
        m_EmpresaNIF = sEmpNIF.Replace(" ", "")
        m_EmpresaNIF = m_EmpresaNIF.Replace(".", "")
        m_UserWS = m_EmpresaNIF & "/" & sUserWS
        m_UserWsPwd = sUserWSPwd
        m_UserApp = sUserApp
        m_CodigoVB6 = sCodVB6

        ' *** Chave publica para encriptação de passwords AT (usado para produção/teste) 
        m_CaminhoChavePublica = Application.StartupPath & "\ChaveCifraPublicaAT2027.cer"
        m_bUsoParaTeste = bUsoTestes

        ' bUsoTestes selects the test certificate file, its password and the test port of the
        ' series service; otherwise the production certificate and port are used. The public key
        ' file is the same in both modes.
        If m_bUsoParaTeste Then
            m_CaminhoCertificado = Application.StartupPath & "\TesteWebservices.pfx"
            m_SenhaCertificado = "TESTEwebservice"
            m_EnderecoWebService = "https://servicos.portaldasfinancas.gov.pt:722/SeriesWSService"
        Else
            m_CaminhoCertificado = Application.StartupPath & "\999999990_2025.pfx"
            m_SenhaCertificado = "<CERT_PASSWORD>"
            m_EnderecoWebService = "https://servicos.portaldasfinancas.gov.pt:422/SeriesWSService"
        End If

        ' Errors start cleared; m_ErroPos and m_ErroNoDocumento keep their defaults of 0 and False
        ' until a method sets them.
        m_ConnectString = sConnection
        m_ErroGrave = False
        m_MensagemErro = ""
        m_defaultDate = Now
    End Sub

#End Region

    'PROPRIEDADES DA CLASSE GERIR SÉRIES
#Region "PROPRIEDADES DA CLASSE"

    'Get do NIF
    Public ReadOnly Property EmpresaNIF() As String
        Get
            ' Strips dots, spaces and hyphens from the stored NIF. The constructor removed only
            ' spaces and dots, so for an input of 123-456 this property returns 123456 while
            ' m_UserWS still begins with 123-456.
            EmpresaNIF = m_EmpresaNIF.Replace(".", "").Replace(" ", "").Replace("-", "")
        End Get
    End Property

    'Get do ficheiro de envio
    Public ReadOnly Property FileEnvio() As String
        Get
            ' Derived on every read from m_iTipoDocID, so it follows whichever type was loaded
            ' last: type 12 gives S_SERIE_12.xml in the application folder, and a consultation,
            ' which sets the ID to 9999, gives S_SERIE_9999.xml. Each operation overwrites the
            ' file for its ID.
            FileEnvio = Application.StartupPath & "\S_SERIE_" & m_iTipoDocID.ToString & ".xml"
        End Get
    End Property

    'Get do ficheiro de resposta
    Public ReadOnly Property FileResposta() As String
        Get
            ' Same naming rule as FileEnvio with the R_SERIE_ prefix. The file receives the reply,
            ' formatted as XML when it parses and as raw text otherwise.
            FileResposta = Application.StartupPath & "\R_SERIE_" & m_iTipoDocID.ToString & ".xml"
        End Get
    End Property

    'Get da mensagem XML enviada
    Public ReadOnly Property XMLMsg() As String
        Get
            XMLMsg = m_XMLMsg
        End Get
    End Property

    'Get da resposta XML
    Public ReadOnly Property XMLResp() As String
        Get
            XMLResp = m_XMLResp
        End Get
    End Property

    'Get da mensagem de erro
    Public ReadOnly Property Mensagem() As String
        Get
            Mensagem = m_MensagemErro
        End Get
    End Property

    'Gert do numero de erro na origem (numero da linha)
    Public ReadOnly Property ErroNumero() As Integer
        Get
            ErroNumero = m_ErroPos
        End Get
    End Property

    'Get da condição de erro
    Public ReadOnly Property ErroGrave() As Boolean
        Get
            ErroGrave = m_ErroGrave
        End Get
    End Property

    Public ReadOnly Property CodigoSerie() As String
        Get
            CodigoSerie = m_sSerie
        End Get
    End Property

    Public ReadOnly Property DesignInterna() As String
        Get
            DesignInterna = m_sDescInterna
        End Get
    End Property

    Public ReadOnly Property TipoSerie() As Integer
        Get
            TipoSerie = m_iTipoSerie
        End Get
    End Property

    Public ReadOnly Property TipoSerieString() As String
        Get
            ' Maps the numeric type to the code sent in tipoSerie: 0 gives N, both 1 and 2 give R,
            ' and any other value yields ERRO, which is then sent as it is.
            Select Case m_iTipoSerie
                Case 0
                    TipoSerieString = "N"
                Case 1, 2
                    TipoSerieString = "R"
                Case Else
                    TipoSerieString = "ERRO"
            End Select
        End Get
    End Property

    Public ReadOnly Property EstadoSerie() As Integer
        Get
            EstadoSerie = m_iEstadoSerie
        End Get
    End Property

    Public ReadOnly Property EstadoSerieString() As String
        Get
            ' Letters repeat in two bands: 1 and 4 give A, 2 and 5 give N, 3 and 6 give F, while 0
            ' and any other value give an empty string.
            Select Case m_iEstadoSerie
                Case 0
                    EstadoSerieString = ""
                Case 1
                    EstadoSerieString = "A"
                Case 2
                    EstadoSerieString = "N"
                Case 3
                    EstadoSerieString = "F"
                Case 4
                    EstadoSerieString = "A"
                Case 5
                    EstadoSerieString = "N"
                Case 6
                    EstadoSerieString = "F"
                Case Else
                    EstadoSerieString = ""
            End Select
        End Get
    End Property

    Public ReadOnly Property ClasseDocString() As String
        Get
            ClasseDocString = m_sClasseDoc
        End Get
    End Property

    Public ReadOnly Property TipoDocString() As String
        Get
            TipoDocString = m_sTiposDoc
        End Get
    End Property

    Public ReadOnly Property TipoDocDesign() As String
        Get
            TipoDocDesign = m_sTipoDocDesign
        End Get
    End Property

    Public ReadOnly Property TipoDoc() As Integer
        Get
            TipoDoc = m_iTipoDoc
        End Get
    End Property

    ''' <summary>
    ''' Writable so a caller can change the start date after GetInfTipoDocumento; RegistarSerie
    ''' still overwrites it from its own date argument.
    ''' </summary>
    Public Property DataIniSerie() As String
        Get
            DataIniSerie = m_sDataIniSerie
        End Get
        Set(value As String)
            m_sDataIniSerie = value
        End Set
    End Property

    Public ReadOnly Property NumIniSerie() As Integer
        Get
            NumIniSerie = m_iNumIniSerie
        End Get
    End Property

    ''' <summary>
    ''' Raw NumUltDoc value from the database, not raised to 1 as NumIniSerie is.
    ''' </summary>
    Public ReadOnly Property lastNumSerie() As Integer
        Get
            lastNumSerie = m_iLastNumSerie
        End Get
    End Property

    Public ReadOnly Property CodValidacaoSerie() As String
        Get
            CodValidacaoSerie = m_sCodValidacaoAT
        End Get
    End Property

    Public Property DefaultDate() As DateTime
        Get
            DefaultDate = m_defaultDate
        End Get
        Set(value As DateTime)
            m_defaultDate = value
        End Set
    End Property

    'Codigo de segurança
    Public Function GerarChaveValidacao() As String
        ' Returns an empty string unless an AT validation code is present and cls2004Criptar
        ' reports Valido. m_sCodValidacaoAT must already hold a string, which GetInfTipoDocumento
        ' ensures by prefixing the column with an empty string; before that call it is Nothing and
        ' Trim throws.
        Dim Result As String
        Result = ""

        Dim iEncript As New cls2004Criptar
        Dim sText As String
        sText = ""
        If m_sCodValidacaoAT.Trim.Length <> 0 Then
            'OK RECEBEU O CODIGO DE VALIDAÇÃO
            ' GERAR CHAVE DE SEGURANÇA DO CÓDIGO DE SÉRIE RECEBIDO
            sText = CodigoSerie & TipoDoc.ToString & CodValidacaoSerie & CStr(EstadoSerie)
            ' The text concatenates series code, type number, validation code and state with no
            ' separator, e.g. series A, type 1, code ABCD1234 and state 1 give A1ABCD12341, and
            ' the TipoDocumento ID goes in as the second argument. Because the state is part of
            ' the text, the key changes whenever the series changes state.
            iEncript.DoEncrypta(sText, m_iTipoDocID.ToString)
            If iEncript.Valido Then
                Result = iEncript.CodigoSeguranca
            End If
        End If
        Return Result
    End Function

    'FIM DAS PROPRIEDADES DA CLASSE
#End Region

    ' METODOS PUBLICOS DE CONSULTA
#Region "METODOS PUBLICOS"

    ''' <summary>
    ''' Loads one TipoDocumento row into the series fields and derives the document code, class and
    ''' description from its type number. It returns False without a grave error when the row is
    ''' missing or the type has no mapping, and False with ErroGrave when the query or a conversion
    ''' throws. RegistarSerie, AnularSerie and FinalizarSerie do not check this outcome, so they
    ''' rely on a True result from here.
    ''' </summary>
    Public Function GetInfTipoDocumento(TipoDocID As Long) As Boolean
        GetInfTipoDocumento = False
        ' m_ErroGrave and m_MensagemErro are not reset on entry, so after a successful load they
        ' still show the result of the previous call.
        m_ErroPos = 100
        Try

            Dim strSQL As String
            strSQL = ""
            ' Stored before the query, so FileEnvio, FileResposta and later updates refer to this
            ' ID even when the read fails.
            m_iTipoDocID = TipoDocID
            m_Conn = New SqlConnection(m_ConnectString)
            m_Conn.Open()
            'Ler os detalhes do documento
            strSQL = "SELECT SAFTTipoDoc, SerieTipoDoc, ATSerieTipoDoc, DtSerieTipoDoc, CtrSerieTipoDoc, NumUltDoc,   " &
                    " StSerieTipoDoc As EstadosSerie, DtStSerieTipoDoc AS DataEstadoSerie, " &
                    " ChaveTipoDoc AS ChaveSerie, UseSaftDoc AS TipoSerie, DesTipoDoc AS DescInterna " &
                    " FROM TipoDocumento " &
                    " WHERE IdTipoDoc = " & m_iTipoDocID.ToString

            Dim iTipoDocRec As SqlDataReader = Nothing
            Dim iCommand As SqlCommand
            iCommand = m_Conn.CreateCommand()
            iCommand.CommandType = CommandType.Text
            iCommand.CommandText = strSQL
            iTipoDocRec = iCommand.ExecuteReader

            ' Only the first row returned is used; the reader is closed after the mapping, and the
            ' connection is closed in the separate Try below.
            If iTipoDocRec.Read() Then
                With iTipoDocRec
                    m_sSerie = "" & .GetValue(.GetOrdinal("SerieTipoDoc"))
                    m_sDescInterna = "" & .GetValue(.GetOrdinal("DescInterna"))
                    m_sCodValidacaoAT = "" & .GetValue(.GetOrdinal("ATSerieTipoDoc"))
                    ' Numeric fields are assigned from strings under implicit conversion: a NULL
                    ' column becomes an empty string, which cannot convert, so the exception path
                    ' reports a grave error rather than a zero.
                    m_iTipoDoc = "" & .GetValue(.GetOrdinal("SaftTipoDoc"))
                    m_sDataIniSerie = "" & .GetValue(.GetOrdinal("DtSerieTipoDoc"))
                    ' A blank start date falls back to m_defaultDate formatted as yyyy-MM-dd.
                    If m_sDataIniSerie.Trim.Length = 0 Then
                        m_sDataIniSerie = m_defaultDate.ToString("yyyy-MM-dd")
                    End If
                    m_iLastNumSerie = CInt("" & .GetValue(.GetOrdinal("NumUltDoc")))
                    m_iNumIniSerie = CInt("" & .GetValue(.GetOrdinal("NumUltDoc")))
                    ' Example: NumUltDoc 0 leaves lastNumSerie at 0 and sets NumIniSerie to 1;
                    ' NumUltDoc 57 sets both to 57.
                    If m_iNumIniSerie <= 0 Then m_iNumIniSerie = 1
                    m_iEstadoSerie = "" & .GetValue(.GetOrdinal("EstadosSerie"))
                    m_sChaveSerie = "" & .GetValue(.GetOrdinal("ChaveSerie"))
                    m_iTipoSerie = "" & .GetValue(.GetOrdinal("TipoSerie"))
                End With
                GetInfTipoDocumento = True
                'Preencher variáveis para classificação dos documentos
                Select Case m_iTipoDoc
                    ' Each supported type number gets a two-letter document code, a class (SI, MG,
                    ' WD or PY) and a description. For example, type 27 becomes FR in class SI,
                    ' type 12 becomes GR in class MG and type 9 becomes RG in class PY.
                    Case 1
                        m_sTiposDoc = "FT"
                        m_sClasseDoc = "SI"
                        m_sTipoDocDesign = "FATURA"
                    Case 19
                        m_sTiposDoc = "FS"
                        m_sClasseDoc = "SI"
                        m_sTipoDocDesign = "FT SIMPLIFICADA"
                    Case 27
                        m_sTiposDoc = "FR"
                        m_sClasseDoc = "SI"
                        m_sTipoDocDesign = "FATURA/RECIBO"
                    Case 2
                        m_sTiposDoc = "ND"
                        m_sClasseDoc = "SI"
                        m_sTipoDocDesign = "NOTA DÉBITO"
                    Case 4
                        m_sTiposDoc = "NC"
                        m_sClasseDoc = "SI"
                        m_sTipoDocDesign = "NOTA CRÉDITO"
                    Case 12
                        m_sTiposDoc = "GR"
                        m_sClasseDoc = "MG"
                        m_sTipoDocDesign = "GUIA REMESSA"
                    Case 13
                        m_sTiposDoc = "GT"
                        m_sClasseDoc = "MG"
                        m_sTipoDocDesign = "GUIA TRANSPORTE"
                    Case 22
                        m_sTiposDoc = "GA"
                        m_sClasseDoc = "MG"
                        m_sTipoDocDesign = "GUIA MOV. ATIVOS"
                    Case 20
                        m_sTiposDoc = "GC"
                        m_sClasseDoc = "MG"
                        m_sTipoDocDesign = "GUIA CONSIGNAÇÃO"
                    Case 21
                        m_sTiposDoc = "GD"
                        m_sClasseDoc = "MG"
                        m_sTipoDocDesign = "GUIA/NOTA DEVOLUÇÃO"
                    Case 34
                        m_sTiposDoc = "CM"
                        m_sClasseDoc = "WD"
                        m_sTipoDocDesign = "CONSULTA DE MESA"
                    Case 30
                        m_sTiposDoc = "CC"
                        m_sClasseDoc = "WD"
                        m_sTipoDocDesign = "CRÉDITO CONSIGNAÇÃO"
                    Case 29
                        m_sTiposDoc = "FC"
                        m_sClasseDoc = "WD"
                        m_sTipoDocDesign = "FATURA CONSIGNAÇÃO"
                    Case 35
                        m_sTiposDoc = "FO"
                        m_sClasseDoc = "WD"
                        m_sTipoDocDesign = "FOLHA DE OBRA"
                    Case 31
                        m_sTiposDoc = "NE"
                        m_sClasseDoc = "WD"
                        m_sTipoDocDesign = "NOTA DE ENCOMENDA"
                    Case 36
                        m_sTiposDoc = "OU"
                        m_sClasseDoc = "WD"
                        m_sTipoDocDesign = "OUTROS"
                    Case 32
                        m_sTiposDoc = "OR"
                        m_sClasseDoc = "WD"
                        m_sTipoDocDesign = "ORÇAMENTO"
                    Case 33
                        m_sTiposDoc = "PF"
                        m_sClasseDoc = "WD"
                        m_sTipoDocDesign = "PRÓ-FORMA"
                    Case 9
                        m_sTiposDoc = "RG"
                        m_sClasseDoc = "PY"
                        m_sTipoDocDesign = "RECIBO"
                    Case Else
                        'Não prevemos o tratamento da fatura de aquisições
                        ' TERCEIROS SEM A LIQUIDAÇÃO EM DINHEIRO
                        GetInfTipoDocumento = False
                        ' An unmapped type number, e.g. 3, returns False as a document-level error
                        ' and leaves the code, class and description from any earlier load in
                        ' place.
                        m_MensagemErro = "Tipo de documento inválido para registo de séries..."
                        m_ErroNoDocumento = True
                End Select

            Else
                'Documento não encontrado 
                GetInfTipoDocumento = False
                ' A missing row is reported as a document error, not a grave one, and the series
                ' fields keep whatever an earlier load put there.
                m_MensagemErro = "Tipo de documento não encontrado..."
                m_ErroNoDocumento = True
                m_ErroGrave = False
            End If

            iTipoDocRec.Close()

        Catch ex As Exception
            ' Any exception, including a failed connection or a value conversion, returns False as
            ' a grave error carrying the exception text.
            GetInfTipoDocumento = False
            m_MensagemErro = ex.Message
            m_ErroNoDocumento = False
            m_ErroGrave = True
        End Try
        ' Closing runs outside the main Try so it also happens after an exception; any failure to
        ' close, including m_Conn being Nothing when the connection could not be built on a first
        ' call, is ignored.
        Try
            m_Conn.Close()
        Catch ex As Exception
        End Try
    End Function

    'Enviar Mensagem (AT)
    Private Function PrepararSendMsg(lcXML As String) As String

        ' Set Certificate
        Dim objCertificate As X509Certificate2

        ' Set Message
        Dim ByteArray As Byte() = Encoding.UTF8.GetBytes(lcXML)

        ' Declare Variables
        Dim objDataStream As IO.Stream
        ' Posts the envelope over HTTPS with the client certificate and returns the reply body. It
        ' does not throw: on failure it sets ErroGrave and an ErroNumero of -101, -102 or -103 and
        ' returns error text, which the callers still save, so they check ErroGrave before
        ' treating the return value as a SOAP reply.
        Dim strResponseData As String
        PrepararSendMsg = "Error"

        Try
            ' Create WebRequest (Build WebRequest)
            Dim objWebRequest As HttpWebRequest = CType(HttpWebRequest.Create(m_EnderecoWebService), HttpWebRequest)
            ' The same SOAPAction value is sent for every operation; only the body element
            ' (registarSerie, anularSerie, finalizarSerie or consultarSeries) differs between
            ' requests.
            objWebRequest.Headers.Add("SOAPAction", sSoapAction)

            ' Add CertificateService
            objCertificate = New X509Certificate2(m_CaminhoCertificado, m_SenhaCertificado, X509KeyStorageFlags.DefaultKeySet)
            ' The PFX is loaded from disk with its password on every call; a wrong path or
            ' password throws here and is reported as -103.
            objWebRequest.ClientCertificates.Add(objCertificate)

            ' WebRequest Parameter
            objWebRequest.Method = "POST"
            objWebRequest.ContentType = "text/xml; charset=utf-8"
            objWebRequest.Accept = "text/xml"

            ' ContentLength is the UTF-8 byte count, not the character count, so a body containing
            ' é counts that character as two bytes.
            objWebRequest.ContentLength = ByteArray.Length
            ' The request stream is written and closed before GetResponse is called; GetResponse
            ' throws a WebException for an error HTTP status, which lands in the ProtocolError
            ' branch below.
            objDataStream = objWebRequest.GetRequestStream()
            objDataStream.Write(ByteArray, 0, ByteArray.Length)
            objDataStream.Close()

            ' GET HttpWebResponse
            Dim objWebResponse As HttpWebResponse = CType(objWebRequest.GetResponse(), HttpWebResponse)
            ' The whole body is read as text, as UTF-8 unless a byte-order mark says otherwise,
            ' and the reader, stream and response are then closed.
            objDataStream = objWebResponse.GetResponseStream()
            Dim sreader As StreamReader = New StreamReader(objDataStream)
            strResponseData = sreader.ReadToEnd()
            sreader.Close()
            objDataStream.Close()
            objWebResponse.Close()

            PrepararSendMsg = strResponseData
        Catch ex As WebException
            m_ErroGrave = True
            ' ProtocolError means the server answered with an error status; its body is read and
            ' appended to the message and is also returned, so the R_SERIE file records it.
            If ex.Status = WebExceptionStatus.ProtocolError Then
                m_ErroPos = -101
                m_MensagemErro = "PROTOCOLO WEB: " & ex.Message & vbCrLf & ex.Status.ToString() & vbCrLf & ex.Response.ToString()
                Dim myResponse As WebResponse = ex.Response
                Dim sreader As StreamReader = New StreamReader(myResponse.GetResponseStream())
                strResponseData = "Erro: " & ex.Message & vbCrLf
                strResponseData &= sreader.ReadToEnd()
                m_MensagemErro = m_MensagemErro & vbCrLf & strResponseData
            Else
                ' Other statuses, such as a failed connection or secure channel, have no response
                ' body to read, so the status name and the inner exception message become both the
                ' error text and the return value.
                m_ErroPos = -102
                m_MensagemErro = "ENVIO WEB: " & ex.Message & vbCrLf & ex.Status.ToString() & vbCrLf & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, "")
                strResponseData = m_MensagemErro
            End If
            PrepararSendMsg = strResponseData
        Catch ex As Exception
            ' -103 covers everything that is not a WebException, such as the certificate failing
            ' to load.
            m_ErroGrave = True
            m_ErroPos = -103
            m_MensagemErro = "ENVIO DA MENSAGEM: " & ex.Message
            PrepararSendMsg = ex.Message
        End Try
        ' End MODULE function -----------------------
    End Function

    'função para cifrar a password para comunicação via AT
    Private Function EncryptAT() As Boolean
        ' Builds the three WS-Security values for one request: a fresh random 16-byte key encrypts
        ' the password and the UTC creation time, and that key is in turn encrypted with the
        ' public key from the AT certificate file. Each envelope builder calls it just before
        ' building, so Created reflects the moment of the request. On any failure the three fields
        ' are emptied, ErroGrave is set and False is returned, which makes the caller skip the
        ' send.
        Try
            ' ***** encriptar a password de envio para a AT (SSL) ****

            Dim caminhoCertificadoPublico As String = m_CaminhoChavePublica
            Dim passwordParaCifrar As String = m_UserWsPwd
            Dim strDataCreated As String

            ' The s format plus Z yields UTC in yyyy-MM-ddTHH:mm:ssZ form with no fractional
            ' seconds.
            strDataCreated = DateTime.UtcNow.ToString("s") & "Z"
            Dim certificadoPublico As New X509Certificate2(caminhoCertificadoPublico)

            ' Only the public part of the certificate's key is exported, as XML, and imported into
            ' a new RSACryptoServiceProvider below; a certificate without an RSA key throws here.
            Dim chavePublica As String = certificadoPublico.PublicKey.Key.ToXmlString(False)

            ' New Byte(15) allocates 16 bytes because VB array bounds are inclusive; the same
            ' random bytes are set as both key and IV below.
            Dim randomSimetricKey As Byte() = New Byte(15) {}
            Dim rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(randomSimetricKey)

            ' The default symmetric algorithm is used with ECB and PKCS7 padding, so each
            ' ciphertext is the input rounded up to whole blocks, with a full extra block when the
            ' input is already aligned.
            Dim symAlgorithm As SymmetricAlgorithm = SymmetricAlgorithm.Create()
            symAlgorithm.Key = randomSimetricKey
            symAlgorithm.IV = randomSimetricKey
            symAlgorithm.Mode = CipherMode.ECB
            symAlgorithm.Padding = PaddingMode.PKCS7

            Dim memoryStream As New MemoryStream()
            Dim transformedStream As New CryptoStream(memoryStream, symAlgorithm.CreateEncryptor(symAlgorithm.Key, symAlgorithm.IV), CryptoStreamMode.Write)
            ' Disposing the writer also disposes the CryptoStream, which writes the final padded
            ' block and closes memoryStream; MemoryStream.ToArray still works after closing, which
            ' is why the bytes are read after the Using block ends.
            Using writer As New StreamWriter(transformedStream)
                writer.Write(passwordParaCifrar)
            End Using

            Dim memoryStreamData As New MemoryStream()
            ' A second encryptor over the same key keeps the two ciphertexts separate, so each
            ' value decrypts on its own.
            Dim cryptoStreamData As New CryptoStream(memoryStreamData, symAlgorithm.CreateEncryptor(symAlgorithm.Key, symAlgorithm.IV), CryptoStreamMode.Write)
            Using writer As New StreamWriter(cryptoStreamData)
                writer.Write(strDataCreated)
            End Using

            Dim passwordCifrada As String = Convert.ToBase64String(memoryStream.ToArray())
            Dim dataCriacaoCifrada As String = Convert.ToBase64String(memoryStreamData.ToArray())


            Dim rsa As RSACryptoServiceProvider = New RSACryptoServiceProvider()
            rsa.FromXmlString(chavePublica)
            ' False selects PKCS#1 v1.5 padding rather than OAEP. Only the 16-byte key is
            ' RSA-encrypted, and all three outputs are Base64 so they can sit as XML text.
            Dim simetricKeyCifrada As String = Convert.ToBase64String(rsa.Encrypt(randomSimetricKey, False))

            m_PassFinancasEncriptada = passwordCifrada
            m_DataCriacaoEncriptada = dataCriacaoCifrada
            m_ChaveSimetricaEncriptada = simetricKeyCifrada

            ' Success clears ErroGrave explicitly, so the return value reflects only this
            ' encryption.
            m_ErroGrave = False
        Catch ex As Exception
            m_PassFinancasEncriptada = ""
            m_DataCriacaoEncriptada = ""
            m_ChaveSimetricaEncriptada = ""
            m_ErroGrave = True
            m_MensagemErro = "FALHA NA ENCRIPTAÇÃO:" & ex.Message
        End Try
        ' The return value mirrors m_ErroGrave, so callers can test either one.
        Return Not m_ErroGrave
    End Function

    'função para cifrar a password para comunicação via AT
    Private Function EncryptAT_new() As Boolean
        Try
            ' ***** encriptar a password de envio para a AT (SSL) ****
            Dim caminhoCertificadoPublico As String = m_CaminhoChavePublica
            Dim passwordParaCifrar As String = m_UserWsPwd
            Dim strDataCreated As String = DateTime.UtcNow.ToString("s") & "Z"

            ' Carregar o certificado público
            Dim rsaPublicKey As RSA = RSACertificateExtensions.GetRSAPublicKey(New X509Certificate2(caminhoCertificadoPublico))

            If rsaPublicKey Is Nothing Then
                Throw New Exception("Chave pública não encontrada no certificado.")
            End If

            ' Criar um objeto AES para criptografar os dados simetricamente
            Dim aesAlg As Aes = Aes.Create()
            aesAlg.GenerateKey()
            aesAlg.GenerateIV()

            Dim randomSimetricKey As Byte() = aesAlg.Key
            Dim ivSimetric As Byte() = aesAlg.IV

            ' Criptografar a senha simétrica com AES
            Dim passwordCifrada As String = EncryptWithAES(passwordParaCifrar, aesAlg)

            ' Criptografar a Data de Criação com AES
            Dim dataCriacaoCifrada As String = EncryptWithAES(strDataCreated, aesAlg)

            ' Criptografar a chave AES simétrica com RSA
            Dim simetricKeyCifrada As String = Convert.ToBase64String(rsaPublicKey.Encrypt(randomSimetricKey, RSAEncryptionPadding.Pkcs1))

            ' Definir os valores criptografados
            m_PassFinancasEncriptada = passwordCifrada
            m_DataCriacaoEncriptada = dataCriacaoCifrada
            m_ChaveSimetricaEncriptada = simetricKeyCifrada

            m_ErroGrave = False

        Catch ex As Exception
            m_PassFinancasEncriptada = ""
            m_DataCriacaoEncriptada = ""
            m_ChaveSimetricaEncriptada = ""
            m_ErroGrave = True
            m_MensagemErro = "FALHA NA ENCRIPTAÇÃO: " & ex.Message
        End Try

        Return Not m_ErroGrave
    End Function

    'método auxiliar
    Private Function EncryptWithAES(input As String, aes As Aes) As String
        Using ms As New MemoryStream()
            Using cryptoStream As New CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write)
                Using writer As New StreamWriter(cryptoStream)
                    writer.Write(input)
                End Using
            End Using
            Return Convert.ToBase64String(ms.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Função publica para efetuar o registo da uma série para poder emitir
    ''' os documentos
    ''' </summary>
    Public Function RegistarSerie(DtIniUtilz As Date, NumIniUtilz As Long) As Boolean
        ' Build WebRequest
        Dim strSerieResult As New StringBuilder()
        ' Registers the loaded series with AT and, on reply code 2001, stores the returned
        ' validation code, sets the state to 1 and writes both to the database. It returns True
        ' only when the service accepts and the TipoDocumento update touches a row; False with
        ' ErroGrave still False means the service or the database refused, with the reason in
        ' Mensagem. GetInfTipoDocumento must have run first, because every element other than the
        ' start date and number comes from the loaded fields.
        Dim strServerResult As String = ""
        Dim iControl As Integer = 0

        Dim bResult As Boolean = False

        m_ErroGrave = False
        m_MensagemErro = ""
        ' -106 stays as the reported position until a later step replaces it.
        m_ErroPos = -106

        Try
            ' The date and number arguments override the stored start date and number; the date is
            ' formatted as yyyy-MM-dd for dataInicioPrevUtiliz.
            m_sDataIniSerie = DtIniUtilz.ToString("yyyy-MM-dd")
            m_iNumIniSerie = NumIniUtilz

            ' When encryption fails nothing is sent and no file is written, and the False return
            ' leaves the encryption message in Mensagem.
            If EncryptAT() Then 'criar toas a keys para uso do sistema
                m_iNumIniSerie = NumIniUtilz
                m_sDataIniSerie = DtIniUtilz.ToString("yyyy-MM-dd")
                ' Values are concatenated into the envelope without XML escaping, so they must
                ' already be free of characters such as & and <.
                strSerieResult.Append("<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:doc=""" & sSoapAction & """>")
                strSerieResult.Append("<s:Header>")
                strSerieResult.Append("<wss:Security xmlns:wss=""http://schemas.xmlsoap.org/ws/2002/12/secext"">")
                strSerieResult.Append("<wss:UsernameToken>")
                strSerieResult.Append("<wss:Username>" & m_UserWS & "</wss:Username>")
                ' The three token elements carry the encrypted password, encrypted symmetric key
                ' and encrypted timestamp from EncryptAT, while the username stays plain in
                ' NIF/user form.
                strSerieResult.Append("<wss:Password>" & m_PassFinancasEncriptada & "</wss:Password>")
                strSerieResult.Append("<wss:Nonce>" & m_ChaveSimetricaEncriptada & "</wss:Nonce>")
                strSerieResult.Append("<wss:Created>" & m_DataCriacaoEncriptada & "</wss:Created>")
                strSerieResult.Append("</wss:UsernameToken>")
                strSerieResult.Append("</wss:Security>")
                strSerieResult.Append("</s:Header>")
                strSerieResult.Append("<s:Body>")
                strSerieResult.Append("<ns0:registarSerie xmlns:ns0=""http://at.gov.pt/"">")
                strSerieResult.Append("<serie>" & CodigoSerie & "</serie>")
                strSerieResult.Append("<tipoSerie>" & TipoSerieString & "</tipoSerie>")
                strSerieResult.Append("<classeDoc>" & ClasseDocString & "</classeDoc>")
                strSerieResult.Append("<tipoDoc>" & TipoDocString & "</tipoDoc>")
                ' NumIniSerie is the start number passed to this call.
                strSerieResult.Append("<numInicialSeq>" & NumIniSerie.ToString & "</numInicialSeq>")
                strSerieResult.Append("<dataInicioPrevUtiliz>" & DataIniSerie & "</dataInicioPrevUtiliz>")
                ' numCertSWFatur and meioProcessamento are fixed values, not taken from the loaded
                ' type.
                strSerieResult.Append("<numCertSWFatur>47</numCertSWFatur>")
                strSerieResult.Append("<meioProcessamento>PI</meioProcessamento>")             '''invoice - FE
                strSerieResult.Append("</ns0:registarSerie>")
                strSerieResult.Append("</s:Body>")
                strSerieResult.Append("</s:Envelope>")

                ' The request is parsed only so it can be saved to FileEnvio; parse and save
                ' failures are ignored, so the text in m_XMLMsg is sent even when it is not
                ' well-formed.
                m_XMLMsg = strSerieResult.ToString()
                Dim xmlDoc As New XmlDocument()
                Dim xmlSR As TextReader

                xmlSR = New StringReader(m_XMLMsg)
                Try
                    xmlDoc.Load(xmlSR)
                Catch ex As Exception
                End Try
                Try
                    xmlDoc.Save(FileEnvio)
                Catch ex As Exception
                End Try

                Try
                    ' iControl records the last step reached and appears in the -105 message; for
                    ' example, a failure while writing the raw reply to the response file reports
                    ' (4).
                    iControl = 1
                    strServerResult = PrepararSendMsg(m_XMLMsg)
                    iControl = 2
                    m_XMLResp = strServerResult
                    iControl = 3
                    xmlSR = New StringReader(strServerResult)
                    iControl = 4
                    Try
                        ' A reply that parses is saved as XML; otherwise the raw text, including
                        ' any error text returned by PrepararSendMsg, is written as it is. Saving
                        ' comes before the ErroGrave check, so a failed send still leaves a
                        ' response file.
                        xmlDoc.Load(xmlSR)
                        iControl = 5
                        xmlDoc.Save(FileResposta)
                    Catch ex As Exception
                        Dim sWriter As New StreamWriter(FileResposta)
                        sWriter.Write(m_XMLResp)
                        sWriter.Close()
                    End Try

                    If Not ErroGrave Then
                        ' The parsed reply is reserialised without indentation, so m_XMLResp, and
                        ' with it the history row, holds the normalised XML rather than the raw
                        ' HTTP body.
                        Dim stringWriter As New StringWriter()
                        Dim xmlTextWriter As New XmlTextWriter(stringWriter)
                        xmlDoc.WriteTo(xmlTextWriter)
                        m_XMLResp = stringWriter.ToString()

                        'Não existe ERRO grave - Podemos fazer a leitura dos campos
                        iControl = 6
                        '<codResultOper xmlns="">1003</codResultOper> <msgResultOper xmlns="">ServiçoAutenticacao: 
                        m_CodResposta = Cyraren.Rotinas.GetValueXML("codResultOper", m_XMLResp)
                        m_MsgResposta = Cyraren.Rotinas.GetValueXML("msgResultOper", m_XMLResp)

                        ' Only 2001 counts as success here; any other code returns False with the
                        ' code and message in Mensagem but without setting ErroGrave.
                        If m_CodResposta = "2001" Then
                            'Registada com sucesso a série
                            m_sCodValidacaoAT = Cyraren.Rotinas.GetValueXML("codValidacaoSerie", m_XMLResp)
                            ' The validation code and state are set before EfetuarRegistoSerie
                            ' because that routine reads them through the properties and feeds
                            ' them to GerarChaveValidacao.
                            m_iEstadoSerie = 1 ' DocumentosAT.EstadoSerie.A_Aceite
                            'Chamar a rotina para o registo da informação na base de dados Cyraren
                            bResult = EfetuarRegistoSerie()
                        Else
                            m_MensagemErro = "Falha no registo da série: " & m_CodResposta & "-" & m_MsgResposta
                            bResult = False
                        End If
                    End If
                Catch ex As Exception
                    ' An earlier grave error, set by PrepararSendMsg, keeps its own position and
                    ' message; only a first failure in this block is reported as -105.
                    If Not m_ErroGrave Then
                        m_ErroPos = -105
                        m_MensagemErro = "REGISTAR - FALHA AO LER A RESPOSTA (" & iControl.ToString & "): " & ex.Message
                        m_ErroGrave = True
                    End If
                End Try
            Else
                bResult = False
            End If

        Catch ex As Exception
            ' The outer handler catches anything thrown outside the inner block, such as while
            ' building the envelope or saving the request.
            m_ErroGrave = True
            bResult = False
            m_MensagemErro = "REGISTAR - ROTINA DE ENVIO DE DADOS:" & ex.Message
        End Try

        RegistarSerie = bResult

    End Function

    ''' <summary>
    ''' Função publica para efetuar a anulação de uma série registada
    ''' </summary>
    Public Function AnularSerie() As Boolean
        ' Build WebRequest
        Dim strSerieResult As New StringBuilder()
        ' Annuls the loaded series, identified by series code, class, type and the validation code
        ' that GetInfTipoDocumento read, so the series must have been registered before. On reply
        ' code 2003 it takes the validation code from the reply, sets state 2 and records the
        ' change through EfetuarAnulacaoFinalizacaoSerie; request and reply handling otherwise
        ' follow RegistarSerie step for step.
        Dim strServerResult As String = ""
        Dim iControl As Integer = 0

        Dim bResult As Boolean = False

        m_ErroGrave = False
        m_MensagemErro = ""
        m_ErroPos = -106

        Try

            If EncryptAT() Then 'criar toas a keys para uso do sistema
                strSerieResult.Append("<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:doc=""" & sSoapAction & """>")
                strSerieResult.Append("<s:Header>")
                strSerieResult.Append("<wss:Security xmlns:wss=""http://schemas.xmlsoap.org/ws/2002/12/secext"">")
                strSerieResult.Append("<wss:UsernameToken>")
                strSerieResult.Append("<wss:Username>" & m_UserWS & "</wss:Username>")
                strSerieResult.Append("<wss:Password>" & m_PassFinancasEncriptada & "</wss:Password>")
                strSerieResult.Append("<wss:Nonce>" & m_ChaveSimetricaEncriptada & "</wss:Nonce>")
                strSerieResult.Append("<wss:Created>" & m_DataCriacaoEncriptada & "</wss:Created>")
                strSerieResult.Append("</wss:UsernameToken>")
                strSerieResult.Append("</wss:Security>")
                strSerieResult.Append("</s:Header>")
                strSerieResult.Append("<s:Body>")
                strSerieResult.Append("<ns0:anularSerie xmlns:ns0=""http://at.gov.pt/"">")
                strSerieResult.Append("<serie>" & CodigoSerie & "</serie>")
                strSerieResult.Append("<classeDoc>" & ClasseDocString & "</classeDoc>")
                strSerieResult.Append("<tipoDoc>" & TipoDocString & "</tipoDoc>")
                strSerieResult.Append("<codValidacaoSerie>" & CodValidacaoSerie.ToString & "</codValidacaoSerie>")
                ' The motivo and declaracaoNaoEmissao values are fixed for every annulment
                ' request; the caller cannot supply others.
                strSerieResult.Append("<motivo>ER</motivo>")
                strSerieResult.Append("<declaracaoNaoEmissao>True</declaracaoNaoEmissao>")
                strSerieResult.Append("</ns0:anularSerie>")
                strSerieResult.Append("</s:Body>")
                strSerieResult.Append("</s:Envelope>")

                m_XMLMsg = strSerieResult.ToString()
                Dim xmlDoc As New XmlDocument()
                Dim xmlSR As TextReader

                xmlSR = New StringReader(m_XMLMsg)
                Try
                    xmlDoc.Load(xmlSR)
                Catch ex As Exception
                End Try
                Try
                    xmlDoc.Save(FileEnvio)
                Catch ex As Exception
                End Try

                Try
                    iControl = 1
                    strServerResult = PrepararSendMsg(m_XMLMsg)
                    iControl = 2
                    m_XMLResp = strServerResult
                    iControl = 3
                    xmlSR = New StringReader(strServerResult)
                    iControl = 4
                    Try
                        xmlDoc.Load(xmlSR)
                        iControl = 5
                        xmlDoc.Save(FileResposta)
                    Catch ex As Exception
                        Dim sWriter As New StreamWriter(FileResposta)
                        sWriter.Write(m_XMLResp)
                        sWriter.Close()
                    End Try

                    If Not ErroGrave Then
                        Dim stringWriter As New StringWriter()
                        Dim xmlTextWriter As New XmlTextWriter(stringWriter)
                        xmlDoc.WriteTo(xmlTextWriter)
                        m_XMLResp = stringWriter.ToString()

                        'Não existe ERRO grave - Podemos fazer a leitura dos campos
                        iControl = 6
                        '<codResultOper xmlns="">1003</codResultOper> <msgResultOper xmlns="">ServiçoAutenticacao: 
                        m_CodResposta = Cyraren.Rotinas.GetValueXML("codResultOper", m_XMLResp)
                        m_MsgResposta = Cyraren.Rotinas.GetValueXML("msgResultOper", m_XMLResp)

                        ' 2003 is the only success code here; state 2 later becomes Operacao 1 in
                        ' the history row.
                        If m_CodResposta = "2003" Then
                            'Anulada com sucesso a série
                            m_sCodValidacaoAT = Cyraren.Rotinas.GetValueXML("codValidacaoSerie", m_XMLResp)
                            m_iEstadoSerie = 2 ' DocumentosAT.EstadoSerie.N_Nao_usada
                            'Chamar a rotina para o registo da informação na base de dados Cyraren
                            bResult = EfetuarAnulacaoFinalizacaoSerie()
                        Else
                            m_MensagemErro = "Falha na anulação da série: " & m_CodResposta & "-" & m_MsgResposta
                            bResult = False
                        End If
                    End If
                Catch ex As Exception
                    If Not m_ErroGrave Then
                        m_ErroPos = -105
                        m_MensagemErro = "ANULAR - FALHA AO LER A RESPOSTA (" & iControl.ToString & "): " & ex.Message
                        m_ErroGrave = True
                    End If
                End Try
            Else
                bResult = False
            End If

        Catch ex As Exception
            m_ErroGrave = True
            bResult = False
            m_MensagemErro = "ANULAR SÉRIE :" & ex.Message
        End Try

        AnularSerie = bResult

    End Function

    ''' <summary>
    ''' Função publica para efetuar a finalização de uma série registada
    ''' </summary>
    Public Function FinalizarSerie() As Boolean
        ' Build WebRequest
        Dim strSerieResult As New StringBuilder()
        ' Finalises the loaded series, reporting lastNumSerie, the NumUltDoc value as loaded, as
        ' the last number used; a number changed in the database after GetInfTipoDocumento is not
        ' seen until the type is loaded again. On code 2004 it sets state 3 and records it via
        ' EfetuarAnulacaoFinalizacaoSerie, leaving the validation code as it was.
        Dim strServerResult As String = ""
        Dim iControl As Integer = 0

        Dim bResult As Boolean = False

        m_ErroGrave = False
        m_MensagemErro = ""
        m_ErroPos = -106

        Try

            If EncryptAT() Then 'criar toas a keys para uso do sistema
                strSerieResult.Append("<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:doc=""" & sSoapAction & """>")
                strSerieResult.Append("<s:Header>")
                strSerieResult.Append("<wss:Security xmlns:wss=""http://schemas.xmlsoap.org/ws/2002/12/secext"">")
                strSerieResult.Append("<wss:UsernameToken>")
                strSerieResult.Append("<wss:Username>" & m_UserWS & "</wss:Username>")
                strSerieResult.Append("<wss:Password>" & m_PassFinancasEncriptada & "</wss:Password>")
                strSerieResult.Append("<wss:Nonce>" & m_ChaveSimetricaEncriptada & "</wss:Nonce>")
                strSerieResult.Append("<wss:Created>" & m_DataCriacaoEncriptada & "</wss:Created>")
                strSerieResult.Append("</wss:UsernameToken>")
                strSerieResult.Append("</wss:Security>")
                strSerieResult.Append("</s:Header>")
                strSerieResult.Append("<s:Body>")
                strSerieResult.Append("<ns0:finalizarSerie xmlns:ns0=""http://at.gov.pt/"">")
                strSerieResult.Append("<serie>" & CodigoSerie & "</serie>")
                strSerieResult.Append("<classeDoc>" & ClasseDocString & "</classeDoc>")
                strSerieResult.Append("<tipoDoc>" & TipoDocString & "</tipoDoc>")
                strSerieResult.Append("<codValidacaoSerie>" & CodValidacaoSerie.ToString & "</codValidacaoSerie>")
                ' Example: NumUltDoc 0 sends 0 here even though NumIniSerie was raised to 1.
                strSerieResult.Append("<seqUltimoDocEmitido>" & lastNumSerie.ToString() & "</seqUltimoDocEmitido>")
                strSerieResult.Append("</ns0:finalizarSerie>")
                strSerieResult.Append("</s:Body>")
                strSerieResult.Append("</s:Envelope>")

                m_XMLMsg = strSerieResult.ToString()
                Dim xmlDoc As New XmlDocument()
                Dim xmlSR As TextReader

                xmlSR = New StringReader(m_XMLMsg)
                Try
                    xmlDoc.Load(xmlSR)
                Catch ex As Exception
                End Try
                Try
                    xmlDoc.Save(FileEnvio)
                Catch ex As Exception
                End Try

                Try
                    iControl = 1
                    strServerResult = PrepararSendMsg(m_XMLMsg)
                    iControl = 2
                    m_XMLResp = strServerResult
                    iControl = 3
                    xmlSR = New StringReader(strServerResult)
                    iControl = 4
                    Try
                        xmlDoc.Load(xmlSR)
                        iControl = 5
                        xmlDoc.Save(FileResposta)
                    Catch ex As Exception
                        Dim sWriter As New StreamWriter(FileResposta)
                        sWriter.Write(m_XMLResp)
                        sWriter.Close()
                    End Try

                    If Not ErroGrave Then
                        Dim stringWriter As New StringWriter()
                        Dim xmlTextWriter As New XmlTextWriter(stringWriter)
                        xmlDoc.WriteTo(xmlTextWriter)
                        m_XMLResp = stringWriter.ToString()

                        'Não existe ERRO grave - Podemos fazer a leitura dos campos
                        iControl = 6
                        '<codResultOper xmlns="">1003</codResultOper> <msgResultOper xmlns="">ServiçoAutenticacao: 
                        m_CodResposta = Cyraren.Rotinas.GetValueXML("codResultOper", m_XMLResp)
                        m_MsgResposta = Cyraren.Rotinas.GetValueXML("msgResultOper", m_XMLResp)

                        If m_CodResposta = "2004" Then
                            'Finalizada com sucesso a série
                            m_iEstadoSerie = 3 ' DocumentosAT.EstadoSerie.F_Finalizada
                            'Chamar a rotina para o registo da informação na base de dados Cyraren
                            bResult = EfetuarAnulacaoFinalizacaoSerie()
                        Else
                            m_MensagemErro = "Falha na finalização da série: " & m_CodResposta & "-" & m_MsgResposta
                            bResult = False
                        End If
                    End If
                Catch ex As Exception
                    If Not m_ErroGrave Then
                        m_ErroPos = -105
                        m_MensagemErro = "FINALIZAR - FALHA AO LER A RESPOSTA (" & iControl.ToString & "): " & ex.Message
                        m_ErroGrave = True
                    End If
                End Try
            Else
                bResult = False
            End If

        Catch ex As Exception
            m_ErroGrave = True
            bResult = False
            m_MensagemErro = "FINALIZAR SÉRIE :" & ex.Message
        End Try

        FinalizarSerie = bResult

    End Function

    ''' <summary>
    ''' Função publica para efetuar a consulta das séries registadas
    ''' </summary>
    Public Function ConsultarSeries(iOperacao As Integer) As Boolean
        ' Build WebRequest
        Dim strSerieResult As New StringBuilder()
        ' Asks the service for the company's series, optionally filtered by state. It needs no
        ' loaded type but sets m_iTipoDocID to 9999, so its files are S_SERIE_9999.xml and
        ' R_SERIE_9999.xml. On code 2002 it returns True, puts the service message in Mensagem and
        ' leaves the listing in XMLResp for the caller to read; nothing is written to the
        ' database.
        Dim strServerResult As String = ""
        Dim iControl As Integer = 0
        Dim strEstado As String = ""
        Dim bResult As Boolean = False

        m_ErroGrave = False
        m_MensagemErro = ""
        m_ErroPos = -106
        Try
            ' Overwriting the loaded ID means GetInfTipoDocumento has to run again before a
            ' registration, annulment or finalisation that follows a consultation on the same
            ' instance; otherwise the database update targets ID 9999 and matches no row.
            m_iTipoDocID = 9999
            'Estado das séries a consultar
            Select Case iOperacao
                ' Operation codes come in pairs: 5 and 15 ask for state A, 6 and 16 for F, 7 and
                ' 17 for N, while 18 and every other value send no estado element, so series in
                ' all states are listed.
                Case 5, 15 ' consultar actuais
                    strEstado = "A"
                Case 6, 16 ' consultar finalizadas
                    strEstado = "F"
                Case 7, 17 ' consultar não utilizadas
                    strEstado = "N"
                Case 18
                    strEstado = ""
                Case Else
                    strEstado = ""
            End Select
            'Apagar o ficheiro físico para evitar reutilizações
            Try : File.Delete(FileEnvio) : Catch ex As Exception : End Try
            ' Each delete has its own Try, so a locked request file does not stop the old response
            ' file being removed; File.Delete does not treat an absent file as an error.
            Try : File.Delete(FileResposta) : Catch ex As Exception : End Try


            If EncryptAT() Then 'criar toas a keys para uso do sistema

                strSerieResult.Append("<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:doc=""" & sSoapAction & """>")
                strSerieResult.Append("<s:Header>")
                strSerieResult.Append("<wss:Security xmlns:wss=""http://schemas.xmlsoap.org/ws/2002/12/secext"">")
                strSerieResult.Append("<wss:UsernameToken>")
                strSerieResult.Append("<wss:Username>" & m_UserWS & "</wss:Username>")
                strSerieResult.Append("<wss:Password>" & m_PassFinancasEncriptada & "</wss:Password>")
                strSerieResult.Append("<wss:Nonce>" & m_ChaveSimetricaEncriptada & "</wss:Nonce>")
                strSerieResult.Append("<wss:Created>" & m_DataCriacaoEncriptada & "</wss:Created>")
                strSerieResult.Append("</wss:UsernameToken>")
                strSerieResult.Append("</wss:Security>")
                strSerieResult.Append("</s:Header>")
                strSerieResult.Append("<s:Body>")
                strSerieResult.Append("<ns0:consultarSeries xmlns:ns0=""http://at.gov.pt/"">")
                ' When no state is chosen the estado element is left out entirely rather than sent
                ' empty.
                If strEstado.Trim.Length > 0 Then strSerieResult.Append("<estado>" & strEstado & "</estado>")
                strSerieResult.Append("<meioProcessamento>PI</meioProcessamento>")
                strSerieResult.Append("</ns0:consultarSeries>")
                strSerieResult.Append("</s:Body>")
                strSerieResult.Append("</s:Envelope>")

                m_XMLMsg = strSerieResult.ToString()
                Dim xmlDoc As New XmlDocument()
                Dim xmlSR As TextReader

                xmlSR = New StringReader(m_XMLMsg)
                Try
                    xmlDoc.Load(xmlSR)
                Catch ex As Exception
                End Try
                Try
                    xmlDoc.Save(FileEnvio)
                Catch ex As Exception
                End Try

                Try
                    iControl = 1
                    strServerResult = PrepararSendMsg(m_XMLMsg)
                    iControl = 2
                    m_XMLResp = strServerResult
                    iControl = 3
                    xmlSR = New StringReader(strServerResult)
                    iControl = 4
                    Try
                        xmlDoc.Load(xmlSR)
                        iControl = 5
                        xmlDoc.Save(FileResposta)
                    Catch ex As Exception
                        Dim sWriter As New StreamWriter(FileResposta)
                        sWriter.Write(m_XMLResp)
                        sWriter.Close()
                    End Try

                    If Not ErroGrave Then
                        Dim stringWriter As New StringWriter()
                        Dim xmlTextWriter As New XmlTextWriter(stringWriter)
                        xmlDoc.WriteTo(xmlTextWriter)
                        m_XMLResp = stringWriter.ToString()

                        'Não existe ERRO grave - Podemos fazer a leitura dos campos
                        iControl = 6
                        '<codResultOper xmlns="">1003</codResultOper> <msgResultOper xmlns="">ServiçoAutenticacao: 
                        m_CodResposta = Cyraren.Rotinas.GetValueXML("codResultOper", m_XMLResp)
                        m_MsgResposta = Cyraren.Rotinas.GetValueXML("msgResultOper", m_XMLResp)

                        If m_CodResposta = "2002" Then
                            'Consulta efetuada com sucesso
                            bResult = True
                            ' On success the service's message replaces the error text, so
                            ' Mensagem is not empty even when the call worked.
                            m_MensagemErro = m_MsgResposta
                        Else
                            m_MensagemErro = "Falha no regista da série: " & m_CodResposta & "-" & m_MsgResposta
                            bResult = False
                        End If
                    End If
                Catch ex As Exception
                    If Not m_ErroGrave Then
                        m_ErroPos = -105
                        m_MensagemErro = "FALHA AO LER A RESPOSTA (" & iControl.ToString & "): " & ex.Message
                        m_ErroGrave = True
                    End If
                End Try
            Else
                bResult = False
            End If

        Catch ex As Exception
            m_ErroGrave = True
            bResult = False
            m_MensagemErro = "ROTINA DE ENVIO DE DADOS:" & ex.Message
        End Try

        ConsultarSeries = bResult
    End Function

    'FIM DOS MÉTODOS PÚBLICOS DE CONSULTA
#End Region

    'métodos privados para correr na classe
#Region "MÉTODOS PRIVADOS"

    ''' <summary>
    ''' Writes a successful registration to TipoDocumento (validation code, start date and number,
    ''' state, state date and security key) and, when the update matches a row, appends a TipoDocAT
    ''' history row with Operacao 0, Resultado 1 and the reply XML. Both statements run on one
    ''' connection without a transaction, so a failed insert leaves the update in place while the
    ''' method returns False with ErroGrave.
    ''' </summary>
    Private Function EfetuarRegistoSerie() As Boolean
        Dim bResult As Boolean
        Dim strSQL As String

        bResult = False
        ' Computed before the connection opens, from the validation code and state the caller has
        ' just set; an empty key is still written, as an empty string.
        Dim sChaveTipoDoc As String = GerarChaveValidacao()


        m_ErroPos = 100
        Try
            m_Conn = New SqlConnection(m_ConnectString)
            m_Conn.Open()

            'Preparar dados para atualizar a tabela documentos
            strSQL = "UPDATE TipoDocumento" &
                            " SET AtSerieTipoDoc = " & CvTextoSQL(CodValidacaoSerie) & "," &
                            " DtSerieTipoDoc = " & CvTextoSQL(DataIniSerie) & "," &
                            " IniSerieTipoDoc = " & NumIniSerie.ToString & "," &
                            " StSerieTipoDoc = " & EstadoSerie & "," &
                            " DtStSerieTipoDoc = CONVERT(NVARCHAR(10),GetDate(),120) ," &
                            " ChaveTipoDoc = " & CvTextoSQL(sChaveTipoDoc) &
                            " WHERE IdTipoDoc = " & m_iTipoDocID.ToString

            ' CONVERT style 120 gives yyyy-mm-dd hh:mi:ss, so truncating to NVARCHAR(10) keeps
            ' only the date for DtStSerieTipoDoc, while the history insert keeps 19 characters to
            ' include the time.
            Dim iCommand As SqlCommand
            iCommand = m_Conn.CreateCommand()
            iCommand.CommandType = CommandType.Text
            iCommand.CommandText = strSQL

            ' Zero rows means no row has this ID, as with 9999 after a consultation; no history is
            ' then written and the message names the type and series.
            If iCommand.ExecuteNonQuery() > 0 Then
                'Escrever o histórico
                strSQL = "INSERT INTO TipoDocAT ( IdTipoDoc, Ordem, Operacao, DataHora, Resultado, Resposta, ControloUser) " &
                     " VALUES ( " &
                     m_iTipoDocID.ToString() & ", " &
                     CvTextoSQL(m_CodigoVB6) & ", " &
                     "0" & " , " &
                     "CONVERT(NVARCHAR(19),GetDate(),120) , " &
                     "1" & " , " &
                     CvTextoSQL(m_XMLResp) & ", " &
                     CvTextoSQL(m_UserApp) & " )"
                ' The same command object is reused with the insert text on the still-open
                ' connection.
                iCommand.CommandText = strSQL
                iCommand.ExecuteNonQuery()
                bResult = True
            Else
                bResult = False
                m_MensagemErro = "Falha ao alterar estado da série " & TipoDocString & " " & CodigoSerie
            End If

        Catch ex As Exception
            bResult = False
            m_MensagemErro = ex.Message
            m_ErroNoDocumento = False
            m_ErroGrave = True
        End Try
        Try
            m_Conn.Close()
        Catch ex As Exception
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Shared by annulment and finalisation: updates only the state and security key, then logs a
    ''' history row whose Operacao is EstadoSerie minus one. Connection handling and error reporting
    ''' follow EfetuarRegistoSerie.
    ''' </summary>
    Private Function EfetuarAnulacaoFinalizacaoSerie() As Boolean
        Dim bResult As Boolean
        Dim strSQL As String

        bResult = False

        Dim sChaveTipoDoc As String = GerarChaveValidacao()
        Dim iOperacao As Integer = 0
        m_ErroPos = 100
        Try
            m_Conn = New SqlConnection(m_ConnectString)
            m_Conn.Open()
            ' Example: after AnularSerie the state is 2, so Operacao is 1 and a failed update
            ' reports annulment; after FinalizarSerie the state is 3, so Operacao is 2 and the
            ' finalisation message is used. Registration logs 0, so the three operations never
            ' share a value.
            iOperacao = EstadoSerie - 1
            'Preparar dados para atualizar a tabela documentos
            strSQL = "UPDATE TipoDocumento" &
                            " SET StSerieTipoDoc = " & EstadoSerie & "," &
                            " ChaveTipoDoc = " & CvTextoSQL(sChaveTipoDoc) &
                            " WHERE IdTipoDoc = " & m_iTipoDocID.ToString

            Dim iCommand As SqlCommand
            iCommand = m_Conn.CreateCommand()
            iCommand.CommandType = CommandType.Text
            iCommand.CommandText = strSQL

            If iCommand.ExecuteNonQuery() > 0 Then
                'Escrever o histórico
                strSQL = "INSERT INTO TipoDocAT ( IdTipoDoc, Ordem, Operacao, DataHora, Resultado, Resposta, ControloUser) " &
                     " VALUES ( " &
                     m_iTipoDocID.ToString() & ", " &
                     CvTextoSQL(m_CodigoVB6) & ", " &
                     iOperacao & ", " &
                     "CONVERT(NVARCHAR(19),GetDate(),120) , " &
                     "1" & " , " &
                     CvTextoSQL(m_XMLResp) & ", " &
                     CvTextoSQL(m_UserApp) & " )"
                iCommand.CommandText = strSQL
                iCommand.ExecuteNonQuery()
                bResult = True
            Else
                bResult = False
                If iOperacao = 1 Then
                    m_MensagemErro = "Falha ao tentar registar a anulação da série "
                Else
                    m_MensagemErro = "Falha ao tentar registar a finalização da série "
                End If
                m_MensagemErro = m_MensagemErro & TipoDocString & " " & CodigoSerie
            End If

        Catch ex As Exception
            bResult = False
            m_MensagemErro = ex.Message
            m_ErroNoDocumento = False
            m_ErroGrave = True
        End Try
        Try
            m_Conn.Close()
        Catch ex As Exception
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Wraps text in single quotes after replacing each single quote with ´ and each double quote
    ''' with ^, so the stored text is altered rather than escaped: a'b"c becomes 'a´b^c'. A Nothing
    ''' argument throws from Replace.
    ''' </summary>
    Private Function CvTextoSQL(s As String) As String
        'Converter texto para gravar em campos SQL nas novas tabelas
        s = s.Replace("'", "´")
        s = s.Replace("""", "^")
        Return "'" & s & "'"
    End Function

    'criptar a password para comunicação via AT async
    Private Function EncryptATasync() As Task(Of Boolean)
        ' Performs the same steps as EncryptAT synchronously and wraps the outcome in a completed
        ' Task, so awaiting it never yields and the work runs on the caller's thread. It writes
        ' the same three output fields, so it and EncryptAT cannot run at the same time on one
        ' instance without overwriting each other.
        Try
            ' ***** Encriptar a password de envio para a AT (SSL) ****
            Dim caminhoCertificadoPublico As String = m_CaminhoChavePublica
            Dim passwordParaCifrar As String = m_UserWsPwd
            Dim strDataCreated As String

            strDataCreated = DateTime.UtcNow.ToString("s") & "Z"
            Dim certificadoPublico As New X509Certificate2(caminhoCertificadoPublico)

            Dim chavePublica As String = certificadoPublico.PublicKey.Key.ToXmlString(False)

            Dim randomSimetricKey As Byte() = New Byte(15) {}
            Dim rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(randomSimetricKey)

            Dim symAlgorithm As SymmetricAlgorithm = SymmetricAlgorithm.Create()
            symAlgorithm.Key = randomSimetricKey
            symAlgorithm.IV = randomSimetricKey
            symAlgorithm.Mode = CipherMode.ECB
            symAlgorithm.Padding = PaddingMode.PKCS7

            Dim memoryStream As New MemoryStream()
            Dim transformedStream As New CryptoStream(memoryStream, symAlgorithm.CreateEncryptor(symAlgorithm.Key, symAlgorithm.IV), CryptoStreamMode.Write)
            Using writer As New StreamWriter(transformedStream)
                writer.Write(passwordParaCifrar)
            End Using

            Dim memoryStreamData As New MemoryStream()
            Dim cryptoStreamData As New CryptoStream(memoryStreamData, symAlgorithm.CreateEncryptor(symAlgorithm.Key, symAlgorithm.IV), CryptoStreamMode.Write)
            Using writer As New StreamWriter(cryptoStreamData)
                writer.Write(strDataCreated)
            End Using

            Dim passwordCifrada As String = Convert.ToBase64String(memoryStream.ToArray())
            Dim dataCriacaoCifrada As String = Convert.ToBase64String(memoryStreamData.ToArray())


            Dim rsa As RSACryptoServiceProvider = New RSACryptoServiceProvider()
            rsa.FromXmlString(chavePublica)
            Dim simetricKeyCifrada As String = Convert.ToBase64String(rsa.Encrypt(randomSimetricKey, False))

            m_PassFinancasEncriptada = passwordCifrada
            m_DataCriacaoEncriptada = dataCriacaoCifrada
            m_ChaveSimetricaEncriptada = simetricKeyCifrada

            m_ErroGrave = False
        Catch ex As Exception
            m_PassFinancasEncriptada = ""
            m_DataCriacaoEncriptada = ""
            m_ChaveSimetricaEncriptada = ""
            m_ErroGrave = True
            m_MensagemErro = "FALHA NA ENCRIPTAÇÃO:" & ex.Message
        End Try
        ' Task.FromResult returns an already completed task carrying the success flag.
        Return Task.FromResult(Not m_ErroGrave)
    End Function

    'Consultar series 
    Public Async Function ConsultarSeriesAsync(iOperacao As Integer) As Task(Of Boolean)
        ' Build WebRequest
        Dim strSerieResult As New StringBuilder()
        ' Async form of ConsultarSeries with the same state filter, 9999 file names and 2002
        ' success rule; only the send differs, going through PrepararSendMsgAsync. Two overlapping
        ' consultations on the same instance share S_SERIE_9999 and R_SERIE_9999 and the shared
        ' result fields.
        Dim strServerResult As String = ""
        Dim iControl As Integer = 0
        Dim strEstado As String = ""
        Dim bResult As Boolean = False

        m_ErroGrave = False
        m_MensagemErro = ""
        m_ErroPos = -106

        Try
            m_iTipoDocID = 9999
            'Estado das séries a consultar
            Select Case iOperacao
                Case 5, 15 ' consultar actuais
                    strEstado = "A"
                Case 6, 16 ' consultar finalizadas
                    strEstado = "F"
                Case 7, 17 ' consultar não utilizadas
                    strEstado = "N"
                Case 18
                    strEstado = ""
                Case Else
                    strEstado = ""
            End Select

            'Apagar o ficheiro físico para evitar reutilizações
            Try
                ' Both deletes share one Try, so if removing the request file throws, the old
                ' response file is left in place.
                File.Delete(FileEnvio)
                File.Delete(FileResposta)
            Catch ex As Exception
            End Try

            If Await EncryptATasync() Then 'criar toas a keys para uso do sistema

                strSerieResult.Append("<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:doc=""" & sSoapAction & """>")
                strSerieResult.Append("<s:Header>")
                strSerieResult.Append("<wss:Security xmlns:wss=""http://schemas.xmlsoap.org/ws/2002/12/secext"">")
                strSerieResult.Append("<wss:UsernameToken>")
                strSerieResult.Append("<wss:Username>" & m_UserWS & "</wss:Username>")
                strSerieResult.Append("<wss:Password>" & m_PassFinancasEncriptada & "</wss:Password>")
                strSerieResult.Append("<wss:Nonce>" & m_ChaveSimetricaEncriptada & "</wss:Nonce>")
                strSerieResult.Append("<wss:Created>" & m_DataCriacaoEncriptada & "</wss:Created>")
                strSerieResult.Append("</wss:UsernameToken>")
                strSerieResult.Append("</wss:Security>")
                strSerieResult.Append("</s:Header>")
                strSerieResult.Append("<s:Body>")
                strSerieResult.Append("<ns0:consultarSeries xmlns:ns0=""http://at.gov.pt/"">")
                If strEstado.Trim.Length > 0 Then strSerieResult.Append("<estado>" & strEstado & "</estado>")
                strSerieResult.Append("<meioProcessamento>PI</meioProcessamento>")
                strSerieResult.Append("</ns0:consultarSeries>")
                strSerieResult.Append("</s:Body>")
                strSerieResult.Append("</s:Envelope>")

                m_XMLMsg = strSerieResult.ToString()
                Dim xmlDoc As New XmlDocument()
                Dim xmlSR As TextReader

                xmlSR = New StringReader(m_XMLMsg)
                Try
                    xmlDoc.Load(xmlSR)
                    ' Load and save share one Try here, so a request that fails to parse is also
                    ' not saved to FileEnvio.
                    xmlDoc.Save(FileEnvio)
                Catch ex As Exception
                End Try

                Try
                    iControl = 1
                    strServerResult = Await PrepararSendMsgAsync(m_XMLMsg)
                    iControl = 2
                    m_XMLResp = strServerResult
                    iControl = 3
                    ' iControl never reaches 4 or 5 in this version, so a failure while writing
                    ' the raw reply reports (3).
                    xmlSR = New StringReader(strServerResult)
                    Try
                        xmlDoc.Load(xmlSR)
                        xmlDoc.Save(FileResposta)
                    Catch ex As Exception
                        Dim sWriter As New StreamWriter(FileResposta)
                        sWriter.Write(m_XMLResp)
                        sWriter.Close()
                    End Try

                    If Not ErroGrave Then
                        Dim stringWriter As New StringWriter()
                        Dim xmlTextWriter As New XmlTextWriter(stringWriter)
                        xmlDoc.WriteTo(xmlTextWriter)
                        m_XMLResp = stringWriter.ToString()

                        'Não existe ERRO grave - Podemos fazer a leitura dos campos
                        iControl = 6
                        '<codResultOper xmlns="">1003</codResultOper> <msgResultOper xmlns="">ServiçoAutenticacao: 
                        m_CodResposta = Cyraren.Rotinas.GetValueXML("codResultOper", m_XMLResp)
                        m_MsgResposta = Cyraren.Rotinas.GetValueXML("msgResultOper", m_XMLResp)

                        If m_CodResposta = "2002" Then
                            'Consulta efetuada com sucesso
                            bResult = True
                            m_MensagemErro = m_MsgResposta
                        Else
                            m_MensagemErro = "Falha na consulta da série: " & m_CodResposta & "-" & m_MsgResposta
                            bResult = False
                        End If
                    End If
                Catch ex As Exception
                    If Not m_ErroGrave Then
                        m_ErroPos = -105
                        m_MensagemErro = "FALHA AO LER A RESPOSTA (" & iControl.ToString & "): " & ex.Message
                        m_ErroGrave = True
                    End If
                End Try
            Else
                bResult = False
            End If

        Catch ex As Exception
            m_ErroGrave = True
            bResult = False
            m_MensagemErro = "ROTINA DE ENVIO DE DADOS:" & ex.Message
        End Try

        Return bResult

    End Function

    'Enviar Mensagem (AT) async
    Private Async Function PrepararSendMsgAsync(lcXML As String) As Task(Of String)

        ' Set Certificate
        Dim objCertificate As X509Certificate2
        ' Sends the envelope with HttpClient instead of HttpWebRequest, using the same
        ' certificate, SOAPAction and content type. A new handler and client are created and
        ' disposed on every call. Errors are reported as in PrepararSendMsg, with -101 for HTTP
        ' failures and -103 otherwise, and the message text is returned in place of a reply.
        Dim strResponseData As String

        Dim result As String = "Error"

        Try
            ' Add CertificateService
            objCertificate = New X509Certificate2(m_CaminhoCertificado, m_SenhaCertificado, X509KeyStorageFlags.DefaultKeySet)
            ' Set Message
            ' Create HttpClient with certificates
            Dim handler As New HttpClientHandler()
            ' The certificate is attached to the handler, and disposing the HttpClient at the end
            ' of the Using also disposes this handler.
            handler.ClientCertificates.Add(objCertificate)
            ' Create WebRequest (Build WebRequest)
            Using client As New HttpClient(handler)
                ' Add SOAPAction Header
                client.DefaultRequestHeaders.Add("SOAPAction", sSoapAction)
                ' StringContent with UTF-8 and text/xml produces a text/xml; charset=utf-8 content
                ' type, matching the synchronous sender.
                client.DefaultRequestHeaders.Accept.Add(New System.Net.Http.Headers.MediaTypeWithQualityHeaderValue("text/xml"))
                ' Prepare StringContent for POST
                Dim content As New StringContent(lcXML, System.Text.Encoding.UTF8, "text/xml")
                ' Send POST request
                Dim response As HttpResponseMessage = Await client.PostAsync(m_EnderecoWebService, content)
                ' Ensure success status
                response.EnsureSuccessStatusCode()
                ' Read response as string
                strResponseData = Await response.Content.ReadAsStringAsync()
            End Using
            result = strResponseData
        Catch ex As HttpRequestException
            ' Error statuses arrive here from EnsureSuccessStatusCode before the body is read, so
            ' unlike PrepararSendMsg the server's error body is not included; connection failures
            ' also land here, with their details in the inner exception.
            m_ErroGrave = True
            m_ErroPos = -101
            m_MensagemErro = $"Erro HTTP: {ex.Message}"
            If ex.InnerException IsNot Nothing Then
                m_MensagemErro &= vbCrLf & $"Detalhes: {ex.InnerException.Message}"
            End If
            ' Returning the message text means the caller saves it as the response file and,
            ' seeing ErroGrave, skips reply parsing.
            result = m_MensagemErro
        Catch ex As Exception
            ' Any other failure, such as the PFX failing to load, uses -103 as in the synchronous
            ' sender.
            m_ErroGrave = True
            m_ErroPos = -103
            m_MensagemErro = $"Erro inesperado: {ex.Message}"
            result = m_MensagemErro
        End Try
        Return result
        ' End MODULE function -----------------------
    End Function

    'FIM DOS MÉTODOS PRIVADOS DA CLASSE
#End Region


End Class
