''' <summary>
''' Countries, read from the ERP's database. A code that does not exist comes back with Type error.
''' </summary>
Public Class RtlPaises

    Private gl_Settings As WsSettings = Nothing

    Public Sub New()
        gl_Settings = New WsSettings
        RtlHlpDb.mDbVersao = gl_Settings.DBModo
        RtlHlpDb.mDbDataBase = gl_Settings.DBBaseDados
        RtlHlpDb.mDbPassword = gl_Settings.DBPassword
        RtlHlpDb.mDbServer = gl_Settings.DBServer
        RtlHlpDb.mDbUserId = gl_Settings.DBUser
    End Sub

    Public Function PaisGet(Codigo As String) As RtlPais
        Return RtlHlpDb.Um(Of RtlPais)(RtlHlpDb.PaisGet(Codigo), "PaisGet Erro:: Pais com o Codigo <" & Codigo & "> não existe.")
    End Function

    Public Function PaisesGet(DesdeExclusive As String, MaxElementos As Integer) As List(Of RtlPais)
        Return RtlHlpDb.ParaLista(Of RtlPais)(RtlHlpDb.PaisesGet(DesdeExclusive, MaxElementos))
    End Function

End Class
