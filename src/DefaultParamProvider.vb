''' <summary>
''' Supplies the web API runtime with its per-call context: the data source given at construction,
''' plus the current user, the security provider and the infrastructure container, which are fetched
''' from shared locations on each call rather than stored. GetUser converts the security provider's
''' current user into an RKVViewWebUser by assigning each of its properties one to one, including
''' Password and Commands. ToRKVViewWebUser is shared so it can convert any IUser, and a Nothing
''' user makes it throw because every property is read. CEFResourceHandler creates one instance per
''' API request and passes it to WebApiRuntime.ExecuteRequest.
''' </summary>
Public Class DefaultParamProvider
    Implements TORTERIO.BLL.WebApiBase.IDefaultParameterProvider

    Private m_ds As TORTERIO.XMLStructure.TORTERIODataSource

    Public Sub New(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource)
        m_ds = ds
    End Sub

    Public Function GetDataSource() As TORTERIO.XMLStructure.TORTERIODataSource Implements TORTERIO.BLL.WebApiBase.IDefaultParameterProvider.GetDataSource
        Return m_ds
    End Function

    Public Function GetUser() As TORTERIO.BLL.WebApiBase.RKVViewWebUser Implements TORTERIO.BLL.WebApiBase.IDefaultParameterProvider.GetUser
        Return ToRKVViewWebUser(TORTERIO.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser)
    End Function

    Public Function GetSecurity() As Secure.Interface.ISecurityProvider Implements TORTERIO.BLL.WebApiBase.IDefaultParameterProvider.GetSecurity
        Return TORTERIO.PlugInLib.PlugInManager.Instance.SecurityProvider
    End Function

    Public Function GetDoxInfrastructureContainer() As Secure.Interface.IDoxInfrastructureContainer Implements TORTERIO.BLL.WebApiBase.IDefaultParameterProvider.GetDoxInfrastructureContainer
        Return DOX.Framework.Core.Infrastructure.InfrastructureContainer
    End Function

    Public Shared Function ToRKVViewWebUser(ByVal user As Secure.Interface.IUser) As TORTERIO.BLL.WebApiBase.RKVViewWebUser
        Return New TORTERIO.BLL.WebApiBase.RKVViewWebUser With {
             .ID = user.ID,
             .User = user.User,
             .Name = user.Name,
             .PNR = user.PNR,
             .DSTNRZK = user.DSTNRZK,
             .EMail = user.EMail,
             .Organisation = user.Organisation,
             .Benutzerhandbuch = user.Benutzerhandbuch,
             .RZ = user.RZ,
             .ixFMS = user.ixFMS,
             .Tip = user.Tip,
             .LastLogin = user.LastLogin,
             .Group = user.Group,
             .Page = user.Page,
             .Commands = user.Commands,
             .Password = user.Password,
             .MandantId = user.MandantId
         }
    End Function

End Class
