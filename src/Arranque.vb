' Reads a fixed-position command line, checks it and turns it into a database connection and a
' series manager, then either runs a series query directly or opens a data dialog for the chosen
' step. Every failure, whether a bad call, bad arguments or a thrown error, ends in a message box
' instead of an unhandled crash.
Imports System.Data.SqlClient

Module Arranque

  Sub Main()
    ' Main is synchronous, so it blocks on the async work until the whole run is done.
    ExecutarAsync().GetAwaiter().GetResult()
  End Sub

  Private Async Function ExecutarAsync() As Task

    Dim mySeries As ClsGerirSeries
    Dim Versao As String = ""
    Dim Titulo As String = ""
    Dim sArgs As New ArrayList
    Dim Sucesso As Boolean = False

    ' Restricts outgoing secure connections in this process to TLS 1.2 and 1.3 before any manager
    ' work begins.
    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12 Or System.Net.SecurityProtocolType.Tls13
    With My.Application.Info.Version
      Versao = .Major & "." & .Minor & "." & .Build
    End With
    Titulo = My.Application.Info.Title & " v" & Versao

    Try
      For i As Integer = 0 To My.Application.CommandLineArgs.Count - 1
        sArgs.Add(My.Application.CommandLineArgs(i))
      Next

      ' Checks run in order: there must be any argument, the first must equal the fixed access
      ' token, and there must be at least 13.
      If sArgs.Count < 1 Then
        MsgBox(My.Application.Info.ProductName & " - Chamada inválida.", MsgBoxStyle.Critical, Titulo)
      ElseIf sArgs(0) <> "v25W.SERIES.AT" Then
        MsgBox(My.Application.Info.ProductName & " - Acesso não autorizado.", MsgBoxStyle.Critical, Titulo)
      ElseIf sArgs.Count < 13 Then
        MsgBox(My.Application.Info.ProductName & " - Parâmetros incompletos.", MsgBoxStyle.Critical, Titulo)
      Else
        Sucesso = True
      End If

      If Sucesso Then
        Dim mySQL As New SqlConnectionStringBuilder
        mySQL.Item("SERVER") = sArgs(1)
        mySQL.Item("DATABASE") = sArgs(2)
        mySQL.Item("UID") = sArgs(3)
        Try
          ' Drops the first four characters of the password argument; a shorter value makes
          ' Substring throw, and the password becomes empty.
          mySQL.Item("PWD") = sArgs(4).ToString().Substring(4)
        Catch ex As Exception
          mySQL.Item("PWD") = ""
        End Try

        mySQL.Item("Connect Timeout") = sArgs(5)
        Dim sEmpNIF As String = CStr(sArgs(6))
        ' Test mode is on only for "S" or "s".
        Dim bUsoTestes As Boolean = CStr(sArgs(7)).ToUpper() = "S"
        Dim sCodVB6 As String = CStr(sArgs(8))
        Dim sUserWS As String = CStr(sArgs(9))
        Dim sUserWSPwd As String = CStr(sArgs(10))
        Dim sUserApp As String = CStr(sArgs(11))

        ' CInt throws on non-numeric text, which lands in the outer handler.
        Dim _step As Integer = CInt(sArgs(12)) '0,1-Registar série, 2-Anular série, 3,4-Finalizar série, 5 e seguintes-Consultar séries
        Dim listIDs As New List(Of Int64) 'Lista de Ids de TipoDocumento das séries a tratar
        If _step <= 4 Then
          ' Document type IDs start at the 14th argument and are read only for steps 0 to 4; a
          ' non-numeric one ends the run through the outer handler.
          For i As Integer = 13 To sArgs.Count - 1
            ' For example, 15 arguments give two IDs, taken from arguments 13 and 14.
            listIDs.Add(CInt(sArgs(i)))
          Next
        End If

        mySeries = New ClsGerirSeries(mySQL.ConnectionString, sEmpNIF, sUserWS, sUserWSPwd, sUserApp, bUsoTestes, sCodVB6)

        Try

          With mySeries
            ' Query steps run without a window, and only steps above 10 show the manager's message
            ' on success.
            If _step >= 5 Then

              If Not Await .ConsultarSeriesAsync(_step) Then
                MsgBox("Erro (" & .ErroNumero & "):" & .Mensagem, MsgBoxStyle.Critical, Titulo)
              Else
                If _step > 10 Then
                  MsgBox(.Mensagem, MsgBoxStyle.Information, Titulo)
                End If
              End If
            Else
              ' Steps 0 to 4 hand the manager and the ID list to a modal dialog that does the
              ' work.
              Dim fDados As New frmDados(_step, mySeries, listIDs, Titulo)
              fDados.ShowDialog()
            End If
          End With

        Catch ex As Exception
          MsgBox("Erro inesperado: " & ex.Message, MsgBoxStyle.Critical, Titulo)
        End Try
      End If

    Catch ex As Exception
      MsgBox("MAIN (Erro):" & ex.Message, MsgBoxStyle.Critical, "Cyraren - Envio de Guias v" & Versao)
    End Try

  End Function

End Module
