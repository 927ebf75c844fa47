' Exposes the IValsavanApi operations by forwarding each call to one of four fentaTia connector
' objects (customers, articles, countries and commercial documents), which are created once in the
' constructor and shared by every call on the instance. Most methods wrap the connector call in
' Try/Catch and turn an exception into an in-band result. That result is either a single object or
' a list holding one item, with Type set to EnumResultType.Erro and Message built from a
' method-name prefix, the exception message and any inner exception message. Some customer methods
' check required arguments first and return an error result without calling the connector. A few
' forwarders have no handler and let exceptions reach the caller, ArmazemDefault swallows errors,
' and the price lookup raises a FaultException instead.
Imports System
Imports System.IO
Imports dorroTec

Public Class ValsavanApi : Implements IValsavanApi, IDisposable

    Dim disposed As Boolean = False

    ''' <summary>
    ''' Passed only to the RtlArtigos constructor; no other member reads this value.
    ''' </summary>
    Const cVersaoValsavan As String = "{7BABCF41-6550-4014-8330-7A7E824ABCF5}"

    ''' <summary>
    ''' The four connector fields are assigned only in New and never reassigned, so every call on
    ''' one instance goes through the same connector objects.
    ''' </summary>
    Private conArt As fentaTia.RtlArtigos = Nothing
    Private conCli As fentaTia.RtlClientes = Nothing
    Private conPais As fentaTia.RtlPaises = Nothing
    Private conDoc As fentaTia.RtlDocumentos = Nothing

    ''' <summary>
    ''' All four connectors are built eagerly; if any connector constructor throws, the exception
    ''' leaves New and no instance is produced.
    ''' </summary>
    Public Sub New()
        Me.conArt = New fentaTia.RtlArtigos(cVersaoValsavan)
        Me.conCli = New fentaTia.RtlClientes()
        Me.conPais = New fentaTia.RtlPaises()
        Me.conDoc = New fentaTia.RtlDocumentos()
    End Sub

    ''' <summary>
    ''' Standard dispose pattern: the public Dispose passes True. The flag is set on every call, so
    ''' a repeated call finds it already True and skips the nested block.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        If Not Me.disposed Then
            If disposing Then
            End If
        End If

        Me.disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the runtime not to run finalization for this instance once Dispose has been called
        ' explicitly.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Returns the connector's new customer object unchanged. On an exception it returns a fresh
    ''' RtlCliente whose Type is Erro and whose Message holds the error text, so callers must check
    ''' Type before using the object.
    ''' </summary>
    Public Function ClienteCreate() As RtlCliente Implements IValsavanApi.ClienteCreate

        Dim RetVal As RtlCliente = Nothing

        Try

            RetVal = conCli.ClienteCreate()

        Catch ex As Exception

            ' Message example: if ex.Message is "A" and the inner exception's message is "B", the
            ' result is "ClienteCreate Erro:: A" followed by CRLF and "B". Only one level of inner
            ' exception is read.
            RetVal = New RtlCliente With {.Type = EnumResultType.Erro, .Message = "ClienteCreate Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Codigo reaches the connector unchanged. Any not-found handling is up to the connector; only
    ''' exceptions are converted here.
    ''' </summary>
    Public Function ClienteGet(Codigo As String) As RtlCliente Implements IValsavanApi.ClienteGet

        Dim RetVal As RtlCliente = Nothing

        Try

            RetVal = conCli.ClienteGet(Codigo)

        Catch ex As Exception

            RetVal = New RtlCliente With {.Type = EnumResultType.Erro, .Message = "ClienteGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Starts from an Ok result with an empty message, which is replaced by the connector's own
    ''' result on the normal path.
    ''' </summary>
    Public Function ClienteInsert(ByRef Cliente As RtlCliente) As RtlResult Implements IValsavanApi.ClienteInsert

        Dim RetVal As New RtlResult
        RetVal.Type = EnumResultType.Ok
        RetVal.Message = ""

        Try

            ' A null customer is rejected here and the connector is not called, so the caller gets
            ' an Erro result instead of an exception from inside the connector.
            If IsNothing(Cliente) Then
                RetVal.Type = EnumResultType.Erro
                RetVal.Message = "ClienteInsert Erro:: Parametro cliente inválido. Está nulo."
            Else
                RetVal = conCli.ClienteInsert(Cliente)
            End If

        Catch ex As Exception

            ' If the connector throws, RetVal is still the object created at the top. That object
            ' is reused and marked Erro, overwriting the Ok defaults.
            RetVal.Type = EnumResultType.Erro
            RetVal.Message = "ClienteInsert Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Nif is the only argument checked; the other fields are passed to the connector as given,
    ''' including empty values.
    ''' </summary>
    Public Function ClienteInsertEx(Nome As String, Morada As String, Localidade As String, CPostal As String, Telef As String, Nif As String, email As String) As RtlCliente Implements IValsavanApi.ClienteInsertEx

        Dim RetVal As RtlCliente = Nothing

        Try

            ' The object is created before the Nif check so that the early exit below has
            ' something to return.
            RetVal = New RtlCliente

            ' In VB, the string "=" treats Nothing as equal to "", so a null Nif is rejected here
            ' just like an empty one.
            If Nif = "" Then
                RetVal.Type = EnumResultType.Erro
                RetVal.Message = "ClienteInsertEx Erro:: Nº de Contribuinte é obrigatório."
                ' Exit Try skips the connector call and goes straight to Return, carrying the Erro
                ' result built above.
                Exit Try
            End If

            RetVal = conCli.ClienteInsertEx(Nome, Morada, Localidade, CPostal, Telef, Nif, email)

        Catch ex As Exception

            RetVal = New RtlCliente With {.Type = EnumResultType.Erro, .Message = "ClienteInsertEx Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' The credentials pass through without any checks here, so empty or null values reach the
    ''' connector as they are.
    ''' </summary>
    Public Function ClientePorAutenticacaoGet(UserId As String, Password As String) As RtlCliente Implements IValsavanApi.ClientePorAutenticacaoGet

        Dim RetVal As RtlCliente = Nothing

        Try

            RetVal = conCli.ClientePorAutenticacaoGet(UserId, Password)

        Catch ex As Exception

            RetVal = New RtlCliente With {.Type = EnumResultType.Erro, .Message = "ClientePorAutenticacaoGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Each check below runs, whatever the earlier ones found, and each failing check overwrites
    ''' Message. The caller therefore sees only the last failing rule.
    ''' </summary>
    Public Function ClienteAutenticacaoUpdate(Codigo As String, UserId As String, Password As String) As RtlResult Implements IValsavanApi.ClienteAutenticacaoUpdate

        Dim RetVal As New RtlResult
        RetVal.Type = EnumResultType.Ok
        RetVal.Message = ""

        Try

            ' Example: Codigo = "" and Password = "" with UserId set. Type ends as Erro and
            ' Message is the Password text, because that check runs last.
            If Codigo = "" Then
                RetVal.Type = EnumResultType.Erro
                RetVal.Message = "ClienteAutenticacaoUpdate Erro:: Código de cliente é obrigatório."
            End If

            If UserId = "" Then
                RetVal.Type = EnumResultType.Erro
                RetVal.Message = "ClienteAutenticacaoUpdate Erro:: User Id é obrigatório."
            End If

            If Password = "" Then
                RetVal.Type = EnumResultType.Erro
                RetVal.Message = "ClienteAutenticacaoUpdate Erro:: Password é obrigatória."
            End If

            ' The connector is called only when all three checks passed, and its result replaces
            ' the local one.
            If RetVal.Type = EnumResultType.Ok Then
                RetVal = conCli.ClienteAutenticacaoUpdate(Codigo, UserId, Password)
            End If

        Catch ex As Exception

            RetVal.Type = EnumResultType.Erro
            RetVal.Message = "ClienteAutenticacaoUpdate Erro:: " & ex.Message

            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Nif is passed straight through; unlike the insert and update methods, an empty Nif is not
    ''' rejected here.
    ''' </summary>
    Public Function ClientePorNifGet(Nif As String) As RtlCliente Implements IValsavanApi.ClientePorNifGet

        Dim RetVal As RtlCliente = Nothing

        Try

            RetVal = conCli.ClientePorNifGet(Nif)

        Catch ex As Exception

            RetVal = New RtlCliente With {.Type = EnumResultType.Erro, .Message = "ClientePorNifGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Forwards the address as given; errors come back in-band on the returned RtlCliente.
    ''' </summary>
    Public Function ClientePorEmailGet(email As String) As RtlCliente Implements IValsavanApi.ClientePorEmailGet

        Dim RetVal As RtlCliente = Nothing

        Try

            RetVal = conCli.ClientePorEmailGet(email)

        Catch ex As Exception

            RetVal = New RtlCliente With {.Type = EnumResultType.Erro, .Message = "ClientePorEmailGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Same flow as ClienteInsert: null rejected locally, otherwise the connector's result is
    ''' returned, and exceptions mark the starting object as Erro.
    ''' </summary>
    Public Function ClienteUpdate(ByRef Cliente As RtlCliente) As RtlResult Implements IValsavanApi.ClienteUpdate

        Dim RetVal As New RtlResult
        RetVal.Type = EnumResultType.Ok
        RetVal.Message = ""

        Try

            If IsNothing(Cliente) Then
                RetVal.Type = EnumResultType.Erro
                RetVal.Message = "ClienteUpdate Erro:: Parametro cliente inválido. Está nulo."
            Else
                RetVal = conCli.ClienteUpdate(Cliente)
            End If

        Catch ex As Exception

            RetVal.Type = EnumResultType.Erro
            RetVal.Message = "ClienteUpdate Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Requires Codigo and Nif. As in ClienteAutenticacaoUpdate, both checks always run and the
    ''' later message wins when both are empty.
    ''' </summary>
    Public Function ClienteUpdateEx(Codigo As String, Nome As String, Morada As String, Localidade As String, CPostal As String, Telef As String, Nif As String, email As String) As RtlResult Implements IValsavanApi.ClienteUpdateEx

        Dim RetVal As New RtlResult
        RetVal.Type = EnumResultType.Ok
        RetVal.Message = ""

        Try

            If Codigo = "" Then
                RetVal.Type = EnumResultType.Erro
                RetVal.Message = "ClienteUpdateEx Erro:: Código de cliente é obrigatório."
            End If

            If Nif = "" Then
                RetVal.Type = EnumResultType.Erro
                RetVal.Message = "ClienteUpdateEx Erro:: Nº de Contribuinte é obrigatório."
            End If

            If RetVal.Type = EnumResultType.Ok Then
                ' RetVal is cleared before the call, so a throwing connector leaves it Nothing
                ' rather than the validated Ok object.
                RetVal = Nothing
                RetVal = conCli.ClienteUpdateEx(Codigo, Nome, Morada, Localidade, CPostal, Telef, Nif, email)
            End If

        Catch ex As Exception

            ' Handles that cleared case by building a fresh result. When the exception came from
            ' the checks above, the existing object is reused instead.
            If IsNothing(RetVal) Then
                RetVal = New RtlResult
            End If

            RetVal.Type = EnumResultType.Erro
            RetVal.Message = "ClienteUpdateEx Erro:: " & ex.Message

            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns the connector's RtlResult as it is; how existence is reported in it is decided by
    ''' the connector.
    ''' </summary>
    Public Function ClienteUserIdExiste(UserId As String) As RtlResult Implements IValsavanApi.ClienteUserIdExiste

        Dim RetVal As RtlResult = Nothing

        Try

            RetVal = conCli.ClienteUserIdExiste(UserId)

        Catch ex As Exception

            RetVal = New RtlResult With {.Type = EnumResultType.Erro, .Message = "ClienteUserIdExiste Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' No handler: a connector exception propagates to the caller instead of becoming an error
    ''' value.
    ''' </summary>
    Public Function ClientePadraoGet() As String Implements IValsavanApi.ClientePadraoGet
        Return conCli.ClientePadraoGet()
    End Function

    ''' <summary>
    ''' Single-object lookup with the in-band error convention; a thrown exception becomes an
    ''' RtlArtigo with Type Erro.
    ''' </summary>
    Public Function ArtigoGet(Codigo As String) As RtlArtigo Implements IValsavanApi.ArtigoGet

        Dim RetVal As RtlArtigo = Nothing

        Try

            RetVal = conArt.ArtigoGet(Codigo)

        Catch ex As Exception

            RetVal = New RtlArtigo With {.Type = EnumResultType.Erro, .Message = "ArtigoGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return RetVal

    End Function

    ''' <summary>
    ''' List methods signal failure by returning a list whose single item carries Type Erro, so
    ''' callers must inspect item Type and not just the list count.
    ''' </summary>
    Public Function ArtigoCodBarrasGet(artigo As String, corid As Integer, tamanhoid As Integer) As System.Collections.Generic.List(Of RtlArtigoCodBarras) Implements IValsavanApi.ArtigoCodBarrasGet

        Dim RetVal As List(Of RtlArtigoCodBarras) = Nothing

        Try

            RetVal = conArt.ArtigoCodBarrasGet(artigo, corid, tamanhoid)

        Catch ex As Exception
            ' A new list is created here because RetVal is still Nothing when the connector
            ' throws.
            RetVal = New List(Of RtlArtigoCodBarras)
            Dim os As New RtlArtigoCodBarras With {.Type = EnumResultType.Erro, .Message = "ArtigoCodBarrasGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                os.Message &= vbCrLf & ex.InnerException.Message
            End If

            RetVal.Add(os)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' DesdeExclusive and MaxElementos reach the connector unchanged; any paging rule is applied
    ''' there.
    ''' </summary>
    Public Function ArtigosGet(DesdeExclusive As String, MaxElementos As Integer) As List(Of RtlArtigo) Implements IValsavanApi.ArtigosGet

        Dim RetVal As List(Of RtlArtigo) = Nothing

        Try

            RetVal = conArt.ArtigosGet(DesdeExclusive, MaxElementos)

        Catch ex As Exception
            RetVal = New List(Of RtlArtigo)
            Dim os As RtlArtigo = New RtlArtigo With {.Type = EnumResultType.Erro, .Message = "ArtigoGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                os.Message &= vbCrLf & ex.InnerException.Message
            End If

            RetVal.Add(os)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Same error-list convention as ArtigosGet; the date filter is applied by the connector.
    ''' </summary>
    Public Function ArtigosAlteradosGet(MaxElementos As Integer, Desde As Date) As List(Of RtlArtigo) Implements IValsavanApi.ArtigosAlteradosGet

        Dim RetVal As List(Of RtlArtigo) = Nothing

        Try

            RetVal = conArt.ArtigosAlteradosGet(MaxElementos, Desde)

        Catch ex As Exception
            RetVal = New List(Of RtlArtigo)
            Dim os As New RtlArtigo With {.Type = EnumResultType.Erro, .Message = "ArtigosAlteradosGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                os.Message &= vbCrLf & ex.InnerException.Message
            End If

            RetVal.Add(os)
        End Try

        Return RetVal

    End Function

    ''' <summary>
    ''' Contem is passed unchanged with the paging arguments; matching is done by the connector.
    ''' </summary>
    Public Function ArtigosContemNoCodigoGet(DesdeExclusive As String, MaxElementos As Integer, Contem As String) As List(Of RtlArtigo) Implements IValsavanApi.ArtigosContemNoCodigoGet

        Dim RetVal As List(Of RtlArtigo) = Nothing

        Try

            RetVal = conArt.ArtigosContemNoCodigoGet(DesdeExclusive, MaxElementos, Contem)

        Catch ex As Exception
            RetVal = New List(Of RtlArtigo)
            Dim os As New RtlArtigo With {.Type = EnumResultType.Erro, .Message = "ArtigosContemNoCodigoGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                os.Message &= vbCrLf & ex.InnerException.Message
            End If
            RetVal.Add(os)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' The result is a plain Double. When the connector throws, the caller gets a SOAP fault with
    ''' the error's message instead of a price.
    ''' </summary>
    Public Function ArtigoPvpParaClienteGet(Artigo As String, Cliente As String) As Double Implements IValsavanApi.ArtigoPvpParaClienteGet

        ' The initial 0 is never returned on failure, because the error path throws; it is
        ' returned only when the connector returns a price.
        Dim RetVal As Double = 0
        Dim res As RtlResult = Nothing

        Try

            RetVal = conArt.ArtigoPvpParaClienteGet(Artigo, Cliente)

        Catch ex As Exception
            ' The RtlResult is used only to compose the message text. The fault carries that text,
            ' not the original exception object.
            res = New RtlResult With {.Type = EnumResultType.Erro, .Message = "ArtigoPvpParaClienteGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                res.Message &= vbCrLf & ex.InnerException.Message
            End If
            Throw New ServiceModel.FaultException(res.Message)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Tamanho and Cor are passed to the connector in the order (Codigo, Tamanho, Cor), matching
    ''' this method's own parameters.
    ''' </summary>
    Public Function ArtigoExistenciaArmazensGet(Codigo As String, Tamanho As Integer, Cor As Integer) As List(Of RtlArtigoExistencia) Implements IValsavanApi.ArtigoExistenciaArmazensGet

        Dim RetVal As List(Of RtlArtigoExistencia) = Nothing

        Try

            RetVal = conArt.ArtigoExistenciaArmazensGet(Codigo, Tamanho, Cor)

        Catch ex As Exception
            RetVal = New List(Of RtlArtigoExistencia)
            Dim os As New RtlArtigoExistencia With {.Type = EnumResultType.Erro, .Message = "ArtigoExistenciaArmazensGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                os.Message &= vbCrLf & ex.InnerException.Message
            End If

            RetVal.Add(os)
        End Try

        Return RetVal
    End Function

    Public Function TamanhosGet() As List(Of RtlTamanho) Implements IValsavanApi.TamanhosGet

        ' The list is created up front here, unlike the earlier list methods, so the catch block
        ' can Add to it directly.
        Dim RetVal As New List(Of RtlTamanho)

        Try

            ' On success this reference is replaced by the connector's list. If the call throws,
            ' the empty list above is kept and receives only the error item.
            RetVal = conArt.TamanhosGet()

        Catch ex As Exception
            Dim os As New RtlTamanho With {.Type = EnumResultType.Erro, .Message = "TamanhosGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                os.Message &= vbCrLf & ex.InnerException.Message
            End If

            RetVal.Add(os)
        End Try

        Return RetVal
    End Function

    Public Function ArtigoTamanhosGet(Codigo As String) As List(Of RtlTamanho) Implements IValsavanApi.ArtigoTamanhosGet

        Dim RetVal As New List(Of RtlTamanho)

        Try

            RetVal = conArt.ArtigoTamanhosGet(Codigo)

        Catch ex As Exception
            Dim os As New RtlTamanho With {.Type = EnumResultType.Erro, .Message = "ArtigoTamanhosGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                os.Message &= vbCrLf & ex.InnerException.Message
            End If

            RetVal.Add(os)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Same pre-initialized-list pattern as TamanhosGet: failure yields a one-item list with Type
    ''' Erro.
    ''' </summary>
    Public Function CoresGet() As List(Of RtlCor) Implements IValsavanApi.CoresGet

        Dim RetVal As New List(Of RtlCor)

        Try

            RetVal = conArt.CoresGet()

        Catch ex As Exception

            Dim os As New RtlCor With {.Type = EnumResultType.Erro, .Message = "CoresGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                os.Message &= vbCrLf & ex.InnerException.Message
            End If

            RetVal.Add(os)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Codigo narrows the colours to one article; error handling matches CoresGet.
    ''' </summary>
    Public Function ArtigoCoresGet(Codigo As String) As List(Of RtlCor) Implements IValsavanApi.ArtigoCoresGet

        Dim RetVal As New List(Of RtlCor)

        Try

            RetVal = conArt.ArtigoCoresGet(Codigo)

        Catch ex As Exception

            Dim os As New RtlCor With {.Type = EnumResultType.Erro, .Message = "ArtigoCoresGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                os.Message &= vbCrLf & ex.InnerException.Message
            End If

            RetVal.Add(os)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Combination list for one article; a failure produces a single Erro item in place of
    ''' combinations.
    ''' </summary>
    Public Function ArtigoCombinacoesPorCorGet(Codigo As String) As List(Of RtlArtigoCombinacao) Implements IValsavanApi.ArtigoCombinacoesPorCorGet

        Dim RetVal As New List(Of RtlArtigoCombinacao)

        Try

            RetVal = conArt.ArtigoCombinacoesPorCorGet(Codigo)

        Catch ex As Exception

            Dim os As New RtlArtigoCombinacao With {.Type = EnumResultType.Erro, .Message = "ArtigoCombinacoesPorCorGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                os.Message &= vbCrLf & ex.InnerException.Message
            End If

            RetVal.Add(os)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Same as ArtigoCombinacoesPorCorGet, but calls the connector's per-size variant.
    ''' </summary>
    Public Function ArtigoCombinacoesPorTamanhoGet(Codigo As String) As List(Of RtlArtigoCombinacao) Implements IValsavanApi.ArtigoCombinacoesPorTamanhoGet

        Dim RetVal As New List(Of RtlArtigoCombinacao)

        Try

            RetVal = conArt.ArtigoCombinacoesPorTamanhoGet(Codigo)

        Catch ex As Exception
            Dim os As New RtlArtigoCombinacao With {.Type = EnumResultType.Erro, .Message = "ArtigoCombinacoesPorTamanhoGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                os.Message &= vbCrLf & ex.InnerException.Message
            End If

            RetVal.Add(os)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Any exception is swallowed, so callers get String.Empty both when the lookup fails and when
    ''' the connector itself returns an empty string.
    ''' </summary>
    Public Function ArmazemDefault() As String Implements IValsavanApi.ArmazemDefault

        Dim RetVal As String = String.Empty

        Try

            RetVal = conArt.ArmazemDefault

        Catch ex As Exception

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Family lookup following the same in-band error convention as ArtigoGet.
    ''' </summary>
    Public Function FamiliaGet(Codigo As String) As RtlFamilia Implements IValsavanApi.FamiliaGet

        Dim RetVal As RtlFamilia = Nothing

        Try

            RetVal = conArt.FamiliaGet(Codigo)

        Catch ex As Exception   ' Erro

            RetVal = New RtlFamilia With {.Type = EnumResultType.Erro, .Message = "FamiliaGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Paging arguments pass through unchanged; a failure yields a one-item list marked Erro.
    ''' </summary>
    Public Function FamiliasGet(DesdeExclusive As String, MaxElementos As Integer) As List(Of RtlFamilia) Implements IValsavanApi.FamiliasGet

        Dim RetVal As List(Of RtlFamilia) = Nothing

        Try

            RetVal = conArt.FamiliasGet(DesdeExclusive, MaxElementos)

        Catch ex As Exception
            RetVal = New List(Of RtlFamilia)
            Dim os As New RtlFamilia With {.Type = EnumResultType.Erro, .Message = "FamiliasGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                os.Message &= vbCrLf & ex.InnerException.Message
            End If

            RetVal.Add(os)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Changed-families list; the argument order (MaxElementos, Desde) matches the connector call.
    ''' </summary>
    Public Function FamiliasAlteradasGet(MaxElementos As Integer, Desde As Date) As List(Of RtlFamilia) Implements IValsavanApi.FamiliasAlteradasGet

        Dim RetVal As List(Of RtlFamilia) = Nothing

        Try

            RetVal = conArt.FamiliasAlteradasGet(MaxElementos, Desde)

        Catch ex As Exception

            RetVal = New List(Of RtlFamilia)
            Dim os As New RtlFamilia With {.Type = EnumResultType.Erro, .Message = "FamiliasAlteradasGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                os.Message &= vbCrLf & ex.InnerException.Message
            End If

            RetVal.Add(os)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Country lookup through the country connector, with errors returned on the RtlPais itself.
    ''' </summary>
    Public Function PaisGet(Codigo As String) As RtlPais Implements IValsavanApi.PaisGet

        Dim RetVal As RtlPais = Nothing

        Try

            RetVal = conPais.PaisGet(Codigo)

        Catch ex As Exception

            RetVal = New RtlPais With {.Type = EnumResultType.Erro, .Message = "PaisGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Country paging list, using the same one-item error list as the article and family lists.
    ''' </summary>
    Public Function PaisesGet(DesdeExclusive As String, MaxElementos As Integer) As List(Of RtlPais) Implements IValsavanApi.PaisesGet

        Dim RetVal As List(Of RtlPais) = Nothing

        Try

            RetVal = conPais.PaisesGet(DesdeExclusive, MaxElementos)

        Catch ex As Exception
            RetVal = New List(Of RtlPais)
            Dim os As New RtlPais With {.Type = EnumResultType.Erro, .Message = "PaisesGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                os.Message &= vbCrLf & ex.InnerException.Message
            End If

            RetVal.Add(os)
        End Try

        Return RetVal
    End Function

    Public Function DocumentoGet(tpdoc As String, serie As String, Numero As Integer, Ano As Integer) As RtlDocumentoComercial Implements IValsavanApi.DocumentoGet

        ' Left unassigned at declaration; both the Try and the Catch path assign it before Return.
        Dim RetVal As RtlDocumentoComercial

        Try

            RetVal = conDoc.DocumentoGet(tpdoc, serie, Numero)

        Catch ex As Exception

            RetVal = New RtlDocumentoComercial With {.Type = EnumResultType.Erro, .Message = "DocumentoGet Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If
        End Try

        Return RetVal

    End Function

    ''' <summary>
    ''' Delegates to the connector's DocumentoInserir and returns its document. A failure returns a
    ''' new document marked Erro, not the one passed in.
    ''' </summary>
    Public Function DocumentoInsert(Doc As RtlDocumentoComercial) As RtlDocumentoComercial Implements IValsavanApi.DocumentoInsert

        Dim RetVal As RtlDocumentoComercial

        Try

            RetVal = conDoc.DocumentoInserir(Doc)

        Catch ex As Exception
            RetVal = New RtlDocumentoComercial With {.Type = EnumResultType.Erro, .Message = "DocumentoInsert Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If
        End Try

        Return RetVal

    End Function

    ''' <summary>
    ''' Returns an Erro result with a fixed licensing message and calls no connector; the Try body
    ''' only sets two properties.
    ''' </summary>
    Public Function DocumentoInsertEx(Cliente As String, Data As String, Linhas As String) As RtlResult Implements IValsavanApi.DocumentoInsertEx
        Dim RetVal As New RtlResult

        Try
            RetVal.Type = EnumResultType.Erro
            RetVal.Message = "DocumentoInsertEx Erro:: Licenciamento incorrecto"

        Catch ex As Exception
            RetVal = New RtlResult With {.Type = EnumResultType.Erro, .Message = "DocumentoInsertEx Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If
        End Try

        Return RetVal

    End Function

    ''' <summary>
    ''' The string result is the licensing error message itself, built in res and copied into
    ''' RetVal; no connector is called.
    ''' </summary>
    Public Function DocumentosUltimaData(TipoDoc As String, Serie As String) As String Implements IValsavanApi.DocumentosUltimaData

        Dim RetVal As String = String.Empty
        Dim res As New RtlResult
        Try

            res.Type = EnumResultType.Erro
            res.Message = "DocumentosUltimaData Erro:: Licenciamento incorrecto"
            RetVal = res.Message

        Catch ex As Exception
            res = New RtlResult With {.Type = EnumResultType.Erro, .Message = "DocumentosUltimaData Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                res.Message &= vbCrLf & ex.InnerException.Message
            End If
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' No handler: connector exceptions reach the caller. The document returned is whatever the
    ''' connector returns.
    ''' </summary>
    Public Function DocumentoInsertLine(doc As RtlDocumentoComercial, lin As RtlDocumentoComercialLin) As RtlDocumentoComercial Implements IValsavanApi.DocumentoInsertLine
        Return conDoc.DocumentoInsertLine(doc, lin)
    End Function

    ''' <summary>
    ''' Thin forwarder with no handler; the new line object comes straight from the document
    ''' connector.
    ''' </summary>
    Public Function DocumentoCreateLine() As RtlDocumentoComercialLin Implements IValsavanApi.DocumentoCreateLine
        Return conDoc.DocumentoCreateLine
    End Function

    ''' <summary>
    ''' Unlike the line helpers around it, this wraps the connector call and returns an Erro
    ''' document on failure.
    ''' </summary>
    Public Function DocumentoCreate() As RtlDocumentoComercial Implements IValsavanApi.DocumentoCreate

        Dim RetVal As RtlDocumentoComercial = Nothing

        Try

            RetVal = conDoc.DocumentoCreate()

        Catch ex As Exception

            RetVal = New RtlDocumentoComercial With {.Type = EnumResultType.Erro, .Message = "DocumentoCreate Erro:: " & ex.Message}
            If Not IsNothing(ex.InnerException) Then
                RetVal.Message &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' iNumLinha is passed unchanged, and lookup rules live in the connector; exceptions propagate.
    ''' </summary>
    Public Function DocumentoFindLine(doc As RtlDocumentoComercial, iNumLinha As Integer) As RtlDocumentoComercialLin Implements IValsavanApi.DocumentoFindLine
        Return conDoc.DocumentoFindLine(doc, iNumLinha)
    End Function

    ''' <summary>
    ''' Forwards deletion to the connector and returns its document; exceptions are not caught here.
    ''' </summary>
    Public Function DocumentoDeleteLine(doc As RtlDocumentoComercial, iNumLinha As Integer) As RtlDocumentoComercial Implements IValsavanApi.DocumentoDeleteLine
        Return conDoc.DocumentoDeleteLine(doc, iNumLinha)
    End Function

    ''' <summary>
    ''' Writes one tab-separated line to a fixed file on drive C: a fixed label, "Debug", the local
    ''' time from DateTime.Now.ToString (culture-dependent format), two fixed identifier strings,
    ''' then text.
    ''' </summary>
    Private Sub TraceToText(text As String)
        Dim path As String = "c:\RTLWS_TRACE.TXT"

        If Not File.Exists(path) Then

            ' Used only when the file is absent. Each Using block closes the writer after one
            ' line, so the file is not held open between calls.
            Using sw As StreamWriter = File.CreateText(path)
                sw.Write("velvovoRTLValsavan")
                sw.Write(vbTab)
                sw.Write("Debug")
                sw.Write(vbTab)
                sw.Write(DateTime.Now.ToString())
                sw.Write(vbTab)
                sw.Write("WORKSTATION-01")
                sw.Write(vbTab)
                sw.Write("devuser")
                sw.Write(vbTab)
                sw.Write(text)
                sw.WriteLine("")
            End Using
        Else

            ' Appends the same field layout as the create branch, so every line in the file has
            ' the same six columns.
            Using sw As StreamWriter = File.AppendText(path)
                sw.Write("velvovoRTLValsavan")
                sw.Write(vbTab)
                sw.Write("Debug")
                sw.Write(vbTab)
                sw.Write(DateTime.Now.ToString())
                sw.Write(vbTab)
                sw.Write("WORKSTATION-01")
                sw.Write(vbTab)
                sw.Write("devuser")
                sw.Write(vbTab)
                sw.Write(text)
                sw.WriteLine("")
            End Using

        End If

    End Sub

End Class
