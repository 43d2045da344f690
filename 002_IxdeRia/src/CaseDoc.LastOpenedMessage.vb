' Warns the user that a document save cannot go ahead, and explains why from the document's
' checkout state. LastOpenedMessage asks a stored procedure whether the tracked document is still
' checked out to the logged-on handler. It then builds one of two texts: one for a checkout that
' another handler overrode, and one for a document that another handler changed since it was last
' opened. Any error adds its message to whatever text was already built. The data objects are
' disposed before the message box appears, and CheckConnection is raised after the box closes.
Option Explicit On
Imports System
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports KHNetDocGen.SharedEnumsAndConstants.TimeRecording
Imports KHAzureFunctions.AzureFunctionsHelpers
Imports KHNetDocGen
Partial Public Class CaseDoc


#Region "Events"

#End Region 'Events 

#Region "Methods - Communicating with KH Legacy DLL Methods and Shared Subs/Funcs"

    ''' <summary>
    ''' nTrackReference picks the document; sHandlerName is used only when the checkout is still
    ''' held by the current user.
    ''' </summary>
    Private Shared Sub LastOpenedMessage(nTrackReference As Integer, sHandlerName As String)
        Dim oKHData As EvlavelData.KHData = Nothing
        Dim ds As DataSet = Nothing
        Dim sMessage As String = String.Empty
        Try
            oKHData = GetEvlavelDataObject()

            Dim pTrackReference As New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
            pTrackReference.Value = nTrackReference
            Dim pHandler As New OleDb.OleDbParameter("Handler", OleDb.OleDbType.VarChar, 10)
            pHandler.Value = ComponentLogon.LogonHandler.sHandler
            ' The procedure is passed the logged-on handler, not sHandlerName, and only the first
            ' row of the first table is read.
            ds = oKHData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPCheckMyCheckout]", pTrackReference, pHandler)
            ' A false CheckedOutByMe leads to the lost-checkout text; otherwise the checkout is
            ' intact but sHandlerName changed the document.
            If Not ds.Tables(0).Rows(0)("CheckedOutByMe") Then
                sMessage = "PLEASE NOTE: You cannot save this document because this document is no longer checked out to you"
                sMessage &= vbNewLine & vbNewLine & "What happened?"
                ' CurrentlyCheckedOut tells an override that is still held apart from one already
                ' released, and only the released case reports when the override happened.
                If CBool(ds.Tables(0).Rows(0)("CurrentlyCheckedOut")) Then
                    sMessage = sMessage + vbNewLine + ds.Tables(0).Rows(0)("OverrideHandler") + " (" + ds.Tables(0).Rows(0)("OverrideHandlerName") + ") is currently working on this document and it is checked out to them. Please talk to them. Did they open the document and choose to Override your checkout?"
                Else
                    sMessage = sMessage + vbNewLine + ds.Tables(0).Rows(0)("OverrideHandler") + " (" + ds.Tables(0).Rows(0)("OverrideHandlerName") + ") overrode your Checkout at "

                    Dim dt As DateTime = ds.Tables(0).Rows(0)("OverrideDateTime")
                    ' On Azure the stored time is converted to local time first, and then
                    ' formatted as "HH:mm:ss on dd MMM yyyy".
                    If KHNetworkSecurity.NetworkSecurity.IsAzureDatabase Then dt = dt.ToLocalTime()
                    sMessage &= dt.ToString("HH:mm:ss") & " on " & dt.ToString("dd MMM yyyy")
                End If
                sMessage &= vbNewLine & vbNewLine & "As a result you may not be able to save your changes now"
                sMessage = sMessage + vbNewLine + vbNewLine + "You should contact " + ds.Tables(0).Rows(0)("OverrideHandlerName") + " and work with them to ensure that the final copy of this document contains all the changes intended by both of you"
                sMessage &= vbNewLine & vbNewLine & "You may be able to save your changes using the ""Save to Keyhouse"" button, followed by the ""Save As"" option, where you can navigate to your current " & CaseLabel & ", then find this document and select the option to ""Save as a New Version"""
                sMessage = sMessage + vbNewLine + "Please be advised that doing so will lead to loss of all the changes made by " + ds.Tables(0).Rows(0)("OverrideHandlerName")
            Else
                sMessage = "This document was changed by " & sHandlerName
                sMessage &= vbNewLine & "since you last opened it"
                sMessage &= vbNewLine & vbNewLine & "You may be able to save your changes using the ""Save to Keyhouse"" button, followed by the ""Save As"" option, where you can navigate to your current " & CaseLabel & ", then find this document and select the option to ""Save as a New Version"""
                sMessage &= vbNewLine & "Please be advised that doing so will lead to loss of all the changes made by " & sHandlerName
            End If
        Catch ex As Exception
            ' A failed lookup still explains itself in the message below.
            sMessage &= vbNewLine & vbNewLine & ex.Message
        Finally
            ' Disposal errors are swallowed so that cleanup cannot stop the message from being
            ' shown.
            If ds IsNot Nothing Then
                Try
                    ds.Dispose()
                Catch
                End Try
                ds = Nothing
            End If
            If oKHData IsNot Nothing Then
                Try
                    oKHData.Dispose()
                Catch
                End Try
                oKHData = Nothing
            End If
        End Try
        ' Shown even after a failure, in which case it holds any text built so far plus the
        ' exception message.
        MsgBox(sMessage, MsgBoxStyle.Exclamation, "Cannot save")
        ' Raised only after the modal box has been dismissed.
        RaiseEvent CheckConnection()
    End Sub


#End Region ' Methods 

End Class
