' Fills a read-only properties form for one document version from a single database row. The
' constructor gets a data object from CaseDoc and stops early if that object reports an error code
' above zero. Otherwise it runs the GetDocProperties SQL text from the IxdeRia.SQL resources with
' the track reference substituted. It keeps only the first returned row, and disposes the data set
' and the data object before copying the row into the text boxes.
Imports System.Globalization

Public Class DocProperties

#Region "Constructors..."

    ''' <summary>
    ''' If the query returns no row, every text box stays blank, including track reference and
    ''' version.
    ''' </summary>
    Public Sub New(ByVal sMatterCode As String, ByVal nActionID As Integer, ByVal nTrackReference As Integer, ByVal nVersionNumber As Integer)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Dim sStatement As String
        Dim oData As EvlavelData.KHData
        Dim sErrMessage As String

        Dim dst As DataSet = Nothing
        Dim drw As DataRow = Nothing

        Dim rm As New Resources.ResourceManager("IxdeRia.SQL", Reflection.Assembly.GetExecutingAssembly)

        oData = CaseDoc.GetEvlavelDataObject
        ' Close and Dispose each sit in their own empty Try, so a failing cleanup cannot block the
        ' message, the connection check or the early return.
        If oData.KHErrorCode > 0 Then

            oData.KHErrorCode()
            sErrMessage = oData.KHErrorCode.ToString & " - " & oData.KHError
            If oData IsNot Nothing Then
                Try
                    oData.CloseConnection()
                Catch
                End Try
                Try
                    oData.Dispose()
                Catch
                End Try
            End If
            oData = Nothing

            MsgBox(sErrMessage)
            CaseDoc.RaiseCheckConnection()

            Return

        End If

        sStatement = rm.GetString("GetDocProperties")
        ' The placeholder %01 is replaced with the track reference as plain digits, so 1234
        ' appears in the statement as 1234.
        sStatement = sStatement.Replace("%01", nTrackReference.ToString)
        Try
            ' On a failed query the message is shown; dst stays Nothing and the fields stay blank.
            dst = oData.FillDataSetFromStatementWithoutTransaction(sStatement)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        If dst IsNot Nothing Then

            ' Each level is tested so that an empty or missing result leaves drw as Nothing
            ' instead of throwing.
            If dst.Tables IsNot Nothing AndAlso
                dst.Tables.Count > 0 AndAlso
                dst.Tables(0).Rows IsNot Nothing AndAlso
                dst.Tables(0).Rows.Count > 0 Then

                drw = dst.Tables(0).Rows(0)

            End If

            Try
                dst.Dispose()
            Catch

            End Try
            dst = Nothing

        End If
        If oData IsNot Nothing Then
            Try
                oData.Dispose()
            Catch
            End Try
        End If
        oData = Nothing

        If drw IsNot Nothing Then

            txtAccessedBy.Text = drw("Last Accessed By").ToString.Trim
            Try
                ' The value is first converted with CDate. If that throws, it is read as a
                ' 17-digit stamp in year, month, day, hour, minute, second, millisecond order. If
                ' both fail, the box stays blank.
                txtAccessedOn.Text = CDate(drw("Last Accessed Date")).ToString("dd MMM yyyy")
            Catch
                Try
                    txtAccessedOn.Text = DateTime.ParseExact(CStr(drw("Last Accessed Date")), "yyyyMMddHHmmssfff",
                                             CultureInfo.InvariantCulture).ToString("dd MMM yyyy")
                Catch
                End Try
            End Try
            txtEnteredBy.Text = drw("Entered By").ToString.Trim
            Try
                ' Uses the same two-step date handling as the access date.
                txtEnteredOn.Text = CDate(drw("Date Entered")).ToString("dd MMM yyyy")
            Catch
                Try
                    txtEnteredOn.Text = DateTime.ParseExact(CStr(drw("Date Entered")), "yyyyMMddHHmmssfff",
                                                CultureInfo.InvariantCulture).ToString("dd MMM yyyy")
                Catch
                End Try
            End Try
            ' When blob storage is used, the stored FILEPATH is not shown.
            If KHNetworkSecurity.NetworkSecurity.UseAzureBlobStorage Then
                txtDocPath.Text = "(Azure)"
            Else
                txtDocPath.Text = drw("FILEPATH").ToString.Trim
            End If
            txtDocClass.Text = drw("DocumentClassDescription").ToString.Trim
            Try
                txtDocDate.Text = CDate(drw("DocumentDate")).ToString("dd MMM yyyy")
            Catch
                Try
                    txtDocDate.Text = DateTime.ParseExact(CStr(drw("DocumentDate")), "yyyyMMddHHmmssfff",
                                                CultureInfo.InvariantCulture).ToString("dd MMM yyyy")
                Catch
                End Try
            End Try
            txtDocName.Text = drw("Document").ToString.Trim
            txtDocType.Text = drw("TYPEDESCRIPTION").ToString.Trim
            ' Track reference and version come from the constructor arguments, not from the row.
            txtTrackReference.Text = nTrackReference.ToString.Trim
            txtVersion.Text = nVersionNumber.ToString.Trim
            txtCase.Text = drw("MATTERCODE").ToString.Trim
            txtCaseDescription.Text = drw("MATTER").ToString.Trim

        End If

    End Sub

#End Region

#Region "Form control events..."

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Me.Close()
    End Sub

#End Region

End Class
