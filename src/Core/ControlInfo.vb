' Holds one pending translation: the control type, the name of the property to set and the source
' text. PageBase.RegisterTranslation records one per control ID, and PageTranslator later writes
' the translated text into that property through reflection.
Imports System.Web.UI
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Util
Imports System.Web.UI.WebControls
Imports EnterpriseCommon.Configuration
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseClient.Core
Imports System.Web
Imports System.Web.Compilation
Imports System.CodeDom
Imports System.Web.UI.Design
Imports EnterpriseASPClient.Core
Imports System.Security.Permissions

Namespace Core
    Public Class ControlInfo
        Public ControlType As Type
        Public PropertyToTranslate As String
        Public TextToTransalte As String

        Public Sub New(ByVal aControlType As Type, ByVal aPropertyToTranslate As String, ByVal aTextToTransalte As String)
            ControlType = aControlType
            PropertyToTranslate = aPropertyToTranslate
            TextToTransalte = aTextToTransalte
        End Sub
    End Class
End Namespace
