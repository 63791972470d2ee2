' Declares part of the sealed partial RegistrarReportEngine class, holding only a private
' class-name constant.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Language
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.ReportEngine
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Security

Partial Public NotInheritable Class RegistrarReportEngine

#Region "Constants"

	Private Const ClassName As String = "RegistrarReportEngine"

#End Region

End Class
