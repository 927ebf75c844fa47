''' <summary>
''' Articles, their sizes, colours, barcodes, stock and prices, and the families, read from the ERP's
''' database. A code that does not exist comes back with Type error and a message; in a list, as
''' its one element.
''' </summary>
Public Class RtlArtigos

    ''' <summary>
    ''' Read once in the constructor; ArmazemDefault reads the warehouse from this same object
    ''' later.
    ''' </summary>
    Private gl_Settings As WsSettings = Nothing
    Private gl_Versao As String = ""

    ''' <summary>
    ''' Copies the database settings into RtlHlpDb's shared fields, so they apply to every caller of
    ''' RtlHlpDb, and the instance built last sets them; RtlClientes writes the same fields.
    ''' </summary>
    Public Sub New(versao As String)
        gl_Settings = New WsSettings
        RtlHlpDb.mDbVersao = gl_Settings.DBModo
        RtlHlpDb.mDbDataBase = gl_Settings.DBBaseDados
        RtlHlpDb.mDbPassword = gl_Settings.DBPassword
        RtlHlpDb.mDbServer = gl_Settings.DBServer
        RtlHlpDb.mDbUserId = gl_Settings.DBUser
        gl_Versao = versao
    End Sub

    Public Function ArtigoGet(Codigo As String) As RtlArtigo
        Return RtlHlpDb.Um(Of RtlArtigo)(RtlHlpDb.ArtigoGet(Codigo), "ArtigoGet Erro:: Artigo com o Codigo <" & Codigo & "> não existe.")
    End Function

    Public Function ArtigosGet(DesdeExclusive As String, MaxElementos As Integer) As List(Of RtlArtigo)
        ' Contem is passed as an empty string here; ArtigosContemNoCodigoGet goes through the same
        ' helper with a filter text.
        Return RtlHlpDb.ParaLista(Of RtlArtigo)(RtlHlpDb.ArtigosGet(DesdeExclusive, MaxElementos, ""))
    End Function

    Public Function ArtigosAlteradosGet(MaxElementos As Integer, Desde As Date) As List(Of RtlArtigo)
        Return RtlHlpDb.ParaLista(Of RtlArtigo)(RtlHlpDb.ArtigosAlteradosGet(MaxElementos, Desde))
    End Function

    Public Function ArtigosContemNoCodigoGet(DesdeExclusive As String, MaxElementos As Integer, Contem As String) As List(Of RtlArtigo)
        Return RtlHlpDb.ParaLista(Of RtlArtigo)(RtlHlpDb.ArtigosGet(DesdeExclusive, MaxElementos, Contem))
    End Function

    ''' <summary>
    ''' 0 when the article or the customer does not exist, or has no price on that line.
    ''' </summary>
    Public Function ArtigoPvpParaClienteGet(Artigo As String, Cliente As String) As Double
        Dim dt As DataTable = RtlHlpDb.ArtigoPvpParaClienteGet(Artigo, Cliente)
        ' Only the first row is read. An empty table and a null UnitPrice both give 0, so 0 does
        ' not tell these cases apart.
        Return If(dt.Rows.Count > 0, RtlHlpDb.NotNull(dt.Rows(0)("UnitPrice"), 0), 0)
    End Function

    Public Function ArtigoExistenciaArmazensGet(Codigo As String, Tamanho As Integer, Cor As Integer) As List(Of RtlArtigoExistencia)
        ' The stock query runs before DoArtigo checks the article, because its result is evaluated
        ' as an argument.
        Return DoArtigo(Of RtlArtigoExistencia)(Codigo, RtlHlpDb.ArtigoExistenciaArmazensGet(Codigo, Tamanho, Cor), "ArtigoExistenciaArmazensGet")
    End Function

    Public Function TamanhosGet() As List(Of RtlTamanho)
        ' Passes Nothing instead of a code and makes no article check, unlike ArtigoTamanhosGet.
        Return RtlHlpDb.ParaLista(Of RtlTamanho)(RtlHlpDb.TamanhosGet(Nothing))
    End Function

    Public Function ArtigoTamanhosGet(Codigo As String) As List(Of RtlTamanho)
        Return DoArtigo(Of RtlTamanho)(Codigo, RtlHlpDb.TamanhosGet(Codigo), "ArtigoTamanhosGet")
    End Function

    Public Function CoresGet() As List(Of RtlCor)
        Return RtlHlpDb.ParaLista(Of RtlCor)(RtlHlpDb.CoresGet(Nothing))
    End Function

    Public Function ArtigoCoresGet(Codigo As String) As List(Of RtlCor)
        Return DoArtigo(Of RtlCor)(Codigo, RtlHlpDb.CoresGet(Codigo), "ArtigoCoresGet")
    End Function

    Public Function ArtigoCombinacoesPorCorGet(Codigo As String) As List(Of RtlArtigoCombinacao)
        ' The second argument is the column order for the rows: colour then size here, and size
        ' then colour in ArtigoCombinacoesPorTamanhoGet.
        Return DoArtigo(Of RtlArtigoCombinacao)(Codigo, RtlHlpDb.ArtigoCombinacoesGet(Codigo, "[ColorID], [SizeID]"), "ArtigoCombinacoesPorCorGet")
    End Function

    Public Function ArtigoCombinacoesPorTamanhoGet(Codigo As String) As List(Of RtlArtigoCombinacao)
        Return DoArtigo(Of RtlArtigoCombinacao)(Codigo, RtlHlpDb.ArtigoCombinacoesGet(Codigo, "[SizeID], [ColorID]"), "ArtigoCombinacoesPorTamanhoGet")
    End Function

    Public Function ArmazemDefault() As String
        Return gl_Settings.DefaultDocVndArmazem
    End Function

    Public Function ArtigoCodBarrasGet(artigo As String, corid As Integer, tamanhoid As Integer) As List(Of RtlArtigoCodBarras)
        ' Colour comes before size here, the reverse of the order ArtigoExistenciaArmazensGet
        ' takes.
        Return DoArtigo(Of RtlArtigoCodBarras)(artigo, RtlHlpDb.ArtigoCodBarrasGet(artigo, corid, tamanhoid), "ArtigoCodBarrasGet")
    End Function

    Public Function FamiliaGet(Codigo As String) As RtlFamilia
        Return RtlHlpDb.Um(Of RtlFamilia)(RtlHlpDb.FamiliaGet(Codigo), "FamiliaGet Erro:: Familia com o Codigo <" & Codigo & "> não existe.")
    End Function

    Public Function FamiliasGet(DesdeExclusive As String, MaxElementos As Integer) As List(Of RtlFamilia)
        Return RtlHlpDb.ParaLista(Of RtlFamilia)(RtlHlpDb.FamiliasGet(DesdeExclusive, MaxElementos))
    End Function

    Public Function FamiliasAlteradasGet(MaxElementos As Integer, Desde As Date) As List(Of RtlFamilia)
        Return RtlHlpDb.ParaLista(Of RtlFamilia)(RtlHlpDb.FamiliasAlteradasGet(MaxElementos, Desde))
    End Function

    ''' <summary>
    ''' The rows of dt, the data of article Codigo; one error element when that article does not exist.
    ''' </summary>
    Private Function DoArtigo(Of T As {RtlResult, New})(Codigo As String, dt As DataTable, Metodo As String) As List(Of T)
        ' Runs a second query only to test whether the article exists. An article that exists but
        ' has no rows in dt gives an empty list, not an error.
        If RtlHlpDb.ArtigoGet(Codigo).Rows.Count > 0 Then Return RtlHlpDb.ParaLista(Of T)(dt)
        ' The New constraint on T is what lets this error element be built for any of the result
        ' types.
        Return New List(Of T) From {New T With {.Type = EnumResultType.Erro, .Message = Metodo & " Erro:: Artigo com o Codigo <" & Codigo & "> não existe."}}
    End Function

End Class
