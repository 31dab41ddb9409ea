' Stand-in for the desktop host's sign-in and security (Secure.Interface, DOX.Framework.Core): the
' signed-in user is the first row of the data file's User table, and the user may write a policy
' for a property (Liegenschaft) when the Policy table has a row with that Name and LiegID.
Imports Secure.Interface

Namespace Secure.[Interface]
    Public Interface IUser
        Property ID As Integer
        Property User As String
        Property Name As String
        Property PNR As String
        Property DSTNRZK As String
        Property EMail As String
        Property Organisation As String
        Property Benutzerhandbuch As String
        Property RZ As String
        Property ixFMS As String
        Property Tip As String
        Property LastLogin As Date
        Property Group As String
        Property Page As String
        Property Commands As String
        Property Password As String
        Property MandantId As Integer
    End Interface

    Public Interface ISecurityPolicy
        ReadOnly Property AllowWrite As Boolean
    End Interface

    Public Interface ISecurityProvider
        ReadOnly Property CurrentUser As IUser
        Function GetInheritedSecPolicyProjectDependend(name As String, liegIds As String()) As ISecurityPolicy
    End Interface

    Public Interface IDoxInfrastructureContainer
    End Interface
End Namespace

Namespace Secure
    Public Class SecurityProvider
        Implements ISecurityProvider

        Private ReadOnly m_ds As DataSet

        Public Sub New(ds As DataSet)
            m_ds = ds
            CurrentUser = New DataUser(ds.Tables("User").Rows(0))
        End Sub

        Public ReadOnly Property CurrentUser As IUser Implements ISecurityProvider.CurrentUser

        Public Function GetInheritedSecPolicyProjectDependend(name As String, liegIds As String()) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicyProjectDependend
            Dim allow = m_ds.Tables("Policy").Rows.Cast(Of DataRow).Any(Function(r) r("Name").ToString = name AndAlso liegIds.Contains(r("LiegID").ToString))
            Return New SecurityPolicy With {.AllowWrite = allow}
        End Function
    End Class

    Public Class SecurityPolicy
        Implements ISecurityPolicy

        Public Property AllowWrite As Boolean Implements ISecurityPolicy.AllowWrite
    End Class

    ''' <summary>A user read from a row of the User table, one column a property.</summary>
    Public Class DataUser
        Implements IUser

        Public Sub New(row As DataRow)
            For Each p In GetType(DataUser).GetProperties
                If row.Table.Columns.Contains(p.Name) Then p.SetValue(Me, Convert.ChangeType(row(p.Name), p.PropertyType))
            Next
        End Sub

        Public Property ID As Integer Implements IUser.ID
        Public Property User As String Implements IUser.User
        Public Property Name As String Implements IUser.Name
        Public Property PNR As String Implements IUser.PNR
        Public Property DSTNRZK As String Implements IUser.DSTNRZK
        Public Property EMail As String Implements IUser.EMail
        Public Property Organisation As String Implements IUser.Organisation
        Public Property Benutzerhandbuch As String Implements IUser.Benutzerhandbuch
        Public Property RZ As String Implements IUser.RZ
        Public Property ixFMS As String Implements IUser.ixFMS
        Public Property Tip As String Implements IUser.Tip
        Public Property LastLogin As Date Implements IUser.LastLogin
        Public Property Group As String Implements IUser.Group
        Public Property Page As String Implements IUser.Page
        Public Property Commands As String Implements IUser.Commands
        Public Property Password As String Implements IUser.Password
        Public Property MandantId As Integer Implements IUser.MandantId
    End Class
End Namespace

Namespace DOX.Framework.Core
    Public Class Infrastructure
        Implements IDoxInfrastructureContainer

        Public Shared ReadOnly Property InfrastructureContainer As IDoxInfrastructureContainer = New Infrastructure
    End Class
End Namespace
