/*
 * Tests TransferHTTP.Upload against an HttpListener on a free loopback port. A background task
 * serves one request and records its method, authenticated user, query string and body. It replies
 * with fixed text that Upload must keep in ServerResponse. The other tests check that ErrorMessage
 * is set when the file or URL is bad.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Simple.Transfer;
using Xunit;

public class TransferHTTPTests
{
    static int FreePort()
    {
        // Binding port 0 makes the OS choose an unused port, which is read back and released for
        // HttpListener to use.
        var l = new TcpListener(IPAddress.Loopback, 0);
        l.Start();
        int port = ((IPEndPoint)l.LocalEndpoint).Port;
        l.Stop();
        return port;
    }

    [Theory]
    [InlineData(false)]
    [InlineData(true)]   // the server asks for Basic authentication
    public void Upload_PostsFileAndParameters_AndKeepsReply(bool auth)
    {
        string file = Path.GetTempFileName();
        File.WriteAllText(file, "payload-1234");
        int port = FreePort();
        using (var listener = new HttpListener())
        {
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            // With Basic authentication the listener answers an unauthenticated request with a
            // challenge itself. The client must resend with credentials, whose user name then
            // appears in ctx.User.
            if (auth) listener.AuthenticationSchemes = AuthenticationSchemes.Basic;
            listener.Start();
            string body = null, query = null, method = null, user = null;
            var server = Task.Run(() =>
            {
                // Serves exactly one request. The captured variables are read only after Upload
                // returns and the task is awaited.
                var ctx = listener.GetContext();
                method = ctx.Request.HttpMethod;
                user = ctx.User?.Identity.Name;
                query = ctx.Request.Url.Query;
                using (var r = new StreamReader(ctx.Request.InputStream)) body = r.ReadToEnd();
                byte[] reply = Encoding.UTF8.GetBytes("stored");
                ctx.Response.OutputStream.Write(reply, 0, reply.Length);
                ctx.Response.Close();
            });

            var http = new TransferHTTP { LocalFilePath = file, ConnectURL = $"http://127.0.0.1:{port}/", UploadURL = "up" };
            if (auth) { http.UserID = "scanner"; http.Password = "s3cret"; }
            // The expected query shows "id = 7" trimmed to id=7 and the entry without '=' dropped.
            string[] p = { "id = 7", "name=doc", "ignored" };
            http.SetParams(ref p);

            Assert.True(http.Upload(), http.ErrorMessage);
            // Waits at most 5 seconds; the assertions follow whether or not the task finished.
            server.Wait(5000);
            Assert.Equal("POST", method);
            Assert.Equal(auth ? "scanner" : null, user);
            Assert.Equal("?id=7&name=doc", query);
            Assert.Contains("payload-1234", body);
            Assert.Equal("stored", http.ServerResponse);
        }
    }

    [Fact]
    public void Upload_MissingFile_GivesFileNotFound()
    {
        var http = new TransferHTTP { LocalFilePath = "/no/such/file.bin", ConnectURL = "http://127.0.0.1:1/" };
        Assert.False(http.Upload());
        // The exact message shows that the missing file is what fails.
        Assert.Equal("File not found.", http.ErrorMessage);
    }

    [Theory]
    [InlineData("not a url ")]
    [InlineData("http://127.0.0.1:1/")]
    public void Upload_BadOrUnreachableUrl_SetsErrorMessage(string url)
    {
        string file = Path.GetTempFileName();
        var http = new TransferHTTP { LocalFilePath = file, ConnectURL = url, UploadURL = "x" };
        Assert.False(http.Upload());
        Assert.False(string.IsNullOrEmpty(http.ErrorMessage));
    }
}
