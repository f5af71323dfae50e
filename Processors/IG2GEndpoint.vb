Imports System.ServiceModel

''' <summary>
''' The G2G eRecording endpoint's service contract, as the WCF client calls it: one package (its
''' PRIA XML and its G4 images) in, the endpoint's answer (an XML document) out.
''' </summary>
<ServiceContract(Namespace:="urn:docupro:g2g")>
Public Interface IG2GEndpoint
    <OperationContract>
    Function SubmitPackage(packageId As String, packageXml As String, imageNames As String(), images As Byte()()) As String
End Interface
