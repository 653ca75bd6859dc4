' Builds an application group on top of CProcessGroup: Init creates the group's items, separators
' and upload/download order from a CTrovisGroupDesc, and PrepareInit then attaches depend records
' for the group, its items and its separators, plus a view properties object shared through a
' hashtable. Permission queries combine the view properties (checked at level 0), the tree
' properties (checked at the user level), the group's "State" string and each parameter's own
' flags. Data transfer walks the group tree, collecting parameters into one sorted list keyed by
' load position and running PreRead/PreWrite and PostRead/PostWrite actions around it. UpdateState
' folds the status of child groups and of the group's own parameters into one flag set. Init must
' run before PrepareInit, and PrepareInit must run before the visibility, lock, read and write
' queries, because those read the fields the two calls fill.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.VirtDatabase

''' <summary>
''' Base class for an application group.
''' </summary>
Public MustInherit Class CGroup
    Inherits CProcessGroup
    Implements IGroupItemAccessor

    '------------------------------------------------------------------------------------------------------------
    ' Dependence properties
    Private m_GlobalData As IMirrorGlobalData = Nothing
    ''' <summary>
    ''' Depend record of this group's row in the group depend table, matched on the group ID by
    ''' PrepareInit; it stays Nothing when no row matches, and group properties then resolve through
    ''' the null depend.
    ''' </summary>
    Private m_Dependences As CTrovisDependRecord = Nothing
    ''' <summary>
    ''' Tree properties built by Init from the group description; every query on them passes the
    ''' caller's user level.
    ''' </summary>
    Private m_TreeProperties As CGroupProperties = Nothing
    ''' <summary>
    ''' View properties looked up by PrepareInit under the group's "Item ID" property; groups that
    ''' resolve to the same key receive the same object from the shared hashtable, so a change made
    ''' through SetArgProperties is seen by all of them. Queries on these always pass level 0.
    ''' </summary>
    Private m_DirProperties As CViewProperties = Nothing

    ''' <summary>
    ''' Separator objects in the order their items appear; Init creates the list only when the first
    ''' separator item arrives, so it stays Nothing for a group without separators.
    ''' </summary>
    Private m_Separators As ArrayList = Nothing
    ''' <summary>
    ''' Group items in description order with unique keys; Init creates the list, and
    ''' GetSeparatedItems relies on this order to find the items under a separator.
    ''' </summary>
    Private m_Items As ArrayList = Nothing
    ''' <summary>
    ''' Maps an item key to its depend record; PrepareInit fills it and keeps the first record found
    ''' for a key.
    ''' </summary>
    Private m_ItemDependences As Hashtable = Nothing

    ''' <summary>
    ''' Load order per transfer direction, keyed by integer arrays: either one list used for both
    ''' directions or two lists indexed by eTransDirection, as chosen by InitLoadOrder. It stays
    ''' Nothing when Init returns early because the group has no blocks.
    ''' </summary>
    Private m_UpDownLoad() As System.Collections.SortedList = Nothing

    ''' <summary>
    ''' Set of eState bits rebuilt by UpdateState; IsInvalid and IsModified read it, so they reflect
    ''' the last UpdateState call.
    ''' </summary>
    Private m_State As eState = Nothing

    ' Private constructor
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Constructor with global data reference.
    ''' </summary>
    ''' <param name="aGlobalData">Global data reference.</param>
    Public Sub New(ByVal aGlobalData As IMirrorGlobalData)
        ' Environment and EventLog both read through this reference, so every member that logs or
        ' needs the user level depends on it being set.
        m_GlobalData = aGlobalData
    End Sub

    ''' <summary>
    ''' Copy constructor.
    ''' </summary>
    ''' <param name="aGroup">Source object.</param>
    Public Sub New(ByVal aGroup As CGroup)
        ' In this class only the global data reference is taken from the source; items,
        ' separators, properties, depend records and load order stay Nothing until Init and
        ' PrepareInit run on the copy.
        MyBase.New(aGroup)
        m_GlobalData = aGroup.m_GlobalData
    End Sub

#Region "Create methods"

    ''' <summary>
    ''' Creates a new group item.
    ''' </summary>
    ''' <returns>group item.</returns>
    Protected MustOverride Function CreateGroupItem() As CGroupItem

    ''' <summary>
    ''' Creates a separator
    ''' </summary>
    ''' <param name="astrName">Name of separator.</param>
    ''' <returns>Separator object.</returns>
    Protected MustOverride Function CreateSeparator(ByVal astrName As String) As CSeparator

#End Region

#Region "GroupItem helper"

    ''' <summary>
    ''' Checks if a state is set.
    ''' </summary>
    ''' <param name="astrState">State to be checked.</param>
    ''' <returns>True, if state is set, else false.</returns>
    Private Function IsStateSet(ByVal astrState As String) As Boolean

        ' The group's "State" property holds letters that are tested as substrings, for example
        ' "R" by the read checks and "W" by the write checks.
        Dim lstrStates As String = Me.GetPropertyString("State")
        ' "#NDEF#" is the same marker GetPersistentValue returns for a missing parameter; mapping
        ' it to an empty string means no state letter matches, so the group counts as neither
        ' readable nor writable.
        If lstrStates = "#NDEF#" Then
            lstrStates = String.Empty
        End If

        ' Substring test: with State "RW", both IsStateSet("R") and IsStateSet("W") are True; an
        ' empty astrState matches at index 0 and so always returns True.
        Return lstrStates.IndexOf(astrState) <> -1

    End Function

    ''' <summary>
    ''' Returns a parameter by parameter name.
    ''' </summary>
    ''' <param name="astrName">Name of parameter.</param>
    ''' <returns>Parameter or nothing.</returns>
    Private Overloads Function GetParameter(ByVal astrName As String) As CParameter

        ' A group without blocks has no parameters, so the search is skipped.
        If Me.Blocks.Count = 0 Then
            Return Nothing
        End If

        Try
            Dim lProcessBlock As CProcessBlock
            Dim lProcessTag As CProcessTag

            ' Blocks are searched in order and the first block that has a tag of this name wins,
            ' so a name shared by two blocks always resolves to the earlier block.
            For i As Integer = 0 To m_Blocks.Count - 1
                lProcessBlock = m_Blocks.Item(i)
                lProcessTag = lProcessBlock.GetTag(astrName)
                If Not (lProcessTag Is Nothing) Then
                    ' A tag that is not a CParameter makes this cast throw; the catch below traces
                    ' the exception and the method returns Nothing.
                    Return CType(lProcessTag, CParameter)
                End If
            Next

        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(EventLog, ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Get a separator object.
    ''' </summary>
    ''' <param name="astrName">Name of separator</param>
    ''' <returns>separator object or nothing.</returns>
    Private Overloads Function GetSeparator(ByVal astrName As String) As CSeparator
        Dim lSeparator As CSeparator

        ' m_Separators is Nothing for a group without separator items (see Init).
        If m_Separators Is Nothing OrElse m_Separators.Count = 0 Then
            Return Nothing
        End If

        ' Linear search by Name; the first separator with the name is returned.
        For i As Integer = 0 To m_Separators.Count - 1
            lSeparator = CType(m_Separators(i), CSeparator)
            If lSeparator.Name = astrName Then
                Return lSeparator
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Gets parameter of parameter group item.
    ''' </summary>
    ''' <param name="aGroupItem">Group item</param>
    ''' <returns>Parameter of nothing.</returns>
    Private Overloads Function GetParameter(ByVal aGroupItem As CGroupItem) As CParameter
        ' Only items of type "_PARAMETER" map to a parameter, and the lookup uses the item's Name,
        ' not its Key; Nothing or any other item type yields Nothing.
        If aGroupItem Is Nothing _
        OrElse aGroupItem.Type <> "_PARAMETER" Then
            Return Nothing
        End If

        Return GetParameter(aGroupItem.Name)
    End Function

    ''' <summary>
    ''' Gets separator of separator groupitem.
    ''' </summary>
    ''' <param name="aGroupItem">group item.</param>
    ''' <returns>separator or nothing.</returns>
    Private Overloads Function GetSeparator(ByVal aGroupItem As CGroupItem) As CSeparator

        ' Same rule for separators: only "_SEPARATOR" items are looked up, by Name.
        If aGroupItem Is Nothing _
        OrElse aGroupItem.Type <> "_SEPARATOR" Then
            Return Nothing
        End If

        Return GetSeparator(aGroupItem.Name)

    End Function

#End Region

#Region "Data transfer helper"


    ''' <summary>
    ''' executes an action if a property string is given.
    ''' </summary>
    ''' <param name="astrPropName">Property name.</param>
    ''' <param name="aAction">Action to be executed.</param>
    ''' <param name="abCalled">Indicates, if an action was called.</param>
    ''' <returns>False if error occured. If no action was called, true is returned.</returns>
    Private Function ExecuteBoolAction(ByVal astrPropName As String, ByVal aAction As CCallContext.eAction, _
                                       ByRef abCalled As Boolean) As Boolean
        ' An empty property name reports failure, not "nothing called". A group without a
        ' record (PrepareInit sets m_Dependences only when the group ID has one) calls nothing.
        If astrPropName = String.Empty Then
            Return False
        End If
        If m_Dependences Is Nothing Then Return True

        ' The depend is fetched by property name and wrapped together with the action kind and
        ' this group's Name.
        Dim lDepend As CProcessDepend = m_Dependences.GetDepend(astrPropName)

        Dim lActionDep As New CDependAction(lDepend, astrPropName, aAction, Me.Name)
        ' Only a depend that can be executed for a Boolean result is run; otherwise the method
        ' reports failure, which ConfirmLoad passes on as a refused transfer.
        If Not lActionDep.IsExecutable(New TypeCode() {TypeCode.Boolean}) Then
            Return False
        End If

        ' ExecuteBool sets abCalled; its Boolean is the value that ConfirmLoad, DoPreEdit and
        ' DoPostEdit return.
        Return lActionDep.ExecuteBool(abCalled)
    End Function

    ''' <summary>
    ''' Gets a string property.
    ''' </summary>
    ''' <param name="astrKey">Item key.</param>
    ''' <param name="astrPropName">Property name.</param>
    ''' <returns>Resolved depend value.</returns>
    Protected Function GetPropertyString(ByVal astrKey As String, ByVal astrPropName As String) As String

        ' Item-level counterpart of the group GetPropertyString: an item without a record, or a
        ' call before PrepareInit has created the table, yields an empty string.
        If m_ItemDependences Is Nothing OrElse Not m_ItemDependences.ContainsKey(astrKey) Then
            Return String.Empty
        End If

        Dim lRecord As CTrovisDependRecord = CType(m_ItemDependences(astrKey), CTrovisDependRecord)
        ' If the stored record is Nothing, the null depend's value is used unresolved; otherwise
        ' the item's depend is resolved before its value is read.
        Dim lDepend As CProcessDepend = CNullDepend.Exemplar
        If Not (lRecord Is Nothing) Then
            lDepend = lRecord.GetDepend(astrPropName)
            lDepend = lDepend.Resolve(Nothing)
        End If
        Return lDepend.Value.ToString

    End Function

#End Region

#Region "Item query"

    ''' <summary>
    ''' Returns the groupitems.
    ''' </summary>
    Protected ReadOnly Property Items() As CGroupItem()
        Get
            ' Returns a copy of the list as an array, so changes to the array do not reach
            ' m_Items; with no items, the bounds 0 To -1 give an empty array. m_Items must already
            ' have been created by Init.
            Dim lItems(0 To m_Items.Count - 1) As CGroupItem
            m_Items.CopyTo(lItems, 0)
            Return lItems
        End Get
    End Property
    Protected ReadOnly Property ItemList() As ArrayList
        Get
            ' Unlike Items, this is the live list, so adding or removing entries changes the group
            ' itself; the indexes from FindGroupItem refer to it.
            Return m_Items
        End Get
    End Property

    Protected ReadOnly Property ParametersList() As ArrayList
        Get
            Dim lList As New ArrayList

            ' Gathers the tags each block exposes for this group's Id, block by block in order;
            ' duplicates are not removed.
            For lIdx As Integer = 0 To Me.Blocks.Count - 1
                Dim lBlock As CProcessBlock = Me.Blocks.Item(lIdx)
                If Not (lBlock Is Nothing) Then
                    Dim lAspectTags As CProcessTagList = lBlock.GetAspectTags(Me.Id)
                    Dim lTagIdx As Integer
                    For lTagIdx = 0 To lAspectTags.Count - 1
                        lList.Add(lAspectTags.Item(lTagIdx))
                    Next
                End If
            Next

            Return lList
        End Get
    End Property

    ''' <summary>
    ''' Gets a groupitem with given type and name.
    ''' </summary>
    Protected Function GetFirstItem(ByVal astrName As String, ByVal astrType As String) As CGroupItem

        Dim lGroupItem As CGroupItem
        For i As Integer = 0 To m_Items.Count - 1
            lGroupItem = CType(m_Items(i), CGroupItem)
            ' IsEqual takes the type first and the name second, the reverse of this method's
            ' parameters; the first matching item is returned, or Nothing.
            If lGroupItem.IsEqual(astrType, astrName) Then
                Return lGroupItem
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the first parameter with a given parameter name.
    ''' </summary>
    ''' <param name="astrName">Name of parameter.</param>
    ''' <returns>Groupitem or nothing.</returns>
    Protected Function GetItemOfParameter(ByVal astrName As String) As CGroupItem

        Try
            Dim lGroupItem As CGroupItem
            For i As Integer = 0 To m_Items.Count - 1
                lGroupItem = CType(m_Items(i), CGroupItem)
                ' Compares Name and Type directly; the first parameter item with the name wins,
                ' and any exception is traced and gives Nothing.
                If (lGroupItem.Name = astrName) AndAlso (lGroupItem.Type = "_PARAMETER") Then
                    Return lGroupItem
                End If
            Next

        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(EventLog, ex)
        End Try

        Return Nothing

    End Function
#End Region

#Region "Write and read query"

    ''' <summary>
    ''' Write permission for one item: separators and all other non-parameter items are always
    ''' writable. A parameter item needs its own permission at the user level and, when its
    ''' parameter is found, the parameter's IsWriteable flag as well.
    ''' </summary>
    Protected Function IsWriteable(ByVal aItem As CGroupItem, ByVal anUserLevel As Integer) As Boolean
        If aItem Is Nothing Then
            Return False
        End If

        If aItem.Type = "_PARAMETER" Then
            Dim lBase As Boolean = aItem.IsWriteable(anUserLevel)
            Dim lParam As CParameter = Me.GetParameter(aItem)
            ' A parameter item whose name matches no block tag falls back to the item's own
            ' permission.
            If lParam Is Nothing Then
                Return lBase
            End If

            Return lBase AndAlso lParam.IsWriteable

        End If

        Return True

    End Function

    ''' <summary>
    ''' Read counterpart of IsWriteable: non-parameter items are always readable, and a parameter
    ''' that is found must also report IsReadable.
    ''' </summary>
    Protected Function IsReadable(ByVal aItem As CGroupItem, ByVal anUserLevel As Integer) As Boolean
        If aItem Is Nothing Then
            Return False
        End If

        If aItem.Type = "_PARAMETER" Then
            Dim lBase As Boolean = aItem.IsReadable(anUserLevel)
            Dim lParam As CParameter = Me.GetParameter(aItem)
            If lParam Is Nothing Then
                Return lBase
            End If

            Return lBase AndAlso lParam.IsReadable

        End If

        Return True
    End Function

    ''' <summary>
    ''' Counts only parameter items that are visible at the user level and whose parameter exists,
    ''' so an invalid edit hidden from this user is not reported.
    ''' </summary>
    Protected Function IsInvalidModified(ByVal aItem As CGroupItem, ByVal anUserLevel As Integer) As Boolean

        If aItem Is Nothing Then Return False

        If aItem.Type = "_PARAMETER" Then
            Dim lParam As CParameter = Me.GetParameter(aItem)
            If (lParam Is Nothing) OrElse (Not aItem.IsVisible(anUserLevel)) Then
                Return False
            End If

            Return lParam.IsInvalidModified
        End If

        Return False
    End Function

    ''' <summary>
    ''' Unlike IsInvalidModified, this ignores the user level: any parameter item whose parameter is
    ''' modified and not invalid-modified counts, visible or not.
    ''' </summary>
    Protected Function IsValidModified(ByVal aItem As CGroupItem, ByVal anUserLevel As Integer) As Boolean
        If aItem Is Nothing Then
            Return False
        End If

        If aItem.Type = "_PARAMETER" Then
            Dim lParam As CParameter = Me.GetParameter(aItem)

            If lParam Is Nothing Then
                Return False
            End If

            ' And evaluates both sides, which on Booleans gives the same result as AndAlso; for
            ' example, modified True and invalid-modified False gives True.
            Return lParam.IsModified And Not lParam.IsInvalidModified
        End If

        Return False
    End Function

#End Region

    ''' <summary>
    ''' True as soon as any item of this group alone has an invalid modification; child groups are
    ''' handled by the public overload.
    ''' </summary>
    Protected Function IsInvalidModified(ByVal anUserLevel As Integer) As Boolean
        Dim lItem As CGroupItem
        For Each lItem In Me.ItemList
            If IsInvalidModified(lItem, anUserLevel) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when any item of this group holds a valid modification; children are not visited here.
    ''' </summary>
    Protected Function IsValidModified(ByVal anUserLevel As Integer) As Boolean
        Dim lItem As CGroupItem
        For Each lItem In Me.ItemList
            If IsValidModified(lItem, anUserLevel) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Checks this group first and then, when aCheckChilds is set, each child depth-first, stopping
    ''' at the first hit. Every child must be a CGroup, or the cast throws.
    ''' </summary>
    Protected Function IsValidModified(ByVal aCheckChilds As Boolean, ByVal anUserLevel As Integer) As Boolean
        If Me.IsValidModified(anUserLevel) Then Return True

        If Not aCheckChilds Then
            Return False
        End If

        Dim lGroup As CGroup
        For i As Integer = 0 To ChildCount - 1
            lGroup = CType(GetChild(i), CGroup)
            If lGroup.IsValidModified(aCheckChilds, anUserLevel) Then
                Return True
            End If
        Next


        Return False
    End Function

#Region "Load query prepare"

    ''' <summary>
    ''' Initialize the load order.
    ''' </summary>
    ''' <param name="aGroupDesc">Description of group.</param>
    ''' <returns>True of success.</returns>
    Protected Function InitLoadOrder(ByVal aGroupDesc As CTrovisGroupDesc) As Boolean
        ' One comparer orders both lists, so the integer-array keys sort by the comparer's rules,
        ' and ContainsKey detects duplicate positions.
        Dim lComparer As New CArrayComparer
        Dim lValidated As Boolean = True

        ' Index eTransDirection.otUpload (0) holds the upload order and otDownload (1) the
        ' download order; the enum values serve directly as array indexes.
        Dim lLoadOrder() As System.Collections.SortedList = _
                       {New System.Collections.SortedList(lComparer), _
                        New System.Collections.SortedList(lComparer)}

        For i As Integer = 0 To m_Blocks.Count - 1

            Dim lBlock As CProcessBlock = m_Blocks.Item(i)
            Dim lTagList As CProcessTagList = lBlock.GetAspectTags(Me.Id)

            For j As Integer = 0 To lTagList.Count - 1

                Dim lTag As CProcessTag = lTagList.Item(j)
                Dim lName As String = lTag.Name
                ' The group description supplies each tag's upload and download position by tag
                ' name; Nothing means the tag has no position in that direction.
                Dim lUp() As Integer = aGroupDesc.UploadOrder(lName)
                Dim lDown() As Integer = aGroupDesc.DownloadOrder(lName)
                ' Counts how many of the two lists accepted this tag; 2 means both did.
                Dim lVorgabe As Integer = 0

                If (Not lUp Is Nothing) Then
                    ' When two tags share a position, the first one added keeps it and later ones
                    ' are left out of that list.
                    If Not (lLoadOrder(eTransDirection.otUpload).ContainsKey(lUp)) Then
                        lLoadOrder(eTransDirection.otUpload).Add(lUp, lTag)
                        lVorgabe += 1
                    End If
                End If

                If (Not lDown Is Nothing) Then
                    If Not (lLoadOrder(eTransDirection.otDownload).ContainsKey(lDown)) Then
                        lLoadOrder(eTransDirection.otDownload).Add(lDown, lTag)
                        lVorgabe += 1
                    End If
                End If

                ' The orders count as identical only if every tag entered both lists with equal
                ' upload and download keys. Example: tag A with up {1,2} and down {1,2} keeps
                ' lValidated True; tag B with up {3} but down {4}, or with no download entry,
                ' turns it False for the whole group.
                lValidated = lValidated AndAlso (lVorgabe = 2) AndAlso CArrayComparer.IsEqual(lUp, lDown)
            Next
        Next

        ' With identical orders, only the upload list is kept and BuildLoadList uses it for both
        ' directions; a group with no tags also ends here with one empty list. Otherwise both
        ' lists are kept and chosen by direction. The method always returns True.
        If lValidated Then
            m_UpDownLoad = New System.Collections.SortedList() {lLoadOrder(eTransDirection.otUpload)}
        Else
            m_UpDownLoad = lLoadOrder
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks if dataun-/upload is permitted by parameter write and read permission and D_PREFUNC.
    ''' </summary>
    ''' <param name="anDirection">transfer direction</param>
    ''' <param name="anUserLevel">userlevel</param>
    ''' <param name="abConfirmPreFunc">indicates if prefunc should be called.</param>
    ''' <returns>True if transfer is permitted.</returns>
    Protected Function ConfirmLoad(ByVal anDirection As eTransDirection, _
                                    ByVal anUserLevel As Integer, _
                                    ByVal abConfirmPreFunc As Boolean) As Boolean

        ' An upload needs the group to be readable and a download needs it to be writable, both
        ' checked at the environment's current user level; the matching pre function name is
        ' chosen at the same time.
        Dim lstrPreFunc As String = String.Empty
        If anDirection = eTransDirection.otUpload Then
            If Not Me.IsReadable(Environment.UserLevel) Then
                Return False
            End If
            lstrPreFunc = "PreRead"
        ElseIf anDirection = eTransDirection.otDownload Then
            If Not Me.IsWriteable(Environment.UserLevel) Then
                Return False
            End If
            lstrPreFunc = "PreWrite"
        End If

        ' Without pre-function confirmation, the permission check alone decides.
        If Not abConfirmPreFunc Then
            Return True
        End If

        Dim llCalled As Boolean = False
        ' The pre function's Boolean result decides; a group without a depend record passes, and a
        ' pre function that cannot be executed for a Boolean fails the confirmation.
        Return ExecuteBoolAction(lstrPreFunc, CCallContext.eAction.aaUnkown, llCalled)
    End Function

    ''' <summary>
    ''' Turns the sorted list into a process tag list in ascending key order, so the transfer
    ''' follows the configured load order; Nothing or an empty list gives an empty tag list, which
    ''' the public builders also return on failure.
    ''' </summary>
    Protected Function BuildParamList(ByVal aSortedParamList As System.Collections.SortedList) As CProcessTagList
        Dim lParamList As New CProcessTagList

        If aSortedParamList Is Nothing OrElse _
           aSortedParamList.Count = 0 Then

            Return lParamList

        End If


        lParamList.Alloc(aSortedParamList.Count, False)

        For i As Integer = 0 To aSortedParamList.Count - 1
            Dim lProcessTag As CProcessTag = CType(aSortedParamList.GetByIndex(i), CProcessTag)
            ' Tags without a valid transfer id are dropped, so the result can hold fewer entries
            ' than the sorted list.
            If lProcessTag.TransId.IsValid Then
                lParamList.Add(lProcessTag)

            End If
        Next

        Return lParamList
    End Function

    ''' <summary>
    ''' Recursive worker behind the public BuildLoadList overloads. False means the whole build
    ''' failed; a group refused by ConfirmLoad returns True, so its siblings are still collected
    ''' while its own parameters and all its children are left out.
    ''' </summary>
    Protected Function BuildLoadList(ByVal anDirection As eTransDirection, ByVal anUserLevel As Integer, _
                                     ByVal abAddChilds As Boolean, ByVal astrStates As String, _
                                     ByVal abConfirmPreFunc As Boolean, ByVal anConfirmDepth As Integer, _
                                     ByVal anDepth As Integer, ByVal aSortedParamList As System.Collections.SortedList) As Boolean

        ' The pre function runs only while anDepth is at most anConfirmDepth. The public overloads
        ' pass 0 and 0, so only the group where the build starts runs PreRead or PreWrite, and its
        ' children at depth 1 get only the permission check.
        If Not Me.ConfirmLoad(anDirection, anUserLevel, anDepth <= anConfirmDepth AndAlso abConfirmPreFunc) Then
            Return True
        End If

        If aSortedParamList Is Nothing Then
            Return False
        End If


        ' Add paramters to list
        If Not (Me.m_UpDownLoad Is Nothing) Then
            Dim lLoadOrder As System.Collections.SortedList = Nothing

            ' One list means both directions share the same order; otherwise the direction value
            ' picks one of the two lists built by InitLoadOrder.
            If (Me.m_UpDownLoad.Length = 1) Then
                lLoadOrder = Me.m_UpDownLoad(0)
            Else
                lLoadOrder = Me.m_UpDownLoad(anDirection)
            End If

            If lLoadOrder Is Nothing Then
                Return False
            End If

            For i As Integer = 0 To lLoadOrder.Count - 1

                ' Keys are load positions shared across the whole tree: if another group already
                ' placed a parameter at the same position, the build fails. This check comes
                ' before any state or permission filter, and it also keeps SortedList.Add below
                ' from throwing on a duplicate key.
                If aSortedParamList.ContainsKey(lLoadOrder.GetKey(i)) Then
                    Return False
                End If

                ' Entries are stored as process tags and cast here, so every tag in a load order
                ' must be a CParameter.
                Dim lParam As CParameter = CType(lLoadOrder.GetByIndex(i), CParameter)
                If lParam.IsStateSet(astrStates) Then
                    ' A parameter already collected, for example by another group under a
                    ' different key, is not added twice.
                    If Not aSortedParamList.ContainsValue(lParam) Then
                        Dim llAdd As Boolean = False
                        ' GetFirstItem returns Nothing if no parameter item has this name, and
                        ' IsWriteable and IsReadable return False for Nothing, so such a parameter
                        ' is never added.
                        Dim lGroupItem As CGroupItem = Me.GetFirstItem(lParam.Name, "_PARAMETER")
                        If anDirection = eTransDirection.otDownload Then
                            ' A download also skips parameters whose pending change is invalid, so
                            ' invalid values do not enter the download list.
                            llAdd = Not lParam.IsInvalidModified AndAlso _
                                    Me.IsWriteable(lGroupItem, anUserLevel)
                        ElseIf anDirection = eTransDirection.otUpload Then
                            llAdd = Me.IsReadable(lGroupItem, anUserLevel)
                        End If

                        If llAdd Then
                            aSortedParamList.Add(lLoadOrder.GetKey(i), lParam)
                        End If
                    End If
                End If
            Next

        End If


        ' Children are visited even when this group contributed nothing, for example because it
        ' has no blocks and so no load order; only a refused ConfirmLoad above skips them.
        If Not abAddChilds Then Return True

        For i As Integer = 0 To Me.ChildCount - 1
            Dim lGroup As CGroup = CType(Me.GetChild(i), CGroup)
            ' Children get depth + 1, and a failure in any child aborts the whole build.
            If Not lGroup.BuildLoadList(anDirection, _
               anUserLevel, abAddChilds, astrStates, _
               abConfirmPreFunc, anConfirmDepth, anDepth + 1, aSortedParamList) Then
                Return False
            End If
        Next

        Return True

    End Function


    Protected Function BuildLoadList(ByVal anDirection As eTransDirection, ByVal anUserLevel As Integer, _
                                    ByVal abAddChilds As Boolean, _
                                    ByVal abConfirmPreFunc As Boolean, ByVal anConfirmDepth As Integer, _
                                    ByVal anDepth As Integer, ByVal aSortedParamList As System.Collections.SortedList) As Boolean

        ' Passes an empty state filter; what an empty filter matches is decided by
        ' CParameter.IsStateSet.
        Return Me.BuildLoadList(anDirection, anUserLevel, abAddChilds, String.Empty, abConfirmPreFunc, anConfirmDepth, anDepth, aSortedParamList)

    End Function

#End Region

#Region "Validate query prepare"
    ''' <summary>
    ''' Collects the status parameters of this group and all its descendants for validation, using
    ''' the first load-order list, which is either the upload list or the shared one. No permission
    ''' or pre-function checks apply here.
    ''' </summary>
    Protected Function BuildValidateList(ByVal aSortedParamList As System.Collections.SortedList, _
                                         ByRef abContainsVParam As Boolean) As Boolean

        If aSortedParamList Is Nothing Then
            Return False
        End If
        ' Add paramters to list
        If Not (Me.m_UpDownLoad Is Nothing) Then
            Dim lLoadOrder As System.Collections.SortedList = Nothing

            lLoadOrder = Me.m_UpDownLoad(0)
            If lLoadOrder Is Nothing Then
                Return False
            End If

            For i As Integer = 0 To lLoadOrder.Count - 1

                ' As in BuildLoadList, two parameters at the same position anywhere in the tree
                ' make the build fail.
                If aSortedParamList.ContainsKey(lLoadOrder.GetKey(i)) Then
                    Return False
                End If

                Dim lParam As CParameter = CType(lLoadOrder.GetByIndex(i), CParameter)
                ' Only status parameters not yet collected are taken.
                If Not aSortedParamList.ContainsValue(lParam) AndAlso lParam.IsStatus Then
                    If lParam.IsCheckVersion Then
                        ' At most one version-check parameter is allowed across the whole tree:
                        ' abContainsVParam is passed by reference through the recursion, so a
                        ' second one in any group fails the build. Example: the root has one and a
                        ' child has another, so the child returns False and the root passes that
                        ' on.
                        If abContainsVParam Then Return False
                        abContainsVParam = True
                    End If
                    aSortedParamList.Add(lLoadOrder.GetKey(i), lParam)
                End If
            Next

        End If

        ' Unlike BuildLoadList, children are always visited here.
        For i As Integer = 0 To Me.ChildCount - 1
            Dim lGroup As CGroup = CType(Me.GetChild(i), CGroup)
            If Not lGroup.BuildValidateList(aSortedParamList, _
               abContainsVParam) Then
                Return False
            End If
        Next

        Return True

    End Function

#End Region

#Region "Version operations"

    Protected ReadOnly Property Environment() As CAppEnvironment
        Get
            ' Comes from the global data; the user levels in ConfirmLoad, UpdateState and the
            ' public BuildLoadList overloads are read from here.
            Return m_GlobalData.Environment
        End Get
    End Property

    Protected Function GetPersistentValue(ByVal astrParam As String) As String
        Dim lParameter As CParameter = GetParameter(astrParam)
        If lParameter Is Nothing Then
            ' "#NDEF#" is returned when no parameter of this name is found; IsStateSet treats the
            ' same marker as empty.
            Return "#NDEF#"
        End If

        ' The persistent value is looked up in the global parameter history.
        Return lParameter.GetPersistentValue(m_GlobalData.ParamHistory)
    End Function
#End Region

    ''' <summary>
    ''' Rewturns true if group is the control property is true and a view name ist setted.
    ''' </summary>
    Protected ReadOnly Property IsControl() As Boolean
        Get
            ' A group without a record is no control. Only a function depend on "View" can
            ' mark the group as a control.
            If m_Dependences Is Nothing Then Return False
            Dim lDepend As CProcessDepend = m_Dependences.GetDepend("View")
            ' The View depend is resolved before its type is checked.
            lDepend = lDepend.Resolve(Nothing)

            ' TryCast gives Nothing for anything other than a function depend, which counts as no
            ' control.
            Dim lFuncDependend As CFunctionDepend = _
                CFunctionDepend.[TryCast](lDepend)
            If lFuncDependend Is Nothing Then
                Return False
            End If
            Return lFuncDependend.IsControl
        End Get
    End Property

    ''' <summary>
    ''' Returns the View function depend without running it, and only when it can be executed for an
    ''' Object result under the aaGetExtControl action; a missing record, or a depend that cannot be
    ''' executed that way, gives Nothing.
    ''' </summary>
    Protected Function GetExternalControlDepend() As CFunctionDepend
        If m_Dependences Is Nothing Then Return Nothing
        Dim lDepend As CProcessDepend = m_Dependences.GetDepend("View")

        Dim lActionDep As New CDependAction(lDepend, "View", CCallContext.eAction.aaGetExtControl, Me.Name)
        If Not lActionDep.IsExecutable(New TypeCode() {TypeCode.Object}) Then
            Return Nothing
        End If

        Return lActionDep.FunctionDepend
    End Function


#Region "CProcessGroup overrides"

    Protected Overrides Function Init(ByVal aGroupDesc As ICS.Libraries.ProcessModel.CProcessGroupDesc) As Boolean
        ' If the base Init fails, nothing below runs, so the items, properties and load order of
        ' this class stay unset.
        If Not MyBase.Init(aGroupDesc) Then
            Return False
        End If

        Dim lGroupDesc As CTrovisGroupDesc = CType(aGroupDesc, CTrovisGroupDesc)

        ' Tree properties are created before the block check, so a group without blocks still
        ' answers tree-property queries.
        m_TreeProperties = New CGroupProperties()
        m_TreeProperties.Create(lGroupDesc)

        ' The item list is created before the early return for the same reason: item queries on a
        ' group without blocks see an empty list instead of Nothing.
        m_Items = New ArrayList()

        ' A group without blocks gets no items and no load order, so m_UpDownLoad stays Nothing
        ' and the group contributes no parameters to transfers.
        If Me.Blocks.Count = 0 Then
            Return True
        End If

        Dim lItem As CGroupItem
        Dim lItemId As String

        For i As Integer = 0 To lGroupDesc.ItemCount - 1
            lItem = CreateGroupItem()
            ' Each item is built by the derived class's CreateGroupItem and filled from its index
            ' in the description.
            lItem.Create(i, lGroupDesc)

            lItemId = lItem.Key
            ' Keys must be unique: a repeated key is traced as a warning and skipped, so the first
            ' definition wins; GetItem searches only the items added so far.
            If Not (GetItem(lItemId) Is Nothing) Then
                CTraceLog.TraceWarningCC(EventLog, "Group {0}: Item {1} is already defined", Me.Id, lItemId)
                Continue For
            End If

            If lItem.Type = "_SEPARATOR" Then
                If m_Separators Is Nothing Then
                    m_Separators = New ArrayList
                End If

                ' Create separator
                Dim lSeparator As CSeparator = CreateSeparator(lItem.Name)

                m_Separators.Add(lSeparator)
            End If

            m_Items.Add(lItem)
        Next

        ' The load order is built last, and its result becomes Init's result.
        Return InitLoadOrder(lGroupDesc)

    End Function

    Protected Overrides ReadOnly Property EventLog() As IEventLog
        Get
            ' The log target comes from the global data, the same reference Environment uses.
            Return m_GlobalData.Environment.EventLog
        End Get
    End Property
#End Region

#Region "CGroup Groupitemaccessor"


#Region "CGroup init group items"
    ''' <summary>
    ''' Attaches depend records after Init and walks m_Items, so Init must have run. A Nothing group
    ''' table returns False at once; any exception in the later steps, including one from a Nothing
    ''' block table or view hashtable, is caught and returns False without tracing.
    ''' </summary>
    Public Function PrepareInit(ByVal aGroupDependTable As CTrovisDependTable, _
        ByVal aGrpBlockDependTable As CTrovisDependTable, _
        ByVal aGrpSeparatDependTable As CTrovisDependTable, _
        ByVal aSeparatDependTable As CTrovisDependTable, _
        ByVal aViewProperties As Hashtable) As Boolean

        If (aGroupDependTable Is Nothing) Then
            Return False
        End If

        Dim lSuccess As Boolean = False
        Try
            Dim lCondition As CSelectCondition
            Dim lRecordIdx As Integer

            ' Group record: the row whose ID equals this group's Id; when no row matches,
            ' m_Dependences is not assigned.
            lCondition = New CSelectEqual("ID", Me.Id)
            lRecordIdx = aGroupDependTable.Find(lCondition, 0)
            If lRecordIdx <> -1 Then
                m_Dependences = New CTrovisDependRecord(aGroupDependTable, lRecordIdx)
            End If

            ' Item records are rebuilt on every call.
            m_ItemDependences = New Hashtable

            lCondition = New CSelectEqual("Parent ID", Me.Id)
            ' Only rows of the group-block table whose Parent ID is this group are considered for
            ' non-separator items.
            Dim lDependBlocks As CTrovisDependTable = aGrpBlockDependTable.Select(lCondition, String.Empty)

            Dim lItemId As String
            Dim lItem As CGroupItem
            For i As Integer = 0 To m_Items.Count - 1
                lItem = CType(m_Items(i), CGroupItem)
                lItemId = lItem.Key

                Dim lItemName As String = lItem.Name
                ' Items are matched to rows by their Name in the Item ID column, but stored below
                ' under their Key.
                lCondition = New CSelectEqual("Item ID", lItemName)
                Dim lDependTable As CTrovisDependTable = Nothing
                Dim lSeparatorIdx As Integer

                If lItem.Type = "_SEPARATOR" Then
                    ' Separator items are looked up in the whole group-separator table, without
                    ' the Parent ID filter used for other items.
                    lRecordIdx = aGrpSeparatDependTable.Find(lCondition, 0)
                    lDependTable = aGrpSeparatDependTable
                    ' Init separators
                    lCondition = New CSelectEqual("ID", lItemName)
                    ' The separator object created in Init for this item receives its own record
                    ' from the separator table, matched on an ID equal to the item name.
                    Dim lSeparator As CSeparator = Me.GetSeparator(lItem)
                    lSeparatorIdx = aSeparatDependTable.Find(lCondition, 0)
                    lSeparator.Dependences = New CTrovisDependRecord(aSeparatDependTable, lSeparatorIdx)
                Else
                    lRecordIdx = lDependBlocks.Find(lCondition, 0)
                    lDependTable = lDependBlocks
                End If

                ' Only items with a matching row get an entry, and the first record for a key is
                ' kept.
                If lRecordIdx <> -1 AndAlso Not m_ItemDependences.ContainsKey(lItemId) Then
                    m_ItemDependences.Add(lItemId, New CTrovisDependRecord(lDependTable, lRecordIdx))
                End If

            Next

            ' init properties
            Dim lKey As String = Me.GetPropertyString("Item ID")
            ' View properties are keyed by the group's Item ID property; the first group with a
            ' key creates and registers the object, and later groups with the same key reuse it.
            m_DirProperties = CType(aViewProperties(lKey), CViewProperties)
            If m_DirProperties Is Nothing Then
                m_DirProperties = New CViewProperties
                m_DirProperties.Create()
                aViewProperties.Add(lKey, m_DirProperties)
            End If
            lSuccess = True

        Catch ex As Exception
            lSuccess = False
        End Try

        Return lSuccess
    End Function

#End Region


    ''' <summary>
    ''' Gets the index of an item
    ''' </summary>
    ''' <returns>Integer. Returns -1 if no item found.</returns>
    Public Function FindGroupItem(ByVal astrKey As String) As Integer

        ' Linear search over m_Items by Key; returns the first index, which is the only one given
        ' the uniqueness Init keeps.
        For i As Integer = 0 To m_Items.Count - 1
            Dim lItem As CGroupItem = CType(m_Items(i), CGroupItem)
            If lItem.Key = astrKey Then
                Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Gets the first item with a given key.
    ''' </summary>
    ''' <param name="astrKey">Id of item.</param>
    ''' <returns>Groupitem or nothing.</returns>
    Public Function GetItem(ByVal astrKey As String) As CGroupItem
        ' Exceptions from the search, for example before Init has created m_Items, are traced and
        ' give Nothing.
        Try
            Dim lItemIdx As Integer = Me.FindGroupItem(astrKey)
            If lItemIdx = -1 Then
                Return Nothing
            End If
            Return CType(m_Items(lItemIdx), CGroupItem)
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(EventLog, ex)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Gets a property of a group.
    ''' </summary>
    ''' <param name="astrPropName">Name of property.</param>
    ''' <returns>Depend value.</returns>
    Public Function GetPropertyValue(ByVal astrPropName As String) As CProcessValue
        ' Starts from the null depend, so a group without a record still returns a value; the
        ' chosen depend is resolved before its value is taken.
        Dim lDepend As CProcessDepend = CNullDepend.Exemplar

        If Not (m_Dependences Is Nothing) Then
            lDepend = m_Dependences.GetDepend(astrPropName)
        End If

        Return lDepend.Resolve(Nothing).Value

    End Function

    ''' <summary>
    ''' Gets a string property of a group.
    ''' </summary>
    ''' <param name="astrPropName">Name of property.</param>
    ''' <returns>Resolved depend value.</returns>
    Public Function GetPropertyString(ByVal astrPropName As String) As String
        ' Reads the group's own properties, such as State, Item ID and Name.
        Return Me.GetPropertyValue(astrPropName).ToString
    End Function

    Public Function IsVisible(ByVal anUserLevel As Integer) As Boolean
        ' Visible only if both the view properties (at level 0) and the tree properties (at the
        ' user level) say so.
        If Not m_DirProperties.IsVisible(0) OrElse Not m_TreeProperties.IsVisible(anUserLevel) Then
            Return False
        End If
        Return True
    End Function

    Public Function IsLocked(ByVal anUserLevel As Integer) As Boolean
        ' Locked if either set reports locked; the group is unlocked only when both say unlocked.
        If Not (m_DirProperties.IsLocked(0)) AndAlso _
                Not m_TreeProperties.IsLocked(anUserLevel) Then
            Return False
        End If
        Return True
    End Function

    Public Function IsWriteable(ByVal anUserLevel As Integer) As Boolean
        ' Three conditions must hold: the view properties allow writing at level 0, the State
        ' property contains "W", and the tree properties allow writing at the user level.
        ' PrepareInit must have run, since m_DirProperties comes from there.
        Return m_DirProperties.IsWriteable(0) AndAlso IsStateSet("W") _
                 AndAlso m_TreeProperties.IsWriteable(anUserLevel)
    End Function

    ''' <summary>
    ''' True only if this group is writable and some parameter item in it, or with abChilds some
    ''' descendant, is writable too. Example: a writable group whose parameters are all read-only
    ''' returns False unless abChilds is set and a child qualifies; no child is consulted when this
    ''' group itself fails.
    ''' </summary>
    Public Function IsWriteable(ByVal anUserLevel As Integer, ByVal abChilds As Boolean) As Boolean
        If Not Me.IsWriteable(anUserLevel) Then
            Return False
        End If

        For i As Integer = 0 To m_Items.Count - 1
            Dim lItem As CGroupItem = CType(m_Items(i), CGroupItem)
            If lItem.Type = "_PARAMETER" AndAlso _
                    Me.IsWriteable(lItem, anUserLevel) Then
                Return True
            End If
        Next

        If Not abChilds Then
            Return False
        End If

        For i As Integer = 0 To Me.ChildCount - 1
            Dim lGroup As CGroup = CType(Me.GetChild(i), CGroup)
            If lGroup.IsWriteable(anUserLevel, abChilds) Then
                Return True
            End If
        Next

        Return False
    End Function

    Public Function IsReadable(ByVal anUserLevel As Integer) As Boolean
        ' Same three-part test as IsWriteable, using the read flags and the State letter "R".
        Return m_DirProperties.IsReadable(0) AndAlso IsStateSet("R") _
                 AndAlso m_TreeProperties.IsReadable(anUserLevel)
    End Function

    ''' <summary>
    ''' Read counterpart of IsWriteable(anUserLevel, abChilds), with the same order of checks and
    ''' the same early exits.
    ''' </summary>
    Public Function IsReadable(ByVal anUserLevel As Integer, ByVal abChilds As Boolean) As Boolean
        If Not Me.IsReadable(anUserLevel) Then
            Return False
        End If

        For i As Integer = 0 To m_Items.Count - 1
            Dim lItem As CGroupItem = CType(m_Items(i), CGroupItem)
            If lItem.Type = "_PARAMETER" AndAlso _
                    Me.IsReadable(lItem, anUserLevel) Then
                Return True
            End If
        Next

        If Not abChilds Then
            Return False
        End If

        For i As Integer = 0 To Me.ChildCount - 1
            Dim lGroup As CGroup = CType(Me.GetChild(i), CGroup)
            If lGroup.IsReadable(anUserLevel, abChilds) Then
                Return True
            End If
        Next

        Return False
    End Function

    Public Function IsExpanded(ByVal anUserLevel As Integer) As Boolean
        ' The expanded and printable states come only from the tree properties.
        Return m_TreeProperties.IsExpanded(anUserLevel)
    End Function


    Public Function IsPrintable(ByVal anUserLevel As Integer) As Boolean
        Return m_TreeProperties.IsPrintable(anUserLevel)
    End Function

    Public ReadOnly Property IsInvalid() As Boolean
        Get
            ' Any of the invalid, communication-invalid and device-invalid bits makes the group
            ' invalid; the command-error and modified bits do not. Example: m_State = &H14
            ' (command error and communication invalid) gives True through the &H4 bit.
            Return ((m_State And eState.gsInvalid) = eState.gsInvalid) Or _
                    ((m_State And eState.gsCommInvalid) = eState.gsCommInvalid) Or _
                    ((m_State And eState.gsDeviceInvalid) = eState.gsDeviceInvalid)
        End Get
    End Property

    ''' <summary>
    ''' Public recursive form: this group's own items first, then the children depth-first when
    ''' aCheckChilds is set.
    ''' </summary>
    Public Function IsInvalidModified(ByVal aCheckChilds As Boolean, ByVal anUserLevel As Integer) As Boolean
        If Me.IsInvalidModified(anUserLevel) Then Return True

        If Not aCheckChilds Then
            Return False
        End If

        Dim lGroup As CGroup
        For i As Integer = 0 To ChildCount - 1
            lGroup = CType(GetChild(i), CGroup)
            If lGroup.IsInvalidModified(aCheckChilds, anUserLevel) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public ReadOnly Property IsModified() As Boolean
        Get
            ' Reflects modified parameters of this group and its descendants as of the last
            ' UpdateState.
            Return ((m_State And eState.gsModified) = eState.gsModified)
        End Get
    End Property

    Public Function DoPreEdit() As Boolean
        Dim lCalled As Boolean = False
        ' Runs the PreEdit action in the GUI set-parameter context; whether an action was called
        ' is discarded, so callers see only the Boolean result.
        Return ExecuteBoolAction("PreEdit", CCallContext.eAction.aaGUISetParam, lCalled)
    End Function

    Public Function DoPostEdit() As Boolean
        Dim lCalled As Boolean = False
        ' Same for PostEdit.
        Return ExecuteBoolAction("PostEdit", CCallContext.eAction.aaGUISetParam, lCalled)
    End Function
#End Region

#Region "CGroup Control operations"

    ''' <summary>
    ''' Edit actions that BuildControling reports in a data-model context.
    ''' </summary>
    Private Shared ReadOnly m_strProperties() As String = {"PreEdit", "PostEdit"}
    ''' <summary>
    ''' Transfer actions reported in a communication context; these are the same names ConfirmLoad
    ''' and ResponseLoad execute.
    ''' </summary>
    Private Shared ReadOnly m_strComProperties() As String = {"PreRead", "PostRead", "PreWrite", "PostWrite"}


    ''' <summary>
    ''' Counts the controlling parameters of this group alone: each block contributes those it
    ''' reports for this group's Id, and the group record adds its View depend. Returns the sum of
    ''' the counts the individual calls report.
    ''' </summary>
    Public Function BuildControlingParams(ByVal aParamList As CControlingParamList, ByVal anContext As CParameter.eControlingContext) As Integer
        Dim lTotal As Integer = 0

        ' First, add all parameters of blocks
        For i As Integer = 0 To Me.Blocks.Count - 1
            ' Every block is expected to be a CBlock; the cast throws otherwise.
            Dim lBlock As CBlock = CType(Me.Blocks.Item(i), CBlock)
            If Not (lBlock Is Nothing) Then
                lTotal += lBlock.BuildControlingParams(Me.Id, aParamList, anContext)
            End If
        Next

        lTotal += aParamList.AddParams(New String() {"View"}, m_Dependences)


        Return lTotal

    End Function

    ''' <summary>
    ''' A context can be both data-model and communication, in which case both name sets are added;
    ''' with abChilds, the counts of all descendants are added in.
    ''' </summary>
    Public Function BuildControling(ByVal aParamList As CControlingParamList, ByVal abChilds As Boolean, ByVal anContext As CParameter.eControlingContext) As Integer
        Dim lTotal As Integer

        lTotal = 0

        If CParameter.IsDataModelContext(anContext) Then
            lTotal = aParamList.AddParams(m_strProperties, m_Dependences)
        End If

        If CParameter.IsCommunicationContext(anContext) Then
            lTotal += aParamList.AddParams(m_strComProperties, m_Dependences)
        End If

        If Not abChilds Then
            Return lTotal
        End If

        For i As Integer = 0 To Me.ChildCount - 1
            Dim lGroup As CGroup = CType(Me.GetChild(i), CGroup)
            lTotal += lGroup.BuildControling(aParamList, abChilds, anContext)
        Next

        Return lTotal
    End Function

#End Region

#Region "Set/Get Argproperties"
    ''' <summary>
    ''' Flag bits combined with Or; each value is a distinct bit, so &amp;H10 for command errors
    ''' does not overlap the others.
    ''' </summary>
    <FlagsAttribute()> _
    Private Enum eState
        gsModified = &H1
        gsInvalid = &H2
        gsCommandError = &H10
        gsCommInvalid = &H4
        gsDeviceInvalid = &H8
    End Enum

    Public Enum eTransDirection
        ''' <summary>
        ''' These values index m_UpDownLoad and the lists in InitLoadOrder, so they must stay 0 and
        ''' 1.
        ''' </summary>
        otUpload = 0
        otDownload = 1
    End Enum

    Public Sub UpdateState(ByVal aIncludeInvisibleParameter As Boolean)
        ' Nothing clears every flag; the children are updated first and their flags ORed in, so a
        ' group's state covers its whole subtree.
        m_State = Nothing
        Dim lGroup As CGroup
        For i As Integer = 0 To ChildCount - 1
            lGroup = CType(GetChild(i), CGroup)
            lGroup.UpdateState(aIncludeInvisibleParameter)
            m_State = m_State Or lGroup.m_State
        Next

        Dim lItem As CGroupItem
        Dim lParam As CParameter
        For i As Integer = 0 To m_Items.Count - 1
            lItem = CType(m_Items(i), CGroupItem)
            If lItem.Type = "_PARAMETER" Then
                ' Only parameters visible at the environment's user level count, unless
                ' aIncludeInvisibleParameter is set.
                If lItem.IsVisible(Environment.UserLevel) OrElse aIncludeInvisibleParameter Then
                    lParam = lItem.Accessor.GetParameter(lItem.Key)
                    ' An item whose name is no tag of the group's blocks adds nothing.
                    If lParam Is Nothing Then Continue For

                    ' Example: one modified parameter and one invalid one give &H1 Or &H2 = &H3,
                    ' so IsModified and IsInvalid both become True.
                    If lParam.IsModified Then m_State = m_State Or eState.gsModified

                    If lParam.IsInvalid Then
                        m_State = m_State Or eState.gsInvalid
                        Dim llOut As Boolean = Not lParam.Range.IsBetween(lParam.Value)
                        If llOut Then
                            For j As Integer = 0 To lParam.Range.Count - 1
                                Dim lMax As String = lParam.Range.GetMax(j).ToAnsiString
                                Dim lMin As String = lParam.Range.GetMin(j).ToAnsiString
                            Next
                        End If
                    End If

                    ' Error codes map to their own bits: command error &H10, communication &H4,
                    ' device &H8; only the last two make IsInvalid True.
                    Dim lErrorCode As CProcessTagErrorCode = lParam.ErrorCode
                    If lErrorCode.IsCommandError Then m_State = m_State Or eState.gsCommandError
                    If lErrorCode.IsCommunicationError Then m_State = m_State Or eState.gsCommInvalid
                    If lErrorCode.IsDeviceError Then m_State = m_State Or eState.gsDeviceInvalid

                End If

            End If
        Next

    End Sub

    Public Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean)
        ' Changes only the tree properties.
        m_TreeProperties.SetEnabled(astrProperty, abValue)
    End Sub

    Public Sub SetEnabled(ByVal astrKey As String, ByVal astrProperty As String, ByVal abValue As Boolean)
        ' The key must name an existing item; GetItem returns Nothing for an unknown key.
        Dim lItem As CGroupItem = Me.GetItem(astrKey)
        lItem.SetEnabled(astrProperty, abValue)
    End Sub

    Public Sub SetArgProperties(ByVal aDirArgProperties As CArgProperties, _
                                ByVal aTreeArgProperties As CArgProperties, _
                                ByVal bThisGroupOnly As Boolean)

        ' A Nothing argument leaves that property set unchanged. The view properties can be shared
        ' with other groups (see PrepareInit), so the flags written here apply to all of them.
        If Not (aDirArgProperties Is Nothing) Then
            m_DirProperties.SetEnabled("VISIBLE", aDirArgProperties.Visible)
            m_DirProperties.SetEnabled("LOCKED", aDirArgProperties.Locked)
            m_DirProperties.SetEnabled("READ", aDirArgProperties.Readable)
            m_DirProperties.SetEnabled("WRITE", aDirArgProperties.Writeable)

            ' Individual travels with the view argument set, and GetArgProperties reads it back
            ' the same way.
            Me.Individual = aDirArgProperties.Individual

        End If

        If Not (aTreeArgProperties Is Nothing) Then
            m_TreeProperties.SetEnabled("VISIBLE", aTreeArgProperties.Visible)
            m_TreeProperties.SetEnabled("LOCKED", aTreeArgProperties.Locked)
            m_TreeProperties.SetEnabled("READ", aTreeArgProperties.Readable)
            m_TreeProperties.SetEnabled("WRITE", aTreeArgProperties.Writeable)
        End If
    End Sub

    Public Sub GetArgProperties(ByVal aDirArgProperties As CArgProperties, ByVal aTreeArgProperties As CArgProperties, ByVal anUserLevel As Integer)

        ' There is nothing to fill when both targets are Nothing.
        If (aDirArgProperties Is Nothing) AndAlso _
           (aTreeArgProperties Is Nothing) Then
            Return
        End If

        If Not aDirArgProperties Is Nothing Then
            aDirArgProperties.Visible = m_DirProperties.IsVisible(0)
            aDirArgProperties.Locked = m_DirProperties.IsLocked(0)
            ' View read and write also require the State letters, matching IsReadable and
            ' IsWriteable; view values are read at level 0, tree values at anUserLevel.
            aDirArgProperties.Readable = m_DirProperties.IsReadable(0) AndAlso Me.IsStateSet("R")
            aDirArgProperties.Writeable = m_DirProperties.IsWriteable(0) AndAlso Me.IsStateSet("W")
            aDirArgProperties.Individual = Me.Individual
        End If

        If Not aTreeArgProperties Is Nothing Then
            aTreeArgProperties.Visible = m_TreeProperties.IsVisible(anUserLevel)
            aTreeArgProperties.Locked = m_TreeProperties.IsLocked(anUserLevel)
            aTreeArgProperties.Readable = m_TreeProperties.IsReadable(anUserLevel)
            aTreeArgProperties.Writeable = m_TreeProperties.IsWriteable(anUserLevel)
        End If
    End Sub


#End Region

#Region "CGroup DataTransfer operations"
    Public Function BuildLoadList(ByVal anDirection As eTransDirection, ByVal abAddChilds As Boolean, ByVal abConfirmPreFunc As Boolean) As CProcessTagList
        ' Entry point for transfers: collects at the environment's user level, starting at depth 0
        ' with confirm depth 0, so only this group runs its pre function. A failed build returns
        ' an empty tag list rather than a partial one.
        Dim lSortedParams As New System.Collections.SortedList(New ICS.Libraries.Core.CArrayComparer())
        Dim lLevel As Integer = Environment.UserLevel
        If Not Me.BuildLoadList(anDirection, lLevel, abAddChilds, abConfirmPreFunc, 0, 0, lSortedParams) Then
            Return BuildParamList(Nothing)
        End If

        Return BuildParamList(lSortedParams)
    End Function

    ''' <summary>
    ''' Same, with a parameter state filter passed on to CParameter.IsStateSet.
    ''' </summary>
    Public Function BuildLoadList(ByVal anDirection As eTransDirection, ByVal abAddChilds As Boolean, ByVal astrStates As String, ByVal abConfirmPreFunc As Boolean) As CProcessTagList
        Dim lSortedParams As New System.Collections.SortedList(New ICS.Libraries.Core.CArrayComparer())
        Dim lLevel As Integer = Environment.UserLevel
        If Not Me.BuildLoadList(anDirection, lLevel, abAddChilds, astrStates, abConfirmPreFunc, 0, 0, lSortedParams) Then
            Return BuildParamList(Nothing)
        End If

        Return BuildParamList(lSortedParams)
    End Function

    Public Function BuildLoadList(ByVal anDirection As eTransDirection, ByVal abAddChilds As Boolean) As CProcessTagList
        ' Confirms with the pre function by default.
        Return Me.BuildLoadList(anDirection, abAddChilds, True)
    End Function

    Public Function BuildValidateList() As CProcessTagList
        ' Starts False, since no version-check parameter has been seen yet.
        Dim llContainsVParam As Boolean
        Dim lSortedParams As New System.Collections.SortedList(New ICS.Libraries.Core.CArrayComparer())
        If Not Me.BuildValidateList(lSortedParams, llContainsVParam) Then
            Return BuildParamList(Nothing)
        End If

        Return BuildParamList(lSortedParams)
    End Function

    ''' <summary>
    ''' Runs the post function after a transfer and then, with abChilds, in every descendant. Its
    ''' result is ignored, and unlike BuildLoadList, no permission check limits which groups get the
    ''' call.
    ''' </summary>
    Public Sub ResponseLoad(ByVal anDirection As eTransDirection, ByVal abChilds As Boolean)
        Dim lstrPostFunc As String = String.Empty
        If anDirection = eTransDirection.otUpload Then
            lstrPostFunc = "PostRead"
        ElseIf anDirection = eTransDirection.otDownload Then
            lstrPostFunc = "PostWrite"
        End If

        Dim llCalled As Boolean = False
        ExecuteBoolAction(lstrPostFunc, CCallContext.eAction.aaUnkown, llCalled)

        If Not abChilds Then
            Return
        End If
        For i As Integer = 0 To Me.ChildCount - 1
            Dim lGroup As CGroup = CType(Me.GetChild(i), CGroup)
            lGroup.ResponseLoad(anDirection, abChilds)
        Next
    End Sub
#End Region

    ''' <summary>
    ''' SetArgProperties writes this flag and GetArgProperties reads it.
    ''' </summary>
    Public Overridable Property Individual() As Boolean
        Get

        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' The type argument plays no part; the key names a group property.
    ''' </summary>
    Public Overridable Function GetValueFromTypeKey(ByVal astrKey As String, ByVal astrType As String) As CProcessValue
        Return GetPropertyValue(astrKey)
    End Function

    Public ReadOnly Property Name() As String
        Get
            ' This Name is also passed with every depend action the group runs.
            Return GetPropertyString("Name")
        End Get
    End Property

    Public Function IGIAGetParameter(ByVal astrKey As String) As CParameter Implements IGroupItemAccessor.GetParameter
        ' Unknown keys and non-parameter items both yield Nothing, since GetParameter accepts
        ' Nothing.
        Return Me.GetParameter(Me.GetItem(astrKey))
    End Function

    Public Function IGIAGetSeparator(ByVal astrKey As String) As CSeparator Implements IGroupItemAccessor.GetSeparator
        ' Same rule for separators.
        Return Me.GetSeparator(Me.GetItem(astrKey))
    End Function

    Public Function GetViewProperties(ByVal astrKey As String) As IGroupItemProperties Implements IGroupItemAccessor.GetViewProperties
        ' The key must name an existing item. Separators return their separator object; every
        ' other item goes through GetParameter, which gives Nothing for types other than
        ' "_PARAMETER".
        Dim lGroupItem As CGroupItem = Me.GetItem(astrKey)
        If lGroupItem.Type = "_SEPARATOR" Then
            Return Me.GetSeparator(lGroupItem)
        End If

        Return Me.GetParameter(lGroupItem)
    End Function


    ''' <summary>
    ''' Returns the items that follow the separator with this key, up to the next separator or the
    ''' end of the list. Example: items S1, P1, P2, S2, P3 give P1, P2 for S1 and P3 for S2; an
    ''' unknown key or a non-separator key gives an empty array.
    ''' </summary>
    Public Function GetSeparatedItems(ByVal astrKey As String) As CGroupItem() Implements IGroupItemAccessor.GetSeparatedItems
        Dim lIndex As Integer = Me.FindGroupItem(astrKey)
        If lIndex = -1 Then Return New CGroupItem() {}
        Dim lItem As CGroupItem = CType(Me.m_Items(lIndex), CGroupItem)

        If lItem.Type <> "_SEPARATOR" Then
            Return New CGroupItem() {}
        End If

        Dim lCount As Integer = 0

        For j As Integer = lIndex + 1 To Me.m_Items.Count - 1

            If CType(Me.m_Items(j), CGroupItem).Type = "_SEPARATOR" Then
                Exit For
            End If

            lCount += 1
        Next

        ' With no items between two separators, the bounds 0 To -1 give an empty array.
        Dim lGroupItems(0 To lCount - 1) As CGroupItem
        For i As Integer = 0 To lCount - 1
            lIndex = lIndex + 1
            lGroupItems(i) = CType(m_Items(lIndex), CGroupItem)
        Next

        Return lGroupItems

    End Function
End Class
