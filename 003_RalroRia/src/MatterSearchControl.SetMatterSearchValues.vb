' Turns the state of an advanced matter search form into a ready-to-run stored-procedure call.
' SetMatterSearchValues finds the form's UCWinControls through one of two host types, takes the
' free-text or case-code search, and settles the result limit from the form, the registry or a
' default of 100, saving it back when asked. It then builds a search XML document from the status
' radios, the include boxes, the and/or filter boxes with their combos, and the code column's sort
' state. Along the way it substitutes the same choices into a SQL text template loaded from the
' assembly resources. The serialized XML is returned inside an EXEC statement, while the ByRef
' arguments and the shared mbPinDocFolders flag carry side results back.
Imports KHDocumentClassControls
Imports System.Xml
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Windows
Imports EvlavelData
Imports KHTreeRoutines

Partial Public Class MatterSearchControl
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Returns a T-SQL EXEC statement whose single argument is an XML description of the search,
    ''' built from the controls of oMew when it is a MatterSearchControl or an
    ''' AdvancedMatterSearchWindow. On return sSearch holds the free-text search actually sent, and
    ''' sDefaultMaxResult holds the result limit used. With any other oMew, including Nothing, no
    ''' form is read: the limit comes from the caller's value or the fallbacks, and the XML asks for
    ''' every include field with an empty andor list.
    ''' </summary>
    Public Shared Function SetMatterSearchValues(ByRef sSearch As String, ByRef sDefaultMaxResult As String, ByVal oMew As Object) As String
        ' Stays empty unless the host's search text is judged a case code; every later test on its
        ' trimmed value decides whether the code filter comes from here or from the form's own
        ' case-code box.
        Dim sCaseCodeSearch As String = ""
        ' Holds the selected handler item, which may be Nothing; it is read again after the
        ' feecode element is built, so it must keep the same item throughout.
        Dim oHLI As HandlerListItem
        ' Reused for the department selection and then for the work type selection, so each block
        ' loads it afresh before use.
        Dim oCD As CodeDesc
        ' Remains Nothing when oMew is neither known host; every form read below is guarded by
        ' this test, and the final Else branch supplies fixed defaults instead.
        Dim oUCW As UCWinControls = Nothing

        ' Only the two known hosts supply a UCWinControls. Setting oMew or oWindow to Nothing
        ' affects only the local copies, because oMew is passed ByVal.
        Dim oControl As MatterSearchControl = TryCast(oMew, MatterSearchControl)
        ' The control is tried first; the window is tried only when that cast fails, and the UCW
        ' is taken from whichever cast succeeds.
        If IsNothing(oControl) Then
            Dim oWindow As AdvancedMatterSearchWindow = TryCast(oMew, AdvancedMatterSearchWindow)
            If IsNothing(oWindow) Then
                oMew = Nothing
            Else
                oUCW = oWindow.UCW
            End If
            oWindow = Nothing
        Else
            oUCW = oControl.UCW
        End If
        oControl = Nothing
        ' Cleared first so the caller's incoming ByRef value never reaches the XML: with no host,
        ' or if reading the box fails, the search attribute is empty.
        sSearch = ""
        If Not IsNothing(oUCW) Then
            ' Any exception here is swallowed. If it happens after the box is read, sSearch keeps
            ' that text and sCaseCodeSearch stays empty, so the search runs as free text.
            Try
                sSearch = oUCW.txtSearch.Text
                ' For a case-code search, the text moves into sCaseCodeSearch, which holds
                ' that code for the code filter below. Clearing sSearch keeps the
                ' code out of the free-text "search" attribute, and the code comes back later as a
                ' forced AND filter on the code field. This check must run before the XML is
                ' built.
                If IsCaseCodeSearch(sSearch) Then
                    sCaseCodeSearch = sSearch
                    sSearch = ""
                End If
            Catch
            End Try
        End If

        ' The key may be Nothing, so each registry use below checks it. It is opened once and
        ' serves the pin flag, the stored limit and the optional save.
        Dim regKey As RegistryKey = Globals.GetAdvancedMatterSearchRegistryKey()
        ' The stored text must equal True; a missing value reads as False through the supplied
        ' default, and a missing key also leaves the flag False. mbPinDocFolders is shared, so
        ' this call changes it for every user of the class.
        If regKey IsNot Nothing AndAlso regKey.GetValue("PinDocFolders", "False") = "True" Then
            mbPinDocFolders = True
        Else
            mbPinDocFolders = False
        End If

        If Not IsNothing(oUCW) Then
            ' Whatever the box holds is taken as the limit without a numeric check; only empty
            ' text triggers the fallback.
            sDefaultMaxResult = oUCW.txtMaxResult.Text
            If sDefaultMaxResult = "" Then
                ' Fallback order is the registry's MaxResult value when the key exists, else 100.
                ' For example, an empty box with MaxResult stored as 250 gives 250; with no
                ' MaxResult value GetValue returns the supplied default, so 100 stays.
                sDefaultMaxResult = "100"
                If regKey IsNot Nothing Then
                    sDefaultMaxResult = CStr(regKey.GetValue("MaxResult", sDefaultMaxResult))
                End If
                ' Writes the resolved limit back so the form shows the number actually used.
                oUCW.txtMaxResult.Text = sDefaultMaxResult
            End If
        Else
            ' Without a host the caller's incoming value is kept when it is not empty; otherwise
            ' the same fallback order applies, but nothing is written anywhere.
            If sDefaultMaxResult = "" Then
                sDefaultMaxResult = "100"
                If regKey IsNot Nothing Then
                    sDefaultMaxResult = CStr(regKey.GetValue("MaxResult", sDefaultMaxResult))
                End If
            End If
        End If

        If regKey IsNot Nothing AndAlso Not IsNothing(oUCW) Then
            ' When the save box is ticked the current limit is stored as MaxResult, then the box
            ' is unticked so the value is saved only once; a later call reads it back whenever the
            ' limit box is empty.
            If oUCW.cbStoreMaxResults.IsChecked = True Then
                regKey.SetValue("MaxResult", sDefaultMaxResult, RegistryValueKind.String)
                oUCW.cbStoreMaxResults.IsChecked = False
            End If
        End If
        ' Closed after its last use; nothing below touches the registry.
        If regKey IsNot Nothing Then regKey.Close()

        ' The embedded RalroRia.SQL resource must hold an AdvancedMatterSearch entry:
        ' ResourceManager.GetString returns Nothing for a missing name, and the Replace call that
        ' follows would then fail.
        Dim oRM As System.Resources.ResourceManager = New System.Resources.ResourceManager("RalroRia.SQL", System.Reflection.Assembly.GetExecutingAssembly())
        Dim XMLDoc As New XmlDocument()
        ' The root search element receives its attributes in the order handler, search, closed,
        ' which, howmany, then orderby and order only when the code column is sorted; include and
        ' andor follow as child elements.
        Dim SearchXML As XmlElement = XMLDoc.CreateElement("search")
        XMLDoc.AppendChild(SearchXML)

        Dim sText As String = oRM.GetString("AdvancedMatterSearch")
        ' The template copy doubles apostrophes, while the XML attribute keeps the raw value;
        ' XmlDocument escapes attribute text itself, and the whole serialized XML has its
        ' apostrophes doubled once at the end.
        sText = sText.Replace("{pCurrentHandler}", msCurrentHandler.Replace("'", "''"))
        Dim searchAtt As XmlAttribute = XMLDoc.CreateAttribute("handler")
        searchAtt.Value = msCurrentHandler
        SearchXML.Attributes.SetNamedItem(searchAtt)

        ' The attribute carries sSearch unchanged, apostrophes included; only the template copy is
        ' altered here.
        sText = sText.Replace("{pSearch}", sSearch.Replace("'", "%"))
        searchAtt = XMLDoc.CreateAttribute("search")
        searchAtt.Value = sSearch
        SearchXML.Attributes.SetNamedItem(searchAtt)

        ' Status radios map as follows: closed gives Y and 2 in the template, open gives N and 1,
        ' neither checked gives N and 0, and no host gives N and 1 as if open were chosen. In the
        ' XML, open and the neither case both read N, so only the which attribute may tell them
        ' apart, and only while the code column is unsorted.
        searchAtt = XMLDoc.CreateAttribute("closed")
        If Not IsNothing(oUCW) Then
            If oUCW.RAD_CasesClosed.IsChecked = True Then
                sText = sText.Replace("{pSearchWhat}", "2")
                searchAtt.Value = "Y"
            ElseIf oUCW.RAD_CasesOpen.IsChecked = True Then
                sText = sText.Replace("{pSearchWhat}", "1")
                searchAtt.Value = "N"
            Else
                sText = sText.Replace("{pSearchWhat}", "0")
                searchAtt.Value = "N"
            End If
        Else
            sText = sText.Replace("{pSearchWhat}", "1")
            searchAtt.Value = "N"
        End If
        SearchXML.Attributes.SetNamedItem(searchAtt)

        ' which is 0 whenever the closed or open radio is checked. With neither checked it depends
        ' on the code column header: 2 when unsorted, 0 once sorted either way. With no host it is
        ' 2. Example: neither radio and an unsorted header give closed N and which 2.
        searchAtt = XMLDoc.CreateAttribute("which")
        If Not IsNothing(oUCW) Then
            If oUCW.RAD_CasesClosed.IsChecked = True Then
                searchAtt.Value = "0"
            ElseIf oUCW.RAD_CasesOpen.IsChecked = True Then
                searchAtt.Value = "0"
            Else
                If oUCW.gHCode.SortedState = GridHeaderControl.SortingState.NotSorted Then
                    searchAtt.Value = "2"
                Else
                    searchAtt.Value = "0"
                End If
            End If
        Else
            searchAtt.Value = "2"
        End If
        SearchXML.Attributes.SetNamedItem(searchAtt)

        ' howmany carries the limit settled above, e.g. 100 by default; the same text fills the
        ' template's limit.
        sText = sText.Replace("{pMaxResult}", sDefaultMaxResult)
        searchAtt = XMLDoc.CreateAttribute("howmany")
        searchAtt.Value = sDefaultMaxResult
        SearchXML.Attributes.SetNamedItem(searchAtt)

        ' The include element is always added, even if no box below is ticked, in which case it
        ' has no children.
        Dim IncludeXML As XmlElement = XMLDoc.CreateElement("include")
        SearchXML.AppendChild(IncludeXML)

        Dim IncludeFieldXML As XmlElement = Nothing
        Dim IncludeFieldAttr As XmlAttribute = Nothing

        If Not IsNothing(oUCW) Then
            ' Each ticked field box appends one includefield element whose name attribute names
            ' the field and whose text is True, and puts 1 in the template; an unticked box adds
            ' nothing to the XML and puts 0 in the template. Children appear in the order
            ' description, name, address, email, oldref, user1, code.
            If oUCW.CBX_CaseDesc.IsChecked = True Then
                sText = sText.Replace("{pSearchMatterDesc}", "1")

                IncludeFieldXML = XMLDoc.CreateElement("includefield")
                IncludeFieldXML.InnerText = "True"
                IncludeXML.AppendChild(IncludeFieldXML)

                IncludeFieldAttr = XMLDoc.CreateAttribute("name")
                IncludeFieldAttr.Value = "description"
                IncludeFieldXML.Attributes.SetNamedItem(IncludeFieldAttr)
            Else
                sText = sText.Replace("{pSearchMatterDesc}", "0")
            End If
            If oUCW.CBX_ClientName.IsChecked = True Then
                sText = sText.Replace("{pSearchClientName}", "1")

                IncludeFieldXML = XMLDoc.CreateElement("includefield")
                IncludeFieldXML.InnerText = "True"
                IncludeXML.AppendChild(IncludeFieldXML)

                IncludeFieldAttr = XMLDoc.CreateAttribute("name")
                IncludeFieldAttr.Value = "name"
                IncludeFieldXML.Attributes.SetNamedItem(IncludeFieldAttr)
            Else
                sText = sText.Replace("{pSearchClientName}", "0")
            End If
            If oUCW.CBX_ClientAddress.IsChecked = True Then
                sText = sText.Replace("{pSearchClientAddress}", "1")

                IncludeFieldXML = XMLDoc.CreateElement("includefield")
                IncludeFieldXML.InnerText = "True"
                IncludeXML.AppendChild(IncludeFieldXML)

                IncludeFieldAttr = XMLDoc.CreateAttribute("name")
                IncludeFieldAttr.Value = "address"
                IncludeFieldXML.Attributes.SetNamedItem(IncludeFieldAttr)
            Else
                sText = sText.Replace("{pSearchClientAddress}", "0")
            End If
            If oUCW.CBX_ClientEmail.IsChecked = True Then
                sText = sText.Replace("{pSearchClientEmail}", "1")

                IncludeFieldXML = XMLDoc.CreateElement("includefield")
                IncludeFieldXML.InnerText = "True"
                IncludeXML.AppendChild(IncludeFieldXML)

                IncludeFieldAttr = XMLDoc.CreateAttribute("name")
                IncludeFieldAttr.Value = "email"
                IncludeFieldXML.Attributes.SetNamedItem(IncludeFieldAttr)
            Else
                sText = sText.Replace("{pSearchClientAddress}", "0")
            End If
            If oUCW.CBX_OldRef.IsChecked = True Then
                sText = sText.Replace("{pSearchOldRef}", "1")

                IncludeFieldXML = XMLDoc.CreateElement("includefield")
                IncludeFieldXML.InnerText = "True"
                IncludeXML.AppendChild(IncludeFieldXML)

                IncludeFieldAttr = XMLDoc.CreateAttribute("name")
                IncludeFieldAttr.Value = "oldref"
                IncludeFieldXML.Attributes.SetNamedItem(IncludeFieldAttr)
            Else
                sText = sText.Replace("{pSearchOldRef}", "0")
            End If
            If oUCW.CBX_User1.IsChecked = True Then
                sText = sText.Replace("{pSearchUser1}", "1")

                IncludeFieldXML = XMLDoc.CreateElement("includefield")
                IncludeFieldXML.InnerText = "True"
                IncludeXML.AppendChild(IncludeFieldXML)

                IncludeFieldAttr = XMLDoc.CreateAttribute("name")
                IncludeFieldAttr.Value = "user1"
                IncludeFieldXML.Attributes.SetNamedItem(IncludeFieldAttr)
            Else
                sText = sText.Replace("{pSearchUser1}", "0")
            End If
            ' The case-code box affects only the XML; the template has no matching flag for it.
            If oUCW.CBX_CaseCode.IsChecked = True Then
                IncludeFieldXML = XMLDoc.CreateElement("includefield")
                IncludeFieldXML.InnerText = "True"
                IncludeXML.AppendChild(IncludeFieldXML)

                IncludeFieldAttr = XMLDoc.CreateAttribute("name")
                IncludeFieldAttr.Value = "code"
                IncludeFieldXML.Attributes.SetNamedItem(IncludeFieldAttr)
            End If
            ' The template's user2 and user3 flags are always 0, and no include element is added
            ' for those fields.
            sText = sText.Replace("{pSearchUser2}", "0")
            sText = sText.Replace("{pSearchUser3}", "0")

            ' The andor element is created even when every filter below is blank, and then stays
            ' empty. Each filter block repeats one pattern: reset AndOrFieldXML, create an
            ' andorfield only for non-blank input, then let the paired combo choose AND at index 0
            ' or OR at any other index, including -1 for no selection, for both the template flag
            ' and the element.
            Dim AndOrXML As XmlElement = XMLDoc.CreateElement("andor")
            SearchXML.AppendChild(AndOrXML)

            Dim AndOrFieldXML As XmlElement = Nothing

            ' Example: client-name text of Smith with a trailing space and the combo on its first
            ' entry yields an andorfield with name name, andor AND and search Smith; the template
            ' still gets the untrimmed text with apostrophes doubled.
            AndOrFieldXML = Nothing
            If oUCW.txtAndOrClientName.Text.Trim() <> "" Then
                AndOrFieldXML = XMLDoc.CreateElement("andorfield")
                AndOrXML.AppendChild(AndOrFieldXML)

                Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("name")
                AndOrFieldAtrr.Value = "name"
                AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
            End If
            ' The template flag is set from the combo even when the text is blank, so a blank
            ' filter still writes 1 or 0 there.
            If oUCW.Combo_AndOrClientname.SelectedIndex = 0 Then
                sText = sText.Replace("{pAndOrClientName}", "1")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "AND"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    ' The XML value is trimmed, whereas the template receives the raw box text.
                    AndOrFieldAtrr.Value = oUCW.txtAndOrClientName.Text.Trim()
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            Else
                sText = sText.Replace("{pAndOrClientName}", "0")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "OR"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oUCW.txtAndOrClientName.Text.Trim()
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            End If
            sText = sText.Replace("{pSearchAndOrClientName}", oUCW.txtAndOrClientName.Text.Replace("'", "''"))

            AndOrFieldXML = Nothing
            If oUCW.txtAndOrCaseDesc.Text.Trim() <> "" Then
                AndOrFieldXML = XMLDoc.CreateElement("andorfield")
                AndOrXML.AppendChild(AndOrFieldXML)

                Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("name")
                AndOrFieldAtrr.Value = "description"
                AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
            End If
            If oUCW.Combo_AndOrCaseDesc.SelectedIndex = 0 Then
                sText = sText.Replace("{pAndOrMatterDescription}", "1")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "AND"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oUCW.txtAndOrCaseDesc.Text.Trim()
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            Else
                sText = sText.Replace("{pAndOrMatterDescription}", "0")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "OR"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oUCW.txtAndOrCaseDesc.Text.Trim()
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            End If
            sText = sText.Replace("{pSearchAndOrMatterDescription}", oUCW.txtAndOrCaseDesc.Text.Replace("'", "''"))

            AndOrFieldXML = Nothing
            If oUCW.txtAndOrClientAddress.Text.Trim() <> "" Then
                AndOrFieldXML = XMLDoc.CreateElement("andorfield")
                AndOrXML.AppendChild(AndOrFieldXML)

                Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("name")
                AndOrFieldAtrr.Value = "address"
                AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
            End If
            If oUCW.Combo_AndOrClientAddress.SelectedIndex = 0 Then
                sText = sText.Replace("{pAndOrClientAddress}", "1")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "AND"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oUCW.txtAndOrClientAddress.Text.Trim()
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            Else
                sText = sText.Replace("{pAndOrClientAddress}", "0")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "OR"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oUCW.txtAndOrClientAddress.Text.Trim()
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            End If
            sText = sText.Replace("{pSearchAndOrClientAddress}", oUCW.txtAndOrClientAddress.Text.Replace("'", "''"))

            AndOrFieldXML = Nothing
            ' The code element is created when either the form's case-code box or the case code
            ' taken from the main search text is non-blank, so a case-code search adds a code
            ' filter even with an empty box.
            If oUCW.txtAndOrCaseCode.Text.Trim() <> "" Or sCaseCodeSearch.Trim() <> "" Then
                AndOrFieldXML = XMLDoc.CreateElement("andorfield")
                AndOrXML.AppendChild(AndOrFieldXML)

                Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("name")
                AndOrFieldAtrr.Value = "code"
                AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
            End If
            ' The main-search case code takes precedence: when it is present, the form's case-code
            ' box and its combo are ignored, both in the XML and in the template.
            If sCaseCodeSearch.Trim() = "" Then
                If oUCW.Combo_AndOrCaseCode.SelectedIndex = 0 Then
                    sText = sText.Replace("{pAndOrMatterCode}", "1")
                    If Not IsNothing(AndOrFieldXML) Then
                        Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                        AndOrFieldAtrr.Value = "AND"
                        AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                        AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                        ' Unlike the plain text filters, the code value passes through
                        ' ParseAndOrCaseCode rather than Trim, in both the XML and the template
                        ' copy.
                        AndOrFieldAtrr.Value = ParseAndOrCaseCode(oUCW.txtAndOrCaseCode.Text)
                        AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                    End If
                Else
                    sText = sText.Replace("{pAndOrMatterCode}", "0")
                    If Not IsNothing(AndOrFieldXML) Then
                        Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                        AndOrFieldAtrr.Value = "OR"
                        AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                        AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                        AndOrFieldAtrr.Value = ParseAndOrCaseCode(oUCW.txtAndOrCaseCode.Text)
                        AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                    End If
                End If
                sText = sText.Replace("{pSearchAndOrMatterCode}", ParseAndOrCaseCode(oUCW.txtAndOrCaseCode.Text).Replace("'", "''"))
            Else
                ' Example: main search text judged a case code, with the combo set to OR and the
                ' box holding another code, still yields one code element with andor AND whose
                ' search value is parsed from the main search text.
                sText = sText.Replace("{pAndOrMatterCode}", "1")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "AND"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = ParseAndOrCaseCode(sCaseCodeSearch)
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
                sText = sText.Replace("{pSearchAndOrMatterCode}", ParseAndOrCaseCode(sCaseCodeSearch).Replace("'", "''"))
            End If

            AndOrFieldXML = Nothing
            If oUCW.txtAndOrOldRef.Text.Trim() <> "" Then
                AndOrFieldXML = XMLDoc.CreateElement("andorfield")
                AndOrXML.AppendChild(AndOrFieldXML)

                Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("name")
                AndOrFieldAtrr.Value = "oldref"
                AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
            End If
            If oUCW.Combo_AndOrOldRef.SelectedIndex = 0 Then
                sText = sText.Replace("{pAndOrMatterOldRef}", "1")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "AND"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oUCW.txtAndOrOldRef.Text.Trim()
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            Else
                sText = sText.Replace("{pAndOrMatterOldRef}", "0")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "OR"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oUCW.txtAndOrOldRef.Text.Trim()
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            End If
            sText = sText.Replace("{pSearchAndOrMatterOldRef}", oUCW.txtAndOrOldRef.Text.Replace("'", "''"))

            AndOrFieldXML = Nothing
            ' yourref has an andor filter but no include box or include element.
            If oUCW.txtAndOrYourRef.Text.Trim() <> "" Then
                AndOrFieldXML = XMLDoc.CreateElement("andorfield")
                AndOrXML.AppendChild(AndOrFieldXML)

                Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("name")
                AndOrFieldAtrr.Value = "yourref"
                AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
            End If
            If oUCW.Combo_AndOrYourRef.SelectedIndex = 0 Then
                sText = sText.Replace("{pAndOrMatterYourRef}", "1")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "AND"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oUCW.txtAndOrYourRef.Text.Trim()
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            Else
                sText = sText.Replace("{pAndOrMatterYourRef}", "0")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "OR"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oUCW.txtAndOrYourRef.Text.Trim()
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            End If
            sText = sText.Replace("{pSearchAndOrMatterYourRef}", oUCW.txtAndOrYourRef.Text.Replace("'", "''"))

            AndOrFieldXML = Nothing
            ' user1 is the only user field with both an include box and an andor filter; user2 and
            ' user3 appear only as andor filters, their template include flags fixed at 0 above.
            If oUCW.txtAndOrUser1.Text.Trim() <> "" Then
                AndOrFieldXML = XMLDoc.CreateElement("andorfield")
                AndOrXML.AppendChild(AndOrFieldXML)

                Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("name")
                AndOrFieldAtrr.Value = "user1"
                AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
            End If
            If oUCW.Combo_AndOrUser1.SelectedIndex = 0 Then
                sText = sText.Replace("{pAndOrMatterUser1}", "1")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "AND"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oUCW.txtAndOrUser1.Text.Trim()
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            Else
                sText = sText.Replace("{pAndOrMatterUser1}", "0")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "OR"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oUCW.txtAndOrUser1.Text.Trim()
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            End If
            sText = sText.Replace("{pSearchAndOrMatterUser1}", oUCW.txtAndOrUser1.Text.Replace("'", "''"))

            AndOrFieldXML = Nothing
            If oUCW.txtAndOrUser2.Text.Trim() <> "" Then
                AndOrFieldXML = XMLDoc.CreateElement("andorfield")
                AndOrXML.AppendChild(AndOrFieldXML)

                Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("name")
                AndOrFieldAtrr.Value = "user2"
                AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
            End If
            If oUCW.Combo_AndOrUser2.SelectedIndex = 0 Then
                sText = sText.Replace("{pAndOrMatterUser2}", "1")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "AND"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oUCW.txtAndOrUser2.Text.Trim()
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            Else
                sText = sText.Replace("{pAndOrMatterUser2}", "0")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "OR"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oUCW.txtAndOrUser2.Text.Trim()
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            End If
            sText = sText.Replace("{pSearchAndOrMatterUser2}", oUCW.txtAndOrUser2.Text.Replace("'", "''"))

            AndOrFieldXML = Nothing
            If oUCW.txtAndOrUser3.Text.Trim() <> "" Then
                AndOrFieldXML = XMLDoc.CreateElement("andorfield")
                AndOrXML.AppendChild(AndOrFieldXML)

                Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("name")
                AndOrFieldAtrr.Value = "user3"
                AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
            End If
            If oUCW.Combo_AndOrUser3.SelectedIndex = 0 Then
                sText = sText.Replace("{pAndOrMatterUser3}", "1")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "AND"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oUCW.txtAndOrUser3.Text.Trim()
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            Else
                sText = sText.Replace("{pAndOrMatterUser3}", "0")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "OR"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oUCW.txtAndOrUser3.Text.Trim()
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            End If
            sText = sText.Replace("{pSearchAndOrMatterUser3}", oUCW.txtAndOrUser3.Text.Replace("'", "''"))

            ' DirectCast of an empty selection gives Nothing; a selected item of any type other
            ' than HandlerListItem would raise an InvalidCastException.
            oHLI = DirectCast(oUCW.Combo_AndOrHandlerList.SelectedItem, HandlerListItem)
            AndOrFieldXML = Nothing
            If Not IsNothing(oHLI) Then
                ' An item whose code is blank adds no element, the same as no selection. The
                ' handler list combo supplies the value, while the separate handler combo picks
                ' AND or OR.
                If oHLI.Code.Trim() <> "" Then
                    AndOrFieldXML = XMLDoc.CreateElement("andorfield")
                    AndOrXML.AppendChild(AndOrFieldXML)

                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("name")
                    AndOrFieldAtrr.Value = "feecode"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            End If
            If oUCW.Combo_AndOrHandler.SelectedIndex = 0 Then
                sText = sText.Replace("{pAndOrMatterFECode}", "1")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "AND"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    ' Reaching this branch means the element exists, which implies oHLI is not
                    ' Nothing; the code is passed untrimmed, unlike the text filters.
                    AndOrFieldAtrr.Value = oHLI.Code
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            Else
                sText = sText.Replace("{pAndOrMatterFECode}", "0")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "OR"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oHLI.Code
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            End If
            ' The template receives an empty string for no selection or a blank code, otherwise
            ' the code with apostrophes doubled.
            If IsNothing(oHLI) Then
                sText = sText.Replace("{pSearchAndOrMatterFECode}", "")
            Else
                If oHLI.Code.Trim() = "" Then
                    sText = sText.Replace("{pSearchAndOrMatterFECode}", "")
                Else
                    sText = sText.Replace("{pSearchAndOrMatterFECode}", oHLI.Code.Replace("'", "''"))
                End If
            End If

            ' Department follows the handler pattern: the list combo supplies the CodeDesc value,
            ' the dept combo picks AND or OR, and a blank code or no selection adds no element.
            oCD = DirectCast(oUCW.Combo_AndOrDeptList.SelectedItem, CodeDesc)
            AndOrFieldXML = Nothing
            If Not IsNothing(oCD) Then
                If oCD.Code.Trim() <> "" Then
                    AndOrFieldXML = XMLDoc.CreateElement("andorfield")
                    AndOrXML.AppendChild(AndOrFieldXML)

                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("name")
                    AndOrFieldAtrr.Value = "dept"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            End If
            If oUCW.Combo_AndOrDept.SelectedIndex = 0 Then
                sText = sText.Replace("{pAndOrMatterDept}", "1")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "AND"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oCD.Code
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            Else
                sText = sText.Replace("{pAndOrMatterDept}", "0")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "OR"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oCD.Code
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            End If
            If oUCW.Combo_AndOrDeptList.SelectedIndex < 0 Then
                sText = sText.Replace("{pSearchAndOrMatterDept}", "")
            Else
                sText = sText.Replace("{pSearchAndOrMatterDept}", oCD.Code.Replace("'", "''"))
            End If
            oCD = Nothing

            ' Work type repeats the department logic with element name wtype; oCD is reloaded from
            ' the work type list, so the department value is not carried over.
            oCD = DirectCast(oUCW.Combo_AndOrWorkTypeList.SelectedItem, CodeDesc)
            AndOrFieldXML = Nothing
            If Not IsNothing(oCD) Then
                If oCD.Code.Trim() <> "" Then
                    AndOrFieldXML = XMLDoc.CreateElement("andorfield")
                    AndOrXML.AppendChild(AndOrFieldXML)

                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("name")
                    AndOrFieldAtrr.Value = "wtype"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            End If
            If oUCW.Combo_AndOrWorkType.SelectedIndex = 0 Then
                sText = sText.Replace("{pAndOrMatterWType}", "1")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "AND"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oCD.Code
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            Else
                sText = sText.Replace("{pAndOrMatterWType}", "0")
                If Not IsNothing(AndOrFieldXML) Then
                    Dim AndOrFieldAtrr As XmlAttribute = XMLDoc.CreateAttribute("andor")
                    AndOrFieldAtrr.Value = "OR"
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)

                    AndOrFieldAtrr = XMLDoc.CreateAttribute("search")
                    AndOrFieldAtrr.Value = oCD.Code
                    AndOrFieldXML.Attributes.SetNamedItem(AndOrFieldAtrr)
                End If
            End If
            If oUCW.Combo_AndOrWorkTypeList.SelectedIndex < 0 Then
                sText = sText.Replace("{pSearchAndOrMatterWType}", "")
            Else
                sText = sText.Replace("{pSearchAndOrMatterWType}", oCD.Code.Replace("'", "''"))
            End If

            ' The code column header's state decides the sort. Unsorted adds no orderby or order
            ' attribute and leaves the template's sort column empty with direction 0.
            Select Case oUCW.gHCode.SortedState
                Case GridHeaderControl.SortingState.NotSorted
                    sText = sText.Replace("{SortBy}", "")
                    sText = sText.Replace("{SortDirection}", "0")

                Case GridHeaderControl.SortingState.SortedDown
                    ' Sorted down means descending by code: orderby code and order DESC on the
                    ' root, MatterCode with direction 1 in the template. SetNamedItem appends
                    ' these after howmany.
                    Dim sortAtt As XmlAttribute = XMLDoc.CreateAttribute("orderby")
                    sortAtt.Value = "code"
                    SearchXML.Attributes.SetNamedItem(sortAtt)

                    sortAtt = XMLDoc.CreateAttribute("order")
                    sortAtt.Value = "DESC"
                    SearchXML.Attributes.SetNamedItem(sortAtt)

                    sText = sText.Replace("{SortBy}", "MatterCode")
                    sText = sText.Replace("{SortDirection}", "1")

                Case GridHeaderControl.SortingState.SortedUp
                    ' Sorted up gives orderby code with order ASC, and direction 0 in the
                    ' template.
                    Dim sortAtt As XmlAttribute = XMLDoc.CreateAttribute("orderby")
                    sortAtt.Value = "code"
                    SearchXML.Attributes.SetNamedItem(sortAtt)

                    sortAtt = XMLDoc.CreateAttribute("order")
                    sortAtt.Value = "ASC"
                    SearchXML.Attributes.SetNamedItem(sortAtt)

                    sText = sText.Replace("{SortBy}", "MatterCode")
                    sText = sText.Replace("{SortDirection}", "0")

            End Select

        Else
            ' Without a host every field is included: seven includefield elements, each with text
            ' True, in the order the ticked boxes would give, namely description, name, address,
            ' email, oldref, user1 and code. The include, andor and sort placeholders of the
            ' template are not replaced in this branch.
            IncludeFieldXML = XMLDoc.CreateElement("includefield")
            IncludeFieldXML.InnerText = "True"
            IncludeXML.AppendChild(IncludeFieldXML)

            IncludeFieldAttr = XMLDoc.CreateAttribute("name")
            IncludeFieldAttr.Value = "description"
            IncludeFieldXML.Attributes.SetNamedItem(IncludeFieldAttr)

            IncludeFieldXML = XMLDoc.CreateElement("includefield")
            IncludeFieldXML.InnerText = "True"
            IncludeXML.AppendChild(IncludeFieldXML)

            IncludeFieldAttr = XMLDoc.CreateAttribute("name")
            IncludeFieldAttr.Value = "name"
            IncludeFieldXML.Attributes.SetNamedItem(IncludeFieldAttr)

            IncludeFieldXML = XMLDoc.CreateElement("includefield")
            IncludeFieldXML.InnerText = "True"
            IncludeXML.AppendChild(IncludeFieldXML)

            IncludeFieldAttr = XMLDoc.CreateAttribute("name")
            IncludeFieldAttr.Value = "address"
            IncludeFieldXML.Attributes.SetNamedItem(IncludeFieldAttr)

            IncludeFieldXML = XMLDoc.CreateElement("includefield")
            IncludeFieldXML.InnerText = "True"
            IncludeXML.AppendChild(IncludeFieldXML)

            IncludeFieldAttr = XMLDoc.CreateAttribute("name")
            IncludeFieldAttr.Value = "email"
            IncludeFieldXML.Attributes.SetNamedItem(IncludeFieldAttr)

            IncludeFieldXML = XMLDoc.CreateElement("includefield")
            IncludeFieldXML.InnerText = "True"
            IncludeXML.AppendChild(IncludeFieldXML)

            IncludeFieldAttr = XMLDoc.CreateAttribute("name")
            IncludeFieldAttr.Value = "oldref"
            IncludeFieldXML.Attributes.SetNamedItem(IncludeFieldAttr)

            IncludeFieldXML = XMLDoc.CreateElement("includefield")
            IncludeFieldXML.InnerText = "True"
            IncludeXML.AppendChild(IncludeFieldXML)

            IncludeFieldAttr = XMLDoc.CreateAttribute("name")
            IncludeFieldAttr.Value = "user1"
            IncludeFieldXML.Attributes.SetNamedItem(IncludeFieldAttr)

            IncludeFieldXML = XMLDoc.CreateElement("includefield")
            IncludeFieldXML.InnerText = "True"
            IncludeXML.AppendChild(IncludeFieldXML)

            IncludeFieldAttr = XMLDoc.CreateAttribute("name")
            IncludeFieldAttr.Value = "code"
            IncludeFieldXML.Attributes.SetNamedItem(IncludeFieldAttr)

            ' An empty andor element keeps the XML shape the same as the host branch; no filters
            ' and no sort attributes are sent.
            Dim AndOrXML As XmlElement = XMLDoc.CreateElement("andor")
            SearchXML.AppendChild(AndOrXML)
        End If

        ' The serialized XML becomes a single T-SQL string literal for the stored procedure, so
        ' each apostrophe is doubled. Example: a search text of x'y is stored in the attribute as
        ' x'y and appears inside the literal as x''y, which SQL Server reads back as one
        ' apostrophe.
        Return "EXEC [dbo].[ky_NETSPXMLMatterSearch2] '" & Replace(XMLDoc.OuterXml, "'", "''") & "'"
    End Function

End Class
