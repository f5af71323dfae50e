' STAND-IN: the real G2G eRecording endpoint can't be had here. This small server answers the
' SOAP 1.1 call that a WCF client over a BasicHttpBinding makes (contract IG2GEndpoint, operation
' SubmitPackage, namespace urn:docupro:g2g) on a loopback address.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

''' <summary>
''' Accepts a package when its PRIA XML is well formed, it has at least one image, every image is a
''' TIFF whose pages are all CCITT group 4, and the package was not accepted before; refuses it
''' otherwise, saying why. Accepted packages are held (in memory) by their id.
''' </summary>
Public Class G2GStubServer
    Implements IDisposable

    Private Const _contractNamespace As String = "urn:docupro:g2g"
    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _accepted As New HashSet(Of String)

    ''' <summary>Starts listening on the prefix, e.g. "http://127.0.0.1:8085/g2g/".</summary>
    Public Sub New(prefix As String)
        _listener.Prefixes.Add(prefix)
        _listener.Start()
        Task.Run(AddressOf _ServeAsync)
    End Sub

    Public ReadOnly Property AcceptedPackages As IReadOnlyCollection(Of String)
        Get
            SyncLock _accepted
                Return _accepted.ToList()
            End SyncLock
        End Get
    End Property

    Private Async Function _ServeAsync() As Task
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = Await _listener.GetContextAsync()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try
            Dim status As Integer = 200
            Dim body As String
            Try
                Dim request As XDocument = XDocument.Load(context.Request.InputStream)
                Dim call_ = request.Descendants(XName.Get("SubmitPackage", _contractNamespace)).Single()
                body = _Envelope(<SubmitPackageResponse xmlns="urn:docupro:g2g"><SubmitPackageResult><%= _Decide(call_) %></SubmitPackageResult></SubmitPackageResponse>)
            Catch ex As Exception
                status = 500
                body = _Envelope(<s:Fault xmlns:s="http://schemas.xmlsoap.org/soap/envelope/"><faultcode>s:Client</faultcode><faultstring><%= ex.Message %></faultstring></s:Fault>)
            End Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            context.Response.StatusCode = status
            context.Response.ContentType = "text/xml; charset=utf-8"
            Await context.Response.OutputStream.WriteAsync(bytes)
            context.Response.Close()
        End While
    End Function

    ''' <summary>The answer for one package, as the XML text the client gets back.</summary>
    Private Function _Decide(call_ As XElement) As String
        Dim value = Function(name As String) call_.Element(XName.Get(name, _contractNamespace))
        Dim packageId As String = value("packageId").Value
        Dim names = value("imageNames").Elements().Select(Function(e) e.Value).ToList()
        Dim images = value("images").Elements().Select(Function(e) Convert.FromBase64String(e.Value)).ToList()
        Dim problem As String = Nothing
        Try
            XDocument.Parse(value("packageXml").Value)
        Catch ex As XmlException
            problem = "The PRIA XML is missing or not well formed."
        End Try
        If problem Is Nothing AndAlso images.Count = 0 Then problem = "The package has no images."
        For i As Integer = 0 To images.Count - 1
            If problem Is Nothing AndAlso Not _IsGroup4Tiff(images(i)) Then problem = $"The image {names(i)} is not a CCITT group 4 TIFF."
        Next
        SyncLock _accepted
            If problem Is Nothing AndAlso Not _accepted.Add(packageId) Then problem = "The package was accepted before."
        End SyncLock
        Return <G2GResponse>
                   <PackageId><%= packageId %></PackageId>
                   <Status><%= If(problem Is Nothing, "Accepted", "Refused") %></Status>
                   <Message><%= If(problem, $"{images.Count} image(s) received.") %></Message>
               </G2GResponse>.ToString()
    End Function

    ''' <summary>True when the bytes are a TIFF and every page's compression tag (259) is 4.</summary>
    Private Shared Function _IsGroup4Tiff(data As Byte()) As Boolean
        If data.Length < 8 Then Return False
        Dim little As Boolean = data(0) = &H49 AndAlso data(1) = &H49
        If Not little AndAlso Not (data(0) = &H4D AndAlso data(1) = &H4D) Then Return False
        Dim read = Function(offset As Integer, size As Integer) As Long
                       Dim result As Long = 0
                       For i As Integer = 0 To size - 1
                           result = result Or (CLng(data(offset + i)) << (8 * If(little, i, size - 1 - i)))
                       Next
                       Return result
                   End Function
        If read(2, 2) <> 42 Then Return False
        Dim offsetOfPage As Long = read(4, 4)
        Dim pages As Integer = 0
        While offsetOfPage <> 0 AndAlso offsetOfPage + 2 <= data.Length
            Dim count As Integer = CInt(read(CInt(offsetOfPage), 2))
            Dim compression As Long = 1
            For entry As Integer = 0 To count - 1
                Dim at As Integer = CInt(offsetOfPage) + 2 + entry * 12
                If read(at, 2) = 259 Then compression = read(at + 8, 2)
            Next
            If compression <> 4 Then Return False
            pages += 1
            offsetOfPage = read(CInt(offsetOfPage) + 2 + count * 12, 4)
        End While
        Return pages > 0
    End Function

    Private Shared Function _Envelope(content As XElement) As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" &
            <s:Envelope xmlns:s="http://schemas.xmlsoap.org/soap/envelope/"><s:Body><%= content %></s:Body></s:Envelope>.ToString(SaveOptions.DisableFormatting)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
