Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports S = DocumentFormat.OpenXml.Spreadsheet
Imports P = DocumentFormat.OpenXml.Presentation

''' <summary>
''' The case store the tests work on, made once for the whole run (CaseDoc keeps its storage settings and the database
''' version for the session): a new SQLite case database (EVLAVEL_DATABASE) with the current user as handler TST of
''' team T1, the case folder SaveToPath, a blob folder, and one matter with an action. Tests add their own rows.
''' </summary>
Public Module TestCase
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ixderia-tests-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly CaseFolder As String = Path.Combine(Root, "case")
    Public Const Handler As String = "TST"
    Public Const Matter As String = "SMITH/1"
    Private mbReady As Boolean

    Public Sub Ready()
        If mbReady Then Return
        Directory.CreateDirectory(CaseFolder)
        Environment.SetEnvironmentVariable("EVLAVEL_DATABASE", Path.Combine(Root, "case.db"))
        Environment.SetEnvironmentVariable("EVLAVEL_BLOBSTORE", Path.Combine(Root, "blobs"))
        Run("INSERT INTO [dbo].[handlers] ([code], [name], [team], [logon]) VALUES ('TST', 'Test Handler', 'T1', '" & Environment.UserName & "')",
            "INSERT INTO [dbo].[handlers] ([code], [name], [team], [logon]) VALUES ('OTH', 'Other Handler', 'T1', 'someone-else')",
            "INSERT INTO [dbo].[Settings] ([KeyName], [KeyValue]) VALUES ('SaveToPath', '" & CaseFolder & "')",
            "INSERT INTO [dbo].[matters] ([uniqueid], [code], [description], [feecode]) VALUES (1, '" & Matter & "', 'Smith purchase', 'TST')",
            "INSERT INTO [dbo].[TemplateActions] ([WorkType], [ActionCode], [DESC]) VALUES ('CONV', 'LETT', 'Letter')")
        mbReady = True
    End Sub

    ''' <summary>Runs statements on the case database.</summary>
    Public Sub Run(ByVal ParamArray sStatements As String())
        Using oData As New EvlavelData.KHData
            For Each sStatement As String In sStatements
                oData.ExecuteStatement(sStatement)
            Next
        End Using
    End Sub

    ''' <summary>The first value of a query on the case database.</summary>
    Public Function Scalar(ByVal sSQL As String) As Object
        Using oData As New EvlavelData.KHData
            Return oData.FillDataSetFromStatementWithoutTransaction(sSQL).Tables(0).Rows(0)(0)
        End Using
    End Function

    ''' <summary>A new folder under the run's root.</summary>
    Public Function NewFolder() As String
        Dim sFolder As String = Path.Combine(Root, Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    ''' <summary>A Word document with one paragraph of text.</summary>
    Public Function NewWordFile(ByVal sFile As String, ByVal sText As String) As String
        Using oDoc = WordprocessingDocument.Create(sFile, WordprocessingDocumentType.Document)
            oDoc.AddMainDocumentPart().Document = New W.Document(New W.Body(New W.Paragraph(New W.Run(New W.Text(sText)))))
        End Using
        Return sFile
    End Function

    ''' <summary>A workbook with the text in cell A1 of its one sheet.</summary>
    Public Function NewExcelFile(ByVal sFile As String, ByVal sText As String) As String
        Using oDoc = SpreadsheetDocument.Create(sFile, SpreadsheetDocumentType.Workbook)
            Dim oBook = oDoc.AddWorkbookPart()
            oBook.Workbook = New S.Workbook()
            Dim oSheet = oBook.AddNewPart(Of WorksheetPart)()
            oSheet.Worksheet = New S.Worksheet(New S.SheetData(New S.Row(New S.Cell With {.CellReference = "A1", .DataType = S.CellValues.InlineString,
                                                                                            .InlineString = New S.InlineString(New S.Text(sText))})))
            oBook.Workbook.AppendChild(New S.Sheets(New S.Sheet With {.Id = oBook.GetIdOfPart(oSheet), .SheetId = 1UI, .Name = "Sheet1"}))
        End Using
        Return sFile
    End Function

    ''' <summary>A presentation with no slides.</summary>
    Public Function NewPowerPointFile(ByVal sFile As String) As String
        Using oDoc = PresentationDocument.Create(sFile, PresentationDocumentType.Presentation)
            oDoc.AddPresentationPart().Presentation = New P.Presentation(New P.SlideIdList())
        End Using
        Return sFile
    End Function
End Module
