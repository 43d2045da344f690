' Adds a shorter SaveExcelDocument overload to the partial CaseDoc class, which passes both
' arguments unchanged to the three-argument overload with False as the third.
Imports EvlavelData.SqlFilters
Imports KHCommonControls
Imports KHAzureFunctions
Imports KHDocManager
Imports KHNetDocGen.LetterActions
Imports System.Windows
Imports System.Windows.Controls
Imports IxdeRia.SearchCriteria
Imports KHNetDocGen

Partial Public Class CaseDoc

    Private Function SaveExcelDocument(ByRef nNewAzureTrackReference As Integer, ByVal sNewVersionComment As String) As Boolean
        Return SaveExcelDocument(nNewAzureTrackReference, sNewVersionComment, False)
    End Function
End Class
