Imports System.IO

''' <summary>
''' A case database of the test's own: a new SQLite file named through EVLAVEL_DATABASE, created from the stand-in's
''' schema by the first KHData, with the rows the test writes.
''' </summary>
Public Class TestDatabase
    Implements IDisposable

    Private ReadOnly msFile As String = Path.Combine(Path.GetTempPath(), "ralroria-test-" & Guid.NewGuid.ToString("N") & ".db")

    Public Sub New(ByVal ParamArray sStatements As String())
        Environment.SetEnvironmentVariable("EVLAVEL_DATABASE", msFile)
        Using oData As New EvlavelData.KHData
            For Each sStatement As String In sStatements
                oData.ExecuteStatement(sStatement)
            Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("EVLAVEL_DATABASE", Nothing)
        Try
            File.Delete(msFile)
        Catch
        End Try
    End Sub
End Class
