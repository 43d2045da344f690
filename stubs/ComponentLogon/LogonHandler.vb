' Stand-in for the maker's ComponentLogon library (sign-in to the case system): the handler signed in is the one
' whose logon in the database's handlers table is the current Windows user (EvlavelData.KHData.CurrentLogon).
Imports Microsoft.Data.Sqlite

Namespace ComponentLogon

    Public Class LogonHandler

        ''' <summary>The signed-in handler's code; empty until a logon succeeds.</summary>
        Public Shared sHandler As String = ""

        ''' <summary>Finds the current user's handler and sets sHandler. The application names are not used.</summary>
        Public Shared Function LogonToEvlavel(ByVal sApplication As String, Optional ByVal sComponent As String = "") As Boolean
            Dim oData As New EvlavelData.KHData()
            Try
                If oData.KHErrorCode() > 0 Then Return False
                Dim oDS As DataSet = oData.FillDataSetWithoutTransaction("SELECT RTRIM([code]) AS [code] FROM [dbo].[handlers] WHERE [logon] = @logon",
                                                                         New SqliteParameter("@logon", oData.CurrentLogon))
                If oDS.Tables(0).Rows.Count = 0 Then Return False
                sHandler = oDS.Tables(0).Rows(0)("code").ToString()
                Return True
            Catch
                Return False
            Finally
                oData.Dispose()
            End Try
        End Function

        Public Shared Function LogonToKeyhouse(ByVal sApplication As String, Optional ByVal sComponent As String = "") As Boolean
            Return LogonToEvlavel(sApplication, sComponent)
        End Function

    End Class

End Namespace
