' Stand-in for the Office host's shared object model (Microsoft.Office.Core): the custom document
' properties of an open file, kept in its Open XML custom properties part, and the enums the add-in uses.

Namespace Microsoft.Office.Core

    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
    End Enum

    Public Enum MsoDocProperties
        msoPropertyTypeString = 4
    End Enum

    ''' <summary>CustomDocumentProperties of a document, workbook or presentation.</summary>
    Public Class DocumentProperties

        Private Const FORMAT_ID As String = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}"
        Friend ReadOnly moFile As OfficeFile

        Friend Sub New(ByVal oFile As OfficeFile)
            moFile = oFile
        End Sub

        ' The part is looked up each time: the package is opened again after every save.
        Private Function List(Optional ByVal bCreate As Boolean = False) As Properties
            Dim oPart = moFile.Package.GetPartsOfType(Of CustomFilePropertiesPart)().FirstOrDefault()
            If oPart Is Nothing Then
                If Not bCreate Then Return Nothing
                oPart = moFile.Package.AddNewPart(Of CustomFilePropertiesPart)()
                oPart.Properties = New Properties()
            End If
            Return oPart.Properties
        End Function

        Private Function Items() As List(Of CustomDocumentProperty)
            Dim oList = List()
            Return If(oList Is Nothing, New List(Of CustomDocumentProperty), oList.Elements(Of CustomDocumentProperty)().ToList())
        End Function

        ' Names compare without case, as in Office.
        Friend Function Find(ByVal sName As String) As CustomDocumentProperty
            Return Items().FirstOrDefault(Function(o) String.Equals(o.Name?.Value, sName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items().Count
            End Get
        End Property

        ''' <summary>A property by name or by 1-based index; a missing one throws, as in Office.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As DocumentProperty
            Get
                Dim oProp As CustomDocumentProperty
                If TypeOf Index Is String Then
                    oProp = Find(CStr(Index))
                Else
                    oProp = Items().ElementAtOrDefault(CInt(Index) - 1)
                End If
                If oProp Is Nothing Then Throw New ArgumentException("No document property " & CStr(Index))
                Return New DocumentProperty(Me, oProp.Name.Value)
            End Get
        End Property

        ''' <summary>Adds a property; values are stored as text (msoPropertyTypeString, the type the add-in uses).</summary>
        Public Function Add(ByVal Name As String, ByVal LinkToContent As Boolean, Optional ByVal Type As Object = Nothing, Optional ByVal Value As Object = Nothing) As DocumentProperty
            ' LinkToContent and Type are not read: every value is written as text, where Office
            ' stores the kind Type names and can link the value to content.
            If Find(Name) IsNot Nothing Then Throw New ArgumentException("The document property already exists: " & Name)
            Dim oList = List(True)
            Dim nId As Integer = oList.Elements(Of CustomDocumentProperty)().Select(Function(o) o.PropertyId.Value).DefaultIfEmpty(1).Max() + 1
            oList.AppendChild(New CustomDocumentProperty(New VTLPWSTR(ToText(Value))) With {.FormatId = FORMAT_ID, .PropertyId = nId, .Name = Name})
            moFile.Saved = False
            Return New DocumentProperty(Me, Name)
        End Function

        Friend Shared Function ToText(ByVal oValue As Object) As String
            If TypeOf oValue Is Boolean Then Return If(CBool(oValue), "true", "false")
            If TypeOf oValue Is Date Then Return CDate(oValue).ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ")
            Return Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

    Public Class DocumentProperty

        Private ReadOnly moParent As DocumentProperties
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal oParent As DocumentProperties, ByVal sName As String)
            moParent = oParent
            Name = sName
        End Sub

        Private Function Element() As OpenXmlLeafTextElement
            Dim oProp = moParent.Find(Name)
            If oProp Is Nothing Then Throw New COMException("The document property was deleted: " & Name)
            Return oProp.Elements(Of OpenXmlLeafTextElement)().First()
        End Function

        ''' <summary>Text, or a number, Boolean or date for properties stored with those types.</summary>
        Public Property Value As Object
            Get
                Dim oValue = Element()
                Dim sText As String = oValue.Text
                Select Case oValue.LocalName
                    Case "i1", "i2", "i4", "int", "ui1", "ui2", "ui4", "uint" : Return CInt(sText)
                    Case "r4", "r8", "decimal" : Return Double.Parse(sText, Globalization.CultureInfo.InvariantCulture)
                    Case "bool" : Return sText = "true" OrElse sText = "1"
                    Case "filetime", "date" : Return Date.Parse(sText, Globalization.CultureInfo.InvariantCulture)
                    Case Else : Return sText
                End Select
            End Get
            Set(ByVal oValue As Object)
                Element().Text = DocumentProperties.ToText(oValue)
                moParent.moFile.Saved = False
            End Set
        End Property

        Public Sub Delete()
            Element().Parent.Remove()
            moParent.moFile.Saved = False
        End Sub

    End Class

End Namespace
