''' <summary>
''' Customer as the ERP keeps it. The *Descr members carry the names of the country, salesman and zone
''' codes; UserId and PassWord are the customer's web login.
''' </summary>
<DataContract()>
Public Class RtlCliente
    Inherits RtlResult

    ''' <summary>
    ''' Filled from CustomerID by CopyClienteFromGCRowToEntity in RtlClientes. New customers get a
    ''' numeric code, which is stored here as plain digits.
    ''' </summary>
    Private _CODIGO As String
    Private _NOME As String
    Private _MORADA As String
    Private _LOCALIDADE As String
    Private _CODIGOPOSTAL As String
    Private _PAIS As String
    ''' <summary>
    ''' PaisDescr, VendedorDescr and ZonaGeograficaDescr are read from their own columns of the same
    ''' query row as the codes; setting a code here does not update its description.
    ''' </summary>
    Private _PAISDESCR As String
    ''' <summary>
    ''' Filled from FederalTaxID. ClientePorNifGet matches this value exactly, after doubling any
    ''' single quote.
    ''' </summary>
    Private _NUMEROCONTRIBUINTE As String
    ''' <summary>
    ''' Filled from Telephone1. ClientePorTelefone finds a customer only on exact equality with this
    ''' text.
    ''' </summary>
    Private _TELEFONE As String
    ''' <summary>
    ''' Filled from MobileTelephone1 and searched by ClientePorTeleMovel in the same exact way.
    ''' </summary>
    Private _TELEMOVEL As String
    Private _FAX As String
    ''' <summary>
    ''' Filled from EmailAddress. ClientePorEmailGet matches it exactly and takes the first row when
    ''' several customers share an address.
    ''' </summary>
    Private _EMAIL As String
    Private _SITIO As String
    ''' <summary>
    ''' Filled from CustomerLevel. When a new customer's Grupo is "U" in either case, ClienteInsert
    ''' takes its code from the ClienteUnii* range instead of the ClienteNovo* range in one of its
    ''' numbering modes.
    ''' </summary>
    Private _GRUPO As String
    ''' <summary>
    ''' The inverse of the ActiveParty column: True when that column is not True.
    ''' </summary>
    Private _INACTIVO As Boolean
    ''' <summary>
    ''' Filled from PriceLineID; a null column gives 0.
    ''' </summary>
    Private _LINHAPRECOS As Integer
    ''' <summary>
    ''' Filled from GlobalDiscount and Plafond from LimitPurchaseValue; both fall back to 0 when the
    ''' column is null.
    ''' </summary>
    Private _DESCONTOCABECALHO As Double
    Private _PLAFOND As Double
    ''' <summary>
    ''' ModoExpedicao, ModoPagamento and RegraVencimento hold the CarrierID, TenderID and PaymentID
    ''' codes as text.
    ''' </summary>
    Private _MODOEXPEDICAO As String
    Private _MODOPAGAMENTO As String
    Private _REGRAVENCIMENTO As String
    ''' <summary>
    ''' Filled from Comments. ClienteCreate copies this from the default customer along with the
    ''' other fields it does not blank.
    ''' </summary>
    Private _OBSERVACOES As String
    Private _VENDEDOR As String
    Private _VENDEDORDESCR As String
    Private _ZONAGEOGRAFICA As String
    Private _ZONAGEOGRAFICADESCR As String
    ''' <summary>
    ''' UserId and PassWord come from IntranetUsername and IntranetPassword.
    ''' ClientePorAutenticacaoGet compares both, as stored text, inside its query.
    ''' </summary>
    Private _USERID As String
    ''' <summary>
    ''' RtlClientes.DisplayDataClass prints *** for this member when it logs a customer.
    ''' </summary>
    Private _PASSWORD As String

    <DataMember()>
    Public Property Codigo As String
        Get
            Return _CODIGO
        End Get
        Set(value As String)
            _CODIGO = value
        End Set
    End Property

    <DataMember()>
    Public Property Nome As String
        Get
            Return _NOME
        End Get
        Set(value As String)
            _NOME = value
        End Set
    End Property

    <DataMember()>
    Public Property Morada As String
        Get
            Return _MORADA
        End Get
        Set(value As String)
            _MORADA = value
        End Set
    End Property

    <DataMember()>
    Public Property Localidade As String
        Get
            Return _LOCALIDADE
        End Get
        Set(value As String)
            _LOCALIDADE = value
        End Set
    End Property

    <DataMember()>
    Public Property CodigoPostal As String
        Get
            Return _CODIGOPOSTAL
        End Get
        Set(value As String)
            _CODIGOPOSTAL = value
        End Set
    End Property

    <DataMember()>
    Public Property Pais As String
        Get
            Return _PAIS
        End Get
        Set(value As String)
            _PAIS = value
        End Set
    End Property

    <DataMember()>
    Public Property PaisDescr As String
        Get
            Return _PAISDESCR
        End Get
        Set(value As String)
            _PAISDESCR = value
        End Set
    End Property

    <DataMember()>
    Public Property NumeroContribuinte As String
        Get
            Return _NUMEROCONTRIBUINTE
        End Get
        Set(value As String)
            _NUMEROCONTRIBUINTE = value
        End Set
    End Property

    <DataMember()>
    Public Property Telefone As String
        Get
            Return _TELEFONE
        End Get
        Set(value As String)
            _TELEFONE = value
        End Set
    End Property

    <DataMember()>
    Public Property TeleMovel As String
        Get
            Return _TELEMOVEL
        End Get
        Set(value As String)
            _TELEMOVEL = value
        End Set
    End Property

    <DataMember()>
    Public Property Fax As String
        Get
            Return _FAX
        End Get
        Set(value As String)
            _FAX = value
        End Set
    End Property

    <DataMember()>
    Public Property Email As String
        Get
            Return _EMAIL
        End Get
        Set(value As String)
            _EMAIL = value
        End Set
    End Property

    <DataMember()>
    Public Property Sitio As String
        Get
            Return _SITIO
        End Get
        Set(value As String)
            _SITIO = value
        End Set
    End Property

    <DataMember()>
    Public Property Grupo As String
        Get
            Return _GRUPO
        End Get
        Set(value As String)
            _GRUPO = value
        End Set
    End Property

    <DataMember()>
    Public Property Inactivo As Boolean
        Get
            Return _INACTIVO
        End Get
        Set(value As Boolean)
            _INACTIVO = value
        End Set
    End Property

    <DataMember()>
    Public Property LinhaPrecos As Integer
        Get
            Return _LINHAPRECOS
        End Get
        Set(value As Integer)
            _LINHAPRECOS = value
        End Set
    End Property

    <DataMember()>
    Public Property DescontoCabecalho As Double
        Get
            Return _DESCONTOCABECALHO
        End Get
        Set(value As Double)
            _DESCONTOCABECALHO = value
        End Set
    End Property

    <DataMember()>
    Public Property Plafond As Double
        Get
            Return _PLAFOND
        End Get
        Set(value As Double)
            _PLAFOND = value
        End Set
    End Property

    <DataMember()>
    Public Property ModoExpedicao As String
        Get
            Return _MODOEXPEDICAO
        End Get
        Set(value As String)
            _MODOEXPEDICAO = value
        End Set
    End Property

    <DataMember()>
    Public Property ModoPagamento As String
        Get
            Return _MODOPAGAMENTO
        End Get
        Set(value As String)
            _MODOPAGAMENTO = value
        End Set
    End Property

    <DataMember()>
    Public Property RegraVencimento As String
        Get
            Return _REGRAVENCIMENTO
        End Get
        Set(value As String)
            _REGRAVENCIMENTO = value
        End Set
    End Property

    <DataMember()>
    Public Property Observacoes As String
        Get
            Return _OBSERVACOES
        End Get
        Set(value As String)
            _OBSERVACOES = value
        End Set
    End Property

    <DataMember()>
    Public Property Vendedor As String
        Get
            Return _VENDEDOR
        End Get
        Set(value As String)
            _VENDEDOR = value
        End Set
    End Property

    <DataMember()>
    Public Property VendedorDescr As String
        Get
            Return _VENDEDORDESCR
        End Get
        Set(value As String)
            _VENDEDORDESCR = value
        End Set
    End Property

    <DataMember()>
    Public Property ZonaGeografica As String
        Get
            Return _ZONAGEOGRAFICA
        End Get
        Set(value As String)
            _ZONAGEOGRAFICA = value
        End Set
    End Property

    <DataMember()>
    Public Property ZonaGeograficaDescr As String
        Get
            Return _ZONAGEOGRAFICADESCR
        End Get
        Set(value As String)
            _ZONAGEOGRAFICADESCR = value
        End Set
    End Property

    <DataMember()>
    Public Property UserId As String
        Get
            Return _USERID
        End Get
        Set(value As String)
            _USERID = value
        End Set
    End Property

    ''' <summary>
    ''' Marked DataMember like every other member, so the stored password is serialized with each
    ''' customer returned.
    ''' </summary>
    <DataMember()>
    Public Property PassWord As String
        Get
            Return _PASSWORD
        End Get
        Set(value As String)
            _PASSWORD = value
        End Set
    End Property

End Class
