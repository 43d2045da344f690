''' <summary>
''' Holds process-wide shared state: display labels for case, matter, client and associate, a flag
''' for removing track references from emails, and a cache of folder icon bitmaps keyed by database
''' id. Each label and flag property calls ReadSettings on its first use. ReadSettings logs on,
''' stores the handler in MatterSearchControl.msCurrentHandler, reads two settings queries through a
''' KHData connection, and then marks the settings as read. If logon or the connection fails, the
''' defaults stay in place and the next property access tries again. The folder icon methods reuse
''' that stored handler through SetCurrentHandler before they open their own connections.
''' </summary>
Public Class Globals
    Public Shared LoggedOnHandlerCode As String

#Region "Public Const"
    ''' <summary>
    ''' StoreFolderIcon fills this cache with frozen bitmaps keyed by the id the database returns.
    ''' Dictionary.Add throws if that id is already present.
    ''' </summary>
    Public Shared moDocFolderIcons As New Dictionary(Of Integer, Windows.Media.Imaging.BitmapImage)

#End Region

    ''' <summary>
    ''' These defaults are returned unchanged unless a settings row with the matching KeyName
    ''' replaces them.
    ''' </summary>
    Private Shared msCaseMatterLabel As String = "Case/Matter"
    Private Shared msCaseLabel As String = "Case"
    Private Shared msMatterLabel As String = "Matter"
    Private Shared msClientLabel As String = "Client"
    Private Shared msAssociateLabel As String = "Associate"
    ''' <summary>
    ''' This is the negation of the UseTrackrefInEmails column from the global Outlook settings. It
    ''' stays False when the column can't be read.
    ''' </summary>
    Private Shared mbRemoveTrackReference As Boolean = False

    ''' <summary>
    ''' Set only at the very end of a complete ReadSettings run. While it is False, every property
    ''' getter triggers another read attempt.
    ''' </summary>
    Private Shared mbSettingsRead As Boolean = False

    Public Shared Sub DummySub()
    End Sub

    Public Shared ReadOnly Property RemoveTrackReference() As Boolean
        Get
            ' Every getter below follows the same pattern: load the settings once on demand, then
            ' return the cached field. If the read bails out, the getter returns the default.
            If mbSettingsRead = True Then
                Return mbRemoveTrackReference
            Else
                ReadSettings()
                Return mbRemoveTrackReference
            End If
        End Get
    End Property

    Public Shared ReadOnly Property CaseMatterLabel() As String
        Get
            If mbSettingsRead = True Then
                Return msCaseMatterLabel
            Else
                ReadSettings()
                Return msCaseMatterLabel
            End If
        End Get
    End Property

    Public Shared ReadOnly Property CaseLabel() As String
        Get
            If mbSettingsRead = True Then
                Return msCaseLabel
            Else
                ReadSettings()
                Return msCaseLabel
            End If
        End Get
    End Property

    Public Shared ReadOnly Property MatterLabel() As String
        Get
            If mbSettingsRead = True Then
                Return msMatterLabel
            Else
                ReadSettings()
                Return msMatterLabel
            End If
        End Get
    End Property

    Public Shared ReadOnly Property ClientLabel() As String
        Get
            If mbSettingsRead = True Then
                Return msClientLabel
            Else
                ReadSettings()
                Return msClientLabel
            End If
        End Get
    End Property

    Public Shared ReadOnly Property AssociateLabel() As String
        Get
            If mbSettingsRead = True Then
                Return msAssociateLabel
            Else
                ReadSettings()
                Return msAssociateLabel
            End If
        End Get
    End Property

    ''' <summary>
    ''' Skips all work once the settings have been read. The handler it stores during logon is what
    ''' StoreFolderIcon and GetFolderIcon later pass to SetCurrentHandler.
    ''' </summary>
    Public Shared Sub ReadSettings()
        Dim oData As EvlavelData.KHData
        Dim oRM As System.Resources.ResourceManager
        Dim oDS As DataSet
        Dim oDWRow As DataRow
        If mbSettingsRead = False Then
            ' A failed logon leaves mbSettingsRead False and the handler unchanged, so callers get
            ' the defaults and the next access retries.
            If ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_MatterSearch") = True Then
                MatterSearchControl.msCurrentHandler = ComponentLogon.LogonHandler.sHandler


                oData = New EvlavelData.KHData()

                Globals.SetCurrentHandler(oData, MatterSearchControl.msCurrentHandler)

                ' The connection is checked twice, first as usable and then as open. Either
                ' failure disposes it and exits before the flag is set, so the read is retried
                ' later.
                If oData.UsableConnection = False Then
                    Try
                        oData.CloseConnection()
                    Catch
                    End Try
                    Try
                        oData.Dispose()
                    Catch
                    End Try
                    oData = Nothing
                    Exit Sub
                End If

                If oData.ConnectionIsOpen = False Then
                    Try
                        oData.CloseConnection()
                    Catch
                    End Try
                    Try
                        oData.Dispose()
                    Catch
                    End Try
                    oData = Nothing
                    Exit Sub
                End If

                ' The Settings statement text comes from the embedded RalroRia.SQL resource of
                ' this assembly, not from a literal in code.
                oRM = New System.Resources.ResourceManager("RalroRia.SQL", System.Reflection.Assembly.GetExecutingAssembly())
                oDS = Nothing
                Try
                    ' A failing query is swallowed. oDS stays Nothing, both blocks below are
                    ' skipped and the label defaults are kept.
                    oDS = oData.FillDataSetFromStatementWithoutTransaction(oRM.GetString("Settings"))
                Catch
                End Try

                If Not oDS Is Nothing Then
                    If Not oDS.Tables Is Nothing Then
                        If oDS.Tables.Count > 0 Then
                            If Not oDS.Tables(0).Rows Is Nothing Then
                                ' Each row is compared with all five key names and unknown names
                                ' are ignored. If a key repeats, the last row wins. For example, a
                                ' row with KeyName "CaseLabel" and KeyValue "Claim" makes
                                ' CaseLabel return "Claim".
                                For Each oDWRow In oDS.Tables(0).Rows
                                    If oDWRow("KeyName").ToString = "CaseMatterLabel" Then
                                        msCaseMatterLabel = oDWRow("KeyValue").ToString
                                    End If
                                    If oDWRow("KeyName").ToString = "CaseLabel" Then
                                        msCaseLabel = oDWRow("KeyValue").ToString
                                    End If
                                    If oDWRow("KeyName").ToString = "MatterLabel" Then
                                        msMatterLabel = oDWRow("KeyValue").ToString
                                    End If
                                    If oDWRow("KeyName").ToString = "ClientLabel" Then
                                        msClientLabel = oDWRow("KeyValue").ToString
                                    End If
                                    If oDWRow("KeyName").ToString = "AssociateLabel" Then
                                        msAssociateLabel = oDWRow("KeyValue").ToString
                                    End If
                                Next
                            End If
                        End If
                    End If
                    Try
                        oDS.Dispose()
                    Catch
                    End Try
                    oDS = Nothing
                End If


                Try
                    oDS = oData.FillDataSetFromStatementWithoutTransaction("[dbo].[ky_GetGlobalOutlookSettings]")
                Catch
                End Try

                If Not oDS Is Nothing Then
                    If Not oDS.Tables Is Nothing Then
                        If oDS.Tables.Count > 0 Then
                            If Not oDS.Tables(0).Rows Is Nothing Then
                                ' Every row overwrites the flag, so the last row decides the
                                ' result.
                                For Each oDRow As DataRow In oDS.Tables(0).Rows
                                    Try
                                        ' The value is inverted: UseTrackrefInEmails = True gives
                                        ' RemoveTrackReference = False. A missing column or a
                                        ' value that can't be negated throws, which is caught and
                                        ' resets the flag to False.
                                        mbRemoveTrackReference = Not oDRow("UseTrackrefInEmails")
                                    Catch ex As Exception
                                        mbRemoveTrackReference = False
                                    End Try

                                Next
                            End If
                        End If
                    End If
                    Try
                        oDS.Dispose()
                    Catch
                    End Try
                    oDS = Nothing
                End If


                ' Unlike the earlier cleanup, these calls are not wrapped. If one throws, the
                ' exception leaves the method before mbSettingsRead is set.
                oData.CloseConnection()
                oData.Dispose()
                ' The flag is set even when both queries failed and only defaults were kept. From
                ' then on, no retry happens.
                mbSettingsRead = True
            End If

        End If
    End Sub

#Region "FolderIcons"

    ''' <summary>
    ''' Inserts the image bytes through the stored procedure, receives the new id, decodes the same
    ''' bytes into a bitmap, caches it and returns the id through NewId. An unusable or closed
    ''' connection exits early, leaving NewId untouched and nothing cached.
    ''' </summary>
    Public Shared Sub StoreFolderIcon(ByVal oImg() As Byte, ByRef NewId As Integer)
        Dim oParamId As System.Data.OleDb.OleDbParameter
        Dim oParams() As System.Data.OleDb.OleDbParameter
        Dim oData As EvlavelData.KHData
        Dim iNewId As Integer
        ' The parameter has no name, so it is matched by position as the procedure's only input.
        oParamId = New OleDb.OleDbParameter
        oParamId.OleDbType = OleDb.OleDbType.VarBinary
        oParamId.Direction = ParameterDirection.Input
        oParamId.Value = oImg
        oParams = {oParamId}

        oData = New EvlavelData.KHData
        Globals.SetCurrentHandler(oData, MatterSearchControl.msCurrentHandler)

        If oData.UsableConnection = False Then
            Try
                oData.CloseConnection()
            Catch
            End Try
            Try
                oData.Dispose()
            Catch
            End Try
            oData = Nothing
            Exit Sub
        End If

        If oData.ConnectionIsOpen = False Then
            Try
                oData.CloseConnection()
            Catch
            End Try
            Try
                oData.Dispose()
            Catch
            End Try
            oData = Nothing
            Exit Sub
        End If

        ' The scalar result is taken as the new row's id and becomes both the cache key and NewId.
        iNewId = oData.ExecuteScalar("ky_NETSPAddDocFolderUploadedImage", oParams, True)
        Try
            oData.CloseConnection()
        Catch
        End Try
        Try
            oData.Dispose()
        Catch
        End Try
        oData = Nothing

        Dim oBitmap As New Windows.Media.Imaging.BitmapImage
        Dim oStream As New IO.MemoryStream(oImg)
        oBitmap.BeginInit()
        ' OnLoad decodes the whole image during EndInit, which is why the stream can be closed
        ' right afterwards.
        oBitmap.CacheOption = Windows.Media.Imaging.BitmapCacheOption.OnLoad
        oBitmap.StreamSource = oStream
        oBitmap.EndInit()
        Try
            If oBitmap.CanFreeze = True Then
                ' A frozen BitmapImage is immutable and can be used from threads other than the
                ' one that created it.
                oBitmap.Freeze()
            End If
        Catch
        End Try
        Try
            oStream.Close()
        Catch
        End Try
        Try
            oStream.Dispose()
        Catch
        End Try
        oStream = Nothing

        ' If the id is already cached, Add throws after the database insert, and NewId is not
        ' assigned.
        moDocFolderIcons.Add(iNewId, oBitmap)
        NewId = iNewId
    End Sub
    ''' <summary>
    ''' Loads the stored image bytes for nID into oImg, taking them from the first row's "image"
    ''' column. Every failure path leaves oImg as Nothing. This method does not read or fill
    ''' moDocFolderIcons.
    ''' </summary>
    Public Shared Sub GetFolderIcon(ByVal nID As Integer, ByRef oImg() As Byte)
        Dim oData As EvlavelData.KHData
        Dim oParams() As System.Data.OleDb.OleDbParameter
        Dim oDS As DataSet
        ' Cleared first so that each early exit below returns Nothing to the caller.
        oImg = Nothing
        oData = New EvlavelData.KHData()

        Globals.SetCurrentHandler(oData, MatterSearchControl.msCurrentHandler)

        If oData.UsableConnection = False Then
            Try
                oData.CloseConnection()
            Catch
            End Try
            Try
                oData.Dispose()
            Catch
            End Try
            oData = Nothing
            Exit Sub
        End If

        If oData.ConnectionIsOpen = False Then
            Try
                oData.CloseConnection()
            Catch
            End Try
            Try
                oData.Dispose()
            Catch
            End Try
            oData = Nothing
            Exit Sub
        End If


        oDS = Nothing
        Try
            ' Unlike StoreFolderIcon, this call passes a named parameter, @id.
            oParams = {New System.Data.OleDb.OleDbParameter("@id", nID)}

            oDS = oData.FillDataSet("ky_NETSPGetDocFolderUploadedImage", oParams)
        Catch
        End Try
        ' The connection is released before the result is inspected, so the checks below work only
        ' on the in-memory DataSet.
        Try
            oData.CloseConnection()
        Catch
        End Try
        Try
            oData.Dispose()
        Catch
        End Try
        oData = Nothing

        If oDS Is Nothing Then
            oImg = Nothing
            Exit Sub
        End If

        ' Each shape check below disposes the DataSet and exits when the result can't contain an
        ' image. A result needs at least one table, an "image" column and one row.
        If oDS.Tables Is Nothing Then
            Try
                oDS.Dispose()
                oDS = Nothing
                Exit Sub
            Catch
            End Try
        End If

        If oDS.Tables.Count = 0 Then
            Try
                oDS.Dispose()
                oDS = Nothing
                Exit Sub
            Catch
            End Try
        End If
        If oDS.Tables(0).Columns Is Nothing Then
            Try
                oDS.Dispose()
                oDS = Nothing
                Exit Sub
            Catch
            End Try
        End If
        If oDS.Tables(0).Columns.Contains("image") = False Then
            Try
                oDS.Dispose()
                oDS = Nothing
                Exit Sub
            Catch
            End Try
        End If
        If oDS.Tables(0).Rows Is Nothing Then
            Try
                oDS.Dispose()
                oDS = Nothing
                Exit Sub
            Catch
            End Try
        End If
        If oDS.Tables(0).Rows.Count = 0 Then
            Try
                oDS.Dispose()
                oDS = Nothing
                Exit Sub
            Catch
            End Try
        End If
        Try
            ' Only the first row is used. A value that can't be assigned to a byte array, such as
            ' DBNull, is swallowed and leaves oImg as Nothing.
            oImg = oDS.Tables(0).Rows(0)("image")
        Catch
        End Try
        Try
            oDS.Dispose()
            oDS = Nothing
        Catch
        End Try
    End Sub

#End Region

#Region "Advanced Matter Search Rgistry"
    ''' <summary>
    ''' This opens or creates HKCU\software\Evlavel and its AdvancedMatterSearch subkey with
    ''' read/write access. It returns Nothing if any step fails. The returned key belongs to the
    ''' caller, who must close it.
    ''' </summary>
    Public Shared Function GetAdvancedMatterSearchRegistryKey() As Microsoft.Win32.RegistryKey
        Dim oSoftwareKey As Microsoft.Win32.RegistryKey
        Dim oEvlavelKey As Microsoft.Win32.RegistryKey
        Dim oMatterSearchKey As Microsoft.Win32.RegistryKey
        oSoftwareKey = Nothing
        Try
            ' The software key is opened writable so that a missing Evlavel subkey can be created
            ' under it.
            oSoftwareKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            oSoftwareKey = Nothing
        End Try
        If oSoftwareKey Is Nothing Then
            Return Nothing
        End If

        oEvlavelKey = Nothing
        Try
            oEvlavelKey = oSoftwareKey.OpenSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            oEvlavelKey = Nothing
        End Try
        ' The Evlavel key is created when it can't be opened, so a first run per user still gets
        ' a key.
        If oEvlavelKey Is Nothing Then
            Try
                oEvlavelKey = oSoftwareKey.CreateSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oEvlavelKey = Nothing
            End Try
        End If
        ' Intermediate keys are closed as soon as the next level is obtained. Only the
        ' AdvancedMatterSearch key is returned open.
        oSoftwareKey.Close()
        If oEvlavelKey Is Nothing Then
            Return Nothing
        End If

        oMatterSearchKey = Nothing
        Try
            oMatterSearchKey = oEvlavelKey.OpenSubKey("AdvancedMatterSearch", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            oMatterSearchKey = Nothing
        End Try
        ' Created on first use, the same way as the Evlavel key.
        If oMatterSearchKey Is Nothing Then
            Try
                oMatterSearchKey = oEvlavelKey.CreateSubKey("AdvancedMatterSearch", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oMatterSearchKey = Nothing
            End Try
        End If
        oEvlavelKey.Close()
        Return oMatterSearchKey
    End Function

#End Region

#Region "SetCurrentHandler"
    ''' <summary>
    ''' Applies the handler code to the KHData object only when both the object and the code are
    ''' present. A null KHData or a null or empty code leaves the object's CurrentHandlerCode
    ''' unchanged.
    ''' </summary>
    Public Shared Sub SetCurrentHandler(ByVal oKHD As EvlavelData.KHData, ByVal sCurrentHandler As String)
        If oKHD Is Nothing Then
            Exit Sub
        End If
        Try
            If sCurrentHandler Is Nothing Then
                Exit Sub
            End If
            If String.IsNullOrEmpty(sCurrentHandler) = True Then
                Exit Sub
            End If
        Catch
            Exit Sub
        End Try

        Try
            ' A failure while assigning the handler is swallowed, so callers go on with the
            ' connection as it is.
            oKHD.CurrentHandlerCode = sCurrentHandler
        Catch
        End Try
    End Sub
#End Region

End Class
