// Sostituto del servizio web del back office per le prove, non il servizio: su 127.0.0.1:PORTA risponde 200
// a ogni richiesta e scrive il corpo di ogni POST in un nuovo file della CARTELLA.
// Avvio: dotnet run --project stubs/BackOffice -- PORTA CARTELLA
using System.Net;

var ascolto = new HttpListener();
ascolto.Prefixes.Add($"http://127.0.0.1:{args[0]}/");
ascolto.Start();
while (true)
{
    var contesto = ascolto.GetContext();
    if (contesto.Request.HttpMethod == "POST")
    {
        using var file = File.Create(Path.Combine(args[1], $"{DateTime.Now:yyyyMMdd-HHmmss}-{Guid.NewGuid():N}.json"));
        contesto.Request.InputStream.CopyTo(file);
    }
    contesto.Response.StatusCode = 200;
    contesto.Response.Close();
}
