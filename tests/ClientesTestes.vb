''' <summary>
''' The customer jobs of fentaTia.RtlClientes, against the stand-in database and service.
''' </summary>
Public Class ClientesTestes
    Inherits BaseDados

    ''' <summary>
    ''' Passed to the RtlClientes constructor, each of these makes ClienteInsert and ClienteInsertEx
    ''' draw new codes from a different range, as ClienteInsert_CadaVersaoUsaASuaGamaDeCodigos
    ''' checks.
    ''' </summary>
    Private Const cRenroTia As String = "{779F60A2-5846-4099-B800-69CD7D642AD8}"
    Private Const cVersaoOrgani As String = "{B43E2B7C-E4F9-478B-8DCB-AC9A19C3AEDE}"
    Private Const cVersaoPapelaria As String = "{4F3ECFC8-DE95-42DB-9FC6-5BFB658DDB0E}"

    ''' <summary>
    ''' xUnit builds a new instance for each test, and the BaseDados constructor runs before this
    ''' initializer, so every test gets a fresh erp.db and a fresh RtlClientes built without a
    ''' version argument.
    ''' </summary>
    Private ReadOnly cli As New RtlClientes()

    <Fact>
    Public Sub ClienteGet_LeOClienteEAvisaQuandoNaoExiste()
        ' Customers 1 and 2 come from erp.sql and 77 does not exist. A missing customer comes back
        ' as an RtlCliente with Type error and a message, not as Nothing or an exception.
        Dim c As RtlCliente = cli.ClienteGet("2")
        Assert.Equal(EnumResultType.success, c.Type)
        Assert.Equal("Maria Fernandes", c.Nome)
        Assert.Equal("Porto", c.Localidade)
        Assert.Equal(2, c.LinhaPrecos)
        Assert.False(c.Inactivo)

        Dim n As RtlCliente = cli.ClienteGet("77")
        Assert.Equal(EnumResultType.error, n.Type)
        Assert.Contains("não existe", n.Message)
    End Sub

    <Fact>
    Public Sub PesquisasPorCampo_EncontramOClienteComNomesDescritos()
        ' The lookups by NIF, email, phone, mobile and user id all resolve to customer 2. The NIF
        ' lookup also fills the descriptions of country, seller and geographic zone from their
        ' codes.
        Dim c As RtlCliente = cli.ClientePorNifGet("123456789")
        Assert.Equal("2", c.Codigo)
        Assert.Equal("Portugal", c.PaisDescr)
        Assert.Equal("Loja Central", c.VendedorDescr)
        Assert.Equal("Norte", c.ZonaGeograficaDescr)
        Assert.Equal("2", cli.ClientePorEmailGet("maria@exemplo.pt").Codigo)
        Assert.Equal("2", cli.ClientePorTelefone("220000001").Codigo)
        Assert.Equal("2", cli.ClientePorTeleMovel("910000001").Codigo)
        Assert.Equal("2", cli.ClientePorUserId("maria").Codigo)
        Assert.Equal(EnumResultType.error, cli.ClientePorNifGet("000").Type)
        Assert.Equal(EnumResultType.error, cli.ClientePorEmailGet("x@y").Type)
    End Sub

    <Fact>
    Public Sub Autenticacao_SoComAPasswordCerta()
        Assert.Equal("Maria Fernandes", cli.ClientePorAutenticacaoGet("maria", "segredo").Nome)
        Assert.Equal(EnumResultType.error, cli.ClientePorAutenticacaoGet("maria", "errada").Type)
        Assert.Equal(EnumResultType.error, cli.ClientePorAutenticacaoGet("", "segredo").Type)
        Assert.Equal(EnumResultType.success, cli.ClienteUserIdExiste("maria").Type)
        Assert.Equal(EnumResultType.error, cli.ClienteUserIdExiste("ninguem").Type)
    End Sub

    <Fact>
    Public Sub ClienteCreate_CopiaOClientePadraoSemCodigoNomeNemNif()
        ' ClienteCreate starts from customer 1, the default. It keeps fields such as Pais and
        ' ModoPagamento, clears Nome and NIF, and sets Codigo to "0" until an insert numbers it.
        Assert.Equal("1", cli.ClientePadraoGet())
        Dim c As RtlCliente = cli.ClienteCreate()
        Assert.Equal(EnumResultType.success, c.Type)
        Assert.Equal("0", c.Codigo)
        Assert.Equal("", c.Nome)
        Assert.Equal("", c.NumeroContribuinte)
        Assert.Equal("PT", c.Pais)
        Assert.Equal("NUM", c.ModoPagamento)
    End Sub

    <Fact>
    Public Sub ClienteInsert_DaOCodigoSeguinteEGravaOsValores()
        Dim c As RtlCliente = cli.ClienteCreate()
        c.Nome = "Ana Lopes"
        c.NumeroContribuinte = "501234567"
        c.Email = "ana@exemplo.pt"
        c.DescontoCabecalho = 12.5
        ' With customers 1 and 2 seeded, the insert gives code 3 and writes it back into the
        ' object that was passed in.
        Dim r As RtlResult = cli.ClienteInsert(c)
        Assert.Equal(EnumResultType.success, r.Type)
        Assert.Equal("3", c.Codigo)

        Dim lido As RtlCliente = cli.ClienteGet("3")
        Assert.Equal("Ana Lopes", lido.Nome)
        Assert.Equal("501234567", lido.NumeroContribuinte)
        Assert.Equal("ana@exemplo.pt", lido.Email)
        Assert.Equal(12.5, lido.DescontoCabecalho)
        Assert.Equal("Loja Central", cli.ClientePorNifGet("501234567").VendedorDescr)
    End Sub

    <Fact>
    Public Sub ClienteInsert_CadaVersaoUsaASuaGamaDeCodigos()
        Dim organi As New RtlClientes(cVersaoOrgani)
        ' Every ClienteInsertEx here gets a distinct sixth argument, the NIF. The instance for
        ' cVersaoOrgani starts at 5001 and sends group "U" to its own range, which starts at 6001.
        Assert.Equal("5001", organi.ClienteInsertEx("A", "", "", "", "", "1", "").Codigo)
        Assert.Equal("5002", organi.ClienteInsertEx("B", "", "", "", "", "2", "").Codigo)
        Dim unii As RtlCliente = organi.ClienteCreate()
        unii.Grupo = "U"
        organi.ClienteInsert(unii)
        Assert.Equal("6001", unii.Codigo)
        Assert.Equal("10000", New RtlClientes(cRenroTia).ClienteInsertEx("C", "", "", "", "", "3", "").Codigo)
        ' The instance without a version then yields 700001, one past the code just given by
        ' cVersaoPapelaria, instead of the 3 it gives on a fresh database.
        Assert.Equal("700000", New RtlClientes(cVersaoPapelaria).ClienteInsertEx("D", "", "", "", "", "4", "").Codigo)
        Assert.Equal("700001", cli.ClienteInsertEx("E", "", "", "", "", "5", "").Codigo)
        Assert.Equal("E", cli.ClienteGet("700001").Nome)
    End Sub

    <Fact>
    Public Sub ClienteUpdate_GravaAsAlteracoes()
        Dim c As RtlCliente = cli.ClienteGet("2")
        c.Morada = "Avenida Nova 5"
        c.Inactivo = True
        ' ClienteUpdate writes the whole object read back from ClienteGet, so fields not touched
        ' here, such as UserId, keep their stored values.
        Assert.Equal(EnumResultType.success, cli.ClienteUpdate(c).Type)
        Dim lido As RtlCliente = cli.ClienteGet("2")
        Assert.Equal("Avenida Nova 5", lido.Morada)
        Assert.True(lido.Inactivo)
        Assert.Equal("maria", lido.UserId)
    End Sub

    <Fact>
    Public Sub ClienteUpdateEx_GravaEAvisaQuandoNaoExiste()
        ' The arguments are code, name, address, locality, postal code, phone, NIF and email. The
        ' password is not part of this call and stays as stored.
        Assert.Equal(EnumResultType.success, cli.ClienteUpdateEx("2", "Maria F.", "Rua 1", "Braga", "4700-001", "253000000", "123456789", "m@f.pt").Type)
        Dim lido As RtlCliente = cli.ClienteGet("2")
        Assert.Equal("Braga", lido.Localidade)
        Assert.Equal("m@f.pt", lido.Email)
        Assert.Equal("segredo", lido.PassWord)

        Dim r As RtlResult = cli.ClienteUpdateEx("77", "X", "", "", "", "", "1", "")
        Assert.Equal(EnumResultType.error, r.Type)
        Assert.Contains("não existe", r.Message)
    End Sub

    <Fact>
    Public Sub ClienteAutenticacaoUpdate_MudaOLogin()
        ' This replaces the user id and password of customer 1, after which authentication works
        ' with the new pair. An unknown code gives an error.
        Assert.Equal(EnumResultType.success, cli.ClienteAutenticacaoUpdate("1", "final", "nova").Type)
        Assert.Equal("Consumidor Final", cli.ClientePorAutenticacaoGet("final", "nova").Nome)
        Assert.Equal(EnumResultType.error, cli.ClienteAutenticacaoUpdate("77", "x", "y").Type)
    End Sub

End Class
