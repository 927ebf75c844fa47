' Passes customer, sales document and receipt requests to a Windows service through a shared SQL
' Server table, then waits for the service's answer. Each public call turns its input into "Tag=
' value|" text and inserts it as a request row keyed by a fresh GUID. It signals the service with
' a custom command code through ServiceController, then polls once a second for a row with the
' same GUID and status 2. The answer in ComandoRes holds "Estado= 1" on success or a "Mensagem= "
' text otherwise, and a matching parser copies its fields into a result entity. Failures come back
' in the result's Type and Message rather than as exceptions, and the database and service
' settings are shared by every call on an instance.
Imports dorroTec
Imports velvovoXGCOOperDiag
Imports System.ServiceProcess


''' <summary>
''' Each public call blocks the calling thread in Thread.Sleep between polls, for up to about 21, 31
''' or 51 seconds depending on the call, so callers should not run these on a thread that must stay
''' responsive.
''' </summary>
Public Class RtlRetailApi


    ''' <summary>
    ''' New copies this service name into mServiceController, so every signal goes to it until
    ''' ServiceControler is set to another name.
    ''' </summary>
    Private Const ServiceControllerDefault As String = "velvovoRtlApiServiceDraratix"

    ''' <summary>
    ''' These four fill placeholders {0} to {3} of mConnstrSql in this order (server, database, user
    ''' id, password), and DbSysBuildConnectionString reads them only while mConnectionString is
    ''' empty.
    ''' </summary>
    Public mDbServer As String = "dbserver.example"
    Public mDbDataBase As String = "CALTAVO"
    Public mDbUserId As String = "sa"
    Public mDbPassword As String = "<password>"
    Public mDbVersao As String = "ACC"
    ''' <summary>
    ''' When not empty it is used exactly as given, and the four fields above are ignored for every
    ''' query.
    ''' </summary>
    Public mConnectionString As String = ""

    ''' <summary>
    ''' The order of the arguments passed to String.Format in DbSysBuildConnectionString must match
    ''' these four placeholders.
    ''' </summary>
    Private mConnstrSql As String = "data source={0};initial catalog={1};persist security info=True;user id={2};password={3};"

    ''' <summary>
    ''' mServiceController holds the service name and mServiceControllerServer the target machine;
    ''' both are read fresh on each call, so changing them affects only later calls.
    ''' </summary>
    Private mServiceController As String = ""
    Private mServiceControllerServer As String = ""
    ''' <summary>
    ''' Name of the service that receives the custom commands. The eight public calls other than
    ''' DocumentoPrintPdf, DocumentoInsert and ReciboInsert always signal it on the local machine.
    ''' </summary>
    Public Property ServiceControler As String
        Get
            Return mServiceController
        End Get
        Set(value As String)
            mServiceController = value
        End Set
    End Property
    ''' <summary>
    ''' An empty string means the local machine, and any other value except "BATCH" is a machine
    ''' name. "BATCH", in any letter case, makes DocumentoPrintPdf, DocumentoInsert and ReciboInsert
    ''' only queue the request row, with no signal and no wait. Only these three read this.
    ''' </summary>
    Public Property ServiceControlerServer As String
        Get
            Return mServiceControllerServer
        End Get
        Set(value As String)
            mServiceControllerServer = value
        End Set
    End Property

    ''' <summary>
    ''' Starts with the default service name and an empty machine name, which means local
    ''' signalling; the database fields keep their declared defaults until the caller changes them.
    ''' </summary>
    Public Sub New()
        mServiceController = ServiceControllerDefault
        mServiceControllerServer = ""
    End Sub

#Region "Clientes"

    ''' <summary>
    ''' Asks the service for one customer by code. The request text is just "Codigo= &lt;code&gt;|",
    ''' and a successful answer is parsed by ClienteCopyBufferToEntidade into the returned object.
    ''' It polls up to 31 times, about 31 seconds, which is longer than the other customer calls.
    ''' </summary>
    Public Function ClienteGet(sCodCliente As String) As RtlCliente
        Dim Res As New RtlCliente
        Try
            ' The new GUID becomes the CallerId that ties this request row to its answer, so two
            ' calls using the same command code never read each other's rows.
            Dim Guid As Guid = System.Guid.NewGuid()
            ' The row is written before the service is signalled, so the request is already in the
            ' table when the signal below reaches the service.
            ServiceOperationsInsert(RtlServiceCommands.ClienteGet, "Codigo= " & sCodCliente & "|", Guid.ToString)

            ' A ServiceController built with only a name targets the local machine. ExecuteCommand
            ' carries nothing but the command code; the request data travels through the table.
            Dim sc = New ServiceController(Me.mServiceController)
            sc.ExecuteCommand(RtlServiceCommands.ClienteGet)

            Dim serviceOperations As DataTable = Nothing
            ' w runs from 0 to 30, which is 31 passes. Because each pass sleeps before reading,
            ' even an immediate answer costs one second, and the loop stops at the first read that
            ' finds a status 2 row.
            For w = 0 To 30
                System.Threading.Thread.Sleep(1000)
                serviceOperations = ServiceOperationsGet(RtlServiceCommands.ClienteGet, Guid.ToString)
                If serviceOperations.Rows.Count > 0 Then
                    Exit For
                End If
            Next
            ' serviceOperations is never Nothing here: the loop runs at least once, and
            ' ServiceOperationsGet returns an empty table when no row matches.
            If serviceOperations.Rows.Count > 0 Then
                Dim sRsp As String = String.Empty
                Dim Buffer As String
                ' Only the first matching row is read; one request row exists per GUID.
                Buffer = serviceOperations.Rows(0).Item("ComandoRes").ToString

                ' Only the exact text "1" counts as success. Anything else, including a missing
                ' tag that yields "", takes the error branch with the service's Mensagem text.
                sRsp = OperationExtract(Buffer, "Estado= ")
                If sRsp = "1" Then
                    ClienteCopyBufferToEntidade(Buffer, Res)
                Else
                    sRsp = OperationExtract(Buffer, "Mensagem= ")
                    Res.Type = EnumResultType.Error_customer
                    Res.Message = "ClienteGet Erro:: " & sRsp
                End If
            Else
                ' On timeout the request row is flagged 9999 unless it already has status 1 or 2.
                ' Among the customer calls, only this method also sets Erro on timeout.
                Call ServiceOperationsFault(RtlServiceCommands.ClienteGet, Guid.ToString)
                Res.Type = EnumResultType.Error_customer
                Res.Erro = 9999
                Res.Message = "ClienteGet Erro:: Não foi possivel ler cliente. Serviço não respondeu em tempo util."
            End If
        Catch ex As Exception
            Res.Type = EnumResultType.Error_customer
            Res.Message = "ClienteGet Erro:::: " & ex.Message & ex.StackTrace
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & ex.InnerException.Message
            End If
        Finally
        End Try
        Return Res

    End Function


    ''' <summary>
    ''' Sends a new customer and polls up to 21 times, about 21 seconds. On success the answer is
    ''' copied into both the returned object and the caller's cli, so cli also takes whatever values
    ''' the service sends back.
    ''' </summary>
    Public Function ClienteInsert(cli As RtlCliente) As RtlCliente
        Dim Res As New RtlCliente
        Dim Buffer As String = String.Empty
        Try
            ' Buffer is ByRef and rebuilt from empty. Unlike the document and receipt builders,
            ' this one does not rethrow, so an error is recorded on cli and the call goes on with
            ' the text built so far.
            Call ClienteCopyEntidadeToBuffer(Buffer, cli)

            Dim Guid As Guid = System.Guid.NewGuid()
            ServiceOperationsInsert(RtlServiceCommands.ClienteInsert, Buffer, Guid.ToString)

            Dim sc = New ServiceController(Me.mServiceController)
            sc.ExecuteCommand(RtlServiceCommands.ClienteInsert)


            Dim serviceOperations As DataTable = Nothing
            ' w runs from 0 to 20, which is 21 one-second polls.
            For w = 0 To 20
                System.Threading.Thread.Sleep(1000)
                serviceOperations = ServiceOperationsGet(RtlServiceCommands.ClienteInsert, Guid.ToString)
                If serviceOperations.Rows.Count > 0 Then
                    Exit For
                End If

            Next


            If serviceOperations.Rows.Count > 0 Then
                Dim sRsp As String = String.Empty
                ' Buffer is reused to hold the answer text, replacing the request text built
                ' above.
                Buffer = serviceOperations.Rows(0).Item("ComandoRes").ToString

                sRsp = OperationExtract(Buffer, "Estado= ")
                If sRsp = "1" Then
                    ClienteCopyBufferToEntidade(Buffer, Res)
                    ' This second copy writes the answer into the caller's own object.
                    ClienteCopyBufferToEntidade(Buffer, cli)
                Else
                    sRsp = OperationExtract(Buffer, "Mensagem= ")
                    Res.Type = EnumResultType.Error_customer
                    Res.Message = "ClienteInsert Erro:: " & sRsp
                End If
            Else
                ' Same timeout handling as ClienteGet, except that Erro is left unset.
                Call ServiceOperationsFault(RtlServiceCommands.ClienteInsert, Guid.ToString)
                Res.Type = EnumResultType.Error_customer
                Res.Message = "ClienteInsert Erro:: Não foi possivel ler cliente. Serviço não respondeu em tempo util."
            End If

        Catch ex As Exception
            Res.Type = EnumResultType.Error_customer
            Res.Message = "ClienteInsert Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & ex.InnerException.Message
            End If

        Finally
        End Try
        Return Res

    End Function
    ''' <summary>
    ''' Same exchange as ClienteInsert but with the update command code. The answer fills only the
    ''' returned object, so cli keeps the values the caller sent.
    ''' </summary>
    Public Function ClienteUpdate(cli As RtlCliente) As RtlCliente
        Dim Res As New RtlCliente
        Dim Buffer As String = String.Empty
        Try
            ' The error handling is the same as in ClienteInsert: a build failure is recorded on
            ' cli and is not rethrown.
            Call ClienteCopyEntidadeToBuffer(Buffer, cli)

            Dim Guid As Guid = System.Guid.NewGuid()
            ServiceOperationsInsert(RtlServiceCommands.ClienteUpdate, Buffer, Guid.ToString)

            Dim sc = New ServiceController(Me.mServiceController)
            sc.ExecuteCommand(RtlServiceCommands.ClienteUpdate)


            Dim serviceOperations As DataTable = Nothing
            For w = 0 To 20
                System.Threading.Thread.Sleep(1000)
                serviceOperations = ServiceOperationsGet(RtlServiceCommands.ClienteUpdate, Guid.ToString)
                If serviceOperations.Rows.Count > 0 Then
                    Exit For
                End If

            Next


            If serviceOperations.Rows.Count > 0 Then
                Dim sRsp As String = String.Empty
                Buffer = serviceOperations.Rows(0).Item("ComandoRes").ToString

                sRsp = OperationExtract(Buffer, "Estado= ")
                If sRsp = "1" Then
                    ' Unlike ClienteInsert, the answer is not copied back into cli.
                    ClienteCopyBufferToEntidade(Buffer, Res)

                Else
                    sRsp = OperationExtract(Buffer, "Mensagem= ")
                    Res.Type = EnumResultType.Error_customer
                    Res.Message = "ClienteUpdate Erro:: " & sRsp
                End If
            Else
                ' Marks the row 9999 unless the service already set status 1 or 2, so an answer
                ' that arrives late is not overwritten.
                Call ServiceOperationsFault(RtlServiceCommands.ClienteUpdate, Guid.ToString)
                Res.Type = EnumResultType.Error_customer
                Res.Message = "ClienteUpdate Erro:: Não foi possivel alterar cliente. Serviço não respondeu em tempo util."
            End If

        Catch ex As Exception
            Res.Type = EnumResultType.Error_customer
            Res.Message = "ClienteUpdate Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & ex.InnerException.Message
            End If

        Finally
        End Try
        Return Res

    End Function

    ''' <summary>
    ''' Fills cli from an answer buffer with one OperationExtract per tag. A tag missing from the
    ''' buffer gives "" for text fields and 0 or False for numeric and flag fields, so a short
    ''' answer raises no error. Any exception is recorded on cli rather than thrown.
    ''' </summary>
    Private Sub ClienteCopyBufferToEntidade(sBuffer As String, cli As RtlCliente)
        Dim Tmp As String = String.Empty
        Try
            ' Each tag includes the space after "=", as ClienteCopyEntidadeToBuffer writes it.
            ' OperationExtract takes the first match, so no tag may be the tail of another tag in
            ' the same buffer; "Codigo= ", for example, does not occur inside "CodigoPostal= ".
            cli.Codigo = OperationExtract(sBuffer, "Codigo= ")
            cli.CodigoPostal = OperationExtract(sBuffer, "CodigoPostal= ")
            Tmp = OperationExtract(sBuffer, "DescontoCabecalho= ")
            ' Double.TryParse reads with the current culture, and the writer's ToString writes
            ' with it, so a value such as 12.5 round-trips only when both sides use the same
            ' decimal separator. Text that cannot be parsed becomes 0.0.
            If Double.TryParse(Tmp, cli.DescontoCabecalho) Then
            Else
                cli.DescontoCabecalho = 0.0
            End If
            cli.Email = OperationExtract(sBuffer, "Email= ")

            cli.Fax = OperationExtract(sBuffer, "Fax= ")

            cli.Grupo = OperationExtract(sBuffer, "Grupo= ")
            Tmp = OperationExtract(sBuffer, "Inactivo= ")
            ' Accepts "1", which the writer sends, and also "True". Any other text, including a
            ' missing tag, gives False.
            cli.Inactivo = (Tmp = "1" Or Tmp = "True")
            ' The writer sends no "LinhaPreco= " tag, so this value can only come from the
            ' service's answer; when it is absent or not an integer, LinhaPrecos is 0.
            Tmp = OperationExtract(sBuffer, "LinhaPreco= ")
            If Integer.TryParse(Tmp, cli.LinhaPrecos) Then
            Else
                cli.LinhaPrecos = 0
            End If
            cli.ModoExpedicao = OperationExtract(sBuffer, "ModoExpedicao= ")
            cli.ModoPagamento = OperationExtract(sBuffer, "ModoPagamento= ")
            cli.Nome = OperationExtract(sBuffer, "Nome= ")
            cli.NumeroContribuinte = OperationExtract(sBuffer, "NumeroContribuinte= ")
            cli.Observacoes = OperationExtract(sBuffer, "Observacoes= ")
            Tmp = OperationExtract(sBuffer, "Plafond= ")
            If Double.TryParse(Tmp, cli.Plafond) Then
            Else
                cli.Plafond = 0.0
            End If
            cli.RegraVencimento = OperationExtract(sBuffer, "RegraVencimento= ")
            cli.Sitio = OperationExtract(sBuffer, "Sitio= ")
            cli.Telefone = OperationExtract(sBuffer, "Telefone= ")
            cli.TeleMovel = OperationExtract(sBuffer, "TeleMovel= ")
            cli.Vendedor = OperationExtract(sBuffer, "Vendedor= ")
            cli.ZonaGeografica = OperationExtract(sBuffer, "ZonaGeografica= ")
            cli.UserId = OperationExtract(sBuffer, "UserId= ")
            cli.PassWord = OperationExtract(sBuffer, "PassWord= ")
            cli.Localidade = OperationExtract(sBuffer, "Localidade= ")
            cli.Morada = OperationExtract(sBuffer, "Morada= ")
            cli.Pais = OperationExtract(sBuffer, "Pais= ")
        Catch ex As Exception
            cli.Type = EnumResultType.Error_customer
            cli.Message = "ClienteCopyBufferToEntidade Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                cli.Message = cli.Message & vbCrLf & ex.InnerException.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes cli as "Tag= value|" pairs in a fixed order. Values go in as they are, so a text
    ''' field that contains "|" would end early when OperationExtract reads it back; callers must
    ''' keep "|" out of text fields.
    ''' </summary>
    Private Sub ClienteCopyEntidadeToBuffer(ByRef sBuffer As String, cli As RtlCliente)
        Try
            ' Cleared first because the ByRef buffer may still hold text from an earlier use.
            sBuffer = String.Empty
            ' ClienteGlobal (0), IvaIncluido (0), Profissional (1), RegimeIva (empty) and
            ' SujeitoPassivoIva (0) are sent as fixed values, whatever cli holds.
            sBuffer = sBuffer & "ClienteGlobal= 0" & "|"
            sBuffer = sBuffer & "Codigo= " & cli.Codigo & "|"
            sBuffer = sBuffer & "CodigoPostal= " & cli.CodigoPostal & "|"
            sBuffer = sBuffer & "DescontoCabecalho= " & cli.DescontoCabecalho.ToString & "|"
            sBuffer = sBuffer & "Email= " & cli.Email & "|"
            sBuffer = sBuffer & "Fax= " & cli.Fax & "|"
            sBuffer = sBuffer & "Grupo= " & cli.Grupo & "|"
            ' The flag is sent as 1 or 0, which the reader turns back into True only for "1".
            If cli.Inactivo Then
                sBuffer = sBuffer & "Inactivo= 1" & "|"
            Else
                sBuffer = sBuffer & "Inactivo= 0" & "|"
            End If
            sBuffer = sBuffer & "IvaIncluido= 0" & "|"
            sBuffer = sBuffer & "ModoExpedicao= " & cli.ModoExpedicao & "|"
            sBuffer = sBuffer & "ModoPagamento= " & cli.ModoPagamento & "|"
            sBuffer = sBuffer & "Nome= " & cli.Nome & "|"
            sBuffer = sBuffer & "NumeroContribuinte= " & cli.NumeroContribuinte & "|"
            sBuffer = sBuffer & "Observacoes= " & cli.Observacoes & "|"
            sBuffer = sBuffer & "Plafond= " & cli.Plafond.ToString & "|"
            sBuffer = sBuffer & "Profissional= 1" & "|"
            sBuffer = sBuffer & "RegimeIva= " & "|"
            sBuffer = sBuffer & "RegraVencimento= " & cli.RegraVencimento & "|"
            sBuffer = sBuffer & "Sitio= " & cli.Sitio & "|"
            sBuffer = sBuffer & "SujeitoPassivoIva= 0" & "|"
            sBuffer = sBuffer & "Telefone= " & cli.Telefone & "|"
            sBuffer = sBuffer & "TeleMovel= " & cli.TeleMovel & "|"
            sBuffer = sBuffer & "Vendedor= " & cli.Vendedor & "|"
            sBuffer = sBuffer & "ZonaGeografica= " & cli.ZonaGeografica & "|"
            sBuffer = sBuffer & "UserId= " & cli.UserId & "|"
            sBuffer = sBuffer & "PassWord= " & cli.PassWord & "|"
            sBuffer = sBuffer & "Localidade= " & cli.Localidade & "|"
            sBuffer = sBuffer & "Morada= " & cli.Morada & "|"
            sBuffer = sBuffer & "Pais= " & cli.Pais & "|"

        Catch ex As Exception
            cli.Type = EnumResultType.Error_customer
            cli.Message = "ClienteCopyEntidadeToBuffer Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                cli.Message = cli.Message & vbCrLf & ex.InnerException.Message
            End If
        End Try
    End Sub
#End Region

#Region "Documentos"

    ''' <summary>
    ''' Asks the service to render an existing document, given by type, series and number, as PDF.
    ''' On success the result is Info, its message is the service's Mensagem text, and no document
    ''' data comes back. Unless ServiceControlerServer is BATCH, it polls up to 51 times.
    ''' </summary>
    Public Function DocumentoPrintPdf(Tipo As String, Serie As String, numero As Long) As RtlResult
        Dim Res As New RtlResult
        Dim Buffer As String = String.Empty

        Try
            ' Uses the same key layout as DocumentoGet and DocumentoDelete; here numero is a Long,
            ' written with ToString.
            Buffer = "TpDoc= " & Tipo & "|" & "Serie= " & Serie & "|" & "Numero= " & numero.ToString & "|"
            Dim Guid As Guid = System.Guid.NewGuid()
            ServiceOperationsInsert(RtlServiceCommands.DocumentoPrintPdf, Buffer, Guid.ToString)

            Dim sc As ServiceController
            Dim WaitService As Boolean = True
            ' An empty value targets the local service. BATCH, matched in any case through
            ' ToUpper, means no signal and no wait. Any other text is taken as the name of a
            ' remote machine.
            If Me.mServiceControllerServer = "" Then
                sc = New ServiceController(Me.mServiceController)
            Else
                If Me.mServiceControllerServer.ToUpper = "BATCH" Then
                    WaitService = False
                    sc = Nothing
                Else
                    sc = New ServiceController(Me.mServiceController, Me.mServiceControllerServer)
                End If

            End If
            If Not WaitService Then
                ' Queued only, as in DocumentoInsert: Info means the request row was written.
                Res.Type = EnumResultType.Info
                Res.Message = ""
                Return Res
            End If

            ' sc is always assigned here, because the BATCH branch, the only one that leaves it
            ' Nothing, has already returned.
            sc.ExecuteCommand(RtlServiceCommands.DocumentoPrintPdf)


            Dim serviceOperations As DataTable = Nothing
            ' w runs from 0 to 50, which is 51 one-second polls, about 51 seconds at most.
            For w = 0 To 50

                System.Threading.Thread.Sleep(1000)
                serviceOperations = ServiceOperationsGet(RtlServiceCommands.DocumentoPrintPdf, Guid.ToString)
                If serviceOperations.Rows.Count > 0 Then
                    Exit For
                End If

            Next


            If serviceOperations.Rows.Count > 0 Then
                Dim sRsp As String = String.Empty
                Buffer = serviceOperations.Rows(0).Item("ComandoRes").ToString

                sRsp = OperationExtract(Buffer, "Estado= ")
                ' Success returns the service's own Mensagem as an Info message, not an empty
                ' string.
                If sRsp = "1" Then
                    sRsp = OperationExtract(Buffer, "Mensagem= ")
                    Res.Type = EnumResultType.Info
                    Res.Message = sRsp
                Else
                    sRsp = OperationExtract(Buffer, "Mensagem= ")
                    Res.Type = EnumResultType.Error_customer
                    Res.Message = "DocumentoPrintPdf Erro:: " & sRsp
                End If
            Else
                Res.Type = EnumResultType.Error_customer
                Res.Message = "Documento Erro:: Não foi possivel imprimir para PDF o documento. Serviço não respondeu em tempo util."
                ' On timeout the request row gets the error status and this message through
                ' ServiceOperationUpdateStatus, which matches by GUID only.
                Call ServiceOperationUpdateStatus(Guid.ToString, ServiceOperationStatus.Error_operation, Res.Message)
            End If
        Catch ex As Exception
            Res.Type = EnumResultType.Error_customer
            Res.Message = "DocumentoPrintPdf Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & ex.InnerException.Message
            End If

        Finally
        End Try
        Return Res
    End Function


    ''' <summary>
    ''' Fetches a sales document by type, series and number, polling up to 21 times. On success a
    ''' fresh header and an empty line list are created before DocumentoCopyBufferToEntidade runs,
    ''' because that parser writes into DocHeader and appends to DocLines.
    ''' </summary>
    Public Function DocumentoGet(tpdoc As String, serie As String, numero As Double) As RtlDocumentoComercial
        Dim Res As New RtlDocumentoComercial
        ' Declared outside the Try so that the Catch can still use it when it marks the request
        ' row.
        Dim Guid As Guid
        Try
            Guid = System.Guid.NewGuid()
            ' numero is a Double, and its ToString gives "15" for 15, so whole numbers are sent
            ' without decimals.
            ServiceOperationsInsert(RtlServiceCommands.DocumentoGet, "TpDoc= " & tpdoc & "|" & "Serie= " & serie & "|" & "Numero= " & numero.ToString & "|", Guid.ToString)

            Dim sc = New ServiceController(Me.mServiceController)
            sc.ExecuteCommand(RtlServiceCommands.DocumentoGet)

            Dim serviceOperations As DataTable = Nothing
            For w = 0 To 20
                System.Threading.Thread.Sleep(1000)
                serviceOperations = ServiceOperationsGet(RtlServiceCommands.DocumentoGet, Guid.ToString)
                If serviceOperations.Rows.Count > 0 Then
                    Exit For
                End If

            Next

            If serviceOperations.Rows.Count > 0 Then
                Dim sRsp As String = String.Empty
                Dim Buffer As String
                Buffer = serviceOperations.Rows(0).Item("ComandoRes").ToString

                sRsp = OperationExtract(Buffer, "Estado= ")
                If sRsp = "1" Then

                    Res.DocHeader = New RtlDocumentoComercialCab
                    Res.DocLines = New List(Of RtlDocumentoComercialLin)

                    Call DocumentoCopyBufferToEntidade(Buffer, Res)
                Else
                    sRsp = OperationExtract(Buffer, "Mensagem= ")
                    Res.Type = EnumResultType.Error_customer
                    Res.Message = "DocumentoGet Erro:: " & sRsp
                End If
            Else
                Res.Type = EnumResultType.Error_customer
                Res.Message = "DocumentoGet Erro:: Não foi possivel ler documento. Serviço não respondeu em tempo util."
                Call ServiceOperationUpdateStatus(Guid.ToString, ServiceOperationStatus.Error_operation, Res.Message)
            End If

        Catch ex As Exception
            Res.Type = EnumResultType.Error_customer
            Res.Message = "DocumentoGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & ex.InnerException.Message
            End If
            ' Of the public methods, only DocumentoGet and RecibosGet also write the error onto
            ' the request row from their Catch.
            Call ServiceOperationUpdateStatus(Guid.ToString, ServiceOperationStatus.Error_operation, Res.Message)
        Finally
        End Try
        Return Res
    End Function
    ''' <summary>
    ''' Deletes a document by type, series and number on the local service, polling up to 21 times.
    ''' The result carries only a status: Info with an empty message on success.
    ''' </summary>
    Public Function DocumentoDelete(tpdoc As String, serie As String, numero As Double) As RtlResult
        Dim Res As New RtlResult
        Try
            Dim Guid As Guid = System.Guid.NewGuid()
            ServiceOperationsInsert(RtlServiceCommands.DocumentoDelete, "TpDoc= " & tpdoc & "|" & "Serie= " & serie & "|" & "Numero= " & numero.ToString & "|", Guid.ToString)

            Dim sc = New ServiceController(Me.mServiceController)
            sc.ExecuteCommand(RtlServiceCommands.DocumentoDelete)

            Dim serviceOperations As DataTable = Nothing
            For w = 0 To 20
                System.Threading.Thread.Sleep(1000)
                serviceOperations = ServiceOperationsGet(RtlServiceCommands.DocumentoDelete, Guid.ToString)
                If serviceOperations.Rows.Count > 0 Then
                    Exit For
                End If

            Next

            If serviceOperations.Rows.Count > 0 Then
                Dim sRsp As String = String.Empty
                Dim Buffer As String
                Buffer = serviceOperations.Rows(0).Item("ComandoRes").ToString

                sRsp = OperationExtract(Buffer, "Estado= ")
                If sRsp = "1" Then
                    Res.Type = EnumResultType.Info
                    Res.Message = ""
                Else
                    sRsp = OperationExtract(Buffer, "Mensagem= ")
                    Res.Type = EnumResultType.Error_customer
                    Res.Message = "DocumentoGet Erro:: " & sRsp
                End If
            Else
                Res.Type = EnumResultType.Error_customer
                Res.Message = "DocumentoGet Erro:: Não foi possivel ler documento. Serviço não respondeu em tempo util."
                Call ServiceOperationUpdateStatus(Guid.ToString, ServiceOperationStatus.Error_operation, Res.Message)
            End If

        Catch ex As Exception
            Res.Type = EnumResultType.Error_customer
            Res.Message = "DocumentoGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & ex.InnerException.Message
            End If

        Finally
        End Try
        Return Res
    End Function
    ''' <summary>
    ''' Sends a new document. When waiting, it returns the document as the service answers it,
    ''' parsed by DocumentoCopyBufferToEntidade, after up to 51 polls. With BATCH the request row is
    ''' written and Info comes back at once, with nothing parsed.
    ''' </summary>
    Public Function DocumentoInsert(doc As RtlDocumentoComercial) As RtlDocumentoComercial
        Dim Res As New RtlDocumentoComercial
        Dim Buffer As String = String.Empty
        Dim sc As ServiceController
        Dim WaitService As Boolean = True
        Try
            ' This builder rethrows, so on failure nothing is inserted and the error ends in this
            ' method's Catch.
            Call DocumentoCopyEntidadeToBuffer(Buffer, doc)

            Dim Guid As Guid = System.Guid.NewGuid()
            ServiceOperationsInsert(RtlServiceCommands.DocumentoInsert, Buffer, Guid.ToString)

            ' The target is chosen exactly as in DocumentoPrintPdf, but here the request row is
            ' always written before the choice is made.
            If Me.mServiceControllerServer = "" Then
                sc = New ServiceController(Me.mServiceController)
            Else
                If Me.mServiceControllerServer.ToUpper = "BATCH" Then
                    WaitService = False
                    sc = Nothing
                Else
                    sc = New ServiceController(Me.mServiceController, Me.mServiceControllerServer)
                End If

            End If

            ' sc is Nothing only in the BATCH branch, which is exactly when WaitService is False,
            ' so ExecuteCommand is never called on Nothing.
            If WaitService Then
                sc.ExecuteCommand(RtlServiceCommands.DocumentoInsert)

                Dim serviceOperations As DataTable = Nothing
                For w = 0 To 50

                    System.Threading.Thread.Sleep(1000)
                    serviceOperations = ServiceOperationsGet(RtlServiceCommands.DocumentoInsert, Guid.ToString)
                    If serviceOperations.Rows.Count > 0 Then
                        Exit For
                    End If

                Next

                If serviceOperations.Rows.Count > 0 Then
                    Dim sRsp As String = String.Empty
                    Buffer = serviceOperations.Rows(0).Item("ComandoRes").ToString

                    sRsp = OperationExtract(Buffer, "Estado= ")
                    If sRsp = "1" Then
                        Call DocumentoCopyBufferToEntidade(Buffer, Res)

                    Else
                        sRsp = OperationExtract(Buffer, "Mensagem= ")
                        Res.Type = EnumResultType.Error_customer
                        Res.Message = "DocumentoInsert Erro:: " & sRsp
                    End If
                Else
                    Res.Type = EnumResultType.Error_customer
                    Res.Message = "Documento Erro:: Não foi possivel inserir documento. Serviço não respondeu em tempo util."
                    Call ServiceOperationUpdateStatus(Guid.ToString, ServiceOperationStatus.Error_operation, Res.Message)
                End If
            Else
                Res.Type = EnumResultType.Info
                Res.Message = ""
            End If

        Catch ex As Exception
            Res.Type = EnumResultType.Error_customer
            Res.Message = "DocumentoInsert Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & ex.InnerException.Message
            End If

        Finally
        End Try
        Return Res
    End Function
    ''' <summary>
    ''' Sends the edited document with the update command code, always to the local service, and
    ''' polls up to 21 times. The answer fills a fresh header and line list on the returned object;
    ''' the caller's doc is not changed by the answer.
    ''' </summary>
    Public Function DocumentoUpdate(doc As RtlDocumentoComercial) As RtlDocumentoComercial
        Dim Res As New RtlDocumentoComercial
        Dim Buffer As String = String.Empty
        Try
            ' The builder leaves out lines marked Deleted and rethrows on failure, so nothing is
            ' queued when it fails.
            Call DocumentoCopyEntidadeToBuffer(Buffer, doc)

            Dim Guid As Guid = System.Guid.NewGuid()
            ServiceOperationsInsert(RtlServiceCommands.DocumentoUpdate, Buffer, Guid.ToString)

            Dim sc = New ServiceController(Me.mServiceController)
            sc.ExecuteCommand(RtlServiceCommands.DocumentoUpdate)


            Dim serviceOperations As DataTable = Nothing
            For w = 0 To 20
                System.Threading.Thread.Sleep(1000)
                serviceOperations = ServiceOperationsGet(RtlServiceCommands.DocumentoUpdate, Guid.ToString)
                If serviceOperations.Rows.Count > 0 Then
                    Exit For
                End If

            Next


            If serviceOperations.Rows.Count > 0 Then
                Dim sRsp As String = String.Empty
                Buffer = serviceOperations.Rows(0).Item("ComandoRes").ToString

                sRsp = OperationExtract(Buffer, "Estado= ")
                If sRsp = "1" Then
                    Res.DocHeader = New RtlDocumentoComercialCab
                    Res.DocLines = New List(Of RtlDocumentoComercialLin)

                    Call DocumentoCopyBufferToEntidade(Buffer, Res)

                Else
                    sRsp = OperationExtract(Buffer, "Mensagem= ")
                    Res.Type = EnumResultType.Error_customer
                    Res.Message = "DocumentoUpdate Erro:: " & sRsp
                End If
            Else
                Res.Type = EnumResultType.Error_customer
                Res.Message = "DocumentoUpdate Erro:: Não foi possivel alterar documento. Serviço não respondeu em tempo util."
                Call ServiceOperationUpdateStatus(Guid.ToString, ServiceOperationStatus.Error_operation, Res.Message)
            End If

        Catch ex As Exception
            Res.Type = EnumResultType.Error_customer
            Res.Message = "DocumentoUpdate Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & ex.InnerException.Message
            End If

        Finally
        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Parses a document answer into doc. Header fields come from the text between
    ''' &lt;HEADER_BEG&gt; and &lt;HEADER_END&gt;, lines from between &lt;LINHAS_BEG&gt; and
    ''' &lt;LINHAS_END&gt;, and either part is skipped when its markers are missing. Lines are
    ''' appended, so a list that already has entries keeps them. Errors are recorded on doc, not
    ''' thrown.
    ''' </summary>
    Private Sub DocumentoCopyBufferToEntidade(sBuffer As String, doc As RtlDocumentoComercial)
        Try
            Dim sTmpH As String
            Dim sTmpL As String

            ' Taking each block out first means a tag is searched only inside its own section, so
            ' a header key can never be matched inside line text, or the reverse.
            sTmpH = OperationExtractBlock(sBuffer, "<HEADER_BEG>", "<HEADER_END>")
            sTmpL = OperationExtractBlock(sBuffer, "<LINHAS_BEG>", "<LINHAS_END>")

            If sTmpH.Length > 0 Then
                doc.DocHeader.Ano = 0
                ' Each numeric field is set to 0 before TryParse, so a missing or unparsable value
                ' leaves 0.
                Integer.TryParse(OperationExtract(sTmpH, "Ano= "), doc.DocHeader.Ano)
                ' A flag is True only when its trimmed value is exactly "1".
                doc.DocHeader.Anulado = Trim(OperationExtract(sTmpH, "Anulado=  ")) = "1"
                doc.DocHeader.Data = OperationExtract(sTmpH, "DataCriacao= ")
                doc.DocHeader.DescargaCodPostal = OperationExtract(sTmpH, "DescargaCodPostal=  ")
                doc.DocHeader.DescargaData = OperationExtract(sTmpH, "DescargaData=  ")
                doc.DocHeader.DescargaHora = OperationExtract(sTmpH, "DescargaHora=  ")
                doc.DocHeader.DescargaLocalidade = OperationExtract(sTmpH, "DescargaLocalidade=  ")
                doc.DocHeader.DescargaMorada = OperationExtract(sTmpH, "DescargaMorada=  ")
                doc.DocHeader.DescargaPais = OperationExtract(sTmpH, "DescargaPais=  ")
                doc.DocHeader.IvaIncluido = Trim(OperationExtract(sTmpH, "IvaIncluido=  ")) = "1"
                doc.DocHeader.Liquidado = Trim(OperationExtract(sTmpH, "Liquidado=  ")) = "1"
                ' Matricula is always cleared; no tag is read for it.
                doc.DocHeader.Matricula = ""
                doc.DocHeader.Numero = 0
                Integer.TryParse(OperationExtract(sTmpH, "Numero= "), doc.DocHeader.Numero)
                doc.DocHeader.Observacoes = OperationExtract(sTmpH, "Observacoes=  ")
                doc.DocHeader.Processo = OperationExtract(sTmpH, "Processo=  ")
                doc.DocHeader.Vendedor = OperationExtract(sTmpH, "Vendedor=  ")
                doc.DocHeader.RegimeIva = OperationExtract(sTmpH, "RegimeIva=  ")
                doc.DocHeader.Sector = OperationExtract(sTmpH, "Sector=  ")
                doc.DocHeader.Serie = OperationExtract(sTmpH, "Serie=  ")
                doc.DocHeader.DocumentoOrigem = OperationExtract(sTmpH, "DocOrigem=  ")
                doc.DocHeader.Terceiro = OperationExtract(sTmpH, "Terceiro=  ")
                doc.DocHeader.TipoDocumento = OperationExtract(sTmpH, "Tipo=  ")
                doc.DocHeader.DescontoGlobalEmValor = 0
                ' Tag names and field names differ here: TotalDescontosCab fills
                ' DescontoGlobalEmValor, and further down TotalPagar fills TotalDocumento.
                Double.TryParse(OperationExtract(sTmpH, "TotalDescontosCab= "), doc.DocHeader.DescontoGlobalEmValor)
                doc.DocHeader.TotalIVA = 0
                Double.TryParse(OperationExtract(sTmpH, "TotalIVA= "), doc.DocHeader.TotalIVA)
                doc.DocHeader.TotalMercadoria = 0
                Double.TryParse(OperationExtract(sTmpH, "TotalMercadoria= "), doc.DocHeader.TotalMercadoria)
                doc.DocHeader.TotalOutros = 0
                Double.TryParse(OperationExtract(sTmpH, "TotalOutros= "), doc.DocHeader.TotalOutros)
                doc.DocHeader.TotalDocumento = 0
                Double.TryParse(OperationExtract(sTmpH, "TotalPagar= "), doc.DocHeader.TotalDocumento)
                doc.DocHeader.ValorPortes = 0
                Double.TryParse(OperationExtract(sTmpH, "TotalPortes= "), doc.DocHeader.TotalPortes)

                doc.DocHeader.Convertida = Trim(OperationExtract(sTmpH, "Convertida=  ")) = "1"

            End If
            If sTmpL.Length > 0 Then
                ' The writer ends each line with CR LF. Splitting on CR leaves a leading LF on
                ' every later piece, which the two Replace calls remove. For example, two lines
                ' give three pieces, and the empty last piece is skipped by the length test.
                For Each linha As String In sTmpL.Split(CChar(vbCr))
                    linha = linha.Replace(vbCrLf, "")
                    linha = linha.Replace(vbLf, "")
                    If linha.Length > 0 Then


                        Dim DocL As New RtlDocumentoComercialLin

                        DocL.Armazem = OperationExtract(linha, "Armazem= ")
                        DocL.ArtigoDescricao = OperationExtract(linha, "ArtigoDescricao= ")
                        DocL.ArtigoId = Trim(OperationExtract(linha, "ArtigoId= "))
                        DocL.ComposicaoDesconto = OperationExtract(linha, "ComposicaoDesconto= ")
                        DocL.Linha = 0
                        Integer.TryParse(OperationExtract(linha, "Linha= "), DocL.Linha)
                        DocL.PrecoUnitario = 0
                        Double.TryParse(OperationExtract(linha, "PrecoUnitario= "), DocL.PrecoUnitario)
                        DocL.PrecoUnitarioComDesconto = 0
                        Double.TryParse(OperationExtract(linha, "PrecoUnitarioComDesconto= "), DocL.PrecoUnitarioComDesconto)
                        DocL.Quantidade = 0
                        Double.TryParse(OperationExtract(linha, "Quantidade= "), DocL.Quantidade)
                        ' Every parsed line is marked Existing, and the writer skips only Deleted
                        ' lines, so sending this object back in an update includes all of them.
                        DocL.Status = RtlDocumentoComercialLin.enumLineStatus.Existing
                        DocL.TaxaDesconto = 0
                        Double.TryParse(OperationExtract(linha, "TaxaDesconto= "), DocL.TaxaDesconto)
                        DocL.TotalComDesconto = 0
                        Double.TryParse(OperationExtract(linha, "TotalComDesconto= "), DocL.TotalComDesconto)
                        DocL.TotalSemDesconto = 0
                        Double.TryParse(OperationExtract(linha, "TotalSemDesconto= "), DocL.TotalSemDesconto)
                        DocL.ValorDesconto = 0
                        Double.TryParse(OperationExtract(linha, "ValorDesconto= "), DocL.ValorDesconto)
                        DocL.ValorIva = 0
                        Double.TryParse(OperationExtract(linha, "ValorIva= "), DocL.ValorIva)

                        ' Colour and size use the tags ColorId and SizeId, the same ones the
                        ' writer sends.
                        DocL.CorId = OperationExtract(linha, "ColorId= ")
                        DocL.TamanhoId = OperationExtract(linha, "SizeId= ")

                        doc.DocLines.Add(DocL)

                    End If
                Next

            End If
        Catch ex As Exception
            doc.Type = EnumResultType.Error_customer
            doc.Message = "DocumentoCopyBufferToEntidade Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Message = doc.Message & vbCrLf & ex.InnerException.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes the header between &lt;HEADER_BEG&gt; and &lt;HEADER_END&gt;, then each line not
    ''' marked Deleted between &lt;LINHAS_BEG&gt; and &lt;LINHAS_END&gt;, one line per CR LF. Only
    ''' part of what the reader understands is sent: no totals, line numbers or computed line
    ''' amounts.
    ''' </summary>
    Private Sub DocumentoCopyEntidadeToBuffer(ByRef sBuffer As String, doc As RtlDocumentoComercial)
        Try
            ' Cleared first because the ByRef buffer may hold text from an earlier call.
            sBuffer = String.Empty
            sBuffer = sBuffer & "<HEADER_BEG>"
            sBuffer = sBuffer & "DataCriacao= " & doc.DocHeader.Data.ToString & "|"
            sBuffer = sBuffer & "DescargaCodPostal= " & doc.DocHeader.DescargaCodPostal & "|"
            sBuffer = sBuffer & "DescargaData= " & doc.DocHeader.DescargaData & "|"
            sBuffer = sBuffer & "DescargaHora= " & doc.DocHeader.DescargaHora & "|"
            sBuffer = sBuffer & "DescargaLocalidade= " & doc.DocHeader.DescargaLocalidade & "|"
            sBuffer = sBuffer & "DescargaMorada= " & doc.DocHeader.DescargaMorada & "|"
            sBuffer = sBuffer & "DescargaPais= " & doc.DocHeader.DescargaPais & "|"
            ' EncAprovada is always sent as 1, whatever the document holds.
            sBuffer = sBuffer & "EncAprovada= 1" & "|"
            If doc.DocHeader.IvaIncluido Then
                sBuffer = sBuffer & "IvaIncluido= 1" & "|"
            Else
                sBuffer = sBuffer & "IvaIncluido= 0" & "|"
            End If
            sBuffer = sBuffer & "Numero= " & doc.DocHeader.Numero.ToString & "|"
            sBuffer = sBuffer & "Observacoes= " & doc.DocHeader.Observacoes & "|"
            sBuffer = sBuffer & "Processo= " & doc.DocHeader.Processo & "|"
            sBuffer = sBuffer & "Vendedor= " & doc.DocHeader.Vendedor & "|"

            sBuffer = sBuffer & "Sector= " & doc.DocHeader.Sector & "|"

            sBuffer = sBuffer & "Serie= " & doc.DocHeader.Serie & "|"
            sBuffer = sBuffer & "DocOrigem= " & doc.DocHeader.DocumentoOrigem & "|"
            sBuffer = sBuffer & "Terceiro= " & doc.DocHeader.Terceiro & "|"
            sBuffer = sBuffer & "Tipo= " & doc.DocHeader.TipoDocumento & "|"
            sBuffer = sBuffer & "ValorPortes= " & doc.DocHeader.ValorPortes.ToString & "|"

            sBuffer = sBuffer & "DescontoGlobalEmPerc1= " & doc.DocHeader.DescontoGlobalEmPerc1.ToString & "|"
            sBuffer = sBuffer & "DescontoGlobalEmValor= " & doc.DocHeader.DescontoGlobalEmValor.ToString & "|"
            sBuffer = sBuffer & "<HEADER_END>"

            sBuffer = sBuffer & "<LINHAS_BEG>"
            ' For example, three lines of which one is Deleted give two entries between the line
            ' markers, each ending in CR LF.
            For Each linha As RtlDocumentoComercialLin In doc.DocLines
                If linha.Status <> RtlDocumentoComercialLin.enumLineStatus.Deleted Then
                    sBuffer = sBuffer & "Armazem= " & linha.Armazem & "|"
                    sBuffer = sBuffer & "ArtigoId= " & linha.ArtigoId & "|"
                    sBuffer = sBuffer & "ArtigoDescricao= " & linha.ArtigoDescricao & "|"
                    sBuffer = sBuffer & "PrecoUnitario= " & linha.PrecoUnitario.ToString & "|"
                    sBuffer = sBuffer & "Quantidade= " & linha.Quantidade.ToString & "|"
                    sBuffer = sBuffer & "TaxaDesconto= " & linha.TaxaDesconto.ToString & "|"
                    sBuffer = sBuffer & "ColorId= " & linha.CorId & "|"
                    sBuffer = sBuffer & "SizeId= " & linha.TamanhoId & "|"

                    ' The CR LF ends the entry, and the reader splits on CR, so no line field may
                    ' contain a CR.
                    sBuffer = sBuffer & vbCrLf
                End If
            Next
            sBuffer = sBuffer & "<LINHAS_END>"

        Catch ex As Exception
            doc.Type = EnumResultType.Error_customer
            doc.Message = "DocumentoCopyEntidadeToBuffer Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Message = doc.Message & vbCrLf & ex.InnerException.Message
            End If
            ' The caller sends nothing: a partial request never reaches the service.
            Throw
        End Try
    End Sub

#End Region

#Region "Recibos"

    ''' <summary>
    ''' Fetches a receipt by type, series and number, polling up to 21 times. A fresh header and
    ''' line list are filled through ReciboCopyBufferToEntidade. Like DocumentoGet, it writes the
    ''' error onto the request row both on timeout and on exception.
    ''' </summary>
    Public Function RecibosGet(tpdoc As String, serie As String, numero As Double) As RtlDocumentoRecibo
        Dim Res As New RtlDocumentoRecibo
        Dim Guid As Guid
        Try
            Guid = System.Guid.NewGuid()
            ServiceOperationsInsert(RtlServiceCommands.ReciboGet, "TpDoc= " & tpdoc & "|" & "Serie= " & serie & "|" & "Numero= " & numero.ToString & "|", Guid.ToString)

            Dim sc = New ServiceController(Me.mServiceController)
            sc.ExecuteCommand(RtlServiceCommands.ReciboGet)

            Dim serviceOperations As DataTable = Nothing
            For w = 0 To 20
                System.Threading.Thread.Sleep(1000)
                serviceOperations = ServiceOperationsGet(RtlServiceCommands.ReciboGet, Guid.ToString)
                If serviceOperations.Rows.Count > 0 Then
                    Exit For
                End If

            Next

            If serviceOperations.Rows.Count > 0 Then
                Dim sRsp As String = String.Empty
                Dim Buffer As String
                Buffer = serviceOperations.Rows(0).Item("ComandoRes").ToString

                sRsp = OperationExtract(Buffer, "Estado= ")
                If sRsp = "1" Then

                    Res.DocHeader = New RtlDocumentoReciboCab
                    Res.DocLines = New List(Of RtlDocumentoReciboLin)

                    Call ReciboCopyBufferToEntidade(Buffer, Res)
                Else
                    sRsp = OperationExtract(Buffer, "Mensagem= ")
                    Res.Type = EnumResultType.Error_customer
                    Res.Message = "ReciboGet Erro:: " & sRsp
                End If
            Else
                Res.Type = EnumResultType.Error_customer
                Res.Message = "ReciboGet Erro:: Não foi possivel ler documento. Serviço não respondeu em tempo util."
                Call ServiceOperationUpdateStatus(Guid.ToString, ServiceOperationStatus.Error_operation, Res.Message)
            End If

        Catch ex As Exception
            Res.Type = EnumResultType.Error_customer
            Res.Message = "ReciboGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & ex.InnerException.Message
            End If
            Call ServiceOperationUpdateStatus(Guid.ToString, ServiceOperationStatus.Error_operation, Res.Message)
        Finally
        End Try
        Return Res
    End Function
    ''' <summary>
    ''' Deletes a receipt on the local service, polling up to 21 times. The result carries only a
    ''' status: Info with an empty message on success.
    ''' </summary>
    Public Function ReciboDelete(tpdoc As String, serie As String, numero As Double) As RtlResult
        Dim Res As New RtlResult
        Try
            Dim Guid As Guid = System.Guid.NewGuid()
            ServiceOperationsInsert(RtlServiceCommands.ReciboDelete, "TpDoc= " & tpdoc & "|" & "Serie= " & serie & "|" & "Numero= " & numero.ToString & "|", Guid.ToString)

            Dim sc = New ServiceController(Me.mServiceController)
            sc.ExecuteCommand(RtlServiceCommands.ReciboDelete)

            Dim serviceOperations As DataTable = Nothing
            For w = 0 To 20
                System.Threading.Thread.Sleep(1000)
                serviceOperations = ServiceOperationsGet(RtlServiceCommands.ReciboDelete, Guid.ToString)
                If serviceOperations.Rows.Count > 0 Then
                    Exit For
                End If

            Next

            If serviceOperations.Rows.Count > 0 Then
                Dim sRsp As String = String.Empty
                Dim Buffer As String
                Buffer = serviceOperations.Rows(0).Item("ComandoRes").ToString

                sRsp = OperationExtract(Buffer, "Estado= ")
                If sRsp = "1" Then
                    Res.Type = EnumResultType.Info
                    Res.Message = ""
                Else
                    sRsp = OperationExtract(Buffer, "Mensagem= ")
                    Res.Type = EnumResultType.Error_customer
                    Res.Message = "ReciboDelete Erro:: " & sRsp
                End If
            Else
                Res.Type = EnumResultType.Error_customer
                Res.Message = "Recibo Delete Erro:: Não foi possivel anular documento. Serviço não respondeu em tempo util."
                Call ServiceOperationUpdateStatus(Guid.ToString, ServiceOperationStatus.Error_operation, Res.Message)
            End If

        Catch ex As Exception
            Res.Type = EnumResultType.Error_customer
            Res.Message = "Recibo Delete Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & ex.InnerException.Message
            End If

        Finally
        End Try
        Return Res
    End Function
    ''' <summary>
    ''' Sends a new receipt. The choice of target and the BATCH behaviour match DocumentoInsert, and
    ''' a successful answer is parsed into the returned receipt after up to 51 polls.
    ''' </summary>
    Public Function ReciboInsert(doc As RtlDocumentoRecibo) As RtlDocumentoRecibo
        Dim Res As New RtlDocumentoRecibo
        Dim Buffer As String = String.Empty
        Dim sc As ServiceController
        Dim WaitService As Boolean = True
        Try
            ' The builder rethrows on failure, so nothing is inserted and the Catch below reports
            ' the error.
            Call ReciboCopyEntidadeToBuffer(Buffer, doc)

            Dim Guid As Guid = System.Guid.NewGuid()
            ServiceOperationsInsert(RtlServiceCommands.ReciboInsert, Buffer, Guid.ToString)
            If Me.mServiceControllerServer = "" Then
                sc = New ServiceController(Me.mServiceController)
            Else
                If Me.mServiceControllerServer.ToUpper = "BATCH" Then
                    WaitService = False
                    sc = Nothing
                Else
                    sc = New ServiceController(Me.mServiceController, Me.mServiceControllerServer)
                End If

            End If
            ' WaitService is False only in the BATCH branch, the one branch that leaves sc as
            ' Nothing.
            If WaitService Then

                sc.ExecuteCommand(RtlServiceCommands.ReciboInsert)

                Dim serviceOperations As DataTable = Nothing
                For w = 0 To 50

                    System.Threading.Thread.Sleep(1000)
                    serviceOperations = ServiceOperationsGet(RtlServiceCommands.ReciboInsert, Guid.ToString)
                    If serviceOperations.Rows.Count > 0 Then
                        Exit For
                    End If

                Next

                If serviceOperations.Rows.Count > 0 Then
                    Dim sRsp As String = String.Empty
                    Buffer = serviceOperations.Rows(0).Item("ComandoRes").ToString

                    sRsp = OperationExtract(Buffer, "Estado= ")
                    If sRsp = "1" Then
                        Call ReciboCopyBufferToEntidade(Buffer, Res)

                    Else
                        sRsp = OperationExtract(Buffer, "Mensagem= ")
                        Res.Type = EnumResultType.Error_customer
                        Res.Message = "ReciboInsert Erro:: " & sRsp
                    End If
                Else
                    Res.Type = EnumResultType.Error_customer
                    Res.Message = "ReciboInsert Erro:: Não foi possivel inserir documento. Serviço não respondeu em tempo util."
                    Call ServiceOperationUpdateStatus(Guid.ToString, ServiceOperationStatus.Error_operation, Res.Message)
                End If
            Else
                Res.Type = EnumResultType.Info
                Res.Message = ""

            End If

        Catch ex As Exception
            Res.Type = EnumResultType.Error_customer
            Res.Message = "ReciboInsert Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & ex.InnerException.Message
            End If

        Finally
        End Try
        Return Res
    End Function
    ''' <summary>
    ''' Parses a receipt answer. The header and the lines use the same tags (Tipo, Serie, Numero),
    ''' so the block extraction is what keeps them apart; over the whole buffer, "Tipo= " would
    ''' always match the header first.
    ''' </summary>
    Private Sub ReciboCopyBufferToEntidade(sBuffer As String, doc As RtlDocumentoRecibo)
        Try
            Dim sTmpH As String
            Dim sTmpL As String

            sTmpH = OperationExtractBlock(sBuffer, "<HEADER_BEG>", "<HEADER_END>")
            sTmpL = OperationExtractBlock(sBuffer, "<LINHAS_BEG>", "<LINHAS_END>")

            If sTmpH.Length > 0 Then

                doc.DocHeader.TipoDocumento = OperationExtract(sTmpH, "Tipo= ")
                doc.DocHeader.Serie = OperationExtract(sTmpH, "Serie= ")
                doc.DocHeader.Numero = 0
                Integer.TryParse(OperationExtract(sTmpH, "Numero= "), doc.DocHeader.Numero)
                doc.DocHeader.Terceiro = OperationExtract(sTmpH, "Terceiro= ")
                doc.DocHeader.Data = OperationExtract(sTmpH, "Data= ")
                doc.DocHeader.MeioPagamento = 0
                Integer.TryParse(OperationExtract(sTmpH, "MeioPagamento= "), doc.DocHeader.MeioPagamento)
                doc.DocHeader.Observacoes = OperationExtract(sTmpH, "Obs= ")

                ' Lines are read only inside the header branch, so an answer without a header
                ' block yields no lines either.
                If sTmpL.Length > 0 Then
                    For Each linha As String In sTmpL.Split(CChar(vbCr))
                        linha = linha.Replace(vbCrLf, "")
                        linha = linha.Replace(vbLf, "")
                        If linha.Length > 0 Then


                            Dim DocL As New RtlDocumentoReciboLin

                            ' Each line names a settled document by type, series and number, with
                            ' the amount in Valor; missing numbers become 0.
                            DocL.DocLiqTipo = OperationExtract(linha, "Tipo= ")
                            DocL.DocLiqSerie = OperationExtract(linha, "Serie= ")
                            DocL.DocLiqNumero = 0
                            Integer.TryParse(OperationExtract(linha, "Numero= "), DocL.DocLiqNumero)
                            DocL.Valor = 0
                            Double.TryParse(OperationExtract(linha, "Valor= "), DocL.Valor)

                            doc.DocLines.Add(DocL)

                        End If
                    Next

                End If

            End If
        Catch ex As Exception
            doc.Type = EnumResultType.Error_customer
            doc.Message = "ReciboCopyBufferToEntidade Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Message = doc.Message & vbCrLf & ex.InnerException.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes the receipt header and each settlement line not marked Deleted, in the block layout
    ''' that ReciboCopyBufferToEntidade reads. The rethrow below makes the caller's Catch report the
    ''' failure, and then no request is queued.
    ''' </summary>
    Private Sub ReciboCopyEntidadeToBuffer(ByRef sBuffer As String, doc As RtlDocumentoRecibo)
        Try
            sBuffer = String.Empty
            sBuffer = sBuffer & "<HEADER_BEG>"
            sBuffer = sBuffer & "Tipo= " & doc.DocHeader.TipoDocumento & "|"
            sBuffer = sBuffer & "Serie= " & doc.DocHeader.Serie & "|"
            sBuffer = sBuffer & "Numero= " & doc.DocHeader.Numero.ToString & "|"
            sBuffer = sBuffer & "Terceiro= " & doc.DocHeader.Terceiro & "|"
            sBuffer = sBuffer & "Data= " & doc.DocHeader.Data & "|"
            sBuffer = sBuffer & "MeioPagamento= " & doc.DocHeader.MeioPagamento.ToString & "|"
            sBuffer = sBuffer & "Obs= " & doc.DocHeader.Observacoes & "|"

            sBuffer = sBuffer & "<HEADER_END>"

            sBuffer = sBuffer & "<LINHAS_BEG>"
            For Each linha As RtlDocumentoReciboLin In doc.DocLines
                If linha.Status <> RtlDocumentoReciboLin.enumLineReciboStatus.Deleted Then
                    sBuffer = sBuffer & "Tipo= " & linha.DocLiqTipo & "|"
                    sBuffer = sBuffer & "Serie= " & linha.DocLiqSerie & "|"
                    sBuffer = sBuffer & "Numero= " & linha.DocLiqNumero & "|"
                    sBuffer = sBuffer & "Valor= " & linha.Valor.ToString & "|"

                    ' Each entry ends in CR LF, which is the separator the reader splits on.
                    sBuffer = sBuffer & vbCrLf
                End If
            Next
            sBuffer = sBuffer & "<LINHAS_END>"

        Catch ex As Exception
            doc.Type = EnumResultType.Error_customer
            doc.Message = "ReciboCopyEntidadeToBuffer Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Message = doc.Message & vbCrLf & ex.InnerException.Message
            End If
            Throw
        End Try
    End Sub


#End Region

#Region "Service Controller Database"

    ''' <summary>
    ''' Returns the explicit connection string when one is set, and otherwise fills the template
    ''' from the four database fields. It is called for every query, so changes to those fields
    ''' apply from the next query onward.
    ''' </summary>
    Private Function DbSysBuildConnectionString() As String
        Dim sCnStr As String = String.Empty

        If mConnectionString = "" Then
            sCnStr = String.Format(mConnstrSql, mDbServer, mDbDataBase, mDbUserId, mDbPassword)
        Else
            sCnStr = mConnectionString
        End If

        Return sCnStr

    End Function

    ''' <summary>
    ''' Custom command codes for ServiceController.ExecuteCommand, which Windows accepts only from
    ''' 128 to 255. The same number is stored in ComandoId and used when polling, so a request and
    ''' its answer must carry the same code.
    ''' </summary>
    Private Enum RtlServiceCommands
        ClienteInsert = 128
        ClienteUpdate = 129
        ClienteGet = 130

        DocumentoInsert = 131
        DocumentoUpdate = 132
        DocumentoDelete = 133
        DocumentoGet = 134
        DocumentoPrintPdf = 135

        ReciboInsert = 140
        ReciboUpdate = 141
        ReciboDelete = 142
        ReciboGet = 143

    End Enum


    ''' <summary>
    ''' Writes one request row with status 0, no answer yet, the creation time from the database
    ''' clock, and the caller GUID that polling and status updates search by. The text and the GUID
    ''' are passed as parameters, with Nothing becoming "". The command code is an Integer from the
    ''' enum and is joined into the SQL text.
    ''' </summary>
    Private Sub ServiceOperationsInsert(Comando As Integer, text As String, caller As String)

        Dim sql As String = String.Empty
        sql = sql & "INSERT INTO  [UX_velvovoRTLOperations] "
        sql = sql & "             ([ComandoId],[ComandoTxt],[ComandoRes],[ComandoStatus],[DataCriacao],[DataOpercao],[CallerId]) "
        sql = sql & "       VALUES(  "
        sql = sql & "                " & Comando & " "
        sql = sql & "              ,@ComandoTxt "
        sql = sql & "              , NULL "
        sql = sql & "              , 0 "
        sql = sql & "              , GETDATE() "
        sql = sql & "              , NULL "
        sql = sql & "              ,@CallerId "
        sql = sql & "             ) "

        Try
            ' Each call opens its own connection and closes it when the Using block ends, so no
            ' connection is kept across the polling loop.
            Using cn As New SqlClient.SqlConnection(DbSysBuildConnectionString)
                Dim cmd As New SqlClient.SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@ComandoTxt", If(text, String.Empty))
                cmd.Parameters.AddWithValue("@CallerId", If(caller, String.Empty))
                cmd.Connection.Open()

                cmd.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            Throw ex

        End Try


    End Sub
    ''' <summary>
    ''' Returns only answered rows: status 2 with the given command code and caller GUID. An empty
    ''' DataTable means no answer yet, and callers read only row 0.
    ''' </summary>
    Private Function ServiceOperationsGet(Comando As Integer, caller As String) As DataTable
        Dim Res As New DataTable
        Dim sql As String = String.Empty
        sql = sql & "SELECT  * FROM [UX_velvovoRTLOperations] WHERE (ComandoId=" & Comando & ") AND (CallerId=@CallerId) AND (ComandoStatus=2) "


        Try
            Using cn As New SqlClient.SqlConnection(DbSysBuildConnectionString)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter(sql, cn)
                    da.SelectCommand.Parameters.AddWithValue("@CallerId", If(caller, String.Empty))
                    ' Fill adds one DataRow per matching row and leaves Res empty when nothing
                    ' matches.
                    da.Fill(Res)
                End Using

                cn.Close()
            End Using

        Catch ex As Exception
            Throw ex

        End Try

        Return Res

    End Function
    ''' <summary>
    ''' Overwrites the answer text and status of every row with this caller GUID and stamps
    ''' DataOpercao with the database time. The command code is not part of the match, but each
    ''' public call makes a new GUID for a single row.
    ''' </summary>
    Private Sub ServiceOperationUpdateStatus(ComandoGuid As String, status As Integer, resp As String)

        Dim sql As String = String.Empty
        Dim Tmp As String
        ' Single quotes are removed before storing, so a message such as "can't reach" is stored
        ' as "cant reach".
        Tmp = resp.Replace("'", "")
        sql = "UPDATE [UX_velvovoRTLOperations] SET [ComandoRes] = @ComandoRes, [ComandoStatus] = " & status.ToString & ", [DataOpercao] = GETDATE() WHERE (CallerId=@CallerId )"

        Try
            Using cn As New SqlClient.SqlConnection(DbSysBuildConnectionString)
                Dim cmd As New SqlClient.SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@ComandoRes", Tmp)
                cmd.Parameters.AddWithValue("@CallerId", If(ComandoGuid, String.Empty))
                cmd.Connection.Open()

                cmd.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            Throw ex

        End Try


    End Sub
    ''' <summary>
    ''' Marks a request that timed out with status 9999. Rows already at status 1 or 2 are left
    ''' alone, so an answer written between the last poll and this update is kept.
    ''' </summary>
    Private Sub ServiceOperationsFault(Comando As Integer, caller As String)

        Dim sql As String = String.Empty
        sql = sql & "UPDATE [UX_velvovoRTLOperations] SET ComandoStatus=9999  WHERE (ComandoId=" & Comando & ") AND (CallerId=@CallerId) AND (ComandoStatus<>2) AND (ComandoStatus<>1) "


        Try
            Using cn As New SqlClient.SqlConnection(DbSysBuildConnectionString)
                Dim cmd As New SqlClient.SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@CallerId", If(caller, String.Empty))
                cmd.Connection.Open()

                cmd.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            Throw ex

        End Try


    End Sub

    ''' <summary>
    ''' Returns the text between the first match of sTag and the next "|" after it (or the end of the
    ''' text), or "" when the tag is absent. InStr counts from 1 and Substring from 0, hence the -1 on
    ''' the start. Example: in "Estado= 1|Mensagem= ok|" the tag "Estado= " gives Pos 1 and PosEnd
    ''' 10, so start is 1 + 8 - 1 = 8, length is 10 - 9 = 1, and the result is "1".
    ''' </summary>
    Private Function OperationExtract(sBuffer As String, sTag As String) As String
        Dim sRes As String = String.Empty
        Try
            ' InStr counts from 1 and returns 0 when the tag is absent, and then the result stays
            ' "".
            Dim Pos As Integer = InStr(sBuffer, sTag)
            If Pos > 0 Then
                ' The search for "|" starts at the tag itself; since no tag contains "|", the
                ' first one found ends this value.
                Dim PosEnd = InStr(Pos, sBuffer, "|")
                If PosEnd > 0 Then
                Else
                    ' With no closing "|", the end of the text acts as the delimiter: length + 1
                    ' stands where a "|" just past the last character would be. For example,
                    ' "Estado= 1" gives PosEnd 10 and the result "1".
                    PosEnd = sBuffer.Length + 1
                End If
                sRes = sBuffer.Substring(Pos + sTag.Length - 1, PosEnd - (Pos + sTag.Length))
            End If

        Catch ex As Exception
            Throw ex
        End Try

        Return sRes
    End Function
    ''' <summary>
    ''' Returns the text strictly between the first start marker and the first end marker after it,
    ''' or "" when either is missing. For example, in "&lt;HEADER_BEG&gt;A= 1|&lt;HEADER_END&gt;"
    ''' the start is at 1 and the end at 18, so Substring(12, 5) gives "A= 1|".
    ''' </summary>
    Private Function OperationExtractBlock(sBuffer As String, sBlkIni As String, sBlkFim As String) As String

        Dim sRes As String = String.Empty

        Try
            Dim Pos As Integer = InStr(sBuffer, sBlkIni)
            If Pos > 0 Then
                ' The end search starts at the start marker, so an end marker that appears only
                ' before it is not found.
                Dim PosEnd = InStr(Pos, sBuffer, sBlkFim)
                If PosEnd > 0 Then
                    sRes = sBuffer.Substring(Pos + sBlkIni.Length - 1, PosEnd - (Pos + sBlkIni.Length))
                End If

            End If

        Catch ex As Exception
            Throw ex
        End Try
        Return sRes
    End Function

#End Region

End Class
