' The parts of the ReportingService2010 SOAP proxy that Reference.vb and Reference.2.vb name but lack:
' the proxy class (ListChildren only), the missing *CompletedEventArgs and the data types they carry.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace PTSReportServer

    ''' <summary>SOAP client for the SSRS 2010 management endpoint (ReportService2010.asmx); set Url and Credentials before calling.</summary>
    <WebServiceBinding(Name:="ReportingService2010Soap", [Namespace]:=ReportingService2010.Ns)>
    Partial Public Class ReportingService2010
        Inherits SoapHttpClientProtocol
        Public Const Ns As String = "http://schemas.microsoft.com/sqlserver/reporting/2010/03/01/ReportServer"

        Public Sub New(Optional url As String = Nothing)
            If url IsNot Nothing Then Me.Url = url
        End Sub

        ''' <summary>The items in folder ItemPath (and below it when Recursive).</summary>
        <SoapDocumentMethod(Ns & "/ListChildren", RequestNamespace:=Ns, ResponseNamespace:=Ns, Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function ListChildren(ItemPath As String, Recursive As Boolean) As <XmlArray("CatalogItems")> CatalogItem()
            Return Invoke("ListChildren", New Object() {ItemPath, Recursive})(0)
        End Function
    End Class

    ''' <summary>An item of the report server catalogue as ListChildren returns it.</summary>
    <XmlType([Namespace]:=ReportingService2010.Ns)>
    Partial Public Class CatalogItem
        Public Property ID As String
        Public Property Name As String
        Public Property Path As String
        Public Property TypeName As String
        Public Property Description As String
    End Class

    ' Data types the event arguments carry; nothing reads their members.
    Public Class Warning : End Class
    Public Class Policy : End Class
    Public Class Job : End Class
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
    Public Class Task : End Class

    ''' <summary>Completed-call arguments whose slot 0 is the call's return value; further out values are not carried.</summary>
    Public Class ReportServerCompletedEventArgs(Of T)
        Inherits AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(results() As Object, exception As Exception, cancelled As Boolean, userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        Public ReadOnly Property Result As T
            Get
                RaiseExceptionIfNecessary()
                Return CType(results(0), T)
            End Get
        End Property
    End Class

    Partial Public Class CreateCatalogItemCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of CatalogItem)
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class CreateDataDrivenSubscriptionCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of String)
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class CreateDataSourceCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of CatalogItem)
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class CreateFolderCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of CatalogItem)
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class CreateScheduleCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of String)
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class CreateSubscriptionCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of String)
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class FindItemsCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of CatalogItem())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GenerateModelCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of CatalogItem)
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GetDataDrivenSubscriptionPropertiesCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of String)
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GetDataSourceContentsCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of DataSourceDefinition)
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GetExtensionSettingsCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of ExtensionParameter())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GetItemDataSourcePromptsCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of DataSourcePrompt())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GetItemDataSourcesCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of DataSource())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GetItemDefinitionCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of Byte())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GetItemParametersCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of ItemParameter())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GetItemReferencesCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of ItemReferenceData())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GetItemTypeCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of String)
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GetModelItemPermissionsCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of String())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GetModelItemPoliciesCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of Policy())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GetPoliciesCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of Policy())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GetPropertiesCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of [Property]())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GetRolePropertiesCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of Task())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GetSchedulePropertiesCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of Schedule)
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GetSubscriptionPropertiesCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of String)
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class GetUserModelCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of Byte())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListChildrenCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of CatalogItem())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListDatabaseCredentialRetrievalOptionsCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of String())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListDependentItemsCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of CatalogItem())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListItemHistoryCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of ItemHistorySnapshot())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListItemTypesCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of String())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListModelDrillthroughReportsCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of ModelDrillthroughReport())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListModelItemChildrenCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of ModelItem())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListModelItemTypesCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of String())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListModelPerspectivesCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of ModelCatalogItem())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListMySubscriptionsCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of Subscription())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListParameterTypesCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of String())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListParentsCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of CatalogItem())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListRolesCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of Role())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListScheduleStatesCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of String())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListScheduledItemsCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of CatalogItem())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListSchedulesCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of Schedule())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListSubscriptionsCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of Subscription())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListSubscriptionsUsingDataSourceCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of Subscription())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ListTasksCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of Task())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class PrepareQueryCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of DataSetDefinition)
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class RegenerateModelCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of Warning())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class SetItemDefinitionCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of Warning())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class TestConnectForDataSourceDefinitionCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of Boolean)
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class TestConnectForItemDataSourceCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of Boolean)
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
    Partial Public Class ValidateExtensionSettingsCompletedEventArgs : Inherits ReportServerCompletedEventArgs(Of ExtensionParameter())
        Friend Sub New(r As Object(), e As Exception, c As Boolean, s As Object)
            MyBase.New(r, e, c, s)
        End Sub
    End Class
End Namespace
