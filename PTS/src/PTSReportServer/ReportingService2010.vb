' The parts of the ReportingService2010 SOAP proxy that Reference.vb and Reference.2.vb name but lack:
' the proxy class (ListChildren only), the *CompletedEventArgs its delegates name (nothing raises them) and the data types.
Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace PTSReportServer

    ''' <summary>SOAP client for the SSRS 2010 management endpoint (ReportService2010.asmx); set Url and Credentials before calling.</summary>
    <WebServiceBinding(Name:="ReportingService2010Soap", [Namespace]:=ReportingService2010.Ns)>
    Partial Public Class ReportingService2010
        Inherits SoapHttpClientProtocol
        ''' <summary>
        ''' Ns serves as the binding namespace, the SOAP action prefix, the request and response
        ''' namespace, and CatalogItem's XML namespace, so it must match the namespace in the
        ''' server's messages exactly or requests and deserialization fail.
        ''' </summary>
        Public Const Ns As String = "http://schemas.microsoft.com/sqlserver/reporting/2010/03/01/ReportServer"

        ''' <summary>
        ''' When url is Nothing, the inherited Url is left as it is and must be set before
        ''' ListChildren is called; Credentials are always the caller's job, as GetReportList sets
        ''' them.
        ''' </summary>
        Public Sub New(Optional url As String = Nothing)
            If url IsNot Nothing Then Me.Url = url
        End Sub

        ''' <summary>The items in folder ItemPath (and below it when Recursive).</summary>
        <SoapDocumentMethod(Ns & "/ListChildren", RequestNamespace:=Ns, ResponseNamespace:=Ns, Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function ListChildren(ItemPath As String, Recursive As Boolean) As <XmlArray("CatalogItems")> CatalogItem()
            ' Invoke returns the return value followed by any out values, so element 0 is the
            ' CatalogItems array read through the XmlArray attribute; it can be Nothing, which
            ' GetReportList checks.
            Return Invoke("ListChildren", New Object() {ItemPath, Recursive})(0)
        End Function
    End Class

    ''' <summary>An item of the report server catalogue as ListChildren returns it.</summary>
    <XmlType([Namespace]:=ReportingService2010.Ns)>
    Partial Public Class CatalogItem
        ''' <summary>
        ''' XmlSerializer maps each property to the child element of the same name in Ns, and it
        ''' skips elements in the response that have no property here.
        ''' </summary>
        Public Property ID As String
        Public Property Name As String
        Public Property Path As String
        ''' <summary>
        ''' The item's kind as text; GetReportList keeps only items whose TypeName is "Report".
        ''' </summary>
        Public Property TypeName As String
        ''' <summary>
        ''' Stays Nothing when the response has no Description element, so callers must allow for
        ''' that, as GetReportList does by replacing it with "".
        ''' </summary>
        Public Property Description As String
    End Class

    ' Data types the event arguments carry; nothing reads their members.
    Public Class Warning : End Class
    ''' <summary>
    ''' Each of these classes has no members, so any such element would deserialize to an empty
    ''' instance.
    ''' </summary>
    Public Class Policy : End Class
    Public Class Job : End Class
    ''' <summary>
    ''' The brackets are needed because Property is a Visual Basic keyword; the same holds for
    ''' [Event] below.
    ''' </summary>
    Public Class [Property] : End Class
    Public Class Extension : End Class
    Public Class [Event] : End Class
    Public Class ParameterValue : End Class
    Public Class CacheRefreshPlan : End Class
    Public Class CacheRefreshPlanState : End Class
    Public Class ScheduleDefinitionOrReference : End Class
    Public Class ExpirationDefinition : End Class
    Public Class ExtensionParameter : End Class
    Public Class DataSetDefinition : End Class
    Public Class DataSource : End Class
    Public Class DataSourceDefinition : End Class
    Public Class DataSourcePrompt : End Class
    Public Class ItemParameter : End Class
    Public Class ItemReferenceData : End Class
    Public Class ItemHistorySnapshot : End Class
    Public Class ModelCatalogItem : End Class
    Public Class ModelItem : End Class
    Public Class ModelDrillthroughReport : End Class
    Public Class Role : End Class
    Public Class Schedule : End Class
    Public Class Subscription : End Class
    ''' <summary>
    ''' Inside the PTSReportServer namespace, a bare Task name resolves to this class, so code there
    ''' that means System.Threading.Tasks.Task must qualify it.
    ''' </summary>
    Public Class Task : End Class

    Partial Public Class CreateCatalogItemCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class CreateDataDrivenSubscriptionCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class CreateDataSourceCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class CreateFolderCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class CreateScheduleCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class CreateSubscriptionCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class FindItemsCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GenerateModelCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GetDataDrivenSubscriptionPropertiesCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GetDataSourceContentsCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GetExtensionSettingsCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GetItemDataSourcePromptsCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GetItemDataSourcesCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GetItemDefinitionCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GetItemParametersCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GetItemReferencesCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GetItemTypeCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GetModelItemPermissionsCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GetModelItemPoliciesCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GetPoliciesCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GetPropertiesCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GetRolePropertiesCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GetSchedulePropertiesCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GetSubscriptionPropertiesCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class GetUserModelCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListChildrenCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListDatabaseCredentialRetrievalOptionsCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListDependentItemsCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListItemHistoryCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListItemTypesCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListModelDrillthroughReportsCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListModelItemChildrenCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListModelItemTypesCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListModelPerspectivesCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListMySubscriptionsCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListParameterTypesCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListParentsCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListRolesCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListScheduleStatesCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListScheduledItemsCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListSchedulesCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListSubscriptionsCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListSubscriptionsUsingDataSourceCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ListTasksCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class PrepareQueryCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class RegenerateModelCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class SetItemDefinitionCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class TestConnectForDataSourceDefinitionCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class TestConnectForItemDataSourceCompletedEventArgs : Inherits EventArgs : End Class
    Partial Public Class ValidateExtensionSettingsCompletedEventArgs : Inherits EventArgs : End Class
End Namespace
