' Stand-in for the OleDb parameter types (System.Data.OleDb is not implemented in Mono): only the parameter
' class and the type names the parts create. Compiled into each part when not building on Windows; the
' stand-in database (EvlavelData.KHData) takes them as System.Data.Common.DbParameter.
Imports System.Data
Imports System.Data.Common

Namespace Global.System.Data.OleDb

    Friend Enum OleDbType
        [Integer] = 3
        VarBinary = 204
        VarChar = 200
        VarWChar = 202
    End Enum

    Friend Class OleDbParameter
        Inherits DbParameter

        Public Sub New()
        End Sub
        Public Sub New(ByVal sName As String, ByVal oValue As Object)
            ParameterName = sName
            Value = oValue
        End Sub
        Public Sub New(ByVal sName As String, ByVal eType As OleDbType, Optional ByVal nSize As Integer = 0)
            ParameterName = sName
            OleDbType = eType
            Size = nSize
        End Sub

        Public Property OleDbType As OleDbType = OleDbType.VarWChar
        Public Overrides Property DbType As DbType = DbType.String
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property ParameterName As String = ""
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumn As String = ""
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value As Object
        Public Overrides Sub ResetDbType()
        End Sub
    End Class

End Namespace
