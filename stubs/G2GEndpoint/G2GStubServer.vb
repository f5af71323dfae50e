' STAND-IN for the G2G eRecording endpoint, which can't be had here. It answers the SOAP 1.1 call
' that the WCF client (BasicHttpBinding, contract IG2GEndpoint, operation SubmitPackage) makes.
Imports System.Net

''' <summary>
''' Accepts a package whose PRIA XML is well formed, that has images, all TIFFs with only CCITT
''' group 4 pages, and whose id it has not accepted before; refuses any other, saying why.
''' </summary>
Public Class G2GStubServer
    Implements IDisposable

    Private Shared ReadOnly _ns As XNamespace = "urn:docupro:g2g"
    Private ReadOnly _listener As New HttpListener()
    Public ReadOnly Property AcceptedPackages As New List(Of String)

    ''' <summary>Listens on the prefix, e.g. "http://127.0.0.1:8085/g2g/".</summary>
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
        Dim id = value("packageId").Value, names = value("imageNames").Elements().Select(Function(e) e.Value).ToList()
        Dim images = value("images").Elements().Select(Function(e) Convert.FromBase64String(e.Value)).ToList()
        Dim problem As String = Nothing
        Try
            XDocument.Parse(value("packageXml").Value)
        Catch ex As Xml.XmlException
            problem = "The PRIA XML is missing or not well formed."
        End Try
        If images.Count = 0 Then problem = If(problem, "The package has no images.")
        Dim bad = names.Where(Function(n, i) Not _IsGroup4Tiff(images(i))).FirstOrDefault()
        If bad IsNot Nothing Then problem = If(problem, $"The image {bad} is not a CCITT group 4 TIFF.")
        SyncLock AcceptedPackages
            If AcceptedPackages.Contains(id) Then problem = If(problem, "The package was accepted before.")
            If problem Is Nothing Then AcceptedPackages.Add(id)
        End SyncLock
        Return <G2GResponse><PackageId><%= id %></PackageId><Status><%= If(problem Is Nothing, "Accepted", "Refused") %></Status><Message><%= problem %></Message></G2GResponse>.ToString()
    End Function

    ''' <summary>A TIFF whose every page has compression (tag 259) 4.</summary>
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
