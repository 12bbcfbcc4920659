' Declares the service contract for the BrasaVik service along with the shared types that cross
' its boundary. Each interface operation carries explicit SOAP Action and ReplyAction URIs, so the
' caller and the service must use identical strings for a call to dispatch. RegistrationResult and
' VSMode are data-contract enums with fixed integer values, so both sides agree on every value.
' RECT is a plain four-edge rectangle.
Imports System.Runtime.Serialization

''' <summary>
''' ConfigurationName is the contract name that endpoint entries in the application configuration
''' refer to; renaming it breaks that lookup even if the interface name stays.
''' </summary>
<ServiceModel.ServiceContract(ConfigurationName:="BrasaVikService.IBrasaVik")>
Public Interface IBrasaVik
    ''' <summary>
    ''' Action and ReplyAction strings are part of the wire contract; editing one here without the
    ''' matching side makes the message go unmatched.
    ''' </summary>
    <ServiceModel.OperationContract(Action:="http://tempuri.org/IBrasaVik/TakeSnapshot", ReplyAction:="http://tempuri.org/IBrasaVik/TakeSnapshotResponse")>
    Sub TakeSnapshot()
    <ServiceModel.OperationContract(Action:="http://tempuri.org/IBrasaVik/IsCPNInstalled", ReplyAction:="http://tempuri.org/IBrasaVik/IsCPNInstalledResponse")>
    Function IsCPNInstalled() As Boolean
    <ServiceModel.OperationContract(Action:="http://tempuri.org/IBrasaVik/InstallCPN", ReplyAction:="http://tempuri.org/IBrasaVik/InstallCPNResponse")>
    Function InstallCPN() As Boolean
    <ServiceModel.OperationContract(Action:="http://tempuri.org/IBrasaVik/AutoStartWithWindows", ReplyAction:="http://tempuri.org/IBrasaVik/AutoStartWithWindowsResponse")>
    Function AutoStartWithWindows(mode As Boolean) As Boolean
    <ServiceModel.OperationContract(Action:="http://tempuri.org/IBrasaVik/GetSHA256", ReplyAction:="http://tempuri.org/IBrasaVik/GetSHA256Response")>
    Function GetSHA256(fileName As String) As String
    <ServiceModel.OperationContract(Action:="http://tempuri.org/IBrasaVik/GetParentProcess", ReplyAction:="http://tempuri.org/IBrasaVik/GetParentProcessResponse")>
    Function GetParentProcess(processId As Integer) As Integer
    <ServiceModel.OperationContract(Action:="http://tempuri.org/IBrasaVik/GetExploitParentProcess", ReplyAction:="http://tempuri.org/IBrasaVik/GetExploitParentProcessResponse")>
    Function GetExploitParentProcess(processId As Integer) As Integer
    <ServiceModel.OperationContract(Action:="http://tempuri.org/IBrasaVik/QuarantineFile", ReplyAction:="http://tempuri.org/IBrasaVik/QuarantineFileResponse")>
    Sub QuarantineFile(Source As String, Destination As String)
End Interface

''' <summary>
''' The fields hold edges rather than width and height, so the width is Right minus Left. For
''' example, Left 10 and Right 110 give a width of 100.
''' </summary>
Public Structure RECT
    Public Left As Integer
    Public Top As Integer
    Public Right As Integer
    Public Bottom As Integer
End Structure

''' <summary>
''' Under a data contract only values marked EnumMember serialize, so any new value needs the
''' attribute. The explicit numbers keep existing values stable if the order changes.
''' </summary>
<DataContract()>
Public Enum RegistrationResult As Integer
    <EnumMember()>
    Success = 0
    <EnumMember()>
    Expired = 1
    <EnumMember()>
    Failed = 2
    <EnumMember()>
    InternetConnectionFailed = 3
    <EnumMember()>
    ServerReponseError = 4
End Enum

' Main.Modes names this enum as Global.VSMode, so it stands in the global namespace.
Namespace Global

''' <summary>
''' The explicit values run from Expired at -1 through ScanAllow at 6, so DisableProtection is 0,
''' the default value of the type.
''' </summary>
<DataContract()>
Public Enum VSMode As Integer
    <EnumMember()>
    Expired = -1
    <EnumMember()>
    DisableProtection = 0
    <EnumMember()>
    Training = 1
    <EnumMember()>
    SmartOFF = 2
    <EnumMember()>
    SmartON = 3
    <EnumMember()>
    AlwaysOFF = 4
    <EnumMember()>
    AlwaysON = 5
    <EnumMember()>
    ScanAllow = 6
End Enum

End Namespace
