' Turns a set of configuration items and links into one HTML page for printing or on-screen
' reporting. GetItemsForPrinting loads the objects for a list of IDs, and the results are passed
' to the constructor, which holds them for the output methods. GetItemsHtml sorts the held objects
' by their display text. For each object, WriteItem renders a table from its type's section,
' display-item and field definitions. Link-set rows are expanded by WriteLink into each linked
' target and its link fields. Print and Report wrap that HTML in a template and differ only in the
' output target.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class ItemPrinter

    ''' <summary>
    ''' Either a new single-item collection or the caller's own collection, used as passed in.
    ''' </summary>
    Private mItemsToPrint As LiveObjects

    Public Sub New(rLiveObject As LiveObject)
        mItemsToPrint = New LiveObjects
        mItemsToPrint.Add(rLiveObject)
    End Sub

    Public Sub New(rLiveObjects As LiveObjects)
        mItemsToPrint = rLiveObjects
    End Sub

    ''' <summary>
    ''' Returns Nothing if either the query or any link fetch reports a code above 4, which discards
    ''' everything gathered so far. Codes 1 to 4 are shown to the user but loading continues.
    ''' </summary>
    Public Shared Function GetItemsForPrinting(rBrowserWindow As WebBrowserWindow, rItemObjIds As KeyList) As LiveObjects

        Dim zResult As New LiveObjects
        Dim iReturnCode As Integer
        Dim zError As New ErrorInfo

        'CI Items
        If rItemObjIds.GetSubset_StartsWith("CI").Count > 0 Then
            ' The condition is given the whole ID list, not just the "CI" subset; the prefix check
            ' only decides whether the query runs at all.
            Dim zQueryCondition As New QueryCondition("FLD:A$CIOBJID",
                                                      QueryCondition.QueryOperator.eqIsIn,
                                                      rItemObjIds)
            Dim zCIQuery As New CIQuery(CIObject.CIObjectType.anyCIType, ge_CIDetail.allAttributes, ge_CIDetail.allAttributes, ge_CIDetail.SimpleWithFields, zQueryCondition, False, False, Nothing, False)
            iReturnCode = gzSession.Query(zCIQuery, zResult, zError)
            If iReturnCode > 0 Then
                Form_ErrorDisplay.DisplayModal(rBrowserWindow, zError)
                If iReturnCode > 4 Then Return Nothing
            End If

        End If

        'Links
        Dim zsubset As KeyList = rItemObjIds.GetSubset_StartsWith("OLK:")
        ' Links are fetched one per ID, so each "OLK:" entry costs a separate session call.
        For Each zLinkObjID As String In zsubset
            Dim zCILink As CILink = Nothing
            iReturnCode = gzSession.GetCILink(zLinkObjID, zCILink, zError)
            If iReturnCode > 0 Then
                Form_ErrorDisplay.DisplayModal(rBrowserWindow, zError)
                If iReturnCode > 4 Then Return Nothing
            End If
            ' Added even after a code of 1 to 4, once that error has been displayed.
            zResult.Add(zCILink)
        Next

        Return zResult

    End Function

    Public Sub Print(rBrowserWindow As WebBrowserWindow)
        OutputItems(rBrowserWindow, PrintTarget.Printer)
    End Sub

    Public Sub Report(rBrowserWindow As WebBrowserWindow)
        OutputItems(rBrowserWindow, PrintTarget.Screen)
    End Sub

    Private Sub OutputItems(rBrowserWindow As WebBrowserWindow, rTarget As PrintTarget)

        'Build the page that will hold the objects and links to print
        Dim zReport As New HTMLReport("Item Display\ItemPrint_Template.htm", GetItemsHtml(), "")
        rBrowserWindow.Print(zReport.GenerateHtml, rTarget)

    End Sub

    ''' <summary>
    ''' The items and links written one after another, as the body of a print or report page.
    ''' </summary>
    Public Function GetItemsHtml() As String

        'Write out each object and link
        Dim zHTML As New System.Text.StringBuilder

        'Get a collection of the objects and links ordered according to how they appear in the search panel
        Dim zOrderedItems As New KeyedCollection
        For Each zObject As LiveObject In mItemsToPrint
            ' The key is the display text followed by the object ID. Two items with the same text
            ' therefore still get distinct keys and are ordered by ID.
            zOrderedItems.Add(zObject, zObject.ToString & zObject.ObjectID)
        Next

        zOrderedItems.SortByKey(KeyedCollectionBase.ge_CollectionKeyType.CaseInsensitive, False)

        Dim iItemCount As Integer = zOrderedItems.Count
        ' Indexing is 1-based, running from 1 to Count inclusive.
        For iItemNumber As Integer = 1 To iItemCount

            WriteItem(zHTML, CType(zOrderedItems(iItemNumber), LiveObject))

            zHTML.Append("<p class=DateTimeStamp")
            ' Puts a page break after every item but the last. With 3 items, breaks follow items 1
            ' and 2, so each prints on its own page. The limit is taken from the held collection,
            ' not the sorted one.
            If iItemNumber < mItemsToPrint.Count Then
                zHTML.Append(" style='page-break-after: always;'")
            End If
            ' The "G" format gives the current culture's short date with long time. It is
            ' evaluated per item, so stamps can differ across a long run.
            zHTML.Append(">Printed " & Now.ToString("G") & "</p>")

        Next

        Return zHTML.ToString

    End Function

    Private Sub WriteItem(rzHTML As System.Text.StringBuilder, rzObject As LiveObject)

        'Get a handle on the item properties
        Dim zFormSectionDefs As FormSectionCollection = Nothing
        Dim zFormDisplayItemDefs As FormDisplayItemCollection = Nothing
        Dim zFieldDefs As FieldDefCollection = Nothing
        Dim zMenuText As String = ""
        Dim zFieldDatas As FieldDataCollection = Nothing
        Dim zLinkSets As LinkSetCollection = Nothing
        ' Select Case True takes the first branch whose TypeOf test holds. An object of neither
        ' type leaves every definition Nothing.
        Select Case True
            Case TypeOf rzObject Is CIObject
                Dim zCIObject As CIObject = DirectCast(rzObject, CIObject)
                zFieldDatas = zCIObject.Fields
                zLinkSets = zCIObject.LinkSets
                Dim zCIType As ItemType = gzSession.Cache.CITypes.Item(zCIObject.CIType)
                ' Versions are laid out from the type's CIV definitions; every other object type
                ' uses the plain CI definitions.
                If zCIObject.ObjType = CIObject.CIObjectType.CIVersion Then
                    zFormSectionDefs = zCIType.CIVSections
                    zFormDisplayItemDefs = zCIType.CIVDisplayItems
                    zFieldDefs = zCIType.CIVFields
                Else
                    zFormSectionDefs = zCIType.CISections
                    zFormDisplayItemDefs = zCIType.CIDisplayItems
                    zFieldDefs = zCIType.CIFields
                End If
                zMenuText = gzSession.Cache.ResolveObjectReferences(zCIObject.ToString)

            Case TypeOf rzObject Is CILink
                Dim zCILink As CILink = DirectCast(rzObject, CILink)
                zFieldDatas = zCILink.Fields
                Dim zVLink As ValidLink = gzSession.Cache.ValidLinks(zCILink.ValidLinkObjectID)
                ' Link layouts come from the inherited link definition found through the
                ' ValidLink. zLinkSets stays Nothing on this path.
                Dim zLink As Link = gzSession.Cache.Links.GetInheritedLink(zVLink.LinkObjectID)
                zFormSectionDefs = zLink.Sections
                zFormDisplayItemDefs = zLink.DisplayItems
                zFieldDefs = zLink.Fields
                zMenuText = UserControl_DisplayItem.BuildLinkMenuText(gzSession, zCILink, zLink)
        End Select

        rzHTML.Append("<table width=100%>")
        rzHTML.Append("<tr><td colspan=2 class=ItemHeader>")
        rzHTML.Append(zMenuText)
        rzHTML.Append("</td></tr>")
        rzHTML.Append(vbNewLine)

        For Each zSection As FormSection In zFormSectionDefs

            Dim zSection_str As String = zSection.Name
            ' A section heading reads "Name - Description", or just the name when the description
            ' is empty.
            If zSection.Description <> "" Then zSection_str = zSection_str & " - " & zSection.Description
            rzHTML.Append("<tr><td colspan=2 class=SectionHeader>" & zSection_str & "</td></tr>")
            rzHTML.Append(vbNewLine)

            Dim zFirst As Boolean = True
            ' Every display item is checked against every section, so items appear under their own
            ' section in definition order. Items whose section ID matches no section are never
            ' written.
            For Each zFormDisplayItem As FormDisplayItem In zFormDisplayItemDefs
                If zFormDisplayItem.SectionID = zSection.ID Then
                    ' FormatRow items produce no row at all; every other item produces a label and
                    ' data row, even if the data cell stays empty.
                    If zFormDisplayItem.GetDisplayItemType <> FormDisplayItem.DisplayItemType.FormatRow Then
                        rzHTML.Append("<tr><td class=FieldName>")
                        rzHTML.Append(zFormDisplayItem.LabelText)
                        rzHTML.Append("</td>")
                        rzHTML.Append("<td class=FieldData>")
                        If zFormDisplayItem.GetDisplayItemType = FormDisplayItem.DisplayItemType.WeltavelField Then
                            If zFieldDatas.Exists(zFormDisplayItem.ObjectID) Then

                                Dim zFieldData As FieldData = zFieldDatas.Item(zFormDisplayItem.ObjectID)
                                ' An empty value leaves the data cell blank.
                                If zFieldData.Value <> "" Then
                                    Dim zFieldDef As FieldDef = zFieldDefs.Item(zFormDisplayItem.ObjectID)
                                    ' A reference field stores another object's ID. The cell shows
                                    ' that object's resolved text rather than the raw ID.
                                    If zFieldDef.Type = FieldDef.FieldType.CIReference Then
                                        rzHTML.Append(gzSession.Cache.ResolveObjectReferences(gzSession.Cache.GetWeltavelObject(zFieldData.Value).ToString))
                                    Else
                                        rzHTML.Append(zFormDisplayItem.GetFormattedHTML(zFieldDef.Type, zFieldData.Value, gzSession.Cache))
                                    End If
                                End If

                            End If

                        Else '(Links)

                            ' Any display item that is not a field is treated as a link set, keyed
                            ' by the item's ObjectID.
                            If zLinkSets.Exists(zFormDisplayItem.ObjectID) Then

                                Dim zLinkSet As LinkSet = zLinkSets.Item(zFormDisplayItem.ObjectID)
                                Dim vLink As ValidLink = gzSession.Cache.ValidLinks(zLinkSet.ValidLinkKey.Id)
                                ' This uses the link definition directly from the cache, whereas
                                ' the CILink branch above looks up the inherited one.
                                Dim zLink As Link = gzSession.Cache.Links(vLink.LinkObjectID)

                                'Get the links in the correct order for display
                                Dim zCILinkDatas As CILinkDataCollection = WeltavelCommonFunctions.SortCILinkDataCollection(zLinkSet.CILinks)

                                For Each zCILinkData As CILinkData In zCILinkDatas
                                    ' Links marked for deletion are left out, so pending removals
                                    ' do not print.
                                    If zCILinkData.ChangeType <> CILinkData.LinkChange.MarkedForDeletion Then
                                        WriteLink(rzHTML, zCILinkData.CILink, zLink, gzSession)
                                    End If
                                Next

                            End If

                        End If

                        rzHTML.Append("</td></tr>")
                        rzHTML.Append(vbNewLine)

                    End If

                End If

            Next

        Next
        rzHTML.Append("</table>")
        rzHTML.Append(vbNewLine)

    End Sub

    ''' <summary>
    ''' Writes the target object's name as a header and then, only if at least one link field has a
    ''' value, a rule-bounded table of those fields.
    ''' </summary>
    Private Sub WriteLink(rzHTML As System.Text.StringBuilder, rzCILink As CILink, rzLink As Link, rSession As UI.Session)

        'Display the link name
        rzHTML.Append("<table width=100% cellpadding=0 cellspacing=0>")
        rzHTML.Append("<tr><td class=LinkHeader>")

        Dim zWeltavelObject As WeltavelObject = rSession.Cache.GetWeltavelObject(rzCILink.TargetObjectID)
        Dim zName As String = rSession.Cache.ResolveObjectReferences(zWeltavelObject.ToString)
        rzHTML.Append(zName)
        rzHTML.Append("</td></tr></table>")

        Dim zFieldsDisplayedInLink As Boolean = False
        ' Field rows are collected separately so the surrounding table and rules can be skipped
        ' when no field produced a row.
        Dim zLinkFieldsHTML As New System.Text.StringBuilder

        For Each zLinkDisplayItem As FormDisplayItem In rzLink.DisplayItems
            'Bypass any non-field display items
            If zLinkDisplayItem.GetDisplayItemType <> FormDisplayItem.DisplayItemType.FormatRow Then
                If rzCILink.Fields.Exists(zLinkDisplayItem.ObjectID) Then

                    Dim zFieldData As FieldData = rzCILink.Fields.Item(zLinkDisplayItem.ObjectID)
                    If zFieldData.Value <> "" Then
                        zLinkFieldsHTML.Append("<tr><td class=LinkFieldName>")
                        zLinkFieldsHTML.Append(zLinkDisplayItem.LabelText)
                        zLinkFieldsHTML.Append("</td>")
                        zLinkFieldsHTML.Append("<td class=LinkFieldData>")

                        'Get the data type of the Link Item in order to correctly
                        'substitute any required references
                        Dim zFieldDef As FieldDef = rzLink.Fields.Item(zLinkDisplayItem.ObjectID)
                        ' Field types come from the link definition, and references are resolved
                        ' to text the same way as item fields in WriteItem.
                        If zFieldDef.Type = FieldDef.FieldType.CIReference Then
                            zLinkFieldsHTML.Append(rSession.Cache.ResolveObjectReferences(rSession.Cache.GetWeltavelObject(zFieldData.Value).ToString))
                        Else
                            zLinkFieldsHTML.Append(zLinkDisplayItem.GetFormattedHTML(zFieldDef.Type, zFieldData.Value, rSession.Cache))
                        End If
                        zFieldsDisplayedInLink = True
                        zLinkFieldsHTML.Append("</td></tr>")
                    End If

                End If
            End If

        Next

        If zFieldsDisplayedInLink Then
            rzHTML.Append("<hr><table width=100% cellpadding=0 cellspacing=0>")
            rzHTML.Append(zLinkFieldsHTML)
            rzHTML.Append("</table><hr>")
        End If

    End Sub

End Class
