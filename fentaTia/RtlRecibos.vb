' Gives callers a receipt service that reads, inserts and builds receipt documents through
' RtlRetailApi. The constructors read WsSettings once and copy its database values into RtlHlpDb
' fields, which are reached through the type rather than an instance, so each new instance
' overwrites them for all users. Each receipt call builds its own RtlRetailApi from the stored
' settings. Failures come back as result objects of type Error rather than as thrown exceptions.
Imports System
Imports dorroTec
Imports velvovoXGCOOperDiag.SbsLogger

Public Class RtlRecibos
    Implements IDisposable

#Region "IDisposable Support"

    Private disposed As Boolean = False
    Private gl_Settings As WsSettings = Nothing
    Private gl_Versao As String = ""
    Private gl_Log As SbsLogger = Nothing

    Public Sub New()
        MyBase.New()
        'ler configurações da conexão
        gl_Settings = New WsSettings
        ' These fields must be set before DbSysBuildConnectionString runs below, because the
        ' logger is given the connection string built from them.
        RtlHlpDb.mDbVersao = gl_Settings.DBModo
        RtlHlpDb.mDbDataBase = gl_Settings.DBBaseDados
        RtlHlpDb.mDbPassword = gl_Settings.DBPassword
        RtlHlpDb.mDbServer = gl_Settings.DBServer
        RtlHlpDb.mDbUserId = gl_Settings.DBUser
        gl_Log = New SbsLogger(RtlHlpDb.DbSysBuildConnectionString, "", "System")
    End Sub
    ''' <summary>
    ''' Does the same as the parameterless constructor, but also keeps the given version string.
    ''' </summary>
    Public Sub New(versao As String)
        MyBase.New()
        'ler configurações da conexão
        gl_Settings = New WsSettings
        RtlHlpDb.mDbVersao = gl_Settings.DBModo
        RtlHlpDb.mDbDataBase = gl_Settings.DBBaseDados
        RtlHlpDb.mDbPassword = gl_Settings.DBPassword
        RtlHlpDb.mDbServer = gl_Settings.DBServer
        RtlHlpDb.mDbUserId = gl_Settings.DBUser
        gl_Versao = versao
        gl_Log = New SbsLogger(RtlHlpDb.DbSysBuildConnectionString, "", "System")
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Nothing is released here; the flag only records that Dispose ran.
        If Not disposed Then
            If disposing Then
            End If
        End If
        disposed = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    Public Function ReciboGet(tpdoc As String, serie As String, numero As Double) As RtlDocumentoRecibo
        Dim res As RtlDocumentoRecibo
        Try
            ' A new API object is made on every call and given the connection string and service
            ' controller from the settings read in the constructor.
            Dim api As New RtlRetailApi
            api.mConnectionString = gl_Settings.ConnectionStringEx
            api.ServiceControler = gl_Settings.ServiceController
            res = api.RecibosGet(tpdoc, serie, numero)
        Catch ex As Exception
            res = New RtlDocumentoRecibo
            res.Type = EnumResultType.Error
            res.Message = ex.Message
            ' The inner exception's text goes on a second line, so an outer "A" with inner "B"
            ' gives "A", a newline, then "B".
            If Not IsNothing(ex.InnerException) Then
                res.Message += vbNewLine & ex.InnerException.Message
            End If
        Finally

        End Try
        Return res
    End Function


    Public Function ReciboInserir(doc As RtlDocumentoRecibo) As RtlDocumentoRecibo
        Dim res As RtlDocumentoRecibo = Nothing
        Try
            ' The caller's document is marked OK before the insert, clearing any earlier error
            ' state.
            doc.Type = EnumResultType.OK
            Dim api As New RtlRetailApi
            api.mConnectionString = gl_Settings.ConnectionStringEx
            api.ServiceControler = gl_Settings.ServiceController
            res = api.ReciboInsert(doc)

        Catch ex As Exception
            ' On failure, both the caller's doc and a new result object carry the Error type and
            ' the same message.
            doc.Type = EnumResultType.Error
            doc.Message = ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Message += vbNewLine & ex.InnerException.Message
            End If
            res = New RtlDocumentoRecibo
            res.Type = EnumResultType.Error
            res.Message = doc.Message
        Finally

        End Try
        Return res
    End Function

    Public Function ReciboCreate() As RtlDocumentoRecibo
        Return New RtlDocumentoRecibo
    End Function

    Public Function DocumentoCreateLine() As RtlDocumentoReciboLin
        Dim res As New RtlDocumentoReciboLin
        ' New lines start with status Ok, the same status DocumentoInsertLine sets.
        res.Status = RtlDocumentoReciboLin.enumLineReciboStatus.Ok
        Return res
    End Function

    Public Function DocumentoInsertLine(doc As RtlDocumentoRecibo, lin As RtlDocumentoReciboLin) As RtlDocumentoRecibo
        Try
            ' The line's status is forced to Ok whatever it held before. The same document object
            ' is changed and returned.
            lin.Status = RtlDocumentoReciboLin.enumLineReciboStatus.Ok
            doc.DocLines.Add(lin)
            doc.Type = EnumResultType.OK
            doc.Message = ""
        Catch ex As Exception
            ' If the add throws, for example because DocLines is Nothing, the error is reported on
            ' the document instead of being thrown.
            doc.Type = EnumResultType.Error
            doc.Message = "Erro ao inserir Linha. " + ex.Message
        End Try
        Return doc
    End Function

End Class
