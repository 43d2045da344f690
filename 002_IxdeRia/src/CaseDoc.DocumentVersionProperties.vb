' Stamps the active Office document with tracking metadata for one track reference.
' DocumentVersionData uses the first Office host that is loaded, checking Word, then Excel, then
' PowerPoint, and takes the custom properties of that host's active document. It then logs on when
' a framework is present and runs a SQL statement from resources to fetch the current version,
' file path and matter code. When the shared moTrackReferenceLastWriteTimeList has an entry for
' the reference, the version and the file's last write time are recorded there. Five string custom
' properties are then written on the document. Failures are mostly swallowed, and the sub simply
' returns.
Imports System.Resources
Imports System.Runtime.InteropServices
Imports ComponentLogon
Imports EvlavelData
Imports KHNetworkSecurity
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Partial Public Class CaseDoc


    Private Sub DocumentVersionData(nTrackReference As Integer)

        Dim sSQLCode As String, nVersionNumber As Integer
        Dim sFilePath As String, sMatterCode As String
        Dim oDocProps As DocumentProperties = Nothing
        Dim oProp As DocumentProperty = Nothing
        Dim oRM As New ResourceManager("IxdeRia.SQL", Reflection.Assembly.GetExecutingAssembly)
        Dim oKHData As KHData = Nothing
        Dim oResultsDS As DataSet = Nothing
        Dim oDocInfo As LastChangedInfo = Nothing

        ' If the lookup throws, the catch leaves oDocInfo as Nothing, so the version and
        ' last-write update further down is skipped but the document properties are still written.
        Try
            oDocInfo = moTrackReferenceLastWriteTimeList(nTrackReference)
        Catch
        End Try

        Try
            'perform a sql query to get the version number.

            If moWordApp IsNot Nothing Then
                Try
                    'check there are some documents open - 
                    'there may not be if the user has simply opened the application
                    If moWordApp.Documents.Count = 0 Then Exit Sub
                    ' The properties come from whichever document is active at the time, which is
                    ' the document the later steps stamp.
                    oDocProps = moWordApp.ActiveDocument.CustomDocumentProperties
                Catch ex As Exception
                    Exit Sub
                End Try
            ElseIf moExcelApp IsNot Nothing Then
                Try
                    If moExcelApp.Workbooks.Count = 0 Then Exit Sub
                    oDocProps = moExcelApp.ActiveWorkbook.CustomDocumentProperties
                Catch ex As Exception
                    Exit Sub
                End Try
            ElseIf moPowerPointApp IsNot Nothing Then
                Try
                    If moPowerPointApp.Presentations.Count = 0 Then Exit Sub
                    oDocProps = moPowerPointApp.ActivePresentation.CustomDocumentProperties
                Catch ex As Exception
                    Exit Sub
                End Try
            End If

            sKHDErrorString = ""
            If HasFramework Then
                LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
            End If
            oKHData = GetEvlavelDataObject()
            ' Only a code above zero counts as a failure; zero or a negative code carries on to
            ' the query.
            If oKHData.KHErrorCode > 0 Then
                'hopefully we have a meaningful error message stored
                KillConnection(oKHData)
                Exit Sub
            End If

            sSQLCode = oRM.GetString("GetExistingCaseDoc")
            ' The placeholder is replaced with the integer's text, so a reference of 1234 puts
            ' 1234 into the statement.
            sSQLCode = sSQLCode.Replace("{pTrackRef}", nTrackReference.ToString)
            oResultsDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSQLCode)
            ' Only the first row is read. An empty result, or a DBNull in any of the three
            ' columns, makes this block throw. The outer catch then ends the sub before any
            ' property is written.
            With oResultsDS.Tables(0).Rows(0)
                nVersionNumber = CInt(.Item("CurrentVersion"))
                sFilePath = CStr(.Item("FILEPATH"))
                sMatterCode = CStr(.Item("MatterCode"))
            End With

            'I have the results back from the sql queries, put the last write time
            If oDocInfo IsNot Nothing Then
                ' The version is set before the last write time is read. If FileGetLastWriteTime
                ' throws, the entry keeps the new version alongside its earlier LastWriteDate.
                oDocInfo.VersionNumber = nVersionNumber
                Try
                    oDocInfo.LastWriteDate = NetworkSecurity.FileGetLastWriteTime(nTrackReference, 0, sFilePath)
                Catch ex As Exception
                End Try
            End If

            'add the version and trackref and site id
            Try
                ' Indexing the collection by a name that doesn't exist throws. The empty catch
                ' leaves oProp as Nothing, which the next block takes as the signal to Add the
                ' property.
                oProp = oDocProps("EvlavelVersionNumber")
            Catch ex As Exception
            End Try
            Try
                If oProp Is Nothing Then
                    oProp = oDocProps.Add("EvlavelVersionNumber", False, MsoDocProperties.msoPropertyTypeString, nVersionNumber.ToString)
                Else
                    oProp.Value = nVersionNumber.ToString
                End If
            Catch ex As Exception
            End Try
            ' Resetting oProp to Nothing after the release matters. The next name lookup relies on
            ' oProp being Nothing when that name is missing, so a stale reference here would make
            ' it overwrite this property instead of adding a new one.
            If oProp IsNot Nothing Then
                Try
                    Marshal.ReleaseComObject(oProp)
                    oProp = Nothing
                Catch ex As Exception
                End Try
            End If

            Try
                oProp = oDocProps("EvlavelTrackReference")
            Catch ex As Exception
            End Try
            Try
                If oProp Is Nothing Then
                    oProp = oDocProps.Add("EvlavelTrackReference", False, MsoDocProperties.msoPropertyTypeString, nTrackReference.ToString)
                Else
                    oProp.Value = nTrackReference.ToString
                End If
            Catch ex As Exception
            End Try
            If oProp IsNot Nothing Then
                Try
                    Marshal.ReleaseComObject(oProp)
                    oProp = Nothing
                Catch ex As Exception
                End Try
            End If

            Try
                oProp = oDocProps("EvlavelSiteID")
            Catch ex As Exception
            End Try
            Try
                If oProp Is Nothing Then
                    ' The site identifier is stored as a string property, like the numeric values
                    ' above, which are converted with ToString.
                    oProp = oDocProps.Add("EvlavelSiteID", False, MsoDocProperties.msoPropertyTypeString, NetworkSecurity.SiteGuid)
                Else
                    oProp.Value = NetworkSecurity.SiteGuid
                End If
            Catch ex As Exception
            End Try
            If oProp IsNot Nothing Then
                Try
                    Marshal.ReleaseComObject(oProp)
                    oProp = Nothing
                Catch ex As Exception
                End Try
            End If

            Try
                oProp = oDocProps("EvlavelFileLocation")
            Catch ex As Exception
            End Try
            Try
                If oProp Is Nothing Then
                    ' The file path and matter code written in these two blocks are the values
                    ' taken from the query row.
                    oProp = oDocProps.Add("EvlavelFileLocation", False, MsoDocProperties.msoPropertyTypeString, sFilePath)
                Else
                    oProp.Value = sFilePath
                End If
            Catch ex As Exception
            End Try
            If oProp IsNot Nothing Then
                Try
                    Marshal.ReleaseComObject(oProp)
                    oProp = Nothing
                Catch ex As Exception
                End Try
            End If

            Try
                oProp = oDocProps("EvlavelMatterReference")
            Catch ex As Exception
            End Try
            Try
                If oProp Is Nothing Then
                    oProp = oDocProps.Add("EvlavelMatterReference", False, MsoDocProperties.msoPropertyTypeString, sMatterCode)
                Else
                    oProp.Value = sMatterCode
                End If
            Catch ex As Exception
            End Try
            If oProp IsNot Nothing Then
                Try
                    Marshal.ReleaseComObject(oProp)
                    oProp = Nothing
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception
        Finally
            ' The finally block also runs on the Exit Sub paths inside the outer Try. That covers
            ' the no-document case, the host-access failures and the error-code exit, so whatever
            ' was created before the exit is disposed.
            If oResultsDS IsNot Nothing Then
                Try
                    oResultsDS.Dispose()
                Catch ex As Exception
                End Try
                oResultsDS = Nothing
            End If
            If oKHData IsNot Nothing Then
                Try
                    oKHData.Dispose()
                Catch ex As Exception
                End Try
                oKHData = Nothing
            End If
            ' The properties collection is released last, after each individual property object
            ' has already been released above.
            If oDocProps IsNot Nothing Then
                Marshal.ReleaseComObject(oDocProps)
                oDocProps = Nothing
            End If
        End Try

    End Sub

End Class
