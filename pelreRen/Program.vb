''' <summary>
''' The service program: ValsavanApi over SOAP at /ValsavanApi.svc, at the address given with --urls.
''' </summary>
Public Module Program

    Public Sub Main(args As String())
        Servico(args).Run()
    End Sub

    ''' <summary>
    ''' The web application, ready to start. The code pages make Chr(254) and Chr(255) those of code
    ''' page 1252, and numbers are read and written with the ERP's pt-PT comma decimal.
    ''' </summary>
    Public Function Servico(args As String()) As WebApplication
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("pt-PT")
        CultureInfo.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
        Dim builder As WebApplicationBuilder = WebApplication.CreateBuilder(args)
        builder.Services.AddSoapCore()
        builder.Services.AddTransient(Of ValsavanApi)()
        Dim app As WebApplication = builder.Build()
        CType(app, IApplicationBuilder).Use(AddressOf WsdlComNomesSimples)
        CType(app, IApplicationBuilder).UseSoapEndpoint(Of ValsavanApi)("/ValsavanApi.svc", New SoapEncoderOptions(), SoapSerializer.DataContractSerializer)
        Return app
    End Function

    ''' <summary>
    ''' SoapCore names the type of a ByRef parameter with its "&amp;" (RtlCliente&amp;), which no WSDL
    ''' reader takes, and has no setting for it: the ?wsdl answer is served with the plain type name.
    ''' </summary>
    Private Async Function WsdlComNomesSimples(contexto As HttpContext, seguinte As RequestDelegate) As Task
        If Not contexto.Request.Query.ContainsKey("wsdl") Then
            Await seguinte(contexto)
            Return
        End If
        Dim original As IO.Stream = contexto.Response.Body
        Using wsdl As New IO.MemoryStream()
            contexto.Response.Body = wsdl
            Await seguinte(contexto)
            contexto.Response.Body = original
            Dim texto As String = Encoding.UTF8.GetString(wsdl.ToArray()).Replace("&amp;""", """")
            contexto.Response.ContentLength = Encoding.UTF8.GetByteCount(texto)
            Await contexto.Response.WriteAsync(texto)
        End Using
    End Function

End Module
