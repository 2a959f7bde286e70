Namespace Global.PatientSafety_Services.AppUpdater

    ''' <summary>
    ''' Proxy of the update service. The program only constructs it; it calls no operation.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AppUpdaterService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
        End Sub
    End Class
End Namespace
