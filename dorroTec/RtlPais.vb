' Holds a country record of a Pais code and a Nome, plus the RtlResult status fields.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.ComponentModel.DataAnnotations

<DataContract()>
Public Class RtlPais
    Inherits RtlResult

    Private _PAIS As String

    ''' <summary>
    ''' Pais is the Key member, limited to three characters, but the limit applies only when a
    ''' validator runs.
    ''' </summary>
    <DataMember()>
    <StringLength(3), Key()>
    Public Property Pais As String
        Get
            Return _PAIS
        End Get
        Set(value As String)
            _PAIS = value
        End Set
    End Property

    Private _NOME As String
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
End Class
