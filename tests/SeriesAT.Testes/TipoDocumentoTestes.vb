Imports Xunit

''' <summary>
''' GetInfTipoDocumento contra o stand-in do SQL Server com os dados de exemplo.
''' </summary>
Public Class TipoDocumentoTestes

    <Fact>
    Public Sub TipoConhecido_PreencheASerie()
        Dim oSerie As ClsGerirSeries = NovaSerie()
        ' Type 8 has no registered series, so state and validation code are empty while code,
        ' names and classes are filled from the sample data; the last number equals the starting
        ' number 7.
        Assert.True(oSerie.GetInfTipoDocumento(8), oSerie.Mensagem)
        Assert.Equal("GT2027", oSerie.CodigoSerie)
        Assert.Equal("Guias de transporte", oSerie.DesignInterna)
        Assert.Equal("GT", oSerie.TipoDocString)
        Assert.Equal("MG", oSerie.ClasseDocString)
        Assert.Equal(7, oSerie.NumIniSerie)
        Assert.Equal(7, oSerie.lastNumSerie)
        Assert.Equal("", oSerie.EstadoSerieString)
        Assert.Equal("", oSerie.CodValidacaoSerie)
        Assert.Equal("N", oSerie.TipoSerieString)
    End Sub

    <Theory>
    <InlineData(999, "Tipo de documento não encontrado...")>
    <InlineData(6, "Tipo de documento inválido para registo de séries...")>
    Public Sub TipoDesconhecidoOuNaoSuportado_SemErroGrave(iTipoDocID As Long, sMensagem As String)
        ' An unknown ID and a type not allowed for series registration both fail with a fixed
        ' message, as ordinary failures rather than grave errors.
        Dim oSerie As ClsGerirSeries = NovaSerie()
        Assert.False(oSerie.GetInfTipoDocumento(iTipoDocID))
        Assert.Equal(sMensagem, oSerie.Mensagem)
        Assert.False(oSerie.ErroGrave)
    End Sub

    <Fact>
    Public Sub NumUltDocNuloOuPasswordErrada_ErroGrave()
        Dim oSerie As ClsGerirSeries = NovaSerie()
        ' Type 5 fails with a grave error.
        Assert.False(oSerie.GetInfTipoDocumento(5))
        Assert.True(oSerie.ErroGrave)

        ' A wrong database password also counts as grave, and the SQL Server login error text
        ' passes through to the message.
        oSerie = NovaSerie(sLigacao:=LIGACAO.Replace("Password=Segredo1", "Password=Errada"))
        Assert.False(oSerie.GetInfTipoDocumento(1))
        Assert.True(oSerie.ErroGrave)
        Assert.Contains("Login failed for user 'sa'", oSerie.Mensagem)
    End Sub

End Class
