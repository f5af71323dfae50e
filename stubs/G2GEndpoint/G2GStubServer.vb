' STAND-IN for the G2G eRecording endpoint, which can't be had here. It answers the SOAP 1.1 call
' that the WCF client (BasicHttpBinding, contract IG2GEndpoint, operation SubmitPackage) makes.
Imports System.IO
Imports System.Net
Imports BitMiracle.LibTiff.Classic

' Accepts a package whose PRIA XML is well formed and whose images are all CCITT group 4 TIFFs; refuses any other, saying why.
Public Class G2GStubServer
    Implements IDisposable

    Private Shared ReadOnly _ns As XNamespace = "urn:docupro:g2g"
    Private ReadOnly _listener As New HttpListener()

    ' Listens on the prefix, e.g. "http://127.0.0.1:8085/g2g/".
    Public Sub New(prefix As String)
        _listener.Prefixes.Add(prefix)
        _listener.Start()
        Task.Run(AddressOf _ServeAsync)
    End Sub

    Private Async Function _ServeAsync() As Task
        While _listener.IsListening
            Dim context = Await _listener.GetContextAsync()
            Try
                Dim answer = _Decide(XDocument.Load(context.Request.InputStream).Descendants(_ns + "SubmitPackage").Single())
                context.Response.ContentType = "text/xml; charset=utf-8"
                Await context.Response.OutputStream.WriteAsync(Text.Encoding.UTF8.GetBytes(<s:Envelope xmlns:s="http://schemas.xmlsoap.org/soap/envelope/"><s:Body>
                    <SubmitPackageResponse xmlns="urn:docupro:g2g"><SubmitPackageResult><%= answer %></SubmitPackageResult></SubmitPackageResponse></s:Body></s:Envelope>.ToString()))
            Catch ex As Exception
                context.Response.StatusCode = 400 ' a request it can't read
            End Try
            context.Response.Close()
        End While
    End Function

    Private Function _Decide(request As XElement) As String
        Dim value = Function(name As String) request.Element(_ns + name)
        Dim id = value("packageId").Value, images = value("images").Elements().Select(Function(e) Convert.FromBase64String(e.Value)).ToList()
        Dim problem As String = Nothing
        Try
            XDocument.Parse(value("packageXml").Value)
        Catch ex As Xml.XmlException
            problem = "The PRIA XML is missing or not well formed."
        End Try
        If images.Count = 0 Then problem = If(problem, "The package has no images.")
        Dim bad = value("imageNames").Elements().Where(Function(n, i) Not _IsGroup4Tiff(images(i))).FirstOrDefault()
        If bad IsNot Nothing Then problem = If(problem, $"The image {bad.Value} is not a CCITT group 4 TIFF.")
        Return <G2GResponse><PackageId><%= id %></PackageId><Status><%= If(problem Is Nothing, "Accepted", "Refused") %></Status><Message><%= problem %></Message></G2GResponse>.ToString()
    End Function

    Private Shared Function _IsGroup4Tiff(data As Byte()) As Boolean
        Using image = Tiff.ClientOpen("image", "r", New MemoryStream(data), New TiffStream())
            Return image IsNot Nothing AndAlso Enumerable.Range(0, image.NumberOfDirectories()).All(Function(page) image.SetDirectory(CShort(page)) AndAlso image.GetFieldDefaulted(TiffTag.COMPRESSION)(0).ToInt() = Compression.CCITTFAX4)
        End Using
    End Function

    ' dotnet run --project stubs/G2GEndpoint -- [port]: serves http://127.0.0.1:port/g2g/ until Ctrl+C.
    Public Shared Sub Main(args As String())
        Dim prefix As String = $"http://127.0.0.1:{If(args.Length > 0, args(0), "8085")}/g2g/"
        Using New G2GStubServer(prefix)
            Console.WriteLine($"G2G stand-in listening on {prefix}")
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
