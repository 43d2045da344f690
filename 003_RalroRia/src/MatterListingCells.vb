Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' A cell of the matter list that shows a part of its row's MatterListEntry; MatterListData is bound to that entry.
''' </summary>
Public MustInherit Class MatterListingCell
    Inherits TextBlock

    Public Shared ReadOnly MatterListDataProperty As DependencyProperty = DependencyProperty.Register("MatterListData", GetType(MatterListEntry), GetType(MatterListingCell),
        New PropertyMetadata(Nothing, Sub(o, e) CType(o, MatterListingCell).ShowEntry(TryCast(e.NewValue, MatterListEntry))))

    Public Property MatterListData As MatterListEntry
        Get
            Return GetValue(MatterListDataProperty)
        End Get
        Set(value As MatterListEntry)
            SetValue(MatterListDataProperty, value)
        End Set
    End Property

    Protected MustOverride Sub ShowEntry(oEntry As MatterListEntry)
End Class

''' <summary>
''' Cell of the code column in the matter list: the matter code on the matter's file colour
''' (lightened so that black text stays readable).
''' </summary>
Public Class MatterListingMatterCode
    Inherits MatterListingCell

    Protected Overrides Sub ShowEntry(oEntry As MatterListEntry)
        Text = If(oEntry Is Nothing, "", oEntry.Matter)
        Background = Nothing
        If oEntry Is Nothing Then Exit Sub
        Try
            Dim sColour As String = MatterListEntry.GetColourCode(MatterListEntry.GetColourForBlackTextBackground(oEntry.FileColourName, oEntry.FileColourInt))
            Background = New Media.BrushConverter().ConvertFromString(sColour)
        Catch
            ' No colour: the cell keeps the list's background.
        End Try
    End Sub
End Class

''' <summary>
''' Cell of the client address column: the address on one line (line breaks become ", "), the full
''' address as its tooltip.
''' </summary>
Public Class MatterListingClientAddress
    Inherits MatterListingCell

    Protected Overrides Sub ShowEntry(oEntry As MatterListEntry)
        Dim sAddress As String = If(oEntry Is Nothing OrElse oEntry.Address Is Nothing, "", oEntry.Address.Trim)
        Text = String.Join(", ", sAddress.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries))
        ToolTip = If(sAddress = "", Nothing, sAddress)
    End Sub
End Class
