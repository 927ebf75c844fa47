''' <summary>
''' The operations of IValsavanApi, through a new ValsavanApi as the service makes it.
''' </summary>
Public Class ValsavanApiTestes
    Inherits BaseDados

    ''' <summary>
    ''' The service class is called directly, with no host. Only Soap_ServeOContratoNumEnderecoLocal
    ''' starts one.
    ''' </summary>
    Private ReadOnly api As New ValsavanApi()

    Private Shared Function Codigos(lista As IEnumerable(Of RtlArtigo)) As String
        ' Joins the codes in the order they are returned, so assertions on the result also check
        ' the ordering.
        Return String.Join(",", lista.Select(Function(a) a.Codigo))
    End Function

    <Fact>
    Public Sub Clientes_PassamPeloServicoComAsSuasRegras()
        Assert.Equal("1", api.ClientePadraoGet())
        Assert.Equal("Maria Fernandes", api.ClienteGet("2").Nome)
        Assert.Equal("2", api.ClientePorNifGet("123456789").Codigo)
        Assert.Equal("2", api.ClientePorEmailGet("maria@exemplo.pt").Codigo)
        Assert.Equal(EnumResultType.success, api.ClienteUserIdExiste("maria").Type)

        Dim c As RtlCliente = api.ClienteCreate()
        c.Nome = "Rui Costa"
        Assert.Equal(EnumResultType.success, api.ClienteInsert(c).Type)
        Assert.Equal("3", c.Codigo)
        ' A Nothing customer returns an error result instead of throwing.
        Assert.Equal(EnumResultType.error, api.ClienteInsert(Nothing).Type)
        ' The service adds its own rules: ClienteInsertEx needs its sixth argument, the NIF. The
        ' next successful insert after customer 3 gets code 4.
        Assert.Contains("obrigatório", api.ClienteInsertEx("Sem NIF", "", "", "", "", "", "").Message)
        Assert.Equal("4", api.ClienteInsertEx("Eva", "", "", "", "", "501", "").Codigo)

        c.Telefone = "210000000"
        Assert.Equal(EnumResultType.success, api.ClienteUpdate(c).Type)
        Assert.Equal("210000000", api.ClienteGet("3").Telefone)
        Assert.Equal(EnumResultType.success, api.ClienteUpdateEx("4", "Eva Dias", "", "", "", "", "501", "").Type)
        Assert.Equal("Eva Dias", api.ClienteGet("4").Nome)
        ' An empty NIF is also refused on update, and an empty password is refused on
        ' ClienteAutenticacaoUpdate.
        Assert.Contains("Contribuinte", api.ClienteUpdateEx("4", "Eva", "", "", "", "", "", "").Message)

        Assert.Contains("Password", api.ClienteAutenticacaoUpdate("3", "rui", "").Message)
        ' Assert.IsType requires the result to be exactly RtlResult, not a derived type.
        Assert.Equal(EnumResultType.success, Assert.IsType(Of RtlResult)(api.ClienteAutenticacaoUpdate("3", "rui", "pw")).Type)
        Assert.Equal("Rui Costa", api.ClientePorAutenticacaoGet("rui", "pw").Nome)
    End Sub

    <Fact>
    Public Sub ArtigoGet_LeCadaArtigoEAvisaQuandoNaoExiste()
        Assert.Equal("Camisola de lã", api.ArtigoGet("CAM001").Descricao)
        Dim a As RtlArtigo = api.ArtigoGet("SAP001")
        Assert.Equal("CALC", a.Familia)
        Assert.Equal(New Date(2026, 11, 30), a.DataUltAlteracao)
        Assert.Equal(EnumResultType.error, api.ArtigoGet("XX").Type)
    End Sub

    <Fact>
    Public Sub Artigos_PaginasPorCodigoEAlteradosDesde()
        ' ArtigosGet pages after the given code, with that code excluded, and an empty code starts
        ' from the first article. With a page size of 2 it gives CAM001,CAM002, then SAP001 after
        ' CAM002.
        Assert.Equal("CAM001,CAM002", Codigos(api.ArtigosGet("", 2)))
        Assert.Equal("SAP001", Codigos(api.ArtigosGet("CAM002", 2)))
        Assert.Equal("CAM001,CAM002", Codigos(api.ArtigosContemNoCodigoGet("", 5, "AM")))
        ' The substring filter combines with the same paging: "00" from after CAM001 gives CAM002
        ' and SAP001.
        Assert.Equal("CAM002,SAP001", Codigos(api.ArtigosContemNoCodigoGet("CAM001", 5, "00")))
        ' Only articles changed since the date are listed, up to the count. Since mid-September
        ' that is CAM002 and SAP001; since January with a count of 1, just CAM001.
        Assert.Equal("CAM002,SAP001", Codigos(api.ArtigosAlteradosGet(5, New Date(2026, 9, 15))))
        Assert.Equal("CAM001", Codigos(api.ArtigosAlteradosGet(1, New Date(2026, 1, 1))))
    End Sub

    <Fact>
    Public Sub Precos_NaLinhaDePrecosDoCliente()
        Assert.Equal(29.9, api.ArtigoPvpParaClienteGet("CAM001", "1"))
        Assert.Equal(25, api.ArtigoPvpParaClienteGet("CAM001", "2"))
        Assert.Equal(0, api.ArtigoPvpParaClienteGet("XX", "2"))

        ' Dropping the price table affects only this test, since each test rebuilds erp.db. The
        ' failing query surfaces as a FaultException whose message starts with the operation name,
        ' unlike the not-found cases, which return values.
        Using cn As New SqliteConnection("Data Source=erp.db"), cmd As New SqliteCommand("DROP TABLE [Price]", cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
        Dim falha = Assert.Throws(Of ServiceModel.FaultException)(Sub() api.ArtigoPvpParaClienteGet("CAM001", "2"))
        Assert.Contains("ArtigoPvpParaClienteGet Erro::", falha.Message)
    End Sub

    <Fact>
    Public Sub Existencias_PorArmazem()
        Dim e As List(Of RtlArtigoExistencia) = api.ArtigoExistenciaArmazensGet("CAM001", 1, 1)
        ' Stock is listed per warehouse as warehouse:quantity. Other arguments can give an empty
        ' list, while an unknown article gives a list with one error item.
        Assert.Equal("1:10,2:4", String.Join(",", e.Select(Function(x) x.Armazem & ":" & x.Quantidade)))
        Assert.Empty(api.ArtigoExistenciaArmazensGet("CAM001", 3, 3))
        Assert.Equal(EnumResultType.error, api.ArtigoExistenciaArmazensGet("XX", 1, 1).Single().Type)
        Assert.Equal("1", api.ArmazemDefault())
    End Sub

    <Fact>
    Public Sub TamanhosECores_TodosOuDoArtigo()
        ' TamanhosGet lists every size in stored order. The per-article lists, like the other list
        ' operations here, report an unknown article as a single item with Type error.
        Assert.Equal("S,M,L,40", String.Join(",", api.TamanhosGet().Select(Function(t) t.Descricao)))
        Assert.Equal("S,M", String.Join(",", api.ArtigoTamanhosGet("CAM001").Select(Function(t) t.Descricao)))
        Assert.Equal(EnumResultType.error, api.ArtigoTamanhosGet("XX").Single().Type)
        Assert.Equal(3, api.CoresGet().Count)
        Assert.Equal("Azul", api.ArtigoCoresGet("CAM002").Single().Descricao)
        Assert.Equal(EnumResultType.error, api.ArtigoCoresGet("XX").Single().Type)
    End Sub

    <Fact>
    Public Sub Combinacoes_OrdenadasPorCorOuPorTamanho()
        ' By color, entries are ordered by CorId first (1/1, 2/1, then 1/2); by size, they are
        ' ordered by TamanhoId first (1/1, 1/2, 2/1).
        Assert.Equal("1/1,2/1,1/2", String.Join(",", api.ArtigoCombinacoesPorCorGet("CAM001").Select(Function(c) c.TamanhoId & "/" & c.CorId)))
        Assert.Equal("1/1,1/2,2/1", String.Join(",", api.ArtigoCombinacoesPorTamanhoGet("CAM001").Select(Function(c) c.TamanhoId & "/" & c.CorId)))
        Assert.Equal(EnumResultType.error, api.ArtigoCombinacoesPorCorGet("XX").Single().Type)
    End Sub

    <Fact>
    Public Sub CodigosDeBarras_DaCorEDoTamanho()
        Assert.Equal("5600000000012", api.ArtigoCodBarrasGet("CAM001", 2, 1).Single().CodBarras)
        Assert.Equal("5600000000401", api.ArtigoCodBarrasGet("SAP001", 1, 40).Single().CodBarras)
        Assert.Equal(EnumResultType.error, api.ArtigoCodBarrasGet("XX", 1, 1).Single().Type)
    End Sub

    <Fact>
    Public Sub Familias_LeituraPaginasEAlteradas()
        Dim f As RtlFamilia = api.FamiliaGet("CAMIS")
        Assert.Equal("ROUPA", f.Pai)
        Assert.Equal(2, f.Nivel)
        Assert.Equal(EnumResultType.error, api.FamiliaGet("XX").Type)
        ' FamiliasGet pages after the given code, so after CALC with a count of 1 comes CAMIS. The
        ' changed-since list is not in code order.
        Assert.Equal("CAMIS", api.FamiliasGet("CALC", 1).Single().Codigo)
        Assert.Equal("CAMIS,CALC", String.Join(",", api.FamiliasAlteradasGet(5, New Date(2026, 6, 1)).Select(Function(x) x.Codigo)))
    End Sub

    <Fact>
    Public Sub Paises_LeituraEPaginas()
        Assert.Equal("Espanha", api.PaisGet("ES").Nome)
        Assert.Equal(EnumResultType.error, api.PaisGet("XX").Type)
        ' Paging starts after ES, which is itself excluded.
        Assert.Equal("FR,PT", String.Join(",", api.PaisesGet("ES", 5).Select(Function(p) p.Pais)))
    End Sub

    <Fact>
    Public Sub Licenciamento_ContinuaARecusar()
        Dim r As RtlResult = api.DocumentoInsertEx("2", "01-12-2026", "")
        Assert.Equal(EnumResultType.error, r.Type)
        Assert.Contains("Licenciamento incorrecto", r.Message)
        ' Both operations still answer with the licensing message: DocumentoInsertEx as an error
        ' result, and DocumentosUltimaData inside its returned string.
        Assert.Contains("Licenciamento incorrecto", api.DocumentosUltimaData("ECL", "A"))
    End Sub

    <Fact>
    Public Sub RegistosDeSistema_GuardamOsCamposAoSerializar()
        ' GetCopy must return copies whose fields survive serialization.
        Dim log As SysLog = RtlHlpDb.GetCopy(New SysLog With {.Tipo = 1, .Message = "Erro", .Origem = "System"})
        Assert.Equal("Erro", log.Message)
        Assert.Equal("System", log.Origem)
        Dim op As SysOperation = RtlHlpDb.GetCopy(New SysOperation With {.ComandoId = 131, .ComandoStatus = 2, .CallerId = "g"})
        Assert.Equal(131, op.ComandoId)
        Assert.Equal("g", op.CallerId)
    End Sub

    <Fact>
    Public Async Function Soap_ServeOContratoNumEnderecoLocal() As Task
        ' The host listens on a fixed local port and the service uses the shared erp.db, both of
        ' which rely on test parallelization being disabled in BaseDados.
        Dim app = Program.Servico({"--urls", "http://127.0.0.1:5187"})
        Await app.StartAsync()
        Dim resposta, wsdl As String
        Using http As New Net.Http.HttpClient()
            Dim pedido As New Net.Http.StringContent("<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body><ArtigoGet xmlns=""http://tempuri.org/""><Codigo>CAM002</Codigo></ArtigoGet></s:Body></s:Envelope>", Encoding.UTF8, "text/xml")
            ' The SOAPAction header names the IValsavanApi operation that the envelope calls, and
            ' the reply is read as raw XML.
            pedido.Headers.Add("SOAPAction", """http://tempuri.org/IValsavanApi/ArtigoGet""")
            resposta = Await (Await http.PostAsync("http://127.0.0.1:5187/ValsavanApi.svc", pedido)).Content.ReadAsStringAsync()
            wsdl = Await http.GetStringAsync("http://127.0.0.1:5187/ValsavanApi.svc?wsdl")
        End Using
        Await app.StopAsync()
        Assert.Contains("Camisola de algodão", resposta)
        Assert.Contains(">success<", resposta)
        ' The WSDL must describe RtlCliente and must not hold an escaped ampersand right before a
        ' quote.
        Assert.Contains("RtlCliente""", wsdl)
        Assert.DoesNotContain("&amp;""", wsdl)
    End Function

End Class
