''' <summary>
''' WCF client contract. ConfigurationName "IService" must match the contract named in the
''' client endpoint configuration, or no channel can be built.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"), System.ServiceModel.ServiceContractAttribute(ConfigurationName:="IService")>
Public Interface IService
    ''' <summary>
    ''' Each Action string must equal the one the service expects, otherwise the call is not
    ''' dispatched.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService/UpdateTime", ReplyAction:="http://tempuri.org/IService/UpdateTimeResponse")>
    Function UpdateTime(ByVal customerName As String, ByVal moduleName As String, ByVal itemName As String) As Date

    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService/GetProgram", ReplyAction:="http://tempuri.org/IService/GetProgramResponse")>
    Function GetProgram(ByVal customerName As String, ByVal moduleName As String, ByVal programName As String) As Byte()

    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService/GetView", ReplyAction:="http://tempuri.org/IService/GetViewResponse")>
    Function GetView(ByVal customerName As String, ByVal moduleName As String, ByVal viewName As String) As Byte()

    ''' <summary>
    ''' Byte arrays travel whole in one message, so their size is capped by the binding's
    ''' maximum received message size.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService/GetFramework", ReplyAction:="http://tempuri.org/IService/GetFrameworkResponse")>
    Function GetFramework(ByVal customerName As String) As Byte()

    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService/GetFile", ReplyAction:="http://tempuri.org/IService/GetFileResponse")>
    Function GetFile(ByVal customerName As String, ByVal filePath As String) As Byte()

End Interface
