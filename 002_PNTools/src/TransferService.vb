Imports System.ServiceModel

' Client of the transfer web service (service reference TransferService), as Cmd03_UploadWCF calls it.
Namespace TransferService

    ''' <summary>
    ''' The Action strings must match those of the service for a call to be dispatched. Endpoint
    ''' configuration refers to the contract by its ConfigurationName.
    ''' </summary>
    <ServiceContract([Namespace]:="http://tempuri.org/", ConfigurationName:="TransferService.ITransferService")>
    Public Interface ITransferService
        ''' <summary>
        ''' The operation is not marked one-way, so a call waits for the reply message named by
        ''' ReplyAction.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/ITransferService/UploadFile", ReplyAction:="http://tempuri.org/ITransferService/UploadFileResponse")>
        Sub UploadFile(request As RemoteFileInfo)
    End Interface

    ''' <summary>
    ''' In this message contract the text and number fields travel as SOAP headers and only the
    ''' stream forms the body, so the file can be streamed.
    ''' </summary>
    <MessageContract(WrapperName:="RemoteFileInfo", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)>
    Public Class RemoteFileInfo
        <MessageHeader([Namespace]:="http://tempuri.org/")> Public FileName As String
        <MessageHeader([Namespace]:="http://tempuri.org/")> Public Length As Long
        <MessageHeader([Namespace]:="http://tempuri.org/")> Public Name As String
        <MessageHeader([Namespace]:="http://tempuri.org/")> Public PW As String
        <MessageHeader([Namespace]:="http://tempuri.org/")> Public User As String
        <MessageHeader([Namespace]:="http://tempuri.org/")> Public Info As String
        <MessageHeader([Namespace]:="http://tempuri.org/")> Public ArtikelAbw As String
        ''' <summary>
        ''' The stream is the only body member, which WCF requires of a message with a stream body.
        ''' </summary>
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=0)> Public FileByteStream As IO.Stream
    End Class

    Public Class TransferServiceClient
        Inherits ClientBase(Of ITransferService)
        Implements ITransferService

        ''' <summary>
        ''' The configuration name selects the binding settings of the endpoint in the config file,
        ''' while remoteAddress replaces the address configured there.
        ''' </summary>
        Public Sub New(endpointConfigurationName As String, remoteAddress As String)
            MyBase.New(endpointConfigurationName, New EndpointAddress(remoteAddress))
        End Sub

        Public Sub UploadFile(request As RemoteFileInfo) Implements ITransferService.UploadFile
            ' Channel is the proxy built by ClientBase, and the request is passed to it unchanged.
            Channel.UploadFile(request)
        End Sub
    End Class

End Namespace
