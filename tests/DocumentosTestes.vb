''' <summary>
''' Documents and receipts: through ValsavanApi where the contract offers them, else through the
''' connectors of fentaTia.
''' </summary>
Public Class DocumentosTestes
    Inherits BaseDados

    ''' <summary>
    ''' Passed to RtlDocumentos, this makes DocumentoInserirExIxvolor write type EIX, series B and
    ''' prices with VAT included.
    ''' </summary>
    Private Const cVersaoOrgani As String = "{B43E2B7C-E4F9-478B-8DCB-AC9A19C3AEDE}"

    ''' <summary>
    ''' ValsavanApi handles the in-memory editing, insert and read of documents. RtlDocumentos
    ''' covers the text-line insert, PDFs and the default warehouses.
    ''' </summary>
    Private ReadOnly api As New ValsavanApi()
    Private ReadOnly docs As New RtlDocumentos()

    Private Shared Function RetailApi() As RtlRetailApi
        ' A new RtlRetailApi is made on each call, given only the connection string from
        ' WsSettings. Update, delete, receipt delete and batch printing go through it.
        Return New RtlRetailApi With {.mConnectionString = New WsSettings().ConnectionStringEx}
    End Function

    Private Function Linha(artigo As String, qtd As Double, preco As Double, Optional desconto As Double = 0) As RtlDocumentoComercialLin
        Dim l As RtlDocumentoComercialLin = api.DocumentoCreateLine()
        l.ArtigoId = artigo
        l.Quantidade = qtd
        l.PrecoUnitario = preco
        l.TaxaDesconto = desconto
        ' This warehouse is not kept: after DocumentoInsert each line of the order carries
        ' warehouse 1, the value DocumentoArmazemDefault returns.
        l.Armazem = "7"
        Return l
    End Function

    ''' <summary>
    ''' Customer 2's document of 2 x CAM001 at 29.9 less 10% and 1 x SAP001 at 59.9, through the service.
    ''' </summary>
    Private Function Encomenda() As RtlDocumentoComercial
        Dim doc As RtlDocumentoComercial = api.DocumentoCreate()
        doc.DocHeader.Terceiro = "2"
        doc.DocHeader.Data = New Date(2026, 12, 1)
        ' DocumentoInsertLine returns the document, so the result is assigned back before the next
        ' line is added.
        doc = api.DocumentoInsertLine(doc, Linha("CAM001", 2, 29.9, 10))
        doc = api.DocumentoInsertLine(doc, Linha("SAP001", 1, 59.9))
        Return api.DocumentoInsert(doc)
    End Function

    <Fact>
    Public Sub EdicaoEmMemoria_NumeraProcuraEMarcaLinhas()
        Dim doc As RtlDocumentoComercial = api.DocumentoCreate()
        doc = api.DocumentoInsertLine(doc, Linha("CAM001", 1, 10))
        doc = api.DocumentoInsertLine(doc, Linha("CAM002", 1, 10))
        ' Lines are numbered from 1 in the order they are added. A number past the end gives
        ' Nothing, while a Nothing document gives a result with Type error.
        Assert.Equal("CAM002", api.DocumentoFindLine(doc, 2).ArtigoId)
        Assert.Null(api.DocumentoFindLine(doc, 9))
        Assert.Equal(EnumResultType.error, api.DocumentoFindLine(Nothing, 1).Type)

        doc = api.DocumentoDeleteLine(doc, 1)
        Assert.Equal(EnumResultType.success, doc.Type)
        Assert.Equal(RtlDocumentoComercialLin.enumLineStatus.Removida, api.DocumentoFindLine(doc, 1).Status)
        Assert.Equal(EnumResultType.error, api.DocumentoDeleteLine(doc, 9).Type)

        doc.DocHeader.Terceiro = "2"
        Dim gravado As RtlDocumentoComercial = api.DocumentoInsert(doc)
        Assert.Equal("CAM002", gravado.DocLines.Single().ArtigoId)
    End Sub

    <Fact>
    Public Sub DocumentoInsert_NumeraECalculaOsTotais()
        Dim d As RtlDocumentoComercial = Encomenda()
        Assert.Equal(EnumResultType.success, d.Type)
        ' Encomenda never sets the type, number or seller. The insert fills in type ECL and
        ' numbers each order in sequence, so the second order gets 2.
        Assert.Equal(1, d.DocHeader.Numero)
        Assert.Equal("ECL", d.DocHeader.TipoDocumento)
        ' Worked totals: 2 x 29.9 = 59.8, and less 10% gives 53.82. Adding 59.9 gives 113.72. The
        ' VAT of 26.16 is 23% of 113.72 rounded, and 113.72 + 26.16 = 139.88.
        Assert.Equal(113.72, d.DocHeader.TotalMercadoria, 2)
        Assert.Equal(26.16, d.DocHeader.TotalIVA, 2)
        Assert.Equal(139.88, d.DocHeader.TotalDocumento, 2)
        Assert.Equal(53.82, d.DocLines(0).TotalComDesconto)
        Assert.All(d.DocLines, Sub(l) Assert.Equal("1", l.Armazem))
        Assert.Equal(2, Encomenda().DocHeader.Numero)

        Dim mau As RtlDocumentoComercial = api.DocumentoCreate()
        mau.DocHeader.Terceiro = "2"
        ' The line goes straight into DocLines. Its unknown article XX makes the insert fail with
        ' a message instead of throwing.
        mau.DocLines.Add(Linha("XX", 1, 1))
        Assert.Contains("não existe", api.DocumentoInsert(mau).Message)
    End Sub

    <Fact>
    Public Sub DocumentoGet_LeCabecalhoELinhasComoGravados()
        Encomenda()
        ' The arguments are type, series, number and year. The read returns seller 01 and the
        ' article description, neither of which Encomenda set.
        Dim d As RtlDocumentoComercial = api.DocumentoGet("ECL", "A", 1, 2026)
        Assert.Equal(EnumResultType.success, d.Type)
        Assert.Equal("2", d.DocHeader.Terceiro)
        Assert.Equal(New Date(2026, 12, 1), d.DocHeader.Data)
        Assert.Equal("01", d.DocHeader.Vendedor)
        Assert.Equal({"CAM001", "SAP001"}, d.DocLines.Select(Function(l) l.ArtigoId))
        Assert.Equal("Camisola de lã", d.DocLines(0).ArtigoDescricao)
        Assert.Equal(2, d.DocLines(0).Quantidade)
        Assert.Equal(29.9, d.DocLines(0).PrecoUnitario)
        Assert.Equal(10, d.DocLines(0).TaxaDesconto)

        Dim n As RtlDocumentoComercial = api.DocumentoGet("ECL", "A", 99, 2026)
        Assert.Equal(EnumResultType.error, n.Type)
        Assert.Contains("não existe", n.Message)
    End Sub

    <Fact>
    Public Sub DocumentoInserirEx_LeAsLinhasDeTexto()
        ' Fields are split by Chr(254) and lines by Chr(255), in the order article, warehouse,
        ' quantity and price. Both "2.5" and "59,9" parse, and warehouse 9 ends up as 1 while 2 is
        ' kept.
        Dim linhas As String = "CAM001" & Chr(254) & "9" & Chr(254) & "2.5" & Chr(254) & "10" & Chr(255) & "SAP001" & Chr(254) & "2" & Chr(254) & "1" & Chr(254) & "59,9"
        Dim d As RtlDocumentoComercial = docs.DocumentoInserirEx("2", "01-12-2026", linhas)
        Assert.Equal(EnumResultType.success, d.Type)
        Assert.Equal("1,2", String.Join(",", d.DocLines.Select(Function(l) l.Armazem)))
        Assert.Equal(2.5, d.DocLines(0).Quantidade)
        ' The merchandise total is 2.5 x 10 + 1 x 59.9 = 84.9.
        Assert.Equal(84.9, d.DocHeader.TotalMercadoria, 2)

        Dim ixvolor As RtlDocumentoComercial = New RtlDocumentos(cVersaoOrgani).DocumentoInserirExIxvolor("2", "01-12-2026", "CAM002" & Chr(254) & "1" & Chr(254) & "1" & Chr(254) & "12,3")
        Assert.Equal("EIX", ixvolor.DocHeader.TipoDocumento)
        Assert.Equal("B", ixvolor.DocHeader.Serie)
        Assert.True(ixvolor.DocHeader.IvaIncluido)
        Assert.Equal("ENC-WEB-IXVOLOR", ixvolor.DocHeader.Processo)
        ' With VAT included, 12.3 splits into 10 net and 2.3 of VAT at 23%.
        Assert.Equal(2.3, ixvolor.DocHeader.TotalIVA, 2)

        ' A line with three fields instead of four fails with a message about the parameters.
        Dim mau As RtlDocumentoComercial = docs.DocumentoInserirEx("2", "01-12-2026", "CAM001" & Chr(254) & "1" & Chr(254) & "1")
        Assert.Equal(EnumResultType.error, mau.Type)
        Assert.Contains("parametros", mau.Message)

        ' Under en-US the date must be given month first, while the quantity still reads as 2.5.
        ' The culture change ends with this test, since the next BaseDados constructor sets pt-PT
        ' again.
        CultureInfo.CurrentCulture = New CultureInfo("en-US")
        Assert.Equal(2.5, docs.DocumentoInserirEx("2", "12-01-2026", linhas).DocLines(0).Quantidade)
    End Sub

    <Fact>
    Public Sub DocumentoPdfGet_DevolveOPdfImpresso()
        Encomenda()
        ' The PDF arrives encoded in Imagem and is named type_series_number. DecodeFile writes it
        ' out, and its bytes must equal the file printed under the pdf folder.
        Dim pdf As RtlDocumentoComercialPdf = docs.DocumentoPdfGet("ECL", "A", 1)
        Assert.Equal(EnumResultType.success, pdf.Type)
        Assert.Equal("ECL_A_1", pdf.Name)
        docs.DecodeFile(pdf.Imagem, "copia.pdf")
        Dim impresso As Byte() = IO.File.ReadAllBytes(IO.Path.Combine("pdf", "ECL_A_1.pdf"))
        Assert.Equal(impresso, IO.File.ReadAllBytes("copia.pdf"))
        Assert.StartsWith("%PDF", Encoding.Latin1.GetString(impresso))

        Assert.Equal(EnumResultType.error, docs.DocumentoPdfGet("ECL", "A", 99).Type)
        Dim batch As RtlRetailApi = RetailApi()
        batch.ServiceControlerServer = "BATCH"
        Assert.Equal(EnumResultType.success, batch.DocumentoPrintPdf("ECL", "A", 1).Type)
        Assert.Equal("1", docs.DocumentoArmazemDefault())
        Assert.Equal("2", docs.DocumentoArmazemOutlet())
    End Sub

    <Fact>
    Public Sub DocumentoUpdateEDelete_AlteramEAnulam()
        Encomenda()
        Dim rtl As RtlRetailApi = RetailApi()
        Dim d As RtlDocumentoComercial = rtl.DocumentoGet("ECL", "A", 1)
        ' Worked total after the change: 53.82 + 3 x 59.9 = 233.52.
        d.DocLines(1).Quantidade = 3
        Assert.Equal(EnumResultType.success, rtl.DocumentoUpdate(d).Type)
        Dim lido As RtlDocumentoComercial = rtl.DocumentoGet("ECL", "A", 1)
        Assert.Equal(3, lido.DocLines(1).Quantidade)
        Assert.Equal(233.52, lido.DocHeader.TotalMercadoria, 2)
        Assert.False(lido.DocHeader.Anulado)

        ' Delete annuls the document rather than removing it, so DocumentoGet still finds it with
        ' Anulado set. An unknown number gives an error.
        Assert.Equal(EnumResultType.success, rtl.DocumentoDelete("ECL", "A", 1).Type)
        Assert.True(rtl.DocumentoGet("ECL", "A", 1).DocHeader.Anulado)
        Assert.Equal(EnumResultType.error, rtl.DocumentoDelete("ECL", "A", 99).Type)
        d.DocHeader.Numero = 99
        ' Updating a document whose number does not exist reports it by type, series and number.
        Assert.Contains("Documento <ECL A/99> não existe.", rtl.DocumentoUpdate(d).Message)
    End Sub

    <Fact>
    Public Sub Recibos_InserirLerEApagar()
        Encomenda()
        Dim recibos As New RtlRecibos()
        Dim r As RtlDocumentoRecibo = recibos.ReciboCreate()
        r.DocHeader.TipoDocumento = "RE"
        r.DocHeader.Serie = "A"
        r.DocHeader.Terceiro = "2"
        r.DocHeader.Data = "15-12-2026"
        Dim l As RtlDocumentoReciboLin = recibos.DocumentoCreateLine()
        l.DocLiqTipo = "ECL"
        l.DocLiqSerie = "A"
        l.DocLiqNumero = 1
        ' The receipt settles order ECL A/1 for its full total of 139.88.
        l.Valor = 139.88
        r = recibos.DocumentoInsertLine(r, l)
        Dim gravado As RtlDocumentoRecibo = recibos.ReciboInserir(r)
        Assert.Equal(EnumResultType.success, gravado.Type)
        Assert.Equal(1, gravado.DocHeader.Numero)

        Dim lido As RtlDocumentoRecibo = recibos.ReciboGet("RE", "A", 1)
        Assert.Equal("2", lido.DocHeader.Terceiro)
        Assert.Equal("15-12-2026", lido.DocHeader.Data)
        Assert.Equal(139.88, lido.DocLines.Single().Valor)
        Assert.Equal(1, lido.DocLines.Single().DocLiqNumero)
        Assert.Equal(EnumResultType.error, recibos.ReciboGet("RE", "A", 2).Type)

        ' Deleting removes the receipt, so reading it and deleting it again both fail.
        Assert.Equal(EnumResultType.success, RetailApi().ReciboDelete("RE", "A", 1).Type)
        Assert.Equal(EnumResultType.error, recibos.ReciboGet("RE", "A", 1).Type)
        Assert.Equal(EnumResultType.error, RetailApi().ReciboDelete("RE", "A", 1).Type)

        ' After the line's settled number is set to 99, inserting the receipt again is expected to
        ' report a missing document.
        l.DocLiqNumero = 99
        Assert.Contains("não existe", recibos.ReciboInserir(r).Message)
    End Sub

End Class
