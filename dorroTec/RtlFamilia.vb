' Holds one family record: a Codigo identifying it, a Nome, a Pai code, a Nivel and a last-change
' date. It inherits RtlResult, so the Type, Message and Erro fields travel with it.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.ComponentModel.DataAnnotations
<DataContract()>
Public Class RtlFamilia
    Inherits RtlResult

    Private _CODIGO As String
    Private _NOME As String
    Private _NIVEL As Integer
    Private _PAI As String
    Private _DTULTALTERACAO As DateTime

    ''' <summary>
    ''' Key marks Codigo as the identifying member for DataAnnotations-aware consumers.
    ''' StringLength(6) is checked only by validation, not by the setter.
    ''' </summary>
    <DataMember()>
    <StringLength(6), Key()>
    Public Property Codigo As String
        Get
            Return _CODIGO
        End Get
        Set(value As String)
            _CODIGO = value
        End Set
    End Property

    <DataMember()>
    <StringLength(255)>
    Public Property Nome As String
        Get
            Return _NOME
        End Get
        Set(value As String)
            _NOME = value
        End Set
    End Property

    ''' <summary>
    ''' Pai has the same six-character limit as Codigo. Nothing here checks that it names an
    ''' existing family or that it agrees with Nivel.
    ''' </summary>
    <DataMember()>
    <StringLength(6)>
    Public Property Pai As String
        Get
            Return _PAI
        End Get
        Set(value As String)
            _PAI = value
        End Set
    End Property

    <DataMember()>
    Public Property Nivel As Integer
        Get
            Return _NIVEL
        End Get
        Set(value As Integer)
            _NIVEL = value
        End Set
    End Property
    ''' <summary>
    ''' Date is VB's alias for DateTime, so an unset value is DateTime.MinValue, not Nothing.
    ''' </summary>
    <DataMember()>
    Public Property DataUltAlteracao As Date
        Get
            Return _DTULTALTERACAO
        End Get
        Set(value As Date)
            _DTULTALTERACAO = value
        End Set
    End Property

End Class
