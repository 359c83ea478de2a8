Imports System.Data.SqlClient

Module Arranque

  Sub Main()
    ' Blocks until the async work ends; GetResult rethrows the original exception rather than an
    ' AggregateException.
    ExecutarAsync().GetAwaiter().GetResult()
  End Sub

  Private Async Function ExecutarAsync() As Task

    Dim mySeries As ClsGerirSeries
    Dim Versao As String = ""
    Dim Listagem As String = ""
    Dim sArgs As New ArrayList
    Dim Sucesso As Boolean = False

    ' Set before any connection opens, so web service calls are limited to TLS 1.2 or 1.3.
    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12 Or System.Net.SecurityProtocolType.Tls13
    With My.Application.Info.Version
      Versao = .Major & "." & .Minor & "." & .Build
    End With
    Listagem = My.Application.Info.Title & " v" & Versao

    Try
      For i As Integer = 0 To My.Application.CommandLineArgs.Count - 1
        sArgs.Add(My.Application.CommandLineArgs(i))
      Next

      If sArgs.Count < 1 Then
        MsgBox(My.Application.Info.ProductName & " - Chamada inválida.", MsgBoxStyle.Critical, Listagem)
      ElseIf sArgs(0) <> "v25W.SERIES.AT" Then
        MsgBox(My.Application.Info.ProductName & " - Acesso não autorizado.", MsgBoxStyle.Critical, Listagem)
      ElseIf sArgs.Count < 13 Then
        MsgBox(My.Application.Info.ProductName & " - Parâmetros incompletos.", MsgBoxStyle.Critical, Listagem)
      Else
        Sucesso = True
      End If

      If Sucesso Then
        Dim mySQL As New SqlConnectionStringBuilder
        mySQL.Item("SERVER") = sArgs(1)
        mySQL.Item("DATABASE") = sArgs(2)
        mySQL.Item("UID") = sArgs(3)
        Try
          ' The first four characters are dropped; an argument shorter than four leaves the
          ' password empty.
          mySQL.Item("PWD") = sArgs(4).ToString().Substring(4)
        Catch ex As Exception
          mySQL.Item("PWD") = ""
        End Try

        mySQL.Item("Connect Timeout") = sArgs(5)
        Dim tipoSQL As String = CStr(sArgs(6))
        Dim sslSQL As Boolean = CStr(sArgs(7)).ToUpper() = "S"
        Dim proxyServer As String = CStr(sArgs(8))
        Dim proxyUser As String = CStr(sArgs(9))
        Dim proxyPwd As String = CStr(sArgs(10))
        Dim proxyDoamin As String = CStr(sArgs(11))

        Dim _step As Integer = CInt(sArgs(12)) '0-Certificado,1-Lista Séries de Cert,2-Criar série,3-Inutilizar séries, 4-Associar certificados+séries à lista de comps, 5-Consultar estado séries disponíveis
        Dim listIDs As New List(Of Int64) 'Lista de Ids de Empresa para associação ao número de série do certificado ativo
        If _step <= 4 Then
          ' Company IDs start at the 14th argument and are read only for steps 0 to 4; a
          ' non-numeric one ends the run through the outer handler.
          For i As Integer = 13 To sArgs.Count - 1
            listIDs.Add(CInt(sArgs(i)))
          Next
        End If

        mySeries = New ClsGerirSeries(mySQL.ConnectionString, tipoSQL, proxyUser, proxyPwd, proxyDoamin, sslSQL, proxyServer)

        Try

          With mySeries
            If _step >= 5 Then

              If Not Await .ConsultarSeriesAsync(_step) Then
                MsgBox("Erro (" & .ErroNumero & "):" & .Mensagem, MsgBoxStyle.Critical, Listagem)
              Else
                ' Steps 5 to 10 succeed silently; only steps above 10 show the success message.
                If _step > 10 Then
                  MsgBox(.Mensagem, MsgBoxStyle.Information, Listagem)
                End If
              End If
            Else
              Dim XX As New frmDados(_step, mySeries, listIDs, Listagem)
              XX.ShowDialog()
            End If
          End With

        Catch ex As Exception
          MsgBox("Erro inesperado: " & ex.Message, MsgBoxStyle.Critical, Listagem)
        End Try
      End If

    Catch ex As Exception
      MsgBox("MAIN (Erro):" & ex.Message, MsgBoxStyle.Critical, "Cyraren - Envio de Guias v" & Versao)
    End Try

  End Function

End Module
