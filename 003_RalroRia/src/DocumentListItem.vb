' Fetches the documents of a matter from the database and keeps those whose file extension falls
' in the same family as a given extension, returning them as DocumentListItem objects.
' ListDocumentsForExtension builds an XML request and calls one stored procedure, falling back to
' another if that call fails. It then filters the rows by extension and maps each kept row to a
' new item. Each return path closes and disposes the data object first. Callers must handle two
' kinds of empty outcome: an empty list when the connection is unusable or not open, and Nothing
' when both queries fail or no rows come back.
Imports System.Xml
Imports System.Collections.Generic
Imports EvlavelData
Imports System.Data.OleDb

''' <summary>
''' Holds one document row reduced to the fields the lists need. Both dates are kept as preformatted
''' strings.
''' </summary>
Public Class DocumentListItem
    Public Property DocumentName As String
    Public Property DiaryDate As String
    Public Property DocumentDate As String
    Public Property DocumentClass As String
    Public Property TrackReference As Integer
    Public Property FilePath As String
    Public Property ActionID As Integer
    Public Property Source As String
    Public Property Version As Integer

    ''' <summary>
    ''' sExtension is compared with upper-cased file suffixes and with the fixed upper-case lists
    ''' below, so it must be given in upper case and without a dot to match anything.
    ''' </summary>
    Public Shared Function ListDocumentsForExtension(sMatter As String, sExtension As String) As List(Of DocumentListItem)
        Dim DocList As List(Of DocumentListItem)
        Dim oData As KHData = New KHData()

        SetCurrentHandler(oData, MatterSearchControl.msCurrentHandler)

        ' Both connection checks return an empty list rather than Nothing, after closing and
        ' disposing the data object. Exceptions from that cleanup are swallowed so that the return
        ' still happens.
        If oData.UsableConnection() = False Then
            Try
                oData.CloseConnection()
            Catch
            End Try
            Try
                oData.Dispose()
            Catch
            End Try
            oData = Nothing
            Return New List(Of DocumentListItem)
        Else
            If oData.ConnectionIsOpen() = False Then
                Try
                    oData.CloseConnection()
                Catch
                End Try
                Try
                    oData.Dispose()
                Catch
                End Try
                oData = Nothing
                Return New List(Of DocumentListItem)
            Else
                Dim DocumentIndex As Integer
                Dim oDocuments As DataTable
                Dim objDocument As DataRow
                Dim sfp As String
                Dim valueOK As Boolean


                DocList = New List(Of DocumentListItem)

                Dim oXmlDoc As New XmlDocument
                Dim oDocumentsElement As XmlElement
                Dim oFilters As XmlElement, oTypes As XmlElement, oType As XmlElement
                Dim oAttribute As XmlAttribute
                ' The request is a single Documents element whose attributes carry the matter, the
                ' first page of at most 500 rows and the current handler. Rows beyond the first
                ' 500 are therefore not fetched by this call.
                oDocumentsElement = oXmlDoc.CreateElement("Documents")
                oXmlDoc.AppendChild(oDocumentsElement)
                oAttribute = oXmlDoc.CreateAttribute("matter")
                oAttribute.Value = sMatter
                oDocumentsElement.Attributes.SetNamedItem(oAttribute)
                oAttribute = oXmlDoc.CreateAttribute("pagenumber")
                oAttribute.Value = "1"
                oDocumentsElement.Attributes.SetNamedItem(oAttribute)
                oAttribute = oXmlDoc.CreateAttribute("pagesize")
                oAttribute.Value = "500"
                oDocumentsElement.Attributes.SetNamedItem(oAttribute)
                oAttribute = oXmlDoc.CreateAttribute("currenthandler")
                oAttribute.Value = MatterSearchControl.msCurrentHandler
                oDocumentsElement.Attributes.SetNamedItem(oAttribute)

                ' A Types filter is added only for the word-processing and spreadsheet families;
                ' for example, DOCM sends Type Value document. For any other extension the server
                ' receives no type filter, and the per-row extension check does all the narrowing.
                Select Case sExtension
                    Case "DOC", "DOCX", "DOCM", "RTF", "ODT", "XLS", "XLSX", "XLSM", "ODS", "CSV"
                        oFilters = oXmlDoc.CreateElement("Filters")
                        oDocumentsElement.AppendChild(oFilters)
                        oTypes = oXmlDoc.CreateElement("Types")
                        oFilters.AppendChild(oTypes)
                        oType = oXmlDoc.CreateElement("Type")
                        oTypes.AppendChild(oType)
                        oAttribute = oXmlDoc.CreateAttribute("Value")
                        Select Case sExtension
                            Case "DOC", "DOCX", "DOCM", "RTF", "ODT"
                                oAttribute.Value = "document"
                            Case "XLS", "XLSX", "XLSM", "ODS", "CSV"
                                oAttribute.Value = "spreadsheet"
                        End Select
                        oType.Attributes.SetNamedItem(oAttribute)
                End Select

                Dim oparam As System.Data.OleDb.OleDbParameter
                Dim oParams() As System.Data.OleDb.OleDbParameter
                oparam = New System.Data.OleDb.OleDbParameter("XML", OleDbType.VarWChar, -1)
                ' The whole XML request travels as one wide-string parameter.
                oparam.Value = oXmlDoc.OuterXml
                oParams = {oparam}
                oDocuments = Nothing
                Try
                    oDocuments = oData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetDocumentsIM2]", oParams).Tables(0)
                Catch
                    ' The fallback procedure takes the matter as a VarChar of length 20, zero
                    ' action and folder IDs and an empty IMDocs element. It receives no type
                    ' filter, so only the loop below narrows its rows.
                    Dim p1 As New OleDbParameter("matter", OleDbType.VarChar, 20)
                    p1.Value = sMatter
                    Dim p2 As New OleDbParameter("actionid", OleDbType.Integer)
                    p2.Value = 0
                    Dim p3 As New OleDbParameter("docfolderid", OleDbType.Integer)
                    p3.Value = 0
                    Dim p5 As New OleDbParameter("imdocs", OleDbType.VarChar, -1)
                    p5.Value = "<IMDocs/>"
                    oParams = {p1, p2, p3, p5}
                    Try
                        oDocuments = oData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetDocumentsIM]", oParams).Tables(0)
                    Catch
                        If (oData Is Nothing) = False Then
                            Try
                                oData.CloseConnection()
                            Catch
                            End Try
                            Try
                                oData.Dispose()
                            Catch
                            End Try
                            oData = Nothing
                        End If
                        ' If the fallback also fails, Nothing is returned, unlike the empty list
                        ' that the connection checks return.
                        Return Nothing
                    End Try
                End Try


                If oDocuments Is Nothing = True Then
                    If (oData Is Nothing) = False Then
                        Try
                            oData.CloseConnection()
                        Catch
                        End Try
                        Try
                            oData.Dispose()
                        Catch
                        End Try
                        oData = Nothing
                    End If
                    Return Nothing
                ElseIf oDocuments.Rows.Count = 0 Then
                    oDocuments.Dispose()
                    oDocuments = Nothing
                    If (oData Is Nothing) = False Then
                        Try
                            oData.CloseConnection()
                        Catch
                        End Try
                        Try
                            oData.Dispose()
                        Catch
                        End Try
                        oData = Nothing
                    End If
                    Return Nothing
                Else
                    ' Rows are walked from last to first, so DocList holds them in the reverse of
                    ' the order the procedure returned.
                    For DocumentIndex = oDocuments.Rows.Count - 1 To 0 Step -1
                        objDocument = oDocuments.Rows(DocumentIndex)

                        sfp = ""
                        Try
                            sfp = objDocument("FilePath").ToString
                            ' The suffix after the last dot is upper-cased, so
                            ' C:\Files\Letter.docx gives DOCX. With no dot, LastIndexOf gives -1
                            ' and the whole path becomes sfp, which then matches only through the
                            ' exact comparison below. Any failure here leaves sfp empty.
                            sfp = sfp.Substring(sfp.LastIndexOf(".") + 1).ToUpper
                        Catch ex As Exception

                        End Try
                        valueOK = False
                        ' Extensions in the same family count as matches, so an sExtension of RTF
                        ' accepts a DOCX row and CSV accepts an XLS row. Any other suffix must
                        ' equal sExtension exactly.
                        Select Case sfp
                            Case "DOC", "DOCX", "DOCM", "RTF", "ODT"
                                Select Case sExtension
                                    Case "DOC", "DOCX", "DOCM", "RTF", "ODT"
                                        valueOK = True
                                End Select
                            Case "XLS", "XLSX", "XLSM", "ODS", "CSV"
                                Select Case sExtension
                                    Case "XLS", "XLSX", "XLSM", "ODS", "CSV"
                                        valueOK = True
                                End Select
                            Case Else
                                If sfp = sExtension Then
                                    valueOK = True
                                End If
                        End Select

                        If valueOK = True Then


                            Dim objTempDoc As New DocumentListItem

                            ' Null numeric columns fall back to 0 for TrackReference and ActionID
                            ' and to 1 for Version. A document with no recorded version is
                            ' therefore treated as version 1.
                            If IsDBNull(objDocument("TrackReference")) = False Then
                                objTempDoc.TrackReference = CInt(objDocument("TrackReference"))
                            Else
                                objTempDoc.TrackReference = 0
                            End If
                            objTempDoc.FilePath = objDocument("FilePath").ToString
                            objTempDoc.Source = objDocument("DocumentSource").ToString
                            objTempDoc.DocumentName = objDocument("Document").ToString
                            If IsDBNull(objDocument("ACTIONID")) = False Then
                                objTempDoc.ActionID = CInt(objDocument("ACTIONID"))
                            Else
                                objTempDoc.ActionID = 0
                            End If
                            ' A value that Format cannot handle leaves the date property Nothing
                            ' instead of abandoning the row.
                            Try
                                objTempDoc.DiaryDate = Format(objDocument("DiaryDate"), "dd MMM yyyy")
                            Catch
                            End Try
                            Try
                                objTempDoc.DocumentDate = Format(objDocument("DocumentDate"), "dd MMM yyyy")
                            Catch
                            End Try
                            objTempDoc.DocumentClass = objDocument("DocumentClassDescription").ToString
                            If IsDBNull(objDocument("CurrentVersion")) = False Then
                                objTempDoc.Version = CInt(objDocument("CurrentVersion"))
                            Else
                                objTempDoc.Version = 1
                            End If

                            DocList.Add(objTempDoc)
                        End If
                    Next
                    ' Before the normal return, the table is disposed and the data object is
                    ' closed and disposed, in the same way as on the early exits.
                    Try
                        oDocuments.Dispose()
                    Catch
                    End Try
                    oDocuments = Nothing
                    If (oData Is Nothing) = False Then
                        Try
                            oData.CloseConnection()
                        Catch
                        End Try
                        Try
                            oData.Dispose()
                        Catch
                        End Try
                        oData = Nothing
                    End If
                    Return DocList
                End If
            End If
        End If
    End Function
End Class
