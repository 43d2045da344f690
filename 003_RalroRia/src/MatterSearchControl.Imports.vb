#Region "Imports statements"

Imports System.Data.SqlClient
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Threading
Imports EvlavelData
Imports KHCommonControls
Imports KHCommonControls.CustomCollections
Imports KHContainers
Imports KHDocFolderTree
Imports KHNetworkSecurity

#End Region

Partial Public Class MatterSearchControl
    Inherits System.Windows.Controls.UserControl

#Region "Module Level Variables"



#End Region

#Region "Form Level Controls"

#End Region

End Class
