' Declares the WCF service contract through which remote callers read and maintain customers, read
' articles with their sizes, colours, stock, prices and barcodes, read families and countries, and
' build commercial documents. Every member is an operation, so each call is one serialized request
' and reply. Document operations take the whole document by value and return a document, so a
' caller chaining line calls must keep working on each returned copy, because changes the service
' makes to the sent copy never reach the caller.
Imports System.ServiceModel
Imports dorroTec


<ServiceContract>
Public Interface IValsavanApi

    <OperationContract()>
    Function ClienteGet(Codigo As String) As RtlCliente
    <OperationContract()>
    Function ClientePorNifGet(Nif As String) As RtlCliente
    <OperationContract()>
    Function ClientePorEmailGet(email As String) As RtlCliente
    <OperationContract()>
    Function ClienteCreate() As RtlCliente
    ''' <summary>
    ''' Cliente is ByRef, so WCF sends it both ways: whatever the service leaves in it replaces the
    ''' caller's object, in addition to the returned RtlResult.
    ''' </summary>
    <OperationContract()>
    Function ClienteInsert(ByRef Cliente As RtlCliente) As RtlResult
    ''' <summary>
    ''' Takes plain fields instead of an RtlCliente and returns a customer rather than an RtlResult.
    ''' </summary>
    <OperationContract()>
    Function ClienteInsertEx(Nome As String, Morada As String, Localidade As String, CPostal As String, Telef As String, Nif As String, email As String) As RtlCliente
    ''' <summary>
    ''' ByRef behaves as in ClienteInsert: the caller's customer is overwritten by the service's
    ''' copy on return.
    ''' </summary>
    <OperationContract()>
    Function ClienteUpdate(ByRef Cliente As RtlCliente) As RtlResult
    <OperationContract()>
    Function ClienteUpdateEx(Codigo As String, Nome As String, Morada As String, Localidade As String, CPostal As String, Telef As String, Nif As String, email As String) As RtlResult
    ''' <summary>
    ''' Credentials travel as ordinary message parameters, so their protection in transit depends
    ''' only on the binding's security settings.
    ''' </summary>
    <OperationContract()>
    Function ClientePorAutenticacaoGet(UserId As String, Password As String) As RtlCliente
    <OperationContract()>
    Function ClienteUserIdExiste(UserId As String) As RtlResult
    <OperationContract()>
    Function ClienteAutenticacaoUpdate(Codigo As String, UserId As String, Password As String) As RtlResult
    <OperationContract()>
    Function ClientePadraoGet() As String

    <OperationContract()>
    Function ArtigoGet(Codigo As String) As RtlArtigo
    ''' <summary>
    ''' Listings take a string key and an integer limit and return only a list, with no cursor or
    ''' total count, so a caller wanting later pages must supply a new key on each call.
    ''' </summary>
    <OperationContract()>
    Function ArtigosGet(DesdeExclusive As String, MaxElementos As Integer) As List(Of RtlArtigo)
    ''' <summary>
    ''' The parameter order here is limit first and then date, the reverse of the key-and-limit
    ''' order in ArtigosGet.
    ''' </summary>
    <OperationContract()>
    Function ArtigosAlteradosGet(MaxElementos As Integer, Desde As Date) As List(Of RtlArtigo)
    <OperationContract()>
    Function ArtigosContemNoCodigoGet(DesdeExclusive As String, MaxElementos As Integer, Contem As String) As List(Of RtlArtigo)
    <OperationContract()>
    Function ArtigoPvpParaClienteGet(Artigo As String, Cliente As String) As Double
    ''' <summary>
    ''' The article is a string code, while size and colour are integer identifiers.
    ''' </summary>
    <OperationContract()>
    Function ArtigoExistenciaArmazensGet(Codigo As String, Tamanho As Integer, Cor As Integer) As List(Of RtlArtigoExistencia)
    <OperationContract()>
    Function TamanhosGet() As List(Of RtlTamanho)
    <OperationContract()>
    Function ArtigoTamanhosGet(Codigo As String) As List(Of RtlTamanho)
    <OperationContract()>
    Function CoresGet() As List(Of RtlCor)
    <OperationContract()>
    Function ArtigoCoresGet(Codigo As String) As List(Of RtlCor)
    <OperationContract()>
    Function ArtigoCombinacoesPorCorGet(Codigo As String) As List(Of RtlArtigoCombinacao)
    <OperationContract()>
    Function ArtigoCombinacoesPorTamanhoGet(Codigo As String) As List(Of RtlArtigoCombinacao)

    <OperationContract()>
    Function ArmazemDefault() As String

    <OperationContract()>
    Function ArtigoCodBarrasGet(artigo As String, corid As Integer, tamanhoid As Integer) As List(Of RtlArtigoCodBarras)

    <OperationContract()>
    Function FamiliaGet(Codigo As String) As RtlFamilia
    <OperationContract()>
    Function FamiliasGet(DesdeExclusive As String, MaxElementos As Integer) As List(Of RtlFamilia)
    <OperationContract()>
    Function FamiliasAlteradasGet(MaxElementos As Integer, Desde As Date) As List(Of RtlFamilia)

    <OperationContract()>
    Function PaisGet(Codigo As String) As RtlPais
    <OperationContract()>
    Function PaisesGet(DesdeExclusive As String, MaxElementos As Integer) As List(Of RtlPais)

    <OperationContract()>
    Function DocumentoGet(tpdoc As String, serie As String, Numero As Integer, Ano As Integer) As RtlDocumentoComercial
    <OperationContract()>
    Function DocumentoInsert(Doc As RtlDocumentoComercial) As RtlDocumentoComercial
    ''' <summary>
    ''' Date and lines arrive as strings, so the contract does not fix their format.
    ''' </summary>
    <OperationContract()>
    Function DocumentoInsertEx(Cliente As String, Data As String, Linhas As String) As RtlResult

    <OperationContract()>
    Function DocumentosUltimaData(TipoDoc As String, Serie As String) As String
    ''' <summary>
    ''' Returns a document instead of changing doc, so the caller must keep the returned copy for
    ''' later line calls.
    ''' </summary>
    <OperationContract()>
    Function DocumentoInsertLine(doc As RtlDocumentoComercial, lin As RtlDocumentoComercialLin) As RtlDocumentoComercial
    <OperationContract()>
    Function DocumentoCreateLine() As RtlDocumentoComercialLin
    <OperationContract()>
    Function DocumentoCreate() As RtlDocumentoComercial
    <OperationContract()>
    Function DocumentoFindLine(doc As RtlDocumentoComercial, iNumLinha As Integer) As RtlDocumentoComercialLin
    ''' <summary>
    ''' Lines are addressed by number; the updated document comes back as the result.
    ''' </summary>
    <OperationContract()>
    Function DocumentoDeleteLine(doc As RtlDocumentoComercial, iNumLinha As Integer) As RtlDocumentoComercial

End Interface
