Imports System.Xml

Namespace Cyraren

    ''' <summary>
    ''' Rotinas comuns de apoio à leitura das respostas do webservice.
    ''' </summary>
    Public Module Rotinas

        ''' <summary>
        ''' Devolve o texto do primeiro elemento com o nome local sTag (com ou sem prefixo), ou ""
        ''' quando não existe.
        ''' </summary>
        Public Function GetValueXML(sTag As String, sXML As String) As String
            Dim xmlDoc As New XmlDocument()
            xmlDoc.LoadXml(sXML)
            Dim oNo As XmlNode = xmlDoc.SelectSingleNode("//*[local-name()='" & sTag & "']")
            If oNo Is Nothing Then
                Return ""
            End If
            Return oNo.InnerText
        End Function

    End Module

End Namespace
