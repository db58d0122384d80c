' Stand-in for the five brokers' web sites (SBI, Monex, Nomura, Mizuho, au Kabucom), which cannot be
' reached from here. One Kestrel program serves HTTPS on port 443 of BROKERS_ADDRESS (127.0.0.1 unless
' set), with a self-signed certificate made at start, and hands each request to the broker whose host it
' names. Chromium reaches it with --host-resolver-rules="MAP * <address>" --ignore-certificate-errors,
' so no URL in src changes. Accounts, offerings and lottery outcomes come from brokers.json beside it;
' applications and sessions are kept in memory. GET /stub/state on any broker host gives that broker's
' sessions and applications as JSON, for the tests.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.Extensions.Logging

Module Program

    Sub Main(args As String())
        Dim address As String = If(Environment.GetEnvironmentVariable("BROKERS_ADDRESS"), "127.0.0.1")
        Dim data As JsonNode = JsonNode.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "brokers.json")))
        Dim brokers As Broker() = {New Sbi(data("sbi")), New Monex(data("monex")), New Nomura(data("nomura")),
                                   New Mizuho(data("mizuho")), New Kabucom(data("kabucom"))}

        Dim builder As WebApplicationBuilder = WebApplication.CreateBuilder(args)
        builder.Logging.ClearProviders()
        Dim certificate As X509Certificate2 = MakeCertificate()
        builder.WebHost.ConfigureKestrel(Sub(kestrel) kestrel.Listen(IPAddress.Parse(address), 443, Sub(listen) listen.UseHttps(certificate)))
        Dim app As WebApplication = builder.Build()
        app.Run(Function(ctx As HttpContext)
                    Dim host As String = ctx.Request.Host.Host.ToLowerInvariant()
                    Dim broker As Broker = brokers.FirstOrDefault(Function(b) b.Serves(host))
                    If broker Is Nothing Then
                        ctx.Response.StatusCode = 404
                        Return Task.CompletedTask
                    End If
                    If ctx.Request.Path.Value = "/stub/state" Then Return broker.WriteState(ctx)
                    Return broker.Serve(ctx)
                End Function)
        System.Console.WriteLine("brokers stand-in on https://" & address & ":443")
        app.Run()
    End Sub

    Private Function MakeCertificate() As X509Certificate2
        Using key As RSA = RSA.Create(2048)
            Dim request As New CertificateRequest("CN=brokers stand-in", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Using made As X509Certificate2 = request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(1))
                Return X509CertificateLoader.LoadPkcs12(made.Export(X509ContentType.Pfx), Nothing)
            End Using
        End Using
    End Function

End Module
