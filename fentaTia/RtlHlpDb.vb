''' <summary>
''' The queries the connectors run directly on the ERP database, and small helpers. The mDb* fields
''' name the database; each connector sets them when it is made. The mAltDb* fields name the
''' alternative database.
''' </summary>
Public Module RtlHlpDb

    Public mDbServer As String = ""
    Public mDbDataBase As String = ""
    Public mDbUserId As String = ""
    Public mDbPassword As String = ""
    Public mDbVersao As String = ""

    Public mAltDbServer As String = ""
    Public mAltDbDataBase As String = ""
    Public mAltDbUserId As String = ""
    Public mAltDbPassword As String = ""

    Private Const mConnstrSql As String = "data source={0};initial catalog={1};persist security info=True;user id={2};password={3};"

    ''' <summary>
    ''' The attribute set a customer query returns. WebAtributos, the only one, is every column the
    ''' web customer needs, its login included.
    ''' </summary>
    Public Enum Atributos
        WebAtributos
    End Enum

    Public Function DbSysBuildConnectionString() As String
        Return String.Format(mConnstrSql, mDbServer, mDbDataBase, mDbUserId, mDbPassword)
    End Function

    Public Function DbSysBuildAltConnectionString() As String
        Return String.Format(mConnstrSql, mAltDbServer, mAltDbDataBase, mAltDbUserId, mAltDbPassword)
    End Function

    ''' <summary>
    ''' Runs sql on the database of connectionString; parametros holds pairs of name and value.
    ''' </summary>
    Private Function Consulta(connectionString As String, sql As String, ParamArray parametros() As Object) As DataTable
        Dim dt As New DataTable
        Using cn As New SqlClient.SqlConnection(connectionString)
            cn.Open()
            Using da As New SqlClient.SqlDataAdapter(sql, cn)
                For i As Integer = 0 To parametros.Length - 2 Step 2
                    da.SelectCommand.Parameters.AddWithValue(parametros(i), parametros(i + 1))
                Next
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

#Region "Clientes"

    ''' <summary>
    ''' Customers with the names of their country, salesman and zone. Filtro and Ordem are SQL the
    ''' callers build on the alias C.; Top limits the rows when above 0.
    ''' </summary>
    Public Function ClientesGenericQuery(Filtro As String, Ordem As String, Top As Integer, Atrib As Atributos) As DataTable
        Dim sql As String = "SELECT " & If(Top > 0, "TOP " & Top & " ", "") &
            "C.*, C.[PostalCode] AS CodigoPostal, C.[City] AS Localidade, C.[AddressLine1] AS Morada, C.[CountryID] AS Pais, " &
            "P.[Description] AS PaisDescr, S.[Name] AS VendedorDescr, Z.[Description] AS ZonaGeograficaDescr " &
            "FROM [Customer] C LEFT JOIN [Country] P ON P.[CountryID]=C.[CountryID] " &
            "LEFT JOIN [Salesman] S ON S.[SalesmanID]=C.[SalesmanID] LEFT JOIN [Zone] Z ON Z.[ZoneID]=C.[ZoneID]"
        If Filtro <> "" Then sql &= " WHERE " & Filtro
        If Ordem <> "" Then sql &= " ORDER BY " & Ordem
        Return Consulta(DbSysBuildConnectionString, sql)
    End Function

    ''' <summary>
    ''' Code and login of the customers that Filtro, SQL on the Customer columns, selects.
    ''' </summary>
    Public Function ClienteAutenticationGenericQuery(Filtro As String, Ordem As String) As DataTable
        Dim sql As String = "SELECT [CustomerID], [IntranetUsername] FROM [Customer]"
        If Filtro <> "" Then sql &= " WHERE " & Filtro
        If Ordem <> "" Then sql &= " ORDER BY " & Ordem
        Return Consulta(DbSysBuildConnectionString, sql)
    End Function

    ''' <summary>
    ''' The highest customer code in [Ini, Fim], or 0 when there is none.
    ''' </summary>
    Private Function ClientesUltimoCodigo(Ini As Int64, Fim As Int64) As Int64
        Dim dt As DataTable = Consulta(DbSysBuildConnectionString, "SELECT MAX([CustomerID]) AS LastId FROM [Customer] WHERE [CustomerID] BETWEEN @Ini AND @Fim", "@Ini", Ini, "@Fim", Fim)
        Return NotNull(dt.Rows(0)("LastId"), 0)
    End Function

    ''' <summary>
    ''' Range given by the settings ClienteNovoIni/ClienteNovoFim (or ClienteUniiIni/ClienteUniiFim).
    ''' </summary>
    Public Function ClientesZennoroLastIdExternal(RangeInit As String, RangeEnd As String) As Int64
        Return ClientesUltimoCodigo(CLng(RangeInit), CLng(RangeEnd))
    End Function

    ''' <summary>
    ''' Codes from 10000 up to 699999: the caller starts at 10000 when there is none.
    ''' </summary>
    Public Function ClientesValsavanLastIdExternal() As Int64
        Return ClientesUltimoCodigo(10000, 699999)
    End Function

    ''' <summary>
    ''' Codes from 700000 up: the caller starts at 700000 when there is none.
    ''' </summary>
    Public Function ClientesLastIdExternal() As Int64
        Return ClientesUltimoCodigo(700000, Int64.MaxValue)
    End Function

    Public Function ClientesLastId() As Int64
        Return ClientesUltimoCodigo(0, Int64.MaxValue)
    End Function

#End Region

#Region "Artigos"

    Private Const cArtigos As String = "[ItemID] AS Codigo, [Description] AS Descricao, [FamilyID] AS Familia, [LastChanged] AS DataUltAlteracao FROM [Item]"

    Public Function ArtigoGet(Codigo As String) As DataTable
        Return Consulta(DbSysBuildConnectionString, "SELECT " & cArtigos & " WHERE [ItemID]=@Codigo", "@Codigo", Codigo)
    End Function

    ''' <summary>
    ''' At most MaxElementos articles whose code is after DesdeExclusive and contains Contem, in
    ''' code order.
    ''' </summary>
    Public Function ArtigosGet(DesdeExclusive As String, MaxElementos As Integer, Contem As String) As DataTable
        Return Consulta(DbSysBuildConnectionString, "SELECT TOP (@Max) " & cArtigos & " WHERE [ItemID]>@Desde AND [ItemID] LIKE @Contem ORDER BY [ItemID]",
                        "@Max", MaxElementos, "@Desde", If(DesdeExclusive, ""), "@Contem", "%" & Contem & "%")
    End Function

    ''' <summary>
    ''' At most MaxElementos articles changed on or after Desde, oldest change first.
    ''' </summary>
    Public Function ArtigosAlteradosGet(MaxElementos As Integer, Desde As Date) As DataTable
        Return Consulta(DbSysBuildConnectionString, "SELECT TOP (@Max) " & cArtigos & " WHERE [LastChanged]>=@Desde ORDER BY [LastChanged], [ItemID]", "@Max", MaxElementos, "@Desde", Desde)
    End Function

    ''' <summary>
    ''' The article's price on the price line of the customer.
    ''' </summary>
    Public Function ArtigoPvpParaClienteGet(Artigo As String, Cliente As String) As DataTable
        Return Consulta(DbSysBuildConnectionString, "SELECT P.[UnitPrice] FROM [Price] P INNER JOIN [Customer] C ON C.[PriceLineID]=P.[PriceLineID] WHERE P.[ItemID]=@Artigo AND C.[CustomerID]=@Cliente",
                        "@Artigo", Artigo, "@Cliente", Cliente)
    End Function

    Public Function ArtigoExistenciaArmazensGet(Codigo As String, Tamanho As Integer, Cor As Integer) As DataTable
        Return Consulta(DbSysBuildConnectionString, "SELECT [ItemID] AS Artigo, [SizeID] AS TamanhoId, [ColorID] AS CorId, [WarehouseID] AS Armazem, [Quantity] AS Quantidade FROM [Stock] WHERE [ItemID]=@Codigo AND [SizeID]=@Tamanho AND [ColorID]=@Cor ORDER BY [WarehouseID]",
                        "@Codigo", Codigo, "@Tamanho", Tamanho, "@Cor", Cor)
    End Function

    ''' <summary>
    ''' Every size, or with Codigo those the article is made in.
    ''' </summary>
    Public Function TamanhosGet(Codigo As String) As DataTable
        Return Consulta(DbSysBuildConnectionString, "SELECT [SizeID] AS TamanhoId, [Description] AS Descricao FROM [Size] WHERE @Codigo IS NULL OR [SizeID] IN (SELECT [SizeID] FROM [ItemCombination] WHERE [ItemID]=@Codigo) ORDER BY [SizeID]",
                        "@Codigo", If(Codigo, DBNull.Value))
    End Function

    ''' <summary>
    ''' Every colour, or with Codigo those the article is made in.
    ''' </summary>
    Public Function CoresGet(Codigo As String) As DataTable
        Return Consulta(DbSysBuildConnectionString, "SELECT [ColorID] AS CorId, [Description] AS Descricao FROM [Color] WHERE @Codigo IS NULL OR [ColorID] IN (SELECT [ColorID] FROM [ItemCombination] WHERE [ItemID]=@Codigo) ORDER BY [ColorID]",
                        "@Codigo", If(Codigo, DBNull.Value))
    End Function

    ''' <summary>
    ''' The article's sizes and colours, in the order Ordem gives ([ColorID], [SizeID] or the reverse).
    ''' </summary>
    Public Function ArtigoCombinacoesGet(Codigo As String, Ordem As String) As DataTable
        Return Consulta(DbSysBuildConnectionString, "SELECT [ItemID] AS Artigo, [SizeID] AS TamanhoId, [ColorID] AS CorId FROM [ItemCombination] WHERE [ItemID]=@Codigo ORDER BY " & Ordem, "@Codigo", Codigo)
    End Function

    Public Function ArtigoCodBarrasGet(Artigo As String, CorId As Integer, TamanhoId As Integer) As DataTable
        Return Consulta(DbSysBuildConnectionString, "SELECT [ItemID] AS Artigo, [SizeID] AS TamanhoId, [ColorID] AS CorId, [Barcode] AS CodBarras FROM [Barcode] WHERE [ItemID]=@Artigo AND [ColorID]=@Cor AND [SizeID]=@Tamanho ORDER BY [Barcode]",
                        "@Artigo", Artigo, "@Cor", CorId, "@Tamanho", TamanhoId)
    End Function

    ''' <summary>
    ''' Stock of the article in warehouse 1 of the alternative database; no row when it has none there.
    ''' </summary>
    Public Function ArtigoExistenciaAlternativaGet(Artigo As String) As DataTable
        Return Consulta(DbSysBuildAltConnectionString, "SELECT [ItemID], SUM([Quantity]) AS STOCKDISPONIVELARM1 FROM [Stock] WHERE [ItemID]=@Artigo AND [WarehouseID]='1' GROUP BY [ItemID]", "@Artigo", Artigo)
    End Function

    ''' <summary>
    ''' Price of the article on the price line LinhaPrecos of the alternative database. Prices do
    ''' not vary by Variante, which the one caller passes as 0.
    ''' </summary>
    Public Function ArtigosPrecoVendaAlternativaGet(Artigo As String, Variante As Integer, LinhaPrecos As Integer) As DataTable
        Return Consulta(DbSysBuildAltConnectionString, "SELECT [ItemID], [UnitPrice] FROM [Price] WHERE [ItemID]=@Artigo AND [PriceLineID]=@Linha", "@Artigo", Artigo, "@Linha", LinhaPrecos)
    End Function

#End Region

#Region "Famílias e países"

    Private Const cFamilias As String = "[FamilyID] AS Codigo, [Description] AS Nome, [Level] AS Nivel, [ParentID] AS Pai, [LastChanged] AS DataUltAlteracao FROM [Family]"

    Public Function FamiliaGet(Codigo As String) As DataTable
        Return Consulta(DbSysBuildConnectionString, "SELECT " & cFamilias & " WHERE [FamilyID]=@Codigo", "@Codigo", Codigo)
    End Function

    Public Function FamiliasGet(DesdeExclusive As String, MaxElementos As Integer) As DataTable
        Return Consulta(DbSysBuildConnectionString, "SELECT TOP (@Max) " & cFamilias & " WHERE [FamilyID]>@Desde ORDER BY [FamilyID]", "@Max", MaxElementos, "@Desde", If(DesdeExclusive, ""))
    End Function

    Public Function FamiliasAlteradasGet(MaxElementos As Integer, Desde As Date) As DataTable
        Return Consulta(DbSysBuildConnectionString, "SELECT TOP (@Max) " & cFamilias & " WHERE [LastChanged]>=@Desde ORDER BY [LastChanged], [FamilyID]", "@Max", MaxElementos, "@Desde", Desde)
    End Function

    Public Function PaisGet(Codigo As String) As DataTable
        Return Consulta(DbSysBuildConnectionString, "SELECT [CountryID] AS Pais, [Description] AS Nome FROM [Country] WHERE [CountryID]=@Codigo", "@Codigo", Codigo)
    End Function

    Public Function PaisesGet(DesdeExclusive As String, MaxElementos As Integer) As DataTable
        Return Consulta(DbSysBuildConnectionString, "SELECT TOP (@Max) [CountryID] AS Pais, [Description] AS Nome FROM [Country] WHERE [CountryID]>@Desde ORDER BY [CountryID]", "@Max", MaxElementos, "@Desde", If(DesdeExclusive, ""))
    End Function

#End Region

#Region "Utilitários"

    ''' <summary>
    ''' One T a row, each column put into the property of its name.
    ''' </summary>
    Public Function ParaLista(Of T As New)(dt As DataTable) As List(Of T)
        Dim lista As New List(Of T)
        For Each row As DataRow In dt.Rows
            Dim o As New T
            For Each col As DataColumn In dt.Columns
                If Not IsDBNull(row(col)) Then CallByName(o, col.ColumnName, CallType.Let, row(col))
            Next
            lista.Add(o)
        Next
        Return lista
    End Function

    ''' <summary>
    ''' The first row of dt, or an error result with Mensagem when there is none.
    ''' </summary>
    Public Function Um(Of T As {RtlResult, New})(dt As DataTable, Mensagem As String) As T
        If dt.Rows.Count > 0 Then Return ParaLista(Of T)(dt)(0)
        Return New T With {.Type = EnumResultType.Erro, .Message = Mensagem}
    End Function

    ''' <summary>
    ''' Valor, or Omissao when Valor is Nothing or DBNull. Valor keeps its own type, so a Double
    ''' column read with the default 0 is not cut to an Integer.
    ''' </summary>
    Public Function NotNull(Of T)(Valor As Object, Omissao As T) As Object
        If IsNothing(Valor) OrElse IsDBNull(Valor) Then Return Omissao
        Return Valor
    End Function

    ''' <summary>
    ''' A deep copy of a data contract object.
    ''' </summary>
    Public Function GetCopy(Of T)(Origem As T) As T
        Dim dcs As New Runtime.Serialization.DataContractSerializer(GetType(T))
        Using ms As New IO.MemoryStream()
            dcs.WriteObject(ms, Origem)
            ms.Position = 0
            Return CType(dcs.ReadObject(ms), T)
        End Using
    End Function

#End Region

End Module
