' Stand-in for the ERP's integration Windows service, which the project signals through
' System.ServiceProcess.ServiceController. ExecuteCommand does that service's work in process
' before it returns: it takes the request rows of that command still at status 0 in the database
' of the ConnectionStringEx setting, carries each out on the stand-in ERP tables of stubs/erp.sql,
' and writes the answer into ComandoRes with status 2, in the "Key= value|" text the readers of
' RtlRetailApi parse. A record that is not there, or bad input, answers "Estado= 0|Mensagem= why|".

Namespace System.ServiceProcess

    Partial Public Class ServiceController

        ''' <summary>
        ''' The service name is ignored here, whereas the library's ServiceController refers to the
        ''' Windows service of that name.
        ''' </summary>
        Public Sub New(name As String)
        End Sub

        ''' <summary>
        ''' The machine name is ignored too, so every instance works on the database named in this
        ''' process's own configuration, not on a service on that machine.
        ''' </summary>
        Public Sub New(name As String, machineName As String)
        End Sub

        ''' <summary>
        ''' The library's method hands the custom command code to the running service through the
        ''' service control manager, and throws InvalidOperationException when that call fails. This
        ''' one looks for no service at all, so a missing or stopped service never makes it fail.
        ''' Any error it raises comes from its own database work.
        ''' </summary>
        Public Sub ExecuteCommand(command As Integer)
            Using cn As New SqlConnection(ConfigurationManager.AppSettings("ConnectionStringEx"))
                cn.Open()
                Dim pedidos As New List(Of KeyValuePair(Of Long, String))
                Using rd As SqliteDataReader = Cmd(cn, "SELECT [Id], [ComandoTxt] FROM [UX_velvovoRTLOperations] WHERE [ComandoId]=@Cmd AND [ComandoStatus]=0", "@Cmd", command).ExecuteReader()
                    While rd.Read()
                        pedidos.Add(New KeyValuePair(Of Long, String)(rd.GetInt64(0), If(rd.IsDBNull(1), "", rd.GetString(1))))
                    End While
                End Using
                For Each pedido In pedidos
                    Dim resposta As String
                    Try
                        resposta = Executa(cn, command, pedido.Value)
                    Catch ex As Exception
                        resposta = Falha(ex.Message)
                    End Try
                    Cmd(cn, "UPDATE [UX_velvovoRTLOperations] SET [ComandoRes]=@Res, [ComandoStatus]=2, [DataOpercao]=GETDATE() WHERE [Id]=@Id", "@Res", resposta, "@Id", pedido.Key).ExecuteNonQuery()
                Next
            End Using
        End Sub

        Private Function Executa(cn As SqlConnection, command As Integer, texto As String) As String
            Dim dados As Dictionary(Of String, String) = Campos(texto)
            Select Case command
                Case 128 : Return ClienteGravar(cn, dados, True)
                Case 129 : Return ClienteGravar(cn, dados, False)
                Case 130 : Return ClienteResposta(cn, Valor(dados, "Codigo"))
                Case 131 : Return DocumentoGravar(cn, texto, True)
                Case 132 : Return DocumentoGravar(cn, texto, False)
                Case 133 : Return DocumentoAnular(cn, dados)
                Case 134 : Return DocumentoResposta(cn, Valor(dados, "TpDoc"), Valor(dados, "Serie"), Valor(dados, "Numero"))
                Case 135 : Return DocumentoImprimir(cn, dados)
                Case 140 : Return ReciboGravar(cn, texto)
                Case 142 : Return ReciboApagar(cn, dados)
                Case 143 : Return ReciboResposta(cn, Valor(dados, "TpDoc"), Valor(dados, "Serie"), Valor(dados, "Numero"))
            End Select
            Return Falha("Comando " & command & " desconhecido.")
        End Function

#Region "Clientes"

        ''' <summary>
        ''' Request key and Customer column of each customer field the request and the answer carry.
        ''' </summary>
        Private Shared ReadOnly ClienteColunas As String(,) = {
            {"Nome", "OrganizationName"}, {"NumeroContribuinte", "FederalTaxID"}, {"Morada", "AddressLine1"},
            {"Localidade", "City"}, {"CodigoPostal", "PostalCode"}, {"Pais", "CountryID"}, {"Telefone", "Telephone1"},
            {"TeleMovel", "MobileTelephone1"}, {"Fax", "Fax"}, {"Email", "EmailAddress"}, {"Sitio", "WebAddress"},
            {"Grupo", "CustomerLevel"}, {"DescontoCabecalho", "GlobalDiscount"}, {"Plafond", "LimitPurchaseValue"},
            {"ModoExpedicao", "CarrierID"}, {"ModoPagamento", "TenderID"}, {"RegraVencimento", "PaymentID"},
            {"Observacoes", "Comments"}, {"Vendedor", "SalesmanID"}, {"ZonaGeografica", "ZoneID"},
            {"UserId", "IntranetUsername"}, {"PassWord", "IntranetPassword"}}

        Private Function ClienteGravar(cn As SqlConnection, campos As Dictionary(Of String, String), novo As Boolean) As String
            Dim codigo As Long
            If Not Long.TryParse(Valor(campos, "Codigo"), codigo) Then Return Falha("Codigo de cliente <" & Valor(campos, "Codigo") & "> invalido.")
            Dim existe As Boolean = ClienteExiste(cn, codigo.ToString())
            If novo And existe Then Return Falha("Cliente <" & codigo & "> já existe.")
            If Not novo And Not existe Then Return Falha("Cliente <" & codigo & "> não existe.")
            Dim colunas As New List(Of String)
            For i As Integer = 0 To ClienteColunas.GetLength(0) - 1
                colunas.Add(ClienteColunas(i, 1))
            Next
            colunas.Add("ActiveParty")
            Dim sql As String
            If novo Then
                sql = "INSERT INTO [Customer] ([CustomerID], [" & String.Join("], [", colunas) & "]) VALUES (@Id, @" & String.Join(", @", colunas) & ")"
            Else
                sql = "UPDATE [Customer] SET " & String.Join(", ", colunas.Select(Function(c) "[" & c & "]=@" & c)) & " WHERE [CustomerID]=@Id"
            End If
            Dim comando As SqliteCommand = Cmd(cn, sql, "@Id", codigo, "@ActiveParty", Valor(campos, "Inactivo") <> "1")
            For i As Integer = 0 To ClienteColunas.GetLength(0) - 1
                Dim v As String = Valor(campos, ClienteColunas(i, 0))
                If ClienteColunas(i, 0) = "DescontoCabecalho" Or ClienteColunas(i, 0) = "Plafond" Then
                    comando.Parameters.AddWithValue("@" & ClienteColunas(i, 1), NumeroDe(v))
                Else
                    comando.Parameters.AddWithValue("@" & ClienteColunas(i, 1), v)
                End If
            Next
            comando.ExecuteNonQuery()
            Return ClienteResposta(cn, codigo.ToString())
        End Function

        Private Function ClienteExiste(cn As SqlConnection, codigo As String) As Boolean
            Return CLng(Cmd(cn, "SELECT COUNT(*) FROM [Customer] WHERE [CustomerID]=@Id", "@Id", codigo).ExecuteScalar()) > 0
        End Function

        Private Function ClienteResposta(cn As SqlConnection, codigo As String) As String
            Using rd As SqliteDataReader = Cmd(cn, "SELECT * FROM [Customer] WHERE [CustomerID]=@Id", "@Id", codigo).ExecuteReader()
                If Not rd.Read() Then Return Falha("Cliente <" & codigo & "> não existe.")
                Dim sb As New Text.StringBuilder("Estado= 1|Codigo= " & rd("CustomerID").ToString() & "|")
                For i As Integer = 0 To ClienteColunas.GetLength(0) - 1
                    sb.Append(ClienteColunas(i, 0) & "= " & rd(ClienteColunas(i, 1)).ToString() & "|")
                Next
                sb.Append("Inactivo= " & If(rd.GetBoolean(rd.GetOrdinal("ActiveParty")), "0", "1") & "|")
                sb.Append("LinhaPreco= " & rd("PriceLineID").ToString() & "|")
                Return sb.ToString()
            End Using
        End Function

#End Region

#Region "Utilitários"

        Private Shared Function Falha(mensagem As String) As String
            Return "Estado= 0|Mensagem= " & mensagem & "|"
        End Function

        ''' <summary>
        ''' The "Key= value|" pairs of a request text.
        ''' </summary>
        Private Shared Function Campos(texto As String) As Dictionary(Of String, String)
            Dim d As New Dictionary(Of String, String)
            For Each par As String In texto.Split("|"c)
                Dim p As Integer = par.IndexOf("= ")
                If p > 0 Then d(par.Substring(0, p).Trim()) = par.Substring(p + 2)
            Next
            Return d
        End Function

        Private Shared Function Valor(campos As Dictionary(Of String, String), chave As String) As String
            Return If(campos.ContainsKey(chave), campos(chave), "")
        End Function

        ''' <summary>
        ''' A number as the requests write it, in the current culture; 0 when empty or unreadable.
        ''' </summary>
        Private Shared Function NumeroDe(texto As String) As Double
            Dim d As Double
            Double.TryParse(texto, NumberStyles.Float, CultureInfo.CurrentCulture, d)
            Return d
        End Function

        Private Shared Function Cmd(cn As SqlConnection, sql As String, ParamArray pares() As Object) As SqliteCommand
            Dim c As SqliteCommand = cn.Sqlite.CreateCommand()
            c.CommandText = sql
            For i As Integer = 0 To pares.Length - 2 Step 2
                c.Parameters.AddWithValue(pares(i), pares(i + 1))
            Next
            Return c
        End Function

#End Region

    End Class

End Namespace
