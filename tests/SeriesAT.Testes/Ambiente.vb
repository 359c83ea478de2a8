Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' Os testes mudam o mesmo estado (base de dados e séries do webservice): correm um a um.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Ligação aos stand-ins arrancados por stubs/executar.sh testes, com os mesmos valores.
''' </summary>
Friend Module Ambiente

    Public Const LIGACAO As String = "Server=127.0.0.1,14330;Database=Empresa;User ID=sa;Password=Segredo1;Connect Timeout=5"
    Public Const NIF As String = "999999990"

    ' O programa lê os certificados da pasta de arranque, que nos testes é a do test host: são
    ' copiados para lá, uma vez, da pasta dos testes, onde o stand-in da AT os deixa.
    Sub New()
        Dim sOrigem As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
        For Each sFicheiro As String In {"TesteWebservices.pfx", "ChaveCifraPublicaAT2027.cer"}
            If sOrigem <> Application.StartupPath Then
                File.Copy(Path.Combine(sOrigem, sFicheiro), Path.Combine(Application.StartupPath, sFicheiro), True)
            End If
        Next
    End Sub

    Public Function NovaSerie(Optional sPasswordWS As String = "senhaWS", Optional sLigacao As String = LIGACAO) As ClsGerirSeries
        Return New ClsGerirSeries(sLigacao, NIF, "1", sPasswordWS, "testes", True, "PROG01")
    End Function

    ' Executa SQL fixo (sem valores de fora) e devolve a primeira coluna da primeira linha.
    Public Function ExecutarSQL(sSQL As String) As Object
        Using oLigacao As New SqlConnection(LIGACAO)
            oLigacao.Open()
            Using oComando As New SqlCommand(sSQL, oLigacao)
                Return oComando.ExecuteScalar()
            End Using
        End Using
    End Function

End Module
