Imports System.IO
Imports Xunit

''' <summary>
''' Registo, anulação, finalização e consulta de séries contra os stand-ins do webservice da AT e
''' do SQL Server, como o programa os chama.
''' </summary>
Public Class ServicoATTestes

    ''' <summary>
    ''' Loads a document type and registers its series from number 1, failing the test with the
    ''' object's message if either step fails; within this class each test uses its own type ID, so
    ''' the shared rows don't collide.
    ''' </summary>
    Private Function Registada(iTipoDocID As Long) As ClsGerirSeries
        Dim oSerie As ClsGerirSeries = NovaSerie()
        Assert.True(oSerie.GetInfTipoDocumento(iTipoDocID), oSerie.Mensagem)
        Assert.True(oSerie.RegistarSerie(Today, 1), oSerie.Mensagem)
        Return oSerie
    End Function

    <Fact>
    Public Sub Registar_GuardaCodigoEstadoEHistorico()
        Dim oSerie As ClsGerirSeries = NovaSerie()
        ' GetInfTipoDocumento must run before RegistarSerie, which acts on the type it loaded.
        Assert.True(oSerie.GetInfTipoDocumento(1), oSerie.Mensagem)
        Assert.True(oSerie.RegistarSerie(Today, 5), oSerie.Mensagem)
        ' The starting number passed in, 5, must reach the XML message.
        Assert.Contains("<numInicialSeq>5</numInicialSeq>", oSerie.XMLMsg)
        Assert.NotEqual("", oSerie.CodValidacaoSerie)
        ' Registration must save the returned validation code, state 1, start 5 and a key matching
        ' GerarChaveValidacao in the type's row, plus a history row with operation 0.
        Assert.Equal(oSerie.CodValidacaoSerie, ExecutarSQL("SELECT ATSerieTipoDoc FROM TipoDocumento WHERE IdTipoDoc = 1"))
        Assert.Equal(1, CInt(ExecutarSQL("SELECT StSerieTipoDoc FROM TipoDocumento WHERE IdTipoDoc = 1")))
        Assert.Equal(5, CInt(ExecutarSQL("SELECT IniSerieTipoDoc FROM TipoDocumento WHERE IdTipoDoc = 1")))
        Assert.Equal(oSerie.GerarChaveValidacao(), ExecutarSQL("SELECT ChaveTipoDoc FROM TipoDocumento WHERE IdTipoDoc = 1"))
        Assert.Equal(0, CInt(ExecutarSQL("SELECT Operacao FROM TipoDocAT WHERE IdTipoDoc = 1")))
    End Sub

    <Fact>
    Public Sub Anular_PassaAoEstado2()
        Registada(2)
        ' A fresh object is loaded after registering, so state A and the cancellation rely on what
        ' was saved to the database, not on the registering object.
        Dim oSerie As ClsGerirSeries = NovaSerie()
        Assert.True(oSerie.GetInfTipoDocumento(2), oSerie.Mensagem)
        Assert.Equal("A", oSerie.EstadoSerieString)
        Assert.True(oSerie.AnularSerie(), oSerie.Mensagem)
        Assert.Equal(2, CInt(ExecutarSQL("SELECT StSerieTipoDoc FROM TipoDocumento WHERE IdTipoDoc = 2")))
        Assert.Equal(oSerie.GerarChaveValidacao(), ExecutarSQL("SELECT ChaveTipoDoc FROM TipoDocumento WHERE IdTipoDoc = 2"))
        ' Cancelling sets state 2, recomputes the key and adds history operation 1.
        Assert.Equal(1, CInt(ExecutarSQL("SELECT MAX(Operacao) FROM TipoDocAT WHERE IdTipoDoc = 2")))
    End Sub

    <Fact>
    Public Sub Finalizar_EnviaUltimoDocumentoEPassaAoEstado3()
        Registada(3)
        Dim oSerie As ClsGerirSeries = NovaSerie()
        Assert.True(oSerie.GetInfTipoDocumento(3), oSerie.Mensagem)
        Assert.True(oSerie.FinalizarSerie(), oSerie.Mensagem)
        ' The request must carry 3 as the last issued sequence, which differs from the starting
        ' number 1 used at registration.
        Assert.Contains("<seqUltimoDocEmitido>3</seqUltimoDocEmitido>", oSerie.XMLMsg)
        Assert.Equal(3, CInt(ExecutarSQL("SELECT StSerieTipoDoc FROM TipoDocumento WHERE IdTipoDoc = 3")))
        ' Finalizing sets state 3 and adds history operation 2.
        Assert.Equal(2, CInt(ExecutarSQL("SELECT MAX(Operacao) FROM TipoDocAT WHERE IdTipoDoc = 3")))
    End Sub

    <Fact>
    Public Async Function Consultar_FiltraPorEstado() As Task
        ' The series registered for type 9 must show up when querying with 15 but not with 16;
        ' both the synchronous and asynchronous paths are checked, and the sent and received files
        ' must exist.
        Registada(9)
        Dim oSerie As ClsGerirSeries = NovaSerie()
        Assert.True(oSerie.ConsultarSeries(15), oSerie.Mensagem)
        Assert.StartsWith("Foram encontradas", oSerie.Mensagem)
        Assert.Contains("FR2027", oSerie.XMLResp)
        Assert.True(File.Exists(oSerie.FileEnvio) And File.Exists(oSerie.FileResposta))
        Assert.True(Await oSerie.ConsultarSeriesAsync(16), oSerie.Mensagem)
        Assert.DoesNotContain("FR2027", oSerie.XMLResp)
    End Function

    <Fact>
    Public Sub PasswordDoServicoErrada_Recusada()
        ' A wrong web service password is refused by the service as an ordinary failure, not a
        ' grave error, with the returned code in the message.
        Dim oSerie As ClsGerirSeries = NovaSerie("errada")
        Assert.True(oSerie.GetInfTipoDocumento(8), oSerie.Mensagem)
        Assert.False(oSerie.RegistarSerie(Today, 1))
        Assert.False(oSerie.ErroGrave)
        Assert.StartsWith("Falha no registo da série: 1003-", oSerie.Mensagem)
    End Sub

    <Fact>
    Public Sub SerieRegistadaDuasVezes_Recusada()
        Dim oSerie As ClsGerirSeries = Registada(4)
        ' Registering the same series again through the same object is refused by the service.
        Assert.False(oSerie.RegistarSerie(Today, 1))
        Assert.False(oSerie.ErroGrave)
        Assert.StartsWith("Falha no registo da série: 3001-", oSerie.Mensagem)
    End Sub

    <Fact>
    Public Sub AnularComCodigoDeValidacaoErrado_Recusada()
        Registada(7)
        ' Overwriting the stored validation code makes the service refuse the cancellation, and
        ' the state must remain 1.
        ExecutarSQL("UPDATE TipoDocumento SET ATSerieTipoDoc = 'ERRADO' WHERE IdTipoDoc = 7")
        Dim oSerie As ClsGerirSeries = NovaSerie()
        Assert.True(oSerie.GetInfTipoDocumento(7), oSerie.Mensagem)
        Assert.False(oSerie.AnularSerie())
        Assert.StartsWith("Falha na anulação da série: 3002-", oSerie.Mensagem)
        Assert.Equal(1, CInt(ExecutarSQL("SELECT StSerieTipoDoc FROM TipoDocumento WHERE IdTipoDoc = 7")))
    End Sub

End Class
