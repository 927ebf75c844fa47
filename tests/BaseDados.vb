<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts on a fresh database built from stubs/erp.sql, with the code pages and the
''' culture that the program's start sets.
''' </summary>
Public MustInherit Class BaseDados

    Protected Sub New()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("pt-PT")
        CultureInfo.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
        SqliteConnection.ClearAllPools()
        IO.File.Delete("erp.db")
        Using cn As New SqliteConnection("Data Source=erp.db")
            cn.Open()
            Using cmd As SqliteCommand = cn.CreateCommand()
                cmd.CommandText = IO.File.ReadAllText("erp.sql")
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
