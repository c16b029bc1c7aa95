' Stand-in for the host's security (Secure.Interface): policies read from the table SEC_POLICY
' (NAME, optional GESID, ALLOW_READ, ALLOW_WRITE, GROUP_LEVEL). Without a row, read and write
' are allowed at group level 0.
Imports System.Data.Common
Imports TORTERIO

Namespace Secure.Interface

  Public Interface ISecurityPolicy
    ReadOnly Property AllowRead As Boolean
    ReadOnly Property AllowWrite As Boolean
    ReadOnly Property GroupLevel As Integer
  End Interface

  Public Interface ISecurityUser
    ReadOnly Property Organisation As String
  End Interface

  Public Interface ISecurityProvider
    ReadOnly Property CurrentUser As ISecurityUser
    Function GetInheritedSecPolicy(name As String) As ISecurityPolicy
    Function GetInheritedSecPolicyProjectDependend(name As String, gesId As String) As ISecurityPolicy
  End Interface

  Public Class SecurityPolicy
    Implements ISecurityPolicy
    Public Property AllowRead As Boolean = True Implements ISecurityPolicy.AllowRead
    Public Property AllowWrite As Boolean = True Implements ISecurityPolicy.AllowWrite
    Public Property GroupLevel As Integer Implements ISecurityPolicy.GroupLevel

    Public Overrides Function ToString() As String
      Return $"Read: {AllowRead}, Write: {AllowWrite}, Level: {GroupLevel}"
    End Function
  End Class

  Public Class SecurityUser
    Implements ISecurityUser
    Public Property Organisation As String = String.Empty Implements ISecurityUser.Organisation
  End Class

  Public Class TableSecurityProvider
    Implements ISecurityProvider

    Private ReadOnly m_DS As TORTERIODataSource

    Public Sub New(ds As TORTERIODataSource)
      m_DS = ds
    End Sub

    Public ReadOnly Property CurrentUser As ISecurityUser = New SecurityUser Implements ISecurityProvider.CurrentUser

    Public Function GetInheritedSecPolicy(name As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicy
      Return GetInheritedSecPolicyProjectDependend(name, Nothing)
    End Function

    ''' <summary>The row for the name and GesId wins over the row for the name alone.</summary>
    Public Function GetInheritedSecPolicyProjectDependend(name As String, gesId As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicyProjectDependend
      Dim rows As DataTable = m_DS.RunQuery("SELECT ALLOW_READ, ALLOW_WRITE, GROUP_LEVEL FROM SEC_POLICY WHERE NAME = @name AND (GESID IS NULL OR GESID = @gesid) ORDER BY GESID IS NULL",
                                            New DbParameter() {m_DS.GetNewParameter("@name", name), m_DS.GetNewParameter("@gesid", gesId)})
      Dim policy As New SecurityPolicy
      If rows.Rows.Count > 0 Then
        policy.AllowRead = rows.Rows(0)("ALLOW_READ")
        policy.AllowWrite = rows.Rows(0)("ALLOW_WRITE")
        policy.GroupLevel = rows.Rows(0)("GROUP_LEVEL")
      End If
      Return policy
    End Function
  End Class

End Namespace
