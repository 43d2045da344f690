' Holds one handler entry's code, description, team and search text.
Imports KHDocumentClassControls
Imports EvlavelData

Public Class HandlerListItem
    Property Code As String
    Property Description As String
    Property Team As String
    Property SearchString As String

End Class
