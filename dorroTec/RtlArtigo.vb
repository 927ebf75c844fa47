''' <summary>
''' Article. DataUltAlteracao is the date of its last change.
''' </summary>
<DataContract()>
Public Class RtlArtigo
    Inherits RtlResult

    ''' <summary>
    ''' Article code. RtlArtigos looks an article up by this value and passes the same code when it
    ''' reads the article's sizes, colours, combinations, barcodes and stock. Like every class here,
    ''' this one inherits RtlResult, so an element can carry a Type and Message; RtlArtigos uses
    ''' that to return a not-found error inside a list.
    ''' </summary>
    Private _CODIGO As String
    Private _DESCRICAO As String
    Private _FAMILIA As String
    ''' <summary>
    ''' A Date cannot be Nothing, so an article whose date is never set reads as Date.MinValue
    ''' rather than as an empty value.
    ''' </summary>
    Private _DATAULTALTERACAO As Date

    ''' <summary>
    ''' The DataContract serializer writes only the members marked DataMember, so these properties
    ''' go out under their own names and the private fields are not written separately.
    ''' </summary>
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
    Public Property Descricao As String
        Get
            Return _DESCRICAO
        End Get
        Set(value As String)
            _DESCRICAO = value
        End Set
    End Property

    <DataMember()>
    Public Property Familia As String
        Get
            Return _FAMILIA
        End Get
        Set(value As String)
            _FAMILIA = value
        End Set
    End Property

    <DataMember()>
    Public Property DataUltAlteracao As Date
        Get
            Return _DATAULTALTERACAO
        End Get
        Set(value As Date)
            _DATAULTALTERACAO = value
        End Set
    End Property

End Class

''' <summary>
''' A size, by its numeric id.
''' </summary>
<DataContract()>
Public Class RtlTamanho
    Inherits RtlResult

    ''' <summary>
    ''' Integer id, so a size that was never filled reads as 0, not Nothing.
    ''' </summary>
    Private _TAMANHOID As Integer
    Private _DESCRICAO As String

    ''' <summary>
    ''' RtlArtigos returns this type both for the full size list, where it passes Nothing, and for
    ''' the sizes of one article, where it passes the code.
    ''' </summary>
    <DataMember()>
    Public Property TamanhoId As Integer
        Get
            Return _TAMANHOID
        End Get
        Set(value As Integer)
            _TAMANHOID = value
        End Set
    End Property

    <DataMember()>
    Public Property Descricao As String
        Get
            Return _DESCRICAO
        End Get
        Set(value As String)
            _DESCRICAO = value
        End Set
    End Property

End Class

''' <summary>
''' A colour, by its numeric id.
''' </summary>
<DataContract()>
Public Class RtlCor
    Inherits RtlResult

    ''' <summary>
    ''' Integer id, so a colour that was never filled reads as 0; the full colour list and the
    ''' per-article colour list both return this type.
    ''' </summary>
    Private _CORID As Integer
    Private _DESCRICAO As String

    <DataMember()>
    Public Property CorId As Integer
        Get
            Return _CORID
        End Get
        Set(value As Integer)
            _CORID = value
        End Set
    End Property

    <DataMember()>
    Public Property Descricao As String
        Get
            Return _DESCRICAO
        End Get
        Set(value As String)
            _DESCRICAO = value
        End Set
    End Property

End Class

''' <summary>
''' One size and colour an article is made in.
''' </summary>
<DataContract()>
Public Class RtlArtigoCombinacao
    Inherits RtlResult

    ''' <summary>
    ''' Article code as a String, the same kind of value RtlArtigos takes as Codigo.
    ''' </summary>
    Private _ARTIGO As String
    ''' <summary>
    ''' Same Integer id type as RtlTamanho.TamanhoId. RtlArtigos can return these rows sorted by
    ''' colour then size, or by size then colour.
    ''' </summary>
    Private _TAMANHOID As Integer
    Private _CORID As Integer

    <DataMember()>
    Public Property Artigo As String
        Get
            Return _ARTIGO
        End Get
        Set(value As String)
            _ARTIGO = value
        End Set
    End Property

    <DataMember()>
    Public Property TamanhoId As Integer
        Get
            Return _TAMANHOID
        End Get
        Set(value As Integer)
            _TAMANHOID = value
        End Set
    End Property

    <DataMember()>
    Public Property CorId As Integer
        Get
            Return _CORID
        End Get
        Set(value As Integer)
            _CORID = value
        End Set
    End Property

End Class

''' <summary>
''' A barcode of one size and colour of an article.
''' </summary>
<DataContract()>
Public Class RtlArtigoCodBarras
    Inherits RtlResult

    ''' <summary>
    ''' Artigo, TamanhoId and CorId are the three values RtlArtigos.ArtigoCodBarrasGet filters on,
    ''' so each barcode row names the variant it belongs to.
    ''' </summary>
    Private _ARTIGO As String
    Private _TAMANHOID As Integer
    Private _CORID As Integer
    ''' <summary>
    ''' Kept as a String, so leading zeros in a barcode are not lost as they would be in a number.
    ''' </summary>
    Private _CODBARRAS As String

    <DataMember()>
    Public Property Artigo As String
        Get
            Return _ARTIGO
        End Get
        Set(value As String)
            _ARTIGO = value
        End Set
    End Property

    <DataMember()>
    Public Property TamanhoId As Integer
        Get
            Return _TAMANHOID
        End Get
        Set(value As Integer)
            _TAMANHOID = value
        End Set
    End Property

    <DataMember()>
    Public Property CorId As Integer
        Get
            Return _CORID
        End Get
        Set(value As Integer)
            _CORID = value
        End Set
    End Property

    <DataMember()>
    Public Property CodBarras As String
        Get
            Return _CODBARRAS
        End Get
        Set(value As String)
            _CODBARRAS = value
        End Set
    End Property

End Class

''' <summary>
''' Stock of one size and colour of an article in one warehouse.
''' </summary>
<DataContract()>
Public Class RtlArtigoExistencia
    Inherits RtlResult

    ''' <summary>
    ''' One row per article, size, colour and warehouse, as returned by
    ''' RtlArtigos.ArtigoExistenciaArmazensGet for a given article, size and colour.
    ''' </summary>
    Private _ARTIGO As String
    Private _TAMANHOID As Integer
    Private _CORID As Integer
    ''' <summary>
    ''' Warehouse code as text. RtlArtigos.ArmazemDefault gives the one configured for sales
    ''' documents.
    ''' </summary>
    Private _ARMAZEM As String
    ''' <summary>
    ''' Double, so fractional and negative quantities can be held; nothing here limits the range.
    ''' </summary>
    Private _QUANTIDADE As Double

    <DataMember()>
    Public Property Artigo As String
        Get
            Return _ARTIGO
        End Get
        Set(value As String)
            _ARTIGO = value
        End Set
    End Property

    <DataMember()>
    Public Property TamanhoId As Integer
        Get
            Return _TAMANHOID
        End Get
        Set(value As Integer)
            _TAMANHOID = value
        End Set
    End Property

    <DataMember()>
    Public Property CorId As Integer
        Get
            Return _CORID
        End Get
        Set(value As Integer)
            _CORID = value
        End Set
    End Property

    <DataMember()>
    Public Property Armazem As String
        Get
            Return _ARMAZEM
        End Get
        Set(value As String)
            _ARMAZEM = value
        End Set
    End Property

    <DataMember()>
    Public Property Quantidade As Double
        Get
            Return _QUANTIDADE
        End Get
        Set(value As Double)
            _QUANTIDADE = value
        End Set
    End Property

End Class
