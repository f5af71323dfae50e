' STAND-IN for the G2G eRecording endpoint, which can't be had here. It answers the SOAP 1.1 call
' that a WCF client over a BasicHttpBinding makes (contract IG2GEndpoint, operation SubmitPackage,
' namespace urn:docupro:g2g) on a loopback address.
Imports System.Net
Imports System.Xml

''' <summary>
''' Accepts a package whose PRIA XML is well formed, that has images, all of them TIFFs with CCITT
''' group 4 pages, and whose id it has not accepted before; refuses any other, saying why.
''' </summary>
Public Class G2GStubServer
    Implements IDisposable

    Private Shared ReadOnly _ns As XNamespace = "urn:docupro:g2g"
    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _accepted As New List(Of String)

    ''' <summary>Starts listening on the prefix, e.g. "http://127.0.0.1:8085/g2g/".</summary>
    Public Sub New(prefix As String)
        _listener.Prefixes.Add(prefix)
        _listener.Start()
        Task.Run(AddressOf _ServeAsync)
    End Sub

    Public ReadOnly Property AcceptedPackages As List(Of String)
        Get
            SyncLock _accepted
                Return _accepted.ToList()
            End SyncLock
        End Get
    End Property

    Private Async Function _ServeAsync() As Task
        Do
            Dim context As HttpListenerContext
            Try
                context = Await _listener.GetContextAsync()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try
            Dim content As XElement
            Try
                Dim request = XDocument.Load(context.Request.InputStream).Descendants(_ns + "SubmitPackage").Single()
                content = <SubmitPackageResponse xmlns="urn:docupro:g2g"><SubmitPackageResult><%= _Decide(request) %></SubmitPackageResult></SubmitPackageResponse>
            Catch ex As Exception
                context.Response.StatusCode = 500
                content = <s:Fault xmlns:s="http://schemas.xmlsoap.org/soap/envelope/"><faultcode>s:Client</faultcode><faultstring><%= ex.Message %></faultstring></s:Fault>
            End Try
            Dim body = Text.Encoding.UTF8.GetBytes(<s:Envelope xmlns:s="http://schemas.xmlsoap.org/soap/envelope/"><s:Body><%= content %></s:Body></s:Envelope>.ToString())
            context.Response.ContentType = "text/xml; charset=utf-8"
            Await context.Response.OutputStream.WriteAsync(body)
            context.Response.Close()
        Loop
    End Function

    Private Function _Decide(request As XElement) As String
        Dim packageId = request.Element(_ns + "packageId").Value
        Dim names = request.Element(_ns + "imageNames").Elements().Select(Function(e) e.Value).ToList()
        Dim images = request.Element(_ns + "images").Elements().Select(Function(e) Convert.FromBase64String(e.Value)).ToList()
        Dim problem As String = Nothing
        Try
            XDocument.Parse(request.Element(_ns + "packageXml").Value)
        Catch ex As XmlException
            problem = "The PRIA XML is missing or not well formed."
        End Try
        If problem Is Nothing AndAlso images.Count = 0 Then problem = "The package has no images."
        Dim bad = names.Where(Function(n, i) Not _IsGroup4Tiff(images(i))).FirstOrDefault()
        If problem Is Nothing AndAlso bad IsNot Nothing Then problem = $"The image {bad} is not a CCITT group 4 TIFF."
        SyncLock _accepted
            If problem Is Nothing AndAlso _accepted.Contains(packageId) Then problem = "The package was accepted before."
            If problem Is Nothing Then _accepted.Add(packageId)
        End SyncLock
        Return <G2GResponse><PackageId><%= packageId %></PackageId><Status><%= If(problem Is Nothing, "Accepted", "Refused") %></Status>
                   <Message><%= If(problem, $"{images.Count} image(s) received.") %></Message></G2GResponse>.ToString()
    End Function

    ''' <summary>True when the bytes are a TIFF and every page's compression (tag 259) is 4.</summary>
    Private Shared Function _IsGroup4Tiff(data As Byte()) As Boolean
        If data.Length < 8 OrElse Not (data(0) = data(1) AndAlso (data(0) = &H49 OrElse data(0) = &H4D)) Then Return False
        Dim read = Function(at As Long, size As Integer) Enumerable.Range(0, size).Sum(Function(i) CLng(data(CInt(at) + i)) << (8 * If(data(0) = &H49, i, size - 1 - i)))
        Dim page As Long = read(4, 4), pages As Integer = 0
        While page > 0 AndAlso page + 2 <= data.Length
            Dim count = CInt(read(page, 2))
            If Not Enumerable.Range(0, count).Any(Function(e) read(page + 2 + e * 12, 2) = 259 AndAlso read(page + 10 + e * 12, 2) = 4) Then Return False
            pages += 1
            page = read(page + 2 + count * 12, 4)
        End While
        Return pages > 0 AndAlso read(2, 2) = 42
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
