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
        CType(app, IApplicationBuilder).UseSoapEndpoint(Of ValsavanApi)("/ValsavanApi.svc", New SoapEncoderOptions(), SoapSerializer.DataContractSerializer)
        Return app
    End Function

End Module
