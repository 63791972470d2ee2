' Defines fixed integer codes from 1 to 6, one per permission category: account, domain, billing,
' notification, interface and system.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Registry
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Friend NotInheritable Class PermissionCategories
    Inherits Object
    Friend Const Account As Integer = 1
    Friend Const Domain As Integer = 2
    Friend Const Billing As Integer = 3
    Friend Const Notification As Integer = 4
    ''' <summary>
    ''' Brackets are required because Interface is a reserved Visual Basic keyword.
    ''' </summary>
    Friend Const [Interface] As Integer = 5
    Friend Const System As Integer = 6
End Class
