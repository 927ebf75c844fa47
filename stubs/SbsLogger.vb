' Stand-in for the ERP maker's diagnostics library (velvovoXGCOOperDiag), which is not to be had:
' SbsLogger writes one row per entry into the log table [UX_velvovoRTLLog] (columns of SysLog) of
' the database its connection string names.

Namespace velvovoXGCOOperDiag

    Public Enum ServiceOperationStatus
        Error_operation = 3
    End Enum

    Public Class SbsLogger

        Public Enum LogEntryType
            EntryInformation
            EntryError
        End Enum

        Private ReadOnly mConnectionString As String
        Private ReadOnly mOrigem As String
        Private ReadOnly mUtilizador As String

        Public Sub New(connectionString As String, origem As String, utilizador As String)
            mConnectionString = connectionString
            mOrigem = origem
            mUtilizador = utilizador
        End Sub

        Public Sub WriteEntry(message As String, activo As Boolean)
            WriteEntry(message, LogEntryType.EntryInformation, 0, activo)
        End Sub

        Public Sub WriteEntry(message As String, tipo As LogEntryType, activo As Boolean)
            WriteEntry(message, tipo, 0, activo)
        End Sub

        ''' <summary>
        ''' Writes nothing when activo is False.
        ''' </summary>
        Public Sub WriteEntry(message As String, tipo As LogEntryType, identificador As Integer, activo As Boolean)
            If Not activo Then Exit Sub
            Using cn As New SqlConnection(mConnectionString)
                Dim cmd As New SqlCommand("INSERT INTO [UX_velvovoRTLLog] ([DataCriacao],[Tipo],[Message],[Identificador],[Origem],[Utilizador]) VALUES (GETDATE(), @Tipo, @Message, @Identificador, @Origem, @Utilizador)", cn)
                cmd.Parameters.AddWithValue("@Tipo", CInt(tipo))
                cmd.Parameters.AddWithValue("@Message", If(message, ""))
                cmd.Parameters.AddWithValue("@Identificador", identificador)
                cmd.Parameters.AddWithValue("@Origem", mOrigem)
                cmd.Parameters.AddWithValue("@Utilizador", mUtilizador)
                cn.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
