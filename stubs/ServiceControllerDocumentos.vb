' Stand-in for the ERP's integration Windows service (see ServiceController.vb): its document and
' receipt commands. Documents are numbered per type, series and year, their line and header
' totals computed from the lines at the 23% VAT rate, and printed as a small real PDF into the
' PercursoPDF folder. Receipts are numbered per type and series, and settle existing documents.
Namespace System.ServiceProcess

    Partial Public Class ServiceController

        Private Const TaxaIva As Double = 23

#Region "Documentos"

        Private Function DocumentoGravar(cn As SqlConnection, texto As String, novo As Boolean) As String
            Dim cab As Dictionary(Of String, String) = Campos(Bloco(texto, "<HEADER_BEG>", "<HEADER_END>"))
            Dim tipo As String = Valor(cab, "Tipo")
            Dim serie As String = If(Valor(cab, "Serie") <> "", Valor(cab, "Serie"), Valor(cab, "Sector"))
            If tipo = "" Or serie = "" Then Return Falha("Tipo e série do documento são obrigatórios.")
            If Not ClienteExiste(cn, Valor(cab, "Terceiro")) Then Return Falha("Cliente <" & Valor(cab, "Terceiro") & "> não existe.")
            Dim data As Date
            If Not Date.TryParse(Valor(cab, "DataCriacao"), data) OrElse data = Date.MinValue Then data = Date.Today
            Dim ivaIncluido As Boolean = Valor(cab, "IvaIncluido") = "1"

            Dim linhas As New List(Of Dictionary(Of String, Object))
            Dim mercadoria As Double = 0
            For Each texto_linha As String In Bloco(texto, "<LINHAS_BEG>", "<LINHAS_END>").Split(CChar(vbLf))
                Dim l As Dictionary(Of String, String) = Campos(texto_linha)
                If l.Count = 0 Then Continue For
                Dim descricao As Object = Cmd(cn, "SELECT [Description] FROM [Item] WHERE [ItemID]=@Id", "@Id", Valor(l, "ArtigoId").Trim()).ExecuteScalar()
                If descricao Is Nothing Then Return Falha("Artigo <" & Valor(l, "ArtigoId") & "> não existe.")
                Dim qtd As Double = NumeroDe(Valor(l, "Quantidade")), preco As Double = NumeroDe(Valor(l, "PrecoUnitario")), taxa As Double = NumeroDe(Valor(l, "TaxaDesconto"))
                Dim semDesconto As Double = Math.Round(qtd * preco, 2)
                Dim desconto As Double = Math.Round(semDesconto * taxa / 100, 2)
                Dim comDesconto As Double = Math.Round(semDesconto - desconto, 2)
                mercadoria = Math.Round(mercadoria + comDesconto, 2)
                linhas.Add(New Dictionary(Of String, Object) From {
                    {"Linha", linhas.Count + 1}, {"ArtigoId", Valor(l, "ArtigoId").Trim()},
                    {"ArtigoDescricao", If(Valor(l, "ArtigoDescricao") <> "", Valor(l, "ArtigoDescricao"), descricao)},
                    {"Armazem", Valor(l, "Armazem")}, {"ColorId", Valor(l, "ColorId")}, {"SizeId", Valor(l, "SizeId")},
                    {"Quantidade", qtd}, {"PrecoUnitario", preco}, {"TaxaDesconto", taxa},
                    {"PrecoUnitarioComDesconto", Math.Round(preco * (1 - taxa / 100), 4)}, {"TotalSemDesconto", semDesconto},
                    {"ValorDesconto", desconto}, {"TotalComDesconto", comDesconto}, {"ValorIva", Iva(comDesconto, ivaIncluido)}})
            Next
            If linhas.Count = 0 Then Return Falha("O documento não tem linhas.")

            Dim ano As Integer, numero As Integer
            If novo Then
                ano = data.Year
                numero = CInt(Cmd(cn, "SELECT COALESCE(MAX([Numero]), 0) + 1 FROM [Documento] WHERE [Tipo]=@Tipo AND [Serie]=@Serie AND [Ano]=@Ano", "@Tipo", tipo, "@Serie", serie, "@Ano", ano).ExecuteScalar())
            Else
                Dim chave As Object = DocumentoAno(cn, tipo, serie, Valor(cab, "Numero"))
                If IsDBNull(chave) Then Return Falha("Documento <" & tipo & " " & serie & "/" & Valor(cab, "Numero") & "> não existe.")
                ano = CInt(chave)
                numero = CInt(Valor(cab, "Numero"))
                For Each tabela As String In {"Documento", "DocumentoLinha"}
                    Cmd(cn, "DELETE FROM [" & tabela & "] WHERE [Tipo]=@Tipo AND [Serie]=@Serie AND [Ano]=@Ano AND [Numero]=@Numero", "@Tipo", tipo, "@Serie", serie, "@Ano", ano, "@Numero", numero).ExecuteNonQuery()
                Next
            End If

            Dim descontosCab As Double = Math.Round(NumeroDe(Valor(cab, "DescontoGlobalEmValor")) + mercadoria * NumeroDe(Valor(cab, "DescontoGlobalEmPerc1")) / 100, 2)
            Dim base As Double = Math.Round(mercadoria - descontosCab, 2)
            Dim portes As Double = NumeroDe(Valor(cab, "ValorPortes"))
            Dim chaveDoc As New Dictionary(Of String, Object) From {{"Tipo", tipo}, {"Serie", serie}, {"Ano", ano}, {"Numero", numero}}
            Dim cabecalho As New Dictionary(Of String, Object)(chaveDoc)
            For Each k As String In {"Terceiro", "Sector", "Vendedor", "Processo", "Observacoes", "DocOrigem", "DescargaMorada", "DescargaLocalidade", "DescargaCodPostal", "DescargaPais", "DescargaData", "DescargaHora"}
                cabecalho(k) = Valor(cab, k)
            Next
            cabecalho("DataCriacao") = data
            cabecalho("IvaIncluido") = ivaIncluido
            cabecalho("TotalPortes") = portes
            cabecalho("TotalMercadoria") = mercadoria
            cabecalho("TotalDescontosCab") = descontosCab
            cabecalho("TotalIVA") = Iva(base, ivaIncluido)
            cabecalho("TotalPagar") = Math.Round(base + If(ivaIncluido, 0, Iva(base, False)) + portes, 2)
            Inserir(cn, "Documento", cabecalho)
            For Each linha In linhas
                For Each k In chaveDoc
                    linha(k.Key) = k.Value
                Next
                Inserir(cn, "DocumentoLinha", linha)
            Next
            Return DocumentoResposta(cn, tipo, serie, numero.ToString())
        End Function

        ''' <summary>
        ''' The VAT in valor: of it when prices include VAT, on it when they don't.
        ''' </summary>
        Private Shared Function Iva(valor As Double, incluido As Boolean) As Double
            Return Math.Round(If(incluido, valor - valor / (1 + TaxaIva / 100), valor * TaxaIva / 100), 2)
        End Function

        ''' <summary>
        ''' The year of the newest document of that type, series and number, or DBNull.
        ''' </summary>
        Private Function DocumentoAno(cn As SqlConnection, tipo As String, serie As String, numero As String) As Object
            Return Cmd(cn, "SELECT MAX([Ano]) FROM [Documento] WHERE [Tipo]=@Tipo AND [Serie]=@Serie AND [Numero]=@Numero", "@Tipo", tipo, "@Serie", serie, "@Numero", numero).ExecuteScalar()
        End Function

        Private Function DocumentoResposta(cn As SqlConnection, tipo As String, serie As String, numero As String) As String
            Dim ano As Object = DocumentoAno(cn, tipo, serie, numero)
            If IsDBNull(ano) Then Return Falha("Documento <" & tipo & " " & serie & "/" & numero & "> não existe.")
            Dim sb As New Text.StringBuilder("Estado= 1|<HEADER_BEG>")
            Dim chave As Object() = {"@Tipo", tipo, "@Serie", serie, "@Ano", ano, "@Numero", numero}
            Using rd As SqliteDataReader = Cmd(cn, "SELECT * FROM [Documento] WHERE [Tipo]=@Tipo AND [Serie]=@Serie AND [Ano]=@Ano AND [Numero]=@Numero", chave).ExecuteReader()
                rd.Read()
                ' The readers take these keys with one space after "=", the others with two.
                Dim umEspaco As String() = {"Ano", "Numero", "TotalMercadoria", "TotalDescontosCab", "TotalIVA", "TotalPagar", "TotalPortes"}
                sb.Append("DataCriacao= " & rd.GetDateTime(rd.GetOrdinal("DataCriacao")).ToString() & "|")
                For i As Integer = 0 To rd.FieldCount - 1
                    If rd.GetName(i) <> "DataCriacao" Then sb.Append(rd.GetName(i) & If(umEspaco.Contains(rd.GetName(i)), "= ", "=  ") & rd(i).ToString() & "|")
                Next
            End Using
            sb.Append("<HEADER_END><LINHAS_BEG>")
            Using rd As SqliteDataReader = Cmd(cn, "SELECT [Linha], [ArtigoId], [ArtigoDescricao], [Armazem], [ColorId], [SizeId], [Quantidade], [PrecoUnitario], [TaxaDesconto], [PrecoUnitarioComDesconto], [TotalSemDesconto], [ValorDesconto], [TotalComDesconto], [ValorIva] FROM [DocumentoLinha] WHERE [Tipo]=@Tipo AND [Serie]=@Serie AND [Ano]=@Ano AND [Numero]=@Numero ORDER BY [Linha]", chave).ExecuteReader()
                While rd.Read()
                    For i As Integer = 0 To rd.FieldCount - 1
                        sb.Append(rd.GetName(i) & "= " & rd(i).ToString() & "|")
                    Next
                    sb.Append(vbCrLf)
                End While
            End Using
            Return sb.Append("<LINHAS_END>").ToString()
        End Function

        Private Function DocumentoAnular(cn As SqlConnection, d As Dictionary(Of String, String)) As String
            Dim n As Integer = Cmd(cn, "UPDATE [Documento] SET [Anulado]=1 WHERE [Tipo]=@Tipo AND [Serie]=@Serie AND [Numero]=@Numero AND [Ano]=(SELECT MAX([Ano]) FROM [Documento] WHERE [Tipo]=@Tipo AND [Serie]=@Serie AND [Numero]=@Numero)",
                                   "@Tipo", Valor(d, "TpDoc"), "@Serie", Valor(d, "Serie"), "@Numero", Valor(d, "Numero")).ExecuteNonQuery()
            Return If(n > 0, "Estado= 1|", Falha("Documento <" & Valor(d, "TpDoc") & " " & Valor(d, "Serie") & "/" & Valor(d, "Numero") & "> não existe."))
        End Function

        ''' <summary>
        ''' Writes the document as a one-page PDF, Tipo_Serie_Numero.pdf, into the PercursoPDF folder.
        ''' </summary>
        Private Function DocumentoImprimir(cn As SqlConnection, d As Dictionary(Of String, String)) As String
            Dim resposta As String = DocumentoResposta(cn, Valor(d, "TpDoc"), Valor(d, "Serie"), Valor(d, "Numero"))
            If Not resposta.StartsWith("Estado= 1") Then Return resposta
            Dim cab As Dictionary(Of String, String) = Campos(Bloco(resposta, "<HEADER_BEG>", "<HEADER_END>"))
            Dim nome As String = Valor(d, "TpDoc") & "_" & Valor(d, "Serie") & "_" & Valor(d, "Numero")
            Dim texto As New List(Of String) From {"Documento " & nome, "Data: " & Valor(cab, "DataCriacao"), "Cliente: " & Valor(cab, "Terceiro").Trim(), ""}
            For Each l As String In Bloco(resposta, "<LINHAS_BEG>", "<LINHAS_END>").Split(CChar(vbLf))
                Dim c As Dictionary(Of String, String) = Campos(l)
                If c.Count > 0 Then texto.Add(Valor(c, "ArtigoId") & " " & Valor(c, "ArtigoDescricao") & "  " & Valor(c, "Quantidade") & " x " & Valor(c, "PrecoUnitario") & " = " & Valor(c, "TotalComDesconto"))
            Next
            texto.Add("")
            texto.Add("IVA: " & Valor(cab, "TotalIVA") & "   Total: " & Valor(cab, "TotalPagar"))

            Dim conteudo As String = "BT /F1 11 Tf 50 800 Td 16 TL" & String.Concat(texto.Select(Function(t) " (" & t.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '")) & " ET"
            Dim objectos As String() = {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
                "<< /Length " & conteudo.Length & " >>" & vbLf & "stream" & vbLf & conteudo & vbLf & "endstream"}
            Dim pdf As New Text.StringBuilder("%PDF-1.4" & vbLf)
            Dim posicoes As New List(Of Integer)
            For i As Integer = 0 To objectos.Length - 1
                posicoes.Add(pdf.Length)
                pdf.Append((i + 1) & " 0 obj" & vbLf & objectos(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref As Integer = pdf.Length
            pdf.Append("xref" & vbLf & "0 " & (objectos.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each p As Integer In posicoes
                pdf.Append(p.ToString("D10") & " 00000 n " & vbLf)
            Next
            pdf.Append("trailer" & vbLf & "<< /Size " & (objectos.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)

            Dim pasta As String = ConfigurationManager.AppSettings("PercursoPDF")
            IO.Directory.CreateDirectory(pasta)
            ' Latin-1 keeps one byte a character, so the offsets above are byte offsets.
            IO.File.WriteAllBytes(IO.Path.Combine(pasta, nome & ".pdf"), Text.Encoding.Latin1.GetBytes(pdf.ToString()))
            Return "Estado= 1|Mensagem= " & nome & "_1|"
        End Function

#End Region

#Region "Recibos"

        Private Function ReciboGravar(cn As SqlConnection, texto As String) As String
            Dim cab As Dictionary(Of String, String) = Campos(Bloco(texto, "<HEADER_BEG>", "<HEADER_END>"))
            Dim tipo As String = Valor(cab, "Tipo"), serie As String = Valor(cab, "Serie")
            If tipo = "" Or serie = "" Then Return Falha("Tipo e série do recibo são obrigatórios.")
            If Not ClienteExiste(cn, Valor(cab, "Terceiro")) Then Return Falha("Cliente <" & Valor(cab, "Terceiro") & "> não existe.")
            Dim numero As Integer = CInt(Cmd(cn, "SELECT COALESCE(MAX([Numero]), 0) + 1 FROM [Recibo] WHERE [Tipo]=@Tipo AND [Serie]=@Serie", "@Tipo", tipo, "@Serie", serie).ExecuteScalar())
            Dim linhas As New List(Of Dictionary(Of String, Object))
            For Each texto_linha As String In Bloco(texto, "<LINHAS_BEG>", "<LINHAS_END>").Split(CChar(vbLf))
                Dim l As Dictionary(Of String, String) = Campos(texto_linha)
                If l.Count = 0 Then Continue For
                If IsDBNull(DocumentoAno(cn, Valor(l, "Tipo"), Valor(l, "Serie"), Valor(l, "Numero"))) Then Return Falha("Documento <" & Valor(l, "Tipo") & " " & Valor(l, "Serie") & "/" & Valor(l, "Numero") & "> não existe.")
                linhas.Add(New Dictionary(Of String, Object) From {{"Tipo", tipo}, {"Serie", serie}, {"Numero", numero},
                    {"DocTipo", Valor(l, "Tipo")}, {"DocSerie", Valor(l, "Serie")}, {"DocNumero", Valor(l, "Numero")}, {"Valor", NumeroDe(Valor(l, "Valor"))}})
            Next
            Inserir(cn, "Recibo", New Dictionary(Of String, Object) From {{"Tipo", tipo}, {"Serie", serie}, {"Numero", numero},
                {"Terceiro", Valor(cab, "Terceiro")}, {"Data", Valor(cab, "Data")}, {"MeioPagamento", NumeroDe(Valor(cab, "MeioPagamento"))}, {"Obs", Valor(cab, "Obs")}})
            For Each linha In linhas
                Inserir(cn, "ReciboLinha", linha)
            Next
            Return ReciboResposta(cn, tipo, serie, numero.ToString())
        End Function

        Private Function ReciboResposta(cn As SqlConnection, tipo As String, serie As String, numero As String) As String
            Dim chave As Object() = {"@Tipo", tipo, "@Serie", serie, "@Numero", numero}
            Dim sb As New Text.StringBuilder("Estado= 1|<HEADER_BEG>")
            Using rd As SqliteDataReader = Cmd(cn, "SELECT [Tipo], [Serie], [Numero], [Terceiro], [Data], [MeioPagamento], [Obs] FROM [Recibo] WHERE [Tipo]=@Tipo AND [Serie]=@Serie AND [Numero]=@Numero", chave).ExecuteReader()
                If Not rd.Read() Then Return Falha("Recibo <" & tipo & " " & serie & "/" & numero & "> não existe.")
                For i As Integer = 0 To rd.FieldCount - 1
                    sb.Append(rd.GetName(i) & "= " & rd(i).ToString() & "|")
                Next
            End Using
            sb.Append("<HEADER_END><LINHAS_BEG>")
            Using rd As SqliteDataReader = Cmd(cn, "SELECT [DocTipo], [DocSerie], [DocNumero], [Valor] FROM [ReciboLinha] WHERE [Tipo]=@Tipo AND [Serie]=@Serie AND [Numero]=@Numero", chave).ExecuteReader()
                While rd.Read()
                    sb.Append("Tipo= " & rd(0).ToString() & "|Serie= " & rd(1).ToString() & "|Numero= " & rd(2).ToString() & "|Valor= " & rd(3).ToString() & "|" & vbCrLf)
                End While
            End Using
            Return sb.Append("<LINHAS_END>").ToString()
        End Function

        Private Function ReciboApagar(cn As SqlConnection, d As Dictionary(Of String, String)) As String
            Dim n As Integer = 0
            For Each tabela As String In {"ReciboLinha", "Recibo"}
                n = Cmd(cn, "DELETE FROM [" & tabela & "] WHERE [Tipo]=@Tipo AND [Serie]=@Serie AND [Numero]=@Numero", "@Tipo", Valor(d, "TpDoc"), "@Serie", Valor(d, "Serie"), "@Numero", Valor(d, "Numero")).ExecuteNonQuery()
            Next
            Return If(n > 0, "Estado= 1|", Falha("Recibo <" & Valor(d, "TpDoc") & " " & Valor(d, "Serie") & "/" & Valor(d, "Numero") & "> não existe."))
        End Function

#End Region

        ''' <summary>
        ''' The text between the markers ini and fim, or "" when either is missing.
        ''' </summary>
        Private Shared Function Bloco(texto As String, ini As String, fim As String) As String
            Dim p As Integer = texto.IndexOf(ini)
            Dim q As Integer = If(p < 0, -1, texto.IndexOf(fim, p))
            Return If(q < 0, "", texto.Substring(p + ini.Length, q - p - ini.Length))
        End Function

        Private Shared Sub Inserir(cn As SqlConnection, tabela As String, valores As Dictionary(Of String, Object))
            Dim c As SqliteCommand = Cmd(cn, "INSERT INTO [" & tabela & "] ([" & String.Join("], [", valores.Keys) & "]) VALUES (@" & String.Join(", @", valores.Keys) & ")")
            For Each v In valores
                c.Parameters.AddWithValue("@" & v.Key, v.Value)
            Next
            c.ExecuteNonQuery()
        End Sub

    End Class

End Namespace
