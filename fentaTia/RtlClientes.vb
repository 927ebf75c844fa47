Imports System
Imports dorroTec
Imports System.Reflection
Imports System.Configuration

Public Class RtlClientes
   Implements IDisposable
   ''' <summary>
   ''' These three GUID strings are compared with gl_Versao in ClienteInsertEx and ClienteInsert to
   ''' choose how the next customer code is found. Any other value, including the empty default,
   ''' falls to RtlHlpDb.ClientesLastId.
   ''' </summary>
   Private Const cRenroTia As String = "{779F60A2-5846-4099-B800-69CD7D642AD8}"
   Private Const cVersaoOrgani As String = "{B43E2B7C-E4F9-478B-8DCB-AC9A19C3AEDE}"
   Private Const cVersaoPapelaria As String = "{4F3ECFC8-DE95-42DB-9FC6-5BFB658DDB0E}"
   ' Flag: Has Dispose already been called?
   Dim disposed As Boolean = false
   ''' <summary>
   ''' Built in each constructor. It supplies the database settings, the default customer, and the
   ''' connection string and service controller given to each RtlRetailApi.
   ''' </summary>
   Dim gl_Settings As WsSettings = Nothing
   ''' <summary>
   ''' Written to on entry and exit by ClienteGet, ClienteInsertEx, ClienteInsert and the
   ''' ClientePor* lookups, except ClientePorAutenticacaoGet.
   ''' </summary>
   Dim gl_Log As SbsLogger = Nothing
   ''' <summary>
   ''' Stays empty with the parameterless constructor, so code numbering then takes the Case Else
   ''' branch.
   ''' </summary>
   Dim gl_Versao As String = ""
   ''' <summary>
   ''' Copies the database settings into RtlHlpDb's shared fields, which RtlArtigos and every other
   ''' instance also write, then builds the logger last from RtlHlpDb.DbSysBuildConnectionString.
   ''' </summary>
   Public Sub New()
       gl_Settings = New WsSettings
       RtlHlpDb.mDbVersao = gl_Settings.DBModo
       RtlHlpDb.mDbDataBase = gl_Settings.DBBaseDados
       RtlHlpDb.mDbPassword = gl_Settings.DBPassword
       RtlHlpDb.mDbServer = gl_Settings.DBServer
       RtlHlpDb.mDbUserId = gl_Settings.DBUser
       gl_Log = New SbsLogger(RtlHlpDb.DbSysBuildConnectionString, "", "System")
   End Sub


   ''' <summary>
   ''' Same set-up as the parameterless constructor, plus the version GUID that selects the customer
   ''' numbering scheme.
   ''' </summary>
   Public Sub New(versao As String)
       gl_Settings = New WsSettings
       RtlHlpDb.mDbVersao = gl_Settings.DBModo
       RtlHlpDb.mDbDataBase = gl_Settings.DBBaseDados
       RtlHlpDb.mDbPassword = gl_Settings.DBPassword
       RtlHlpDb.mDbServer = gl_Settings.DBServer
       RtlHlpDb.mDbUserId = gl_Settings.DBUser
       gl_Versao = versao
       gl_Log = New SbsLogger(RtlHlpDb.DbSysBuildConnectionString, "", "System")
   End Sub
   ' Protected implementation of Dispose pattern. 
   Protected Overridable Sub Dispose(disposing As Boolean)
       If disposed Then Exit Sub

       If disposing Then
           ' Free any other managed objects here. 
       End If

       Me.disposed = True
   End Sub
   Public Sub Dispose() Implements IDisposable.Dispose

       ' Call the Dispose(Boolean) method and suppress finalization.
       Dispose(True)
       GC.SuppressFinalize(Me)
   End Sub
   ''' <summary>
   ''' Reads through RtlRetailApi first. Only an error result with Erro 9999 makes it fall back to a
   ''' direct query; any other API error is returned unchanged.
   ''' </summary>
   Public Function ClienteGet(Codigo As String) As RtlCliente
       Dim retObj As RtlCliente = Nothing

       gl_Log.WriteEntry("ClienteGet :: " & Codigo, True)

       retObj = New RtlCliente
       Try
           ' A new API object for each call, pointed at the configured connection and service
           ' controller; every method that writes sets one up the same way.
           Dim rtl As RtlRetailApi = New RtlRetailApi
           rtl.mConnectionString = gl_Settings.ConnectionStringEx
           rtl.ServiceControler = gl_Settings.ServiceController

           retObj = rtl.ClienteGet(Codigo)
           ' The error is cleared before the fallback so that a successful read returns Noerror.
           ' The API's object is reused and then overwritten field by field.
           If retObj.Type = EnumResultType.Erro And retObj.Erro = 9999 Then
               retObj.Type = EnumResultType.Noerror
               retObj.Erro = 0
               ' SqlEscape doubles single quotes so the code stays inside the literal: a code A'B
               ' becomes 'A''B'.
               Dim dta As DataTable = RtlHlpDb.ClientesGenericQuery("C.[CustomerID]='" & SqlEscape(Codigo) & "'", "", 0, RtlHlpDb.Atributos.WebAtributos)
               If dta.Rows.Count > 0 Then
                   Dim row As DataRow = dta.Rows(0)
                   ' The copy writes straight into retObj and reports its own failure in Res. A
                   ' failed copy therefore leaves retObj partly filled but marked as an error.
                   Dim Res As RtlResult = CopyClienteFromGCRowToEntity(row, retObj)
                   If Res.Type <> EnumResultType.Noerror Then
                       retObj.Type = EnumResultType.Erro
                       retObj.Message = "ClienteGet Erro:: Cliente <" & Codigo & "> erro na leitura." & vbCrLf & Res.Message
                   End If
               Else
                   retObj.Type = EnumResultType.Erro
                   retObj.Message = "ClienteGet Erro:: Cliente com o Codigo <" & Codigo & "> não existe."
               End If
           End If
       Catch ex As Exception
           ' If the API call itself throws, retObj is still the empty RtlCliente created above.
           retObj.Type = EnumResultType.Erro
           retObj.Message = "ClienteGet Erro:: " & ex.Message
           If Not IsNothing(ex.InnerException) Then
               retObj.Message &= vbCrLf & ex.InnerException.Message
           End If
       Finally
       End Try
       ' IIf evaluates both branches, so retObj.Codigo is read even for an error result; this only
       ' builds a string.
       gl_Log.WriteEntry("ClienteGet " & IIf(retObj.Type = EnumResultType.Erro, " Erro :: " & retObj.Message, " OK " & retObj.Codigo), True)
       Return retObj
   End Function
   ''' <summary>
   ''' A direct database lookup, with no RtlRetailApi call. When several customers share the NIF,
   ''' only the first row the query returns is used.
   ''' </summary>
   Public Function ClientePorNifGet(Nif As String) As RtlCliente
       Dim retObj As RtlCliente = Nothing
       gl_Log.WriteEntry("ClientePorNifGet :: " & Nif, True)
       retObj = New RtlCliente
       Try
           Dim dta As DataTable = RtlHlpDb.ClientesGenericQuery("C.[FederalTaxID]='" & SqlEscape(Nif) & "'", "", 0, RtlHlpDb.Atributos.WebAtributos)
           If dta.Rows.Count > 0 Then
               Dim row As DataRow = dta.Rows(0)
               Dim Res As RtlResult = CopyClienteFromGCRowToEntity(row, retObj)
               If Res.Type <> EnumResultType.Noerror Then
                   retObj.Type = EnumResultType.Erro
                   retObj.Message = "ClientePorNifGet Erro:: Cliente <" & Nif & "> erro na leitura." & vbCrLf & Res.Message
               End If
           Else
               retObj.Type = EnumResultType.Erro
               retObj.Message = "ClientePorNifGet Erro:: Cliente com o NIF <" & Nif & "> não existe."
           End If
       Catch ex As Exception
           retObj.Type = EnumResultType.Erro
           retObj.Message = "ClientePorNifGet Erro:: " & ex.Message
           If Not IsNothing(ex.InnerException) Then
               retObj.Message &= vbCrLf & ex.InnerException.Message
           End If
       Finally
       End Try
       gl_Log.WriteEntry("ClientePorNifGet " & IIf(retObj.Type = EnumResultType.Erro, " Erro :: " & retObj.Message, " OK " & retObj.Codigo), True)
       Return retObj
   End Function
   ''' <summary>
   ''' Exact equality on Telephone1, so a number stored with spaces or a prefix does not match the
   ''' bare digits.
   ''' </summary>
   Public Function ClientePorTelefone(fone As String) As RtlCliente
       Dim retObj As RtlCliente = Nothing
       gl_Log.WriteEntry("ClientePorTelefone :: " & fone, True)
       retObj = New RtlCliente
       Try
           Dim dta As DataTable = RtlHlpDb.ClientesGenericQuery("C.[Telephone1]='" & SqlEscape(fone) & "'", "", 0, RtlHlpDb.Atributos.WebAtributos)
           If dta.Rows.Count > 0 Then
               Dim row As DataRow = dta.Rows(0)
               Dim Res As RtlResult = CopyClienteFromGCRowToEntity(row, retObj)
               If Res.Type <> EnumResultType.Noerror Then
                   retObj.Type = EnumResultType.Erro
                   retObj.Message = "ClientePorTelefone Erro:: Cliente <" & fone & "> erro na leitura." & vbCrLf & Res.Message
               End If
           Else
               retObj.Type = EnumResultType.Erro
               retObj.Message = "ClientePorTelefone Erro:: Cliente com o Telefone <" & fone & "> não existe."
           End If
       Catch ex As Exception
           retObj.Type = EnumResultType.Erro
           retObj.Message = "ClientePorTelefone Erro:: " & ex.Message
           If Not IsNothing(ex.InnerException) Then
               retObj.Message &= vbCrLf & ex.InnerException.Message
           End If
       Finally
       End Try
       gl_Log.WriteEntry("ClientePorTelefone " & IIf(retObj.Type = EnumResultType.Erro, " Erro :: " & retObj.Message, " OK " & retObj.Codigo), True)
       Return retObj
   End Function
   ''' <summary>
   ''' Works the same way as ClientePorTelefone, but on MobileTelephone1; its not-found message
   ''' still says Telefone.
   ''' </summary>
   Public Function ClientePorTeleMovel(fone As String) As RtlCliente
       Dim retObj As RtlCliente = Nothing
       gl_Log.WriteEntry("ClientePorTeleMovel :: " & fone, True)
       retObj = New RtlCliente
       Try
           Dim dta As DataTable = RtlHlpDb.ClientesGenericQuery("C.[MobileTelephone1]='" & SqlEscape(fone) & "'", "", 0, RtlHlpDb.Atributos.WebAtributos)
           If dta.Rows.Count > 0 Then
               Dim row As DataRow = dta.Rows(0)
               Dim Res As RtlResult = CopyClienteFromGCRowToEntity(row, retObj)
               If Res.Type <> EnumResultType.Noerror Then
                   retObj.Type = EnumResultType.Erro
                   retObj.Message = "ClientePorTeleMovel Erro:: Cliente <" & fone & "> erro na leitura." & vbCrLf & Res.Message
               End If
           Else
               retObj.Type = EnumResultType.Erro
               retObj.Message = "ClientePorTeleMovel Erro:: Cliente com o Telefone <" & fone & "> não existe."
           End If
       Catch ex As Exception
           retObj.Type = EnumResultType.Erro
           retObj.Message = "ClientePorTeleMovel Erro:: " & ex.Message
           If Not IsNothing(ex.InnerException) Then
               retObj.Message &= vbCrLf & ex.InnerException.Message
           End If
       Finally
       End Try
       gl_Log.WriteEntry("ClientePorTeleMovel " & IIf(retObj.Type = EnumResultType.Erro, " Erro :: " & retObj.Message, " OK " & retObj.Codigo), True)
       Return retObj
   End Function
   ''' <summary>
   ''' Exact match on EmailAddress after quote doubling; the first matching row wins.
   ''' </summary>
   Public Function ClientePorEmailGet(email As String) As RtlCliente
       Dim retObj As RtlCliente = Nothing
       gl_Log.WriteEntry("ClientePorEmailGet :: " & email, True)
       retObj = New RtlCliente
       Try
           Dim dta As DataTable = RtlHlpDb.ClientesGenericQuery("C.[EmailAddress]='" & SqlEscape(email) & "'", "", 0, RtlHlpDb.Atributos.WebAtributos)
           If dta.Rows.Count > 0 Then
               Dim row As DataRow = dta.Rows(0)
               Dim Res As RtlResult = CopyClienteFromGCRowToEntity(row, retObj)
               If Res.Type <> EnumResultType.Noerror Then
                   retObj.Type = EnumResultType.Erro
                   retObj.Message = "ClientePorEmailGet Erro:: Cliente <" & email & "> erro na leitura." & vbCrLf & Res.Message
               End If
           Else
               retObj.Type = EnumResultType.Erro
               retObj.Message = "ClientePorEmailGet Erro:: Cliente com o e-mail <" & email & "> não existe."
           End If
       Catch ex As Exception
           retObj.Type = EnumResultType.Erro
           retObj.Message = "ClientePorEmailGet Erro:: " & ex.Message
           If Not IsNothing(ex.InnerException) Then
               retObj.Message &= vbCrLf & ex.InnerException.Message
           End If
       Finally
       End Try
       gl_Log.WriteEntry("ClientePorEmailGet " & IIf(retObj.Type = EnumResultType.Erro, " Erro :: " & retObj.Message, " OK " & retObj.Codigo), True)
       Return retObj
   End Function
   ''' <summary>
   ''' Unlike the other lookups it writes no log entry, so neither credential reaches the log. An
   ''' empty UserId is refused before any query runs.
   ''' </summary>
   Public Function ClientePorAutenticacaoGet(UserId As String, Password As String) As RtlCliente
       Dim retObj As RtlCliente = Nothing
       retObj = New RtlCliente
       Try
           If UserId = "" Then
               retObj.Type = EnumResultType.Erro
               retObj.Message = "ClientePorAutenticacaoGet Erro:: UserId invalido."
               Return retObj
           End If
           ' User and password are both compared with the stored text inside the query, each with
           ' its quotes doubled.
           Dim FiltroXtra As String = "IntranetUsername='" & SqlEscape(UserId) & "' AND IntranetPassword='" & SqlEscape(Password) & "'"
           Dim dta As DataTable = RtlHlpDb.ClienteAutenticationGenericQuery(FiltroXtra, "")
           If dta.Rows.Count > 0 Then
               ' The matched CustomerID is converted to String and sent through ClienteGet, so the
               ' result comes from RtlRetailApi or its fallback, and ClienteGet writes its own log
               ' lines.
               retObj = ClienteGet(dta.Rows(0)("CustomerID"))
           Else
               retObj.Type = EnumResultType.Erro
               retObj.Message = "Problemas ao ler Clientes. User id <" & UserId & "> não existe."
           End If
       Catch ex As Exception
           retObj.Type = EnumResultType.Erro
           retObj.Message = "ClientePorAutenticacaoGet Erro:: " & ex.Message
           If Not IsNothing(ex.InnerException) Then
               retObj.Message &= vbCrLf & ex.InnerException.Message
           End If
       Finally
       End Try
       Return retObj
   End Function
   ''' <summary>
   ''' Same shape as ClientePorNifGet, but on IntranetUsername. An empty UserId is not refused here
   ''' and is searched for like any other value.
   ''' </summary>
   Public Function ClientePorUserId(UserId As String) As RtlCliente
       Dim retObj As RtlCliente = Nothing
       gl_Log.WriteEntry("ClientePorUserId :: " & UserId, True)
       retObj = New RtlCliente
       Try
           Dim dta As DataTable = RtlHlpDb.ClientesGenericQuery("C.[IntranetUsername]='" & SqlEscape(UserId) & "'", "", 0, RtlHlpDb.Atributos.WebAtributos)
           If dta.Rows.Count > 0 Then
               Dim row As DataRow = dta.Rows(0)
               Dim Res As RtlResult = CopyClienteFromGCRowToEntity(row, retObj)
               If Res.Type <> EnumResultType.Noerror Then
                   retObj.Type = EnumResultType.Erro
                   retObj.Message = "ClientePorUserId Erro:: Cliente <" & UserId & "> erro na leitura." & vbCrLf & Res.Message
               End If
           Else
               retObj.Type = EnumResultType.Erro
               retObj.Message = "ClientePorUserId Erro:: Cliente com o User <" & UserId & "> não existe."
           End If
       Catch ex As Exception
           retObj.Type = EnumResultType.Erro
           retObj.Message = "ClientePorUserId Erro:: " & ex.Message
           If Not IsNothing(ex.InnerException) Then
               retObj.Message &= vbCrLf & ex.InnerException.Message
           End If
       Finally
       End Try
       gl_Log.WriteEntry("ClientePorUserId " & IIf(retObj.Type = EnumResultType.Erro, " Erro :: " & retObj.Message, " OK " & retObj.Codigo), True)
       Return retObj
   End Function
   ''' <summary>
   ''' When found, it returns the RtlResult exactly as constructed; both not found and an empty
   ''' UserId give Erro.
   ''' </summary>
   Public Function ClienteUserIdExiste(UserId As String) As RtlResult
       Dim retObj As New RtlResult
       Try
           If UserId = "" Then
               retObj.Type = EnumResultType.Erro
               retObj.Message = "ClienteUserIdExiste Erro:: UserId invalido."
               Return retObj
           End If
           Dim dta As DataTable = RtlHlpDb.ClientesGenericQuery("C.[IntranetUsername]='" & SqlEscape(UserId) & "'", "", 0, RtlHlpDb.Atributos.WebAtributos)
           If dta.Rows.Count > 0 Then
               'OK
               Return retObj
           End If
           retObj.Type = EnumResultType.Erro
           retObj.Message = "ClienteUserIdExiste Erro:: " & UserId & " não existe."

       Catch ex As Exception
           retObj.Type = EnumResultType.Erro
           retObj.Message = "ClienteUserIdExiste Erro:: " & ex.Message
           If Not IsNothing(ex.InnerException) Then
               retObj.Message &= vbCrLf & ex.InnerException.Message
           End If
       Finally
       End Try
       Return retObj
   End Function
   ''' <summary>
   ''' Builds an unsaved template from the configured default customer. Its terms, price line, zone
   ''' and other fields are kept, while code, NIF, name and address are blanked for the caller to
   ''' fill.
   ''' </summary>
   Public Function ClienteCreate() As RtlCliente
       Dim retObj As RtlCliente = Nothing
       retObj = New RtlCliente
       Try
           Dim ClientePadrao As String = gl_Settings.DefaultCliente
           ' DefaultCliente goes into the filter without quotes or escaping, so it must be a
           ' literal the database accepts as it stands, such as a numeric code: "1" gives
           ' C.[CustomerID]=1.
           Dim dta As DataTable = RtlHlpDb.ClientesGenericQuery("C.[CustomerID]=" & ClientePadrao, "", 0, RtlHlpDb.Atributos.WebAtributos)
           If dta.Rows.Count > 0 Then
               Dim row As DataRow = dta.Rows(0)
               Dim Res As RtlResult = CopyClienteFromGCRowToEntity(row, retObj)
               If Res.Type <> EnumResultType.Noerror Then
                   retObj.Type = EnumResultType.Erro
                   retObj.Message = "ClienteCreate Erro:: Cliente Padrão <" & ClientePadrao & "> erro na leitura." & vbCrLf & Res.Message
               Else
                   ' The integer 0 is converted to the String "0"; ClienteInsertEx replaces it
                   ' with a real code.
                   retObj.Codigo = 0
                   retObj.NumeroContribuinte = ""
                   retObj.Nome = ""
                   retObj.Morada = ""
                   retObj.Localidade = ""
                   retObj.CodigoPostal = ""
               End If
           Else
               retObj.Type = EnumResultType.Erro
               retObj.Message = "ClienteCreate Erro:: Cliente Padrão <" & ClientePadrao & "> não existe."
           End If

       Catch ex As Exception
           retObj.Type = EnumResultType.Erro
           retObj.Message = "ClienteCreate Erro:: " & ex.Message
           If Not IsNothing(ex.InnerException) Then
               retObj.Message &= vbCrLf & ex.InnerException.Message
           End If
       Finally
       End Try
       Return retObj
   End Function
   ''' <summary>
   ''' Fills the ClienteCreate template with the given fields, picks the next code, then inserts
   ''' through RtlRetailApi; a template error is returned without inserting. Unlike ClienteInsert,
   ''' it never switches to the "U" range, because Grupo comes from the template.
   ''' </summary>
   Public Function ClienteInsertEx(Nome As String, Morada As String, Localidade As String, CPostal As String, Telef As String, Nif As String, email As String) As RtlCliente
       Dim retObj As RtlCliente = Nothing
       gl_Log.WriteEntry("ClienteInsertEx :: " & Nome & " ," & Nif & " ," & email, True)
       retObj = New RtlCliente
       Try
           retObj = ClienteCreate()
           If retObj.Type = EnumResultType.Noerror Then
               retObj.Nome = Nome
               retObj.Morada = Morada
               retObj.Localidade = Localidade
               retObj.CodigoPostal = CPostal
               retObj.Telefone = Telef
               retObj.NumeroContribuinte = Nif
               retObj.Email = email

               ' Each branch finds the highest code in use for its scheme, with a floor when none
               ' is found; the new code is that value plus 1.
               Dim NewId As Int64 = 0
               Select Case gl_Versao
                   Case cVersaoOrgani
                       Dim RangeInit As String = ConfigurationManager.AppSettings("ClienteNovoIni")
                       Dim RangeEnd As String = ConfigurationManager.AppSettings("ClienteNovoFim")

                       ' Highest code between the two configured bounds. With none, the range
                       ' start is used, so ClienteNovoIni 50000 gives 50001 as the first code; a
                       ' setting that is not a number leaves 0, and the code becomes 1.
                       NewId = RtlHlpDb.ClientesZennoroLastIdExternal(RangeInit, RangeEnd)
                       If NewId = 0 Then
                           Int64.TryParse(RangeInit, NewId)
                       End If
                   Case cRenroTia
                       NewId = RtlHlpDb.ClientesValsavanLastIdExternal()
                       ' 9999 plus 1 gives 10000 as the first code in this scheme.
                       If NewId = 0 Then NewId = 9999
                   Case cVersaoPapelaria
                       NewId = RtlHlpDb.ClientesLastIdExternal()
                       ' 699999 plus 1 gives 700000 as the first code in this scheme.
                       If NewId = 0 Then NewId = 699999
                   Case Else
                       ' No floor here: if this returns 0, the first code is 1.
                       NewId = RtlHlpDb.ClientesLastId()
               End Select
               NewId = NewId + 1
               retObj.Codigo = NewId.ToString()

               Dim rtl As RtlRetailApi = New RtlRetailApi
               rtl.mConnectionString = gl_Settings.ConnectionStringEx
               rtl.ServiceControler = gl_Settings.ServiceController
               ' retObj is replaced by whatever the API returns, so the caller sees the API's
               ' Type, Message and code.
               retObj = rtl.ClienteInsert(retObj)
           End If
       Catch ex As Exception
           retObj.Type = EnumResultType.Erro
           retObj.Message = "ClienteInsertEx Erro:: " & ex.Message
           If Not IsNothing(ex.InnerException) Then
               retObj.Message &= vbCrLf & ex.InnerException.Message
           End If
       Finally
       End Try
       gl_Log.WriteEntry("ClienteInsertEx " & IIf(retObj.Type = EnumResultType.Erro, " Erro :: " & retObj.Message, " OK " & retObj.Codigo), True)
       Return retObj
   End Function
   ''' <summary>
   ''' Reads the stored customer first, so every field not passed in keeps its stored value. A read
   ''' error is passed back without calling the update.
   ''' </summary>
   Public Function ClienteUpdateEx(Codigo As String, Nome As String, Morada As String, Localidade As String, CPostal As String, Telef As String, Nif As String, email As String) As RtlResult
       Dim retObj As RtlResult = Nothing
       Dim retCliente As RtlCliente = Nothing
       Dim retObjCliente As RtlCliente = Nothing
       retObj = New RtlResult
       Try
           retCliente = ClienteGet(Codigo)
           If retCliente.Type = EnumResultType.Noerror Then
               retCliente.Nome = Nome
               retCliente.Morada = Morada
               retCliente.Localidade = Localidade
               retCliente.CodigoPostal = CPostal
               retCliente.Telefone = Telef
               retCliente.NumeroContribuinte = Nif
               retCliente.Email = email

               Dim rtl As RtlRetailApi = New RtlRetailApi
               rtl.mConnectionString = gl_Settings.ConnectionStringEx
               rtl.ServiceControler = gl_Settings.ServiceController
               ' Only Type and Message of the API result are returned, not the updated customer.
               retObjCliente = rtl.ClienteUpdate(retCliente)
               retObj.Type = retObjCliente.Type
               retObj.Message = retObjCliente.Message
           Else
               retObj.Type = retCliente.Type
               retObj.Message = retCliente.Message
           End If

       Catch ex As Exception
           retObj.Type = EnumResultType.Erro
           retObj.Message = "ClienteUpdateEx Erro:: " & ex.Message
           If Not IsNothing(ex.InnerException) Then
               retObj.Message &= vbCrLf & ex.InnerException.Message
           End If
       Finally
       End Try
       Return retObj
   End Function
   ''' <summary>
   ''' Same read-then-update pattern, but it sets only the web login; the password is stored as
   ''' given.
   ''' </summary>
   Public Function ClienteAutenticacaoUpdate(Codigo As String, UserId As String, Password As String) As RtlResult
       Dim retObj As RtlResult = Nothing
       Dim retCliente As RtlCliente = Nothing
       retObj = New RtlResult
       Try
           retCliente = ClienteGet(Codigo)
           If retCliente.Type = EnumResultType.Noerror Then
               retCliente.UserId = UserId
               retCliente.PassWord = Password

               Dim rtl As RtlRetailApi = New RtlRetailApi
               rtl.mConnectionString = gl_Settings.ConnectionStringEx
               rtl.ServiceControler = gl_Settings.ServiceController
               retCliente = rtl.ClienteUpdate(retCliente)
           End If
           ' Reached on both paths: after a failed read it carries that read's error, and after an
           ' update it carries the API's result.
           retObj.Type = retCliente.Type
           retObj.Message = retCliente.Message
       Catch ex As Exception
           retObj.Type = EnumResultType.Erro
           retObj.Message = "ClienteAutenticacaoUpdate Erro:: " & ex.Message
           If Not IsNothing(ex.InnerException) Then
               retObj.Message &= vbCrLf & ex.InnerException.Message
           End If
       Finally
       End Try
       Return retObj
   End Function
   ''' <summary>
   ''' Takes a full customer from the caller and overwrites its Codigo, so the caller's object holds
   ''' the new code afterwards, even when the insert fails.
   ''' </summary>
   Public Function ClienteInsert(Cliente As RtlCliente) As RtlResult
       Dim retObj As New RtlResult
       Dim retObjCliente As RtlCliente = Nothing

       gl_Log.WriteEntry("ClienteInsert :: " & Cliente.Nome & " ," & Cliente.NumeroContribuinte & " ," & Cliente.Email, True)
       ' DisplayDataClass lists every public property with PassWord masked, so the password is not
       ' written to this log line.
       gl_Log.WriteEntry("ClienteInsert Parametro:: " & DisplayDataClass(GetType(RtlCliente), Cliente), True)
       Try
           Dim NewId As Int64 = 0
           Select Case gl_Versao
               Case cVersaoOrgani
                   Dim RangeInit As String = ConfigurationManager.AppSettings("ClienteNovoIni")
                   Dim RangeEnd As String = ConfigurationManager.AppSettings("ClienteNovoFim")
                   gl_Log.WriteEntry("ClienteInsert A :: " & RangeInit & " ," & RangeEnd, True)
                   ' The IsNothing test stops ToUpper from being called on a missing Grupo; "u"
                   ' and "U" both select the ClienteUnii* range.
                   If Not IsNothing(Cliente.Grupo) Then

                       If Cliente.Grupo.ToUpper = "U" Then
                           RangeInit = ConfigurationManager.AppSettings("ClienteUniiIni")
                           RangeEnd = ConfigurationManager.AppSettings("ClienteUniiFim")
                       End If
                   End If
                   gl_Log.WriteEntry("ClienteInsert B :: " & RangeInit & " ," & RangeEnd, True)
                   NewId = RtlHlpDb.ClientesZennoroLastIdExternal(RangeInit, RangeEnd)
                   gl_Log.WriteEntry("ClienteInsert C :: " & NewId.ToString(), True)
                   ' Same floor rule as in ClienteInsertEx, but RangeInit may now come from the
                   ' "U" range.
                   If NewId = 0 Then
                       Int64.TryParse(RangeInit, NewId)
                   End If
               Case cRenroTia
                   NewId = RtlHlpDb.ClientesValsavanLastIdExternal()
                   If NewId = 0 Then NewId = 9999
               Case cVersaoPapelaria
                   NewId = RtlHlpDb.ClientesLastIdExternal()
                   If NewId = 0 Then NewId = 699999
               Case Else
                   NewId = RtlHlpDb.ClientesLastId()
           End Select
           NewId = NewId + 1
           Cliente.Codigo = NewId.ToString()

           gl_Log.WriteEntry("ClienteInsert D :: " & Cliente.Codigo, True)

           Dim rtl As RtlRetailApi = New RtlRetailApi
           rtl.mConnectionString = gl_Settings.ConnectionStringEx
           rtl.ServiceControler = gl_Settings.ServiceController
           retObjCliente = rtl.ClienteInsert(Cliente)
           retObj.Type = retObjCliente.Type
           retObj.Message = retObjCliente.Message

           gl_Log.WriteEntry("ClienteInsert X :: ", True)
       Catch ex As Exception
           retObj.Type = EnumResultType.Erro
           retObj.Message = "ClienteInsert Erro:: " & ex.Message
           If Not IsNothing(ex.InnerException) Then
               retObj.Message &= vbCrLf & ex.InnerException.Message
           End If
       Finally
       End Try
       ' retObjCliente is still Nothing if an exception came before or during the API call, so the
       ' log falls back to Cliente.Codigo.
       gl_Log.WriteEntry("ClienteInsert " & IIf(retObj.Type = EnumResultType.Erro, " Erro :: " & retObj.Message, " OK " & If(retObjCliente Is Nothing, Cliente.Codigo, retObjCliente.Codigo)), True)
       Return retObj
   End Function
   ''' <summary>
   ''' Passes the caller's customer straight to RtlRetailApi with no read first, so every field is
   ''' sent as it stands. Rebinding Cliente to the API's result does not change the caller's
   ''' variable.
   ''' </summary>
   Public Function ClienteUpdate(Cliente As RtlCliente) As RtlResult
       Dim retObj As New RtlResult
       Try
           Dim rtl As RtlRetailApi = New RtlRetailApi
           rtl.mConnectionString = gl_Settings.ConnectionStringEx
           rtl.ServiceControler = gl_Settings.ServiceController
           Cliente = rtl.ClienteUpdate(Cliente)
           retObj.Type = Cliente.Type
           retObj.Message = Cliente.Message

       Catch ex As Exception
           retObj.Type = EnumResultType.Erro
           retObj.Message = "ClienteUpdate Erro:: " & ex.Message
           If Not IsNothing(ex.InnerException) Then
               retObj.Message &= vbCrLf & ex.InnerException.Message
           End If
       Finally
       End Try
       Return retObj
   End Function
   ''' <summary>
   ''' The configured default customer code that ClienteCreate uses as its template.
   ''' </summary>
   Public Function ClientePadraoGet() As String
       Return gl_Settings.DefaultCliente
   End Function
   '
   ' Local services
   '
   Private Function CopyClienteFromGCRowToEntity(row As DataRow, Cli As RtlCliente) As RtlResult
       Dim retObj As New RtlResult
       Try
           ' The second argument of NotNull is the fallback for a null column; 0 here ends up as
           ' "0" in this String property.
           Cli.Codigo = RtlHlpDb.NotNull(row("CustomerID"), 0)
           Cli.CodigoPostal = RtlHlpDb.NotNull(row("CodigoPostal"), "")
           Cli.DescontoCabecalho = RtlHlpDb.NotNull(row("GlobalDiscount"), 0)
           Cli.Email = RtlHlpDb.NotNull(row("EmailAddress"), "")
           Cli.Erro = 0
           Cli.Fax = RtlHlpDb.NotNull(row("Fax"), "")
           Cli.Grupo = RtlHlpDb.NotNull(row("CustomerLevel"), "")
           ' Inactivo is the negation of ActiveParty: a True column gives False.
           Cli.Inactivo = IIf(row("ActiveParty") = True, False, True)
           Cli.LinhaPrecos = RtlHlpDb.NotNull(row("PriceLineID"), 0)
           Cli.Localidade = RtlHlpDb.NotNull(row("Localidade"), "")
           Cli.Message = ""
           Cli.ModoExpedicao = RtlHlpDb.NotNull(row("CarrierID"), "")
           Cli.ModoPagamento = RtlHlpDb.NotNull(row("TenderID"), "")
           Cli.Morada = RtlHlpDb.NotNull(row("Morada"), "")
           Cli.Nome = RtlHlpDb.NotNull(row("OrganizationName"), "")
           Cli.NumeroContribuinte = RtlHlpDb.NotNull(row("FederalTaxID"), "")
           Cli.Observacoes = RtlHlpDb.NotNull(row("Comments"), "")
           Cli.Pais = RtlHlpDb.NotNull(row("Pais"), "")
           Cli.PaisDescr = RtlHlpDb.NotNull(row("PaisDescr"), "")
           Cli.PassWord = RtlHlpDb.NotNull(row("IntranetPassword"), "")
           Cli.Plafond = RtlHlpDb.NotNull(row("LimitPurchaseValue"), 0)
           Cli.RegraVencimento = RtlHlpDb.NotNull(row("PaymentID"), "")
           Cli.Sitio = RtlHlpDb.NotNull(row("WebAddress"), "")
           Cli.Telefone = RtlHlpDb.NotNull(row("Telephone1"), "")
           Cli.TeleMovel = RtlHlpDb.NotNull(row("MobileTelephone1"), "")
           ' Setting Noerror here overwrites any error state left on an object that came from
           ' RtlRetailApi.
           Cli.Type = EnumResultType.Noerror
           Cli.UserId = RtlHlpDb.NotNull(row("IntranetUsername"), "")
           Cli.Vendedor = RtlHlpDb.NotNull(row("SalesmanID"), "")
           Cli.VendedorDescr = RtlHlpDb.NotNull(row("VendedorDescr"), "")
           Cli.ZonaGeografica = RtlHlpDb.NotNull(row("ZoneID"), "")
           Cli.ZonaGeograficaDescr = RtlHlpDb.NotNull(row("ZonaGeograficaDescr"), "")
       Catch ex As Exception
           retObj.Type = EnumResultType.Erro
           retObj.Message = "CopyClienteFromGCRowToEntity Erro:: " & ex.Message
           If Not IsNothing(ex.InnerException) Then
               retObj.Message &= vbCrLf & ex.InnerException.Message
           End If
       End Try
       Return retObj
   End Function
   '
   ' Utils
   '
   Private Function DisplayDataClass(c As Type, o As Object) As String
       Dim DisplayText As String = ""
       Dim pList As PropertyInfo() = c.GetProperties()
       For Each p In pList
           If String.Equals(p.Name, "PassWord", StringComparison.OrdinalIgnoreCase) Then
               DisplayText &= String.Format("{0} = {1}", p.Name, "***") & vbCrLf
           Else
               DisplayText &= String.Format("{0} = {1}", p.Name, p.GetValue(o)) & vbCrLf
           End If
       Next
       Return DisplayText
   End Function
   ''' <summary>
   ''' Doubles each single quote so the value can sit inside a '...' SQL literal: it's becomes
   ''' it''s.
   ''' </summary>
   Private Function SqlEscape(value As String) As String
       Return Replace(value, "'", "''")
   End Function
End Class
