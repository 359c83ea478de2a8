Imports SeriesAT.Cyraren
Imports Xunit

''' <summary>
''' Unit tests for two helpers that need neither the database nor the web service: reading an
''' element's text from a SOAP response by its local name, and computing a security code from a text
''' and a key.
''' </summary>
Public Class RotinasTestes

    <Fact>
    Public Sub GetValueXML_LeElementoPeloNomeLocal()
        ' The two elements sit in different namespaces, the empty default one and a prefixed one,
        ' so the lookup must compare only local names.
        Dim sXML As String = "<S:Envelope xmlns:S=""http://schemas.xmlsoap.org/soap/envelope/""><S:Body>" &
                             "<ns2:resp xmlns:ns2=""http://at.gov.pt/""><codResultOper xmlns="""">2001</codResultOper>" &
                             "<ns2:codValidacaoSerie>AB12CD34</ns2:codValidacaoSerie></ns2:resp></S:Body></S:Envelope>"
        Assert.Equal("2001", Rotinas.GetValueXML("codResultOper", sXML))
        Assert.Equal("AB12CD34", Rotinas.GetValueXML("codValidacaoSerie", sXML))
        ' An element missing from the XML yields an empty string rather than an error.
        Assert.Equal("", Rotinas.GetValueXML("msgResultOper", sXML))
    End Sub

    <Fact>
    Public Sub Criptar_CodigoDependeDoTextoEDaChave()
        Dim oCripta As New cls2004Criptar
        oCripta.DoEncrypta("FT20271ABC1", "12")
        Assert.True(oCripta.Valido)
        Dim sCodigo As String = oCripta.CodigoSeguranca
        Assert.NotEqual("", sCodigo)
        ' The same text and key must give the same code again, and changing only the key must
        ' change it.
        oCripta.DoEncrypta("FT20271ABC1", "12")
        Assert.Equal(sCodigo, oCripta.CodigoSeguranca)
        oCripta.DoEncrypta("FT20271ABC1", "13")
        Assert.NotEqual(sCodigo, oCripta.CodigoSeguranca)
        ' Empty text marks the object invalid and also clears the code left by the previous call.
        oCripta.DoEncrypta("", "12")
        Assert.False(oCripta.Valido)
        Assert.Equal("", oCripta.CodigoSeguranca)
    End Sub

End Class
