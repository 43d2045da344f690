' Exports an open Office document to PDF and tracks document versions, last-write dates and the
' last updater for each track reference. ConvertToPDF works on whichever Word, PowerPoint or Excel
' object it is given and returns the PDF path, or an empty string on any failure.
' StoreLastWriteTime fills a shared cache keyed by track reference, which LastOpenedDate and
' LastOpenedVersion read back. LastSavedDate, LastSavedVersion, GetLastStoredVersion and
' LastUpdater query the database instead. Each query gets a fresh data object from
' GetEvlavelDataObject and disposes it in a Finally block. Errors are swallowed throughout and
' become empty, zero or default-date results.
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports KHNetDocGen
Imports EvlavelData
Imports KHNetworkSecurity.NetworkSecurity
Imports ComponentLogon

Partial Public Class CaseDoc

  'http://support.microsoft.com/kb/318877

  Public Shared Function ConvertToPDF(ByVal oDoc As Object, ByVal sTempFolder As String, ByVal bIncludeTrackChanges As Boolean) As String
    ' At most one of these three typed references ends up set; the other two stay Nothing, and
    ' that decides the branch taken below.
    Dim oWordDoc As Microsoft.Office.Interop.Word.Document = Nothing
    Dim oExcelDoc As Microsoft.Office.Interop.Excel.Workbook = Nothing
    Dim oPPTDoc As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    ' TryCast returns Nothing on a type mismatch, so a document of another kind simply leaves the
    ' variable empty.
    Try : oWordDoc = TryCast(oDoc, Microsoft.Office.Interop.Word.Document) : Catch : End Try
    Try : oExcelDoc = TryCast(oDoc, Microsoft.Office.Interop.Excel.Workbook) : Catch : End Try
    Try : oPPTDoc = TryCast(oDoc, Microsoft.Office.Interop.PowerPoint.Presentation) : Catch : End Try

    ' Select Case False runs the first Case whose expression is False, meaning the first
    ' non-Nothing document, checked in the order Word, PowerPoint, Excel.
    Select Case False
      Case oWordDoc Is Nothing
        Try
          Dim sVersion As String
          Dim nVersion As Integer = 0
          Try
            sVersion = oWordDoc.Application.Version.Trim
            ' Takes the major version before the first dot, e.g. "16.0" gives 16. If the text has
            ' no dot or cannot be parsed, nVersion stays 0.
            nVersion = CInt(sVersion.Substring(0, sVersion.IndexOf(".")))
          Catch ex As Exception
          End Try

          ' The PDF is named after the document with ".pdf" appended, so "Letter.docx" in C:\Temp
          ' becomes C:\Temp\Letter.docx.pdf.
          Dim sTempFilePath As String = IO.Path.Combine(sTempFolder, oWordDoc.Name) & ".pdf"


          ' Word below version 12, or with an unreadable version, skips the export and falls
          ' through to return an empty string.
          If nVersion >= 12 Then
            'http://msdn.microsoft.com/en-us/library/ms174400(v=office.14).aspx
            If bIncludeTrackChanges = True Then
              ' Exports the whole document with tracked changes and comments shown as markup.
              ' Apart from the export item, the options match the content-only call below.
              oWordDoc.ExportAsFixedFormat(sTempFilePath, _
                                Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF, _
                                False, _
                                Microsoft.Office.Interop.Word.WdExportOptimizeFor.wdExportOptimizeForPrint, _
                                Microsoft.Office.Interop.Word.WdExportRange.wdExportAllDocument, _
                                1, 1, Microsoft.Office.Interop.Word.WdExportItem.wdExportDocumentWithMarkup, _
                                False, True, Microsoft.Office.Interop.Word.WdExportCreateBookmarks.wdExportCreateNoBookmarks, _
                                True, True, False)
            Else
              ' Exports the document content only, without revision markup.
              oWordDoc.ExportAsFixedFormat(sTempFilePath, _
                                Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF, _
                                False, _
                                Microsoft.Office.Interop.Word.WdExportOptimizeFor.wdExportOptimizeForPrint, _
                                Microsoft.Office.Interop.Word.WdExportRange.wdExportAllDocument, _
                                1, 1, Microsoft.Office.Interop.Word.WdExportItem.wdExportDocumentContent, _
                                False, True, Microsoft.Office.Interop.Word.WdExportCreateBookmarks.wdExportCreateNoBookmarks, _
                                True, True, False)
            End If

            Dim bExists As Boolean

            bExists = False
            Try
              ' Success is judged by the file actually existing afterwards, not by the export call
              ' returning.
              bExists = FileExists(sTempFilePath)
            Catch ex As Exception
              Return ""
            End Try

            If bExists = True Then
              Return sTempFilePath
            End If
          End If
          Return ""
        Catch ex As Exception
          Return ""
        End Try

      Case oPPTDoc Is Nothing
        Try
          ' Pumps pending Windows Forms messages before PowerPoint is touched.
          Application.DoEvents()
          Dim nVersion As Integer = 0
          Try
            Dim sVersion As String = oPPTDoc.Application.Version.Trim
            nVersion = CInt(sVersion.Substring(0, sVersion.IndexOf(".")))
          Catch ex As Exception
          End Try
          ' PowerPoint PDF export is attempted only from version 14; an unreadable version counts
          ' as 0 and is rejected here.
          If nVersion < 14 Then
            Return ""
          End If

          Dim sTempFilePath As String = IO.Path.Combine(sTempFolder, oPPTDoc.Name) & ".pdf"
          Try
            ' Export errors are swallowed; the existence check below decides whether a path is
            ' returned.
            oPPTDoc.ExportAsFixedFormat(sTempFilePath, Microsoft.Office.Interop.PowerPoint.PpFixedFormatType.ppFixedFormatTypePDF, Microsoft.Office.Interop.PowerPoint.PpFixedFormatIntent.ppFixedFormatIntentPrint,
                                        Microsoft.Office.Core.MsoTriState.msoFalse,
                                        Microsoft.Office.Interop.PowerPoint.PpPrintHandoutOrder.ppPrintHandoutVerticalFirst,
                                        Microsoft.Office.Interop.PowerPoint.PpPrintOutputType.ppPrintOutputSlides,
                                        Microsoft.Office.Core.MsoTriState.msoFalse, Nothing,
                                        Microsoft.Office.Interop.PowerPoint.PpPrintRangeType.ppPrintAll,
                                        "", False, True, True, True, False, Reflection.Missing.Value)
          Catch ex As Exception
          End Try

          Dim bExists As Boolean
          bExists = False
          Try
            If String.IsNullOrEmpty(sTempFilePath) = False Then bExists = FileExists(sTempFilePath)
          Catch ex As Exception
            Return ""
          End Try

          If bExists = True Then
            Return sTempFilePath
          End If
          Return ""
        Catch ex As Exception
          Return ""
        End Try

      Case oExcelDoc Is Nothing
        ' The path is built the same way as for Word, e.g. "Budget.xlsx" gives Budget.xlsx.pdf in
        ' the temp folder.
        Dim sTempFilePath As String = IO.Path.Combine(sTempFolder, oExcelDoc.Name) & ".pdf"
        Try
          Dim nVersion As Integer = 0
          Try
            Dim sVersion As String = oExcelDoc.Application.Version.Trim
            nVersion = CInt(sVersion.Substring(0, sVersion.IndexOf(".")))
          Catch ex As Exception
          End Try
          ' As with PowerPoint, Excel needs version 14 or later, and a version that cannot be read
          ' is treated as 0.
          If nVersion < 14 Then
            Return ""
          End If

          ' The third argument, 0, is passed as the quality setting.
          oExcelDoc.ExportAsFixedFormat(Microsoft.Office.Interop.Excel.XlFixedFormatType.xlTypePDF, sTempFilePath, 0)
          Dim bExists As Boolean = False
          Try
            bExists = FileExists(sTempFilePath)
          Catch ex As Exception
            Return ""
          End Try
          If bExists = True Then
            Return sTempFilePath
          End If
          Return ""
        Catch ex As Exception
          Return ""
        End Try

      Case Else
        ' Reached when the object is none of the three Office document types, including when it is
        ' Nothing.
        Return String.Empty
    End Select

  End Function
  ''' <summary>
  ''' Returns one more than the highest Version stored for the track reference, or 1 when none is
  ''' stored. It returns 0 only when the query or conversion fails.
  ''' </summary>
  Private Shared Function GetLastStoredVersion(ByVal TrackReference As Int32) As Int32
    Dim oKHData As KHData = Nothing
    Dim oDS As DataSet = Nothing
    Dim nVersion As Int32 = 0

    ' ISNULL makes an empty result count as version 0, so the first version yields 1.
    Dim sVersionSQL As String = _
"SELECT ISNULL(MAX([DAV].[Version]), 0) + 1 AS [CurrentVersion]
  FROM [dbo].[DiaryAttachmentVersioning] [DAV]
 WHERE [DAV].[TrackReference] = {trackreference}"

    Try

      sVersionSQL = sVersionSQL.Replace("{trackreference}", TrackReference.ToString)
      oKHData = GetEvlavelDataObject()
      oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sVersionSQL)
      ' The query always yields exactly one row because MAX is an aggregate, so reading row 0 is
      ' expected to succeed.
      nVersion = CInt(oDS.Tables(0).Rows(0).Item("CurrentVersion"))
    Catch ex As Exception
    Finally
      If oDS IsNot Nothing Then
        Try : oDS.Dispose() : Catch : End Try
        oDS = Nothing
      End If
      If oKHData IsNot Nothing Then
        Try : oKHData.Dispose : Catch : End Try
        oKHData = Nothing
      End If
    End Try

    Return nVersion

  End Function
  ''' <summary>
  ''' Caches the version and write date last seen for a track reference, replacing any earlier entry
  ''' for the same reference.
  ''' </summary>
  Public Shared Sub StoreLastWriteTime(ByVal TrackReference As Int32, ByVal VersionNumber As Int32, ByVal LastWriteDate As Date)

    'TrackReference must be higher than 0
    If TrackReference < 1 Then
      Exit Sub
    End If

    'If no VersionNumber is transferred, we need to fetch this separately...
    If VersionNumber = 0 Then
      ' A missing version number is looked up from the database. The lookup returns 0 only on
      ' failure, in which case nothing is cached.
      VersionNumber = GetLastStoredVersion(TrackReference)
      If VersionNumber = 0 Then
        Exit Sub
      End If
    End If

    Try
      Dim oLastWriteTime As New LastChangedInfo
      oLastWriteTime.TrackReference = TrackReference
      oLastWriteTime.VersionNumber = VersionNumber
      oLastWriteTime.LastWriteDate = LastWriteDate

      ' Checking first lets a repeated call overwrite the entry instead of failing on a duplicate
      ' key.
      If moTrackReferenceLastWriteTimeList.ContainsKey(TrackReference) = False Then
        moTrackReferenceLastWriteTimeList.Add(TrackReference, oLastWriteTime)
      Else
        moTrackReferenceLastWriteTimeList.Item(TrackReference) = oLastWriteTime
      End If
    Catch
    End Try

  End Sub
  ''' <summary>
  ''' Reads the cached write date. A reference that was never stored makes the lookup fail, and the
  ''' default Date value is returned.
  ''' </summary>
  Public Shared Function LastOpenedDate(ByVal TrackReference As Int32) As Date
    Dim dRet As Date = Nothing

    Try : dRet = moTrackReferenceLastWriteTimeList.Item(TrackReference).LastWriteDate : Catch : End Try

    Return dRet

  End Function
  ''' <summary>
  ''' Reads the cached version number, or returns 0 when the lookup fails.
  ''' </summary>
  Public Shared Function LastOpenedVersion(ByVal TrackReference As Int32) As Int32
    Dim nRet As Int32 = 0

    Try : nRet = moTrackReferenceLastWriteTimeList.Item(TrackReference).VersionNumber : Catch : End Try

    Return nRet

  End Function
  ''' <summary>
  ''' Gets the stored file path from the versioning procedure and returns that file's last write
  ''' time through FileGetLastWriteTime. Without a path it returns the default Date value.
  ''' </summary>
  Public Shared Function LastSavedDate(ByVal TrackReference As Int32) As Date
    Dim sSP As String = "EXEC [dbo].[ky_NETSPGetDocumentVersioning] {trackreference}, ''"

    Dim dLastSaveDate As Date = Nothing
    'Exec Details
    sSP = sSP.Replace("{trackreference}", TrackReference.ToString)

    Dim oKHData As KHData = Nothing
    Dim oDS As DataSet = Nothing
    Dim sPath As String = String.Empty

    Try
      sSP = sSP.Replace("{trackreference}", TrackReference.ToString)
      oKHData = GetEvlavelDataObject()
      oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSP)
      ' Only the first row's FilePath is used; an empty result or a null value throws and leaves
      ' sPath empty.
      sPath = CStr(oDS.Tables(0).Rows(0).Item("FilePath"))
    Catch ex As Exception
    Finally
      If oDS IsNot Nothing Then
        Try : oDS.Dispose() : Catch : End Try
        oDS = Nothing
      End If
      If oKHData IsNot Nothing Then
        Try : oKHData.Dispose : Catch : End Try
        oKHData = Nothing
      End If
    End Try

    If String.IsNullOrEmpty(sPath) = False Then
      dLastSaveDate = FileGetLastWriteTime(TrackReference, 0, sPath)
    End If


    Return dLastSaveDate

  End Function


  ''' <summary>
  ''' Returns the Version column from the first row of the versioning procedure's result, or 0 if
  ''' the call or conversion fails.
  ''' </summary>
  Public Shared Function LastSavedVersion(ByVal TrackReference As Int32) As Int32

    Dim sSP As String = "EXEC [dbo].[ky_NETSPGetDocumentVersioning] {trackreference}, ''"

    Dim nVersion As Int32 = 0
    'Exec Details
    sSP = sSP.Replace("{trackreference}", TrackReference.ToString)

    Dim oKHData As KHData = Nothing
    Dim oDS As DataSet = Nothing

    Try
      sSP = sSP.Replace("{trackreference}", TrackReference.ToString)
      oKHData = GetEvlavelDataObject()
      oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSP)
      nVersion = CInt(oDS.Tables(0).Rows(0).Item("Version"))
    Catch ex As Exception
    Finally
      If oDS IsNot Nothing Then
        Try : oDS.Dispose() : Catch : End Try
        oDS = Nothing
      End If
      If oKHData IsNot Nothing Then
        Try : oKHData.Dispose : Catch : End Try
        oKHData = Nothing
      End If
    End Try


    Return nVersion

  End Function

  ''' <summary>
  ''' Finds the most recent other handler who inserted or updated the document, returning the code
  ''' and display name through the ByRef arguments.
  ''' </summary>
  Private Shared Sub LastUpdater(ByVal nTrackReference As Int32, ByRef sHandler As String, ByRef sHandlerName As String)
    Dim oKHData As KHData = Nothing
    Dim oDS As DataSet = Nothing

    ' Cleared first, so every early return or swallowed error leaves both outputs empty rather
    ' than holding the caller's old values.
    sHandler = String.Empty
    sHandlerName = String.Empty
    Try

      Dim oTrackRefParam As New OleDbParameter("TrackReference", OleDbType.Integer) : oTrackRefParam.Value = nTrackReference
      Dim oHandlerParam As New OleDbParameter("Handler", OleDbType.VarChar, 10) : oHandlerParam.Value = LogonHandler.sHandler

      oKHData = GetEvlavelDataObject()
      Try
        ' If the stored procedure call throws, oDS stays Nothing and the inline SQL below is run
        ' instead.
        oDS = oKHData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetLastDATUpdater]", New OleDbParameter() {oTrackRefParam, oHandlerParam})
      Catch
      End Try
      If oDS Is Nothing Then
        ' The script first finds the current handler's latest open, insert or update time. With
        ' none, it returns the latest other handler who inserted or updated at any time. Otherwise
        ' it returns only other handlers' changes after that time, using the
        ' DiaryAttachmentUpdates2 view when it exists. Names fall back to "Unknown Handler
        ' (code)".
        Dim sSQL As String = _
"DECLARE @DT DATETIME 
DECLARE @Handler VARCHAR(10)
DECLARE @TrackReference INT

SET @TrackReference = %01
SET @Handler = '%02'

  SELECT TOP 1
         @DT = [DAA].[AccessDate]
    FROM [dbo].[DiaryAttachmentAccess] [DAA]
   WHERE [DAA].[TrackReference] = @TrackReference
     AND [DAA].[Handler] = @Handler
     AND (   [DAA].[Comment] LIKE 'Open%'
          OR [DAA].[Comment] LIKE 'Inserted%'
          OR [DAA].[Comment] LIKE 'Updated%')
ORDER BY [DAA].[AccessDate] DESC

IF @DT IS NULL
  BEGIN
      BEGIN
          SELECT TOP 1
                 [DAA].[Handler],
                 CASE WHEN RTRIM(ISNULL([HAN].[NAME], '')) = ''
                           THEN 'Unknown Handler (' + RTRIM(ISNULL([DAA].[Handler], '') + ')')
                      ELSE RTRIM(ISNULL([HAN].[NAME], '')) END AS [HandlerName]
            FROM [dbo].[DiaryAttachmentAccess] [DAA]
                 LEFT OUTER JOIN [dbo].[Handlers] [HAN]
                              ON [HAN].[Code] = [DAA].[Handler]
           WHERE [DAA].[TrackReference] = @TrackReference
             AND [DAA].[Handler] <> @Handler
             AND (   [DAA].[Comment] LIKE 'Inserted%'
                  OR [DAA].[Comment] LIKE 'Updated%')
        ORDER BY [DAA].[AccessDate] DESC
      END
  END
ELSE
  BEGIN
    IF EXISTS(SELECT TOP 1 1 FROM sys.objects [SO] where [SO].[name] = 'DiaryAttachmentUpdates2' AND [SO].[type] = 'V')
      BEGIN
          SELECT TOP 1
                 [DAA].[Handler],
                 CASE WHEN RTRIM(ISNULL([HAN].[NAME], '')) = ''
                           THEN 'Unknown Handler (' + RTRIM(ISNULL([DAA].[Handler], '') + ')')
                      ELSE RTRIM(ISNULL([HAN].[NAME], '')) END AS [HandlerName]
            FROM [dbo].[DiaryAttachmentUpdates2] [DAA]
                 WITH (NOLOCK, NOEXPAND)
                 LEFT OUTER JOIN [dbo].[HandlerNames] [HAN]
                                 WITH (NOLOCK)
                              ON [HAN].[CODE] = [DAA].[Handler]
           WHERE [DAA].[TrackReference] = @TrackReference
             AND [DAA].[AccessDate] > @DT
             AND [DAA].[Handler] <> @Handler
        ORDER BY [DAA].[AccessDate] DESC
      END
    ELSE
      BEGIN
          SELECT TOP 1
                 [DAA].[Handler],
                 CASE WHEN RTRIM(ISNULL([HAN].[NAME], '')) = ''
                           THEN 'Unknown Handler (' + RTRIM(ISNULL([DAA].[Handler], '') + ')')
                      ELSE RTRIM(ISNULL([HAN].[NAME], '')) END AS [HandlerName]
            FROM [dbo].[DiaryAttachmentAccess] [DAA]
                 LEFT OUTER JOIN [dbo].[Handlers] [HAN]
                              ON [HAN].[Code] = [DAA].[Handler]
           WHERE [DAA].[TrackReference] = @TrackReference
             AND [DAA].[Handler] <> @Handler
             AND [DAA].[AccessDate] > @DT
             AND (   [DAA].[Comment] LIKE 'Inserted%'
                  OR [DAA].[Comment] LIKE 'Updated%')
        ORDER BY [DAA].[AccessDate] DESC
      END
  END"
        ' A Nothing handler becomes an empty string, and single quotes are doubled so the value
        ' stays inside its SQL string literal.
        sSQL = sSQL.Replace("%01", nTrackReference.ToString).Replace("%02", If(LogonHandler.sHandler, "").Replace("'", "''"))
        oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
      End If

      ' These guards return with empty outputs when no row came back; the Finally block still
      ' disposes the objects.
      If oDS.Tables Is Nothing Then Return
      If oDS.Tables.Count = 0 Then Return
      If oDS.Tables(0).Rows Is Nothing Then Return
      If oDS.Tables(0).Rows.Count = 0 Then Return

      With oDS.Tables(0).Rows(0)
        sHandler = CStr(.Item("Handler"))
        sHandlerName = CStr(.Item("HandlerName"))
      End With

    Catch
    Finally
      If oDS IsNot Nothing Then
        Try : oDS.Dispose() : Catch : End Try
        oDS = Nothing
      End If
      If oKHData IsNot Nothing Then
        Try : oKHData.Dispose : Catch : End Try
        oKHData = Nothing
      End If
    End Try
  End Sub

  'http://www.vbforums.com/showthread.php?t=344312
  Friend Shared Function ConvertHResultToHexString(ByVal nHResult As Int32) As String
    ' Widening to Int64 keeps the sign, so a negative HRESULT is still negative here.
    Dim nUnsigned As Int64 = nHResult

    ConvertHResultToHexString = ""
    If nUnsigned < 0 Then
      ' Clears the sign-extended upper 32 bits, e.g. 0x80004005 (-2147467259) becomes 2147500037,
      ' its unsigned 32-bit value.
      nUnsigned = nUnsigned Xor &HFFFFFFFF00000000
    End If
    ' Builds hex digits from least to most significant, taking each remainder mod 16 and dividing
    ' by 16. A value of 0 skips the loop entirely.
    Do While nUnsigned > 0
      Dim m16 As Int64 = nUnsigned Mod 16
      ConvertHResultToHexString = sHexDigits(m16) & ConvertHResultToHexString
      nUnsigned -= m16
      nUnsigned \= 16
    Loop
    ' Pads to eight digits, so 5 becomes "0x00000005" and 0 becomes "0x00000000".
    Do While Len(ConvertHResultToHexString) < 8
      ConvertHResultToHexString = "0" & ConvertHResultToHexString
    Loop
    ConvertHResultToHexString = "0x" & ConvertHResultToHexString

  End Function

  Public Delegate Sub AutoSaveSettingChangedEventHandler()

  ''' <summary>
  ''' The values are fixed numbers, so code that stores or compares them as integers depends on them
  ''' staying 0, 1 and 2.
  ''' </summary>
  Public Enum AutoSaveSettings
    Never = 0
    Standard = 1
    Evlavel = 2
  End Enum

  Public Delegate Sub CheckConnectionEventHandler()

  Private Enum CompareVersionResult
    nIdentical = 0
    nRecovery = 1
    nDifferent = 2
  End Enum

  Private Delegate Function EnumThreadDelegate(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean

  ''' <summary>
  ''' Success is 0 and each failure kind has its own nonzero code.
  ''' </summary>
  Public Enum FindInCaseReturnCodes
    Success = 0
    NotFound = 1
    NoOpenDocument = 2
    DocumentError = 3
    NoActiveDocument = 4
    NoValidApplication = 5
  End Enum

  Public Delegate Sub OpenExcelDocumentFromTrackReferenceEventHandler(ByVal nTrackReference As Integer)
  Public Delegate Sub OpenPDFFromTrackReferenceEventHandler(ByVal nTrackReference As Integer)
  Public Delegate Sub OpenPowerpointDocumentFromTrackReferenceEventHandler(ByVal nTrackReference As Integer)
  Public Delegate Sub OpenWordDocumentFromTrackReferenceEventHandler(ByVal nTrackReference As Integer)
  Public Delegate Sub SetFileAsTrackReferenceEventHandler(ByVal oDoc As Object, ByVal nTrackReference As Integer)

End Class

''' <summary>
''' One cache entry held by StoreLastWriteTime for a track reference.
''' </summary>
Public Class LastChangedInfo
  Public Property TrackReference As Int32
  Public Property VersionNumber As Int32
  Public Property LastWriteDate As Date
End Class

Public Class CommonMethods

#Region " Reset Shared Properties "
  ''' <summary>
  ''' Delegates the reset entirely to KHCommonControls.SharedProc.ResetSettings.
  ''' </summary>
  Public Shared Sub ResetValues()
    KHCommonControls.SharedProc.ResetSettings()
  End Sub

#End Region

End Class
