Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel

'*****************************************************************************
' container class holds the properties for a parameter argument
' in APRO, this class maps the column names to the column numbers
Public Class CParamProperties
    Inherits CViewProperties

#Region "Properties"
    ''' <summary>
    ''' Values start at 4 because indices 0 to 3 are the base view properties. Each value must equal
    ''' the position of its name in PARAMPROPERTIES and its default in PARAMDEFAULTS.
    ''' </summary>
    Friend Enum eParamProperty As Integer
        vcpNonPersistent = 4    ' the persistency property
        vcpModified = 5         ' the modified fag
        vcpInvalid = 6          ' the invalid flag
    End Enum
    ''' <summary>
    ''' All parameter properties, as indices in PARAMPROPERTIES order.
    ''' </summary>
    Friend Enum eProperties As Integer
        ptVisible = 0
        ptLocked = 1
        ptWriteable = 2
        ptReadable = 3
        ptNonPersistent = 4
        ptModified = 5
        ptInvalid = 6
    End Enum

#Region "Original Code"
    ''' <summary>
    ''' The order must match eParamProperty and PARAMDEFAULTS; index n of each array describes the
    ''' same property.
    ''' </summary>
    Public Shared ReadOnly PARAMPROPERTIES() As String = {PROPERTIES(0), _
                                                          PROPERTIES(1), _
                                                          PROPERTIES(2), _
                                                          PROPERTIES(3), _
                                                          "NONPERSISTENT", _
                                                          "MODIFIED", _
                                                          "INVALID"}

    ''' <summary>
    ''' Non-persistent defaults to True; modified and invalid default to False.
    ''' </summary>
    Protected Shared ReadOnly PARAMDEFAULTS() As Boolean = {VIEWDEFAULTS(0), _
                                                            VIEWDEFAULTS(1), _
                                                            VIEWDEFAULTS(2), _
                                                            VIEWDEFAULTS(3), _
                                                            True, _
                                                            False, _
                                                            False}

#End Region

#End Region

#Region "PropertyName"
    Protected Overrides ReadOnly Property PropertyNames() As String()
        Get
            ' return the parameter template names that match the parameter properties in this class
            Return PARAMPROPERTIES
        End Get
    End Property

    Protected Overrides ReadOnly Property PropertyDefaults() As Boolean()
        Get
            ' return the parameter template default values that match the parameter properties in this class
            Return PARAMDEFAULTS
        End Get
    End Property
#End Region

#Region "Informational Properties"
    '*************************************************************************************
    ' returns whether the property is visible
    '
    Public Overloads Function IsVisible() As Boolean
        ' NULL counts as visible, so only an explicit False hides. IsLocked below is the reverse:
        ' only an explicit True locks.
        Return (Not Visible(0).IsFalse)
    End Function

    '*************************************************************************************
    ' returns whether the property is locked
    '
    Public Overloads Function IsLocked() As Boolean
        Return Locked(0).IsTrue
    End Function

    '*************************************************************************************
    ' returns the writeable property
    '
    Public Overloads Function Writeable() As CTriState
        Return Writeable(0)
    End Function

    '*************************************************************************************
    ' returns the readable property
    '
    Public Overloads Function Readable() As CTriState
        Return Readable(0)
    End Function

    '*************************************************************************************
    ''' <summary>
    ''' returns the boolean value for this property.  the value may be NULL
    ''' </summary>
    ''' <returns>CTriState</returns>
    ''' <remarks></remarks>
    Public Function NonPersistent() As CTriState
        ' Returns NULL when the property was not created.
        Dim viewProp As CViewProperty = GetViewProperty(eParamProperty.vcpNonPersistent)
        If (viewProp Is Nothing) Then Return CTriState.NULL
        Return viewProp.GetState()
    End Function

    '*************************************************************************************
    '
    Public Function Modified() As CTriState
        Dim viewProp As CViewProperty = GetViewProperty(eParamProperty.vcpModified)
        If (viewProp Is Nothing) Then Return CTriState.NULL
        Return viewProp.GetState()
    End Function

    '*************************************************************************************
    '
    Public Function Invalid() As CTriState
        Dim viewProp As CViewProperty = GetViewProperty(eParamProperty.vcpInvalid)
        If (viewProp Is Nothing) Then Return CTriState.NULL
        Return viewProp.GetState()
    End Function
#End Region

End Class

''' <summary>
''' Holds two parallel lists: m_BlockSet(n) is a block name and m_Params(n) is the list of parameter
''' names selected for it. A block appears at most once, and a parameter at most once per block.
''' </summary>
Public Class CBlockParamList
    '*************************************************************************
    ' support variables
    '
    Protected m_Blocks As CProcessBlockList = Nothing

    Private m_BlockSet As New ArrayList()
    Private m_Params As New ArrayList()

    '*************************************************************************
    ' default constructor not used
    '
    Private Sub New()

    End Sub

    Protected Sub New(ByVal aBlockParamList As CBlockParamList)
        m_Blocks = aBlockParamList.m_Blocks

        ' ArrayList.Clone is a shallow copy, so the outer lists are new but each inner parameter
        ' list is shared with the source object; adding a parameter to a block that already exists
        ' in the copy also changes the source.
        m_BlockSet = CType(aBlockParamList.m_BlockSet.Clone(), ArrayList)
        m_Params = CType(aBlockParamList.m_Params.Clone(), ArrayList)
    End Sub

    '*************************************************************************
    ' constructs the parameter list and assigns it to a block list
    ' from which it performs parameter validation.
    ' m_BlockParameters is a set of <block, list-of-parameters> tuples.
    '
    Public Sub New(ByVal aBlockList As CProcessBlockList)
        m_Blocks = aBlockList
    End Sub

    '*************************************************************************
    ' searches for a block in the block set
    '
    Private Function FindBlock(ByVal astrBlockName As String) As Integer
        Dim strBlock As String
        Dim n As Integer
        For n = 0 To m_BlockSet.Count - 1
            ' retrieve each block item and compare against name
            strBlock = CType(m_BlockSet(n), String)
            If (strBlock = astrBlockName) Then
                Return n
            End If
        Next

        ' not found
        Return -1
    End Function

    '*************************************************************************
    ' clears the parameter list
    '
    Public Sub Clear()
        m_BlockSet.Clear()
        m_Params.Clear()
    End Sub

    '*************************************************************************
    ' adds a parameter list. Add also validates the parameters. if parameters
    ' are added to a parameter list without a block list, they can only be
    ' validated on a block by block basis
    '
    Public Function Add(ByVal aParamList As CProcessTagList) As Boolean
        Dim fOk As Boolean = True
        Dim n As Integer
        For n = 0 To aParamList.Count - 1
            ' The non-short-circuit And keeps adding the remaining items after a failure; the
            ' result is False if any single add failed. CType throws if an item is not a
            ' CParameter.
            fOk = fOk And Add(CType(aParamList.Item(n), CParameter))
        Next

        Return fOk
    End Function

    Public Function Add(ByVal astrBlockName As String, ByVal astrParamName As String) As Boolean
        Dim pLook As CProcessBlock = Nothing

        ' validate block and parameter. call is identical to a block only call
        If (m_Blocks Is Nothing Or astrParamName = String.Empty) Then
            Return False
        End If

        ' space for block list identified, but name came on an empty string
        Dim n As Integer
        If (astrBlockName = String.Empty) Then
            ' block name identification (note: it can be VOID)
            For n = 0 To m_Blocks.Count - 1
                pLook = m_Blocks.Item(n)
                If (pLook.FindTag(astrParamName) <> -1) Then
                    ' the parameter was found in a block-- take over the block name
                    astrBlockName = pLook.Name
                End If
            Next

            ' match tuples to block types
            If (astrBlockName = String.Empty) Then
                ' block name not resolved, return failure
                Return False
            End If
        End If

        ' add the parameter to the corresponding parameter list
        n = m_BlockSet.IndexOf(astrBlockName)
        If (n = -1) Then
            ' block not found in the leftmost column of the list
            m_BlockSet.Add(astrBlockName)
            ' The new block gets an empty list at the same index, keeping m_BlockSet and m_Params
            ' aligned.
            m_Params.Add(New ArrayList)

            ' the new index of the added value
            n = m_BlockSet.Count - 1
        End If

        Dim plParams As ArrayList = CType(m_Params(n), ArrayList)
        ' A duplicate parameter returns False and leaves the list unchanged.
        If (plParams.IndexOf(astrParamName) <> -1) Then
            Return False
        End If

        plParams.Add(astrParamName)
        Return True
    End Function

    ' add with validation for single parameters
    Public Function Add(ByVal aParameter As CParameter) As Boolean
        ' The block is resolved by searching m_Blocks for the parameter name.
        Return Add(String.Empty, aParameter.Name)
    End Function

    ' add with validation for single parameters that are assigned to a block
    Public Function Add(ByVal aBlock As CBlock, ByVal aParameter As CParameter) As Boolean
        ' Rejects a parameter that the given block does not hold before anything is added.
        If (aBlock.FindTag(aParameter.Name) = -1) Then Return False
        Return Add(aBlock.Name, aParameter.Name)
    End Function

    ' add a vetor of parameters. this form is similar to the list form,
    ' it returns the number of parameters added to the list
    Public Function Add(ByVal aParameters() As CParameter) As Integer
        ' add a vector of parameters
        If (aParameters Is Nothing) Then Return 0

        Dim nAdded As Integer = 0
        Dim n As Integer
        For n = 0 To aParameters.Length - 1
            ' Counts only successful adds; duplicates and unresolved parameters are skipped.
            If (Add(aParameters(n))) Then nAdded += 1
        Next
        Return nAdded
    End Function

    '*************************************************************************
    ' removes a parameter from the list
    '
    Public Function Remove(ByVal astrBlockName As String, ByVal astrParamName As String) As Boolean
        ' nFound(1) is also -1 when the block is missing, because Find returns {-1, -1} in that
        ' case.
        Dim nFound() As Integer = Find(astrBlockName, astrParamName)
        If (nFound(1) = -1) Then Return False

        Dim list As ArrayList = CType(m_Params(nFound(0)), ArrayList)
        list.RemoveAt(nFound(1))

        ' if the block is empty, destroy it too
        If (list.Count = 0) Then
            ' desytroy the list object
            m_BlockSet.RemoveAt(nFound(0))
            m_Params(nFound(0)) = Nothing
            m_Params.RemoveAt(nFound(0))
        End If

        Return True
    End Function

    '*************************************************************************
    ' count the number of items. each item is a parameter list assigned to
    ' a block
    '
    Public ReadOnly Property Count() As Integer
        Get
            ' This is the number of blocks, not the number of parameters.
            Return m_BlockSet.Count
        End Get
    End Property

    '*************************************************************************
    ' return the location of a specific block and parameter. The location is
    ' an integer vector: the first element is the location of the block, the
    ' second one is the location of the parameter in the block list.
    ' if the first element is -1, the block was not found. if the second
    ' parameter is -1, the block was found, but the parameter was not found
    ' within it. on success (when both block and parameter found) the first
    ' element is the block index, and the second one is the parameter index
    '
    Public Function Find(ByVal astrBlockName As String, ByVal astrParamName As String) As Integer()
        Dim nBlock As Integer = m_BlockSet.IndexOf(astrBlockName)
        If (nBlock = -1) Then
            ' block not found
            Return New Integer() {-1, -1}
        End If

        Dim pParams As ArrayList = CType(m_Params(nBlock), ArrayList)
        ' nParam is -1 when the block holds no such parameter, and is returned as the second
        ' element.
        Dim nParam As Integer = pParams.IndexOf(astrParamName)
        If (nParam = -1) Then
            ' the block was found, but the parameter was not resolved
            Return New Integer() {nBlock, -1}
        End If

        ' both the block and parameter were found
        Return New Integer() {nBlock, nParam}
    End Function

    '*************************************************************************
    ' accessor to a given item of the list
    '
    Public Function BlockName(ByVal anIndex As Integer) As String
        ' return the anIndex-th block pointed to by the parameter list
        If (anIndex < 0 Or anIndex >= m_BlockSet.Count) Then Return Nothing
        Return CType(m_BlockSet(anIndex), String)
    End Function

    '*************************************************************************
    ' accesses the block key as block name returns nothing if the key is invalid
    '
    Public Function BlockKey(ByVal anIndex As Integer) As CProcessKey
        ' return the anIndex-th block pointed to by the parameter list
        If (anIndex < 0 Or anIndex >= m_BlockSet.Count) Then Return Nothing
        Return New CProcessKey(CType(m_BlockSet(anIndex), String))
    End Function

    '*************************************************************************
    ' accesses the anIndex-th parameter list of the block list
    '
    Public Function ParamNames(ByVal anIndex As Integer) As String()
        ' An out-of-range index, including -1 from FindBlock for an unknown name, returns an empty
        ' array rather than Nothing.
        If (anIndex < 0 Or anIndex >= m_BlockSet.Count) Then Return New String() {}
        Dim plParams As ArrayList = CType(m_Params(anIndex), ArrayList)
        Return CType(plParams.ToArray(GetType(String)), String())
    End Function

    '*************************************************************************
    ' accesses the parameter list of the block given by its name
    Public Function ParamNames(ByVal astrBlockName As String) As String()
        ' An unknown block name gives -1, which yields an empty array.
        Return ParamNames(FindBlock(astrBlockName))
    End Function

End Class

Public Class CGroupProperties
    Inherits CViewProperties

#Region "Properties"
#Region "Original Code"
    ' view property values
    Friend Enum eGroupProperty As Integer
        ''' <summary>
        ''' These come after the four base properties. EXPANDED defaults to False and PRINTABLE to
        ''' True.
        ''' </summary>
        vcpExpanded = 4         ' expanded enabled
        vcpPrintable = 5        ' printable property
    End Enum

    '***************************************************************************************
    ' group property names
    '
    Public Shared ReadOnly GROUPPROPERTIES() As String = {PROPERTIES(0), _
                                                          PROPERTIES(1), _
                                                          PROPERTIES(2), _
                                                          PROPERTIES(3), _
                                                          "EXPANDED", _
                                                          "PRINTABLE"}

    '***************************************************************************************
    ' group default values
    '
    Protected Shared ReadOnly GROUPDEFAULTS() As Boolean = {VIEWDEFAULTS(0), _
                                                            VIEWDEFAULTS(1), _
                                                            VIEWDEFAULTS(2), _
                                                            VIEWDEFAULTS(3), _
                                                            False, _
                                                            True}

#End Region

#End Region

#Region "Constructor"
    '***************************************************************************************
    ' constructor
    '
    Public Sub New()
    End Sub

    '
    '***************************************************************************************
    ' tests whether the group is expanded
    '
    Protected Function Expanded(ByVal anUserLevel As Integer) As CTriState
        ' Returns NULL when Create has not built this property.
        Dim viewProp As CViewProperty = GetViewProperty(eGroupProperty.vcpExpanded)
        If (viewProp Is Nothing) Then Return CTriState.NULL
        Return viewProp.GetState(anUserLevel)
    End Function

    '***************************************************************************************
    Protected Function Printable(ByVal anUserLevel As Integer) As CTriState
        Dim viewProp As CViewProperty = GetViewProperty(eGroupProperty.vcpPrintable)
        If (viewProp Is Nothing) Then Return CTriState.NULL
        Return viewProp.GetState(anUserLevel)
    End Function

#End Region

#Region "PropertyNames/PropertyDefaults"
    '***************************************************************************************
    ' returns the names of all gate properties. derived classes overload to
    ' return the gate property values
    '
    Protected Overrides ReadOnly Property PropertyNames() As String()
        Get
            Return GROUPPROPERTIES
        End Get
    End Property

    '***************************************************************************************
    ' returns the default values of all gate properties. derived classes overload to
    ' return their default values of gate properties
    '
    Protected Overrides ReadOnly Property PropertyDefaults() As Boolean()
        Get
            Return GROUPDEFAULTS
        End Get
    End Property
#End Region

#Region "Create"
    '************************************************************************************
    ' computes the property of all items
    '
    Public Sub Create(ByVal aGroupDesc As CTrovisGroupDesc)
        ' m_Properties is rebuilt with one entry per name, so index n lines up with
        ' PropertyNames(n) and with the enum values used by GetViewProperty.
        Dim pnProperties() As String = PropertyNames
        ReDim m_Properties(pnProperties.Length - 1)

        Dim n As Integer
        Dim strAccessClass As String
        Dim strName As String
        For n = 0 To pnProperties.Length - 1
            ' returns the set of properties derived from this block
            strName = pnProperties(n)
            strAccessClass = aGroupDesc.GetAccessClass(strName)

            ' creates new access class. the Create command fails if the item type
            ' is not a valid one
            m_Properties(n) = CreateViewProperty(strAccessClass, strName)
        Next
    End Sub

#End Region

#Region "Informational Properties"
    '*************************************************************************************
    ' return true if the group is expanded, false othervise
    '
    Public Function IsExpanded(ByVal anUserLevel As Integer) As Boolean
        ' NULL counts as expanded; only an explicit False collapses the group.
        Return (Not Expanded(anUserLevel).IsFalse)
    End Function

    '*************************************************************************************
    ' return true if the group is printable, false othervise
    '
    Public Function IsPrintable(ByVal anUserLevel As Integer) As Boolean
        Return (Not Printable(anUserLevel).IsFalse)
    End Function
#End Region
End Class
Public Class CGroupItemProperties
    Inherits CViewProperties

#Region "Properties"
#Region "Original Code"

    ' view property values
    Friend Enum eGroupItemProperty As Integer
        ''' <summary>
        ''' Comes after the four base properties. It must match the position of "PRINTABLE" in
        ''' GROUPITEMPROPERTIES.
        ''' </summary>
        vcpPrintable = 4        ' printable flag
    End Enum
    ' element names of the group item property file
    Public Shared ReadOnly GROUPITEMPROPERTIES() As String = {PROPERTIES(0), _
                                                              PROPERTIES(1), _
                                                              PROPERTIES(2), _
                                                              PROPERTIES(3), _
                                                              "PRINTABLE"}

    Protected Shared ReadOnly GROUPITEMDEFAULTS() As Boolean = {VIEWDEFAULTS(0), _
                                                                VIEWDEFAULTS(1), _
                                                                VIEWDEFAULTS(2), _
                                                                VIEWDEFAULTS(3), _
                                                                True}
#End Region

#End Region

#Region "Printable"
    '***************************************************************************************
    ' tests whether the group item is printable
    '
    Protected Function Printable(ByVal anUserLevel As Integer) As CTriState
        Dim viewProp As CViewProperty = GetViewProperty(eGroupItemProperty.vcpPrintable)
        If (viewProp Is Nothing) Then Return CTriState.NULL
        Return viewProp.GetState(anUserLevel)
    End Function
#End Region

#Region "PropertyNames/PropertyDefaults"
    '***************************************************************************************
    ' returns the names of all view properties. derived classes overload to
    ' return the gate property values
    '
    Protected Overrides ReadOnly Property PropertyNames() As String()
        Get
            Return GROUPITEMPROPERTIES
        End Get
    End Property

    '***************************************************************************************
    ' returns the default values of all view properties. derived classes overload to
    ' return their default values of gate properties
    '
    Protected Overrides ReadOnly Property PropertyDefaults() As Boolean()
        Get
            Return GROUPITEMDEFAULTS
        End Get
    End Property
#End Region

#Region "Create"
    '************************************************************************************
    ' computes the property of all items
    '
    Public Sub Create(ByVal anIndex As Integer, ByVal aGroupDesc As CTrovisGroupDesc)
        Dim pnProperties() As String = PropertyNames
        ReDim m_Properties(pnProperties.Length - 1)

        Dim n As Integer
        Dim strAccessClass As String
        Dim strName As String
        For n = 0 To pnProperties.Length - 1
            ' returns the set of properties derived from this block
            strName = pnProperties(n)
            strAccessClass = aGroupDesc.GetItemAccessClass(anIndex, strName)

            ' creates new access class. the Create command fails if the item type
            ' is not a valid one
            m_Properties(n) = CreateViewProperty(strAccessClass, strName)
        Next
    End Sub
#End Region

#Region "Informational Properties"
    '*************************************************************************************
    ' return true if the group is printable, false othervise
    '
    Public Function IsPrintable(ByVal anUserLevel As Integer) As Boolean
        Return (Not Printable(anUserLevel).IsFalse)
    End Function
#End Region
End Class

Public Class CGroupItem
#Region "Support variables"
    '***********************************************************************************
    ' support variables
    '
    Private m_strName As String = String.Empty           ' item name
    Private m_strKey As String = String.Empty            ' the primary key (the ID)
    Private m_strType As String = String.Empty           ' the type

    Private m_ViewProperties As CGroupItemProperties = Nothing
    Protected m_ItemAccessor As IGroupItemAccessor = Nothing     ' accesses the properties of the item (visible, enabled ...)
#End Region

#Region "Constructor"
    '***************************************************************************************
    ' constructor
    '
    Public Sub New(ByVal aAccessor As IGroupItemAccessor)
        m_ItemAccessor = aAccessor
    End Sub
#End Region

#Region "Create"
    '***************************************************************************************
    ' initializes the class from a grouop table
    '
    Public Sub Create(ByVal anIndex As Integer, ByVal aGroupDesc As CTrovisGroupDesc)
        m_strName = aGroupDesc.ItemName(anIndex)
        m_strType = aGroupDesc.ItemType(anIndex)
        m_strKey = aGroupDesc.ItemID(anIndex)

        ' create view properties for the group item
        m_ViewProperties = New CGroupItemProperties
        m_ViewProperties.Create(anIndex, aGroupDesc)
    End Sub
#End Region

#Region "ItemProperties"
    '***************************************************************************************
    ' retrieves the ID of the group item
    '
    Public ReadOnly Property Key() As String
        Get
            Return m_strKey
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return m_strName
        End Get
    End Property

    Public ReadOnly Property Type() As String
        Get
            Return m_strType
        End Get
    End Property

    ' retrieves the item accessor
    Public ReadOnly Property Accessor() As IGroupItemAccessor
        Get
            Return m_ItemAccessor
        End Get
    End Property
#End Region

#Region "IsEqual"
    '***************************************************************************************
    ' returns whter an item matches a key and a type
    '
    Public Function IsEqual(ByVal astrType As String, ByVal astrName As String) As Boolean
        ' Compares type and name; the Key (ID) is not part of the test. The non-short-circuit And
        ' evaluates both comparisons.
        Return (m_strType = astrType And m_strName = astrName)
    End Function
#End Region

#Region "ViewProperty"
#Region "SetEnabled"
    '***************************************************************************************
    ' modifies a property from the default to enabled
    '
    Public Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean)
        If (Not m_ViewProperties Is Nothing) Then
            m_ViewProperties.SetEnabled(astrProperty, abValue)
        End If
    End Sub
#End Region

#Region "IsVisible"
    ''' <summary>
    ''' Both the view property and the item accessor must allow visibility. If the accessor has no
    ''' entry for the key, the view property alone decides. m_ItemAccessor is dereferenced without a
    ''' check, so it must be set.
    ''' </summary>
    Public Function IsVisible(ByVal anUserLevel As Integer) As Boolean
        ' visible if the view property returns true and the item property returns true
        Dim bVisible As Boolean = True
        If (Not m_ViewProperties Is Nothing) Then
            bVisible = m_ViewProperties.IsVisible(anUserLevel)
        End If

        Dim item As IGroupItemProperties = m_ItemAccessor.GetViewProperties(m_strKey)
        If (item Is Nothing) Then Return bVisible
        If (Not bVisible OrElse Not item.IsVisible) Then Return False
        Return True
    End Function
#End Region

#Region "IsLocked"
    ''' <summary>
    ''' Only _PARAMETER items can be locked. Unlike the read, write and visible tests, the two
    ''' sources are ORed here: locked if either the view property or the item accessor says so.
    ''' </summary>
    Public Function IsLocked(ByVal anUserLevel As Integer) As Boolean
        ' locked flag is significant only for parameter arguments
        If (Not Type = "_PARAMETER") Then Return False

        ' get the basic view property
        Dim bLocked As Boolean = False
        If (Not m_ViewProperties Is Nothing) Then
            bLocked = m_ViewProperties.IsLocked(anUserLevel)
        End If

        ' get the locked flag and OR it with the view property
        Dim item As IGroupItemProperties = m_ItemAccessor.GetViewProperties(m_strKey)
        If (item Is Nothing) Then Return bLocked
        If (Not bLocked AndAlso Not item.IsLocked) Then Return False
        Return True
    End Function
#End Region

#Region "IsWriteable"
    ''' <summary>
    ''' Non-parameter items are always writeable. For parameters, both the view property and the
    ''' item accessor must allow writing.
    ''' </summary>
    Public Function IsWriteable(ByVal anUserLevel As Integer) As Boolean
        ' write flag is significant only for parameter arguments
        If (Not Type = "_PARAMETER") Then Return True

        ' get the basic view property
        Dim bWrite As Boolean = True
        If (Not m_ViewProperties Is Nothing) Then
            bWrite = m_ViewProperties.IsWriteable(anUserLevel)
        End If

        ' get the write flag and AND it with the view property
        Dim item As IGroupItemProperties = m_ItemAccessor.GetViewProperties(m_strKey)
        If (item Is Nothing) Then Return bWrite
        If (Not bWrite OrElse Not item.IsWriteable) Then Return False
        Return True
    End Function
#End Region

#Region "IsReadable"
    ''' <summary>
    ''' Non-parameter items are always readable. For parameters, both sources must allow reading.
    ''' </summary>
    Public Function IsReadable(ByVal anUserLevel As Integer) As Boolean
        ' read flag is significant only for parameter arguments
        If (Not Type = "_PARAMETER") Then Return True

        ' get the basic view property
        Dim bRead As Boolean = True
        If (Not m_ViewProperties Is Nothing) Then
            bRead = m_ViewProperties.IsReadable(anUserLevel)
        End If

        ' get the read flag and AND it with the view property
        Dim item As IGroupItemProperties = m_ItemAccessor.GetViewProperties(m_strKey)
        If (item Is Nothing) Then Return bRead
        If (Not bRead OrElse Not item.IsReadable) Then Return False
        Return True
    End Function
#End Region

#Region "IsExecutable"
    ''' <summary>
    ''' Executable is derived from the write view property; the item accessor is not consulted.
    ''' Non-parameter items are never executable.
    ''' </summary>
    Public Function IsExecutable(ByVal anUserLevel As Integer) As Boolean
        ' executable flag is significant only for parameter arguments
        If (Not Type = "_PARAMETER") Then Return False

        ' get the basic view property
        Dim bexe As Boolean = True
        If (Not m_ViewProperties Is Nothing) Then
            bexe = m_ViewProperties.IsWriteable(anUserLevel)
        End If

        Return bexe
    End Function
#End Region

#Region "IsPrintable"
    ''' <summary>
    ''' Decided by the view property alone; the result is True when no view properties exist.
    ''' </summary>
    Public Function IsPrintable(ByVal anUserLevel As Integer) As Boolean
        ' printable if the view property returns true
        Dim bPrintable As Boolean = True
        If (Not m_ViewProperties Is Nothing) Then
            bPrintable = m_ViewProperties.IsPrintable(anUserLevel)
        End If

        Return bPrintable
    End Function
#End Region

#End Region

#Region "Utilities"
    ''' <summary>
    ''' This writes the four base flags into the view properties. It does nothing when either the
    ''' view properties or the argument is Nothing.
    ''' </summary>
    Public Sub SetArgProperties(ByVal aArgProperties As CArgProperties)
        If Not (m_ViewProperties Is Nothing) Then
            ' the APROPriteness property has a user level -1, that is it is the system-level property
            If (aArgProperties Is Nothing) Then Exit Sub

            m_ViewProperties.SetEnabled("VISIBLE", aArgProperties.Visible)
            m_ViewProperties.SetEnabled("LOCKED", aArgProperties.Locked)
            m_ViewProperties.SetEnabled("READ", aArgProperties.Readable)
            m_ViewProperties.SetEnabled("WRITE", aArgProperties.Writeable)
        End If
    End Sub

    ''' <summary>
    ''' This fills the caller's object from the view properties only. The item accessor is ignored,
    ''' so the results can differ from IsVisible, IsLocked and the other tests. Nothing changes when
    ''' either object is Nothing.
    ''' </summary>
    Public Sub GetArgProperties(ByVal aArgProperties As CArgProperties, ByVal anUserLevel As Integer)
        If Not (m_ViewProperties Is Nothing) Then

            ' the APROPriteness property has a user level -1, that is it is the system-level property
            If (aArgProperties Is Nothing) Then Exit Sub

            aArgProperties.Visible = m_ViewProperties.IsVisible(anUserLevel)
            aArgProperties.Locked = m_ViewProperties.IsLocked(anUserLevel)
            aArgProperties.Readable = m_ViewProperties.IsReadable(anUserLevel)
            aArgProperties.Writeable = m_ViewProperties.IsWriteable(anUserLevel)
        End If
    End Sub
#End Region
End Class

Public Class CVersionDesc
    ' version properties
    Private m_strVersion As String = String.Empty      ' version name
    Private m_nManufacturerId As Integer = 0      ' manufacturer ID
    Private m_nDeviceTypeId As Integer = 0      ' device type ID
    Private m_strSubDeviceType As String = String.Empty        ' the sub device data type

    '***************************************
    ' constructors
    '
    Private Sub New()
    End Sub

    ' constructs a verison decsriptor object from a version table
    Public Sub New(ByVal astrVersion As String, _
                   ByVal anManufacturerId As Integer, _
                   ByVal anDeviceTypeId As Integer, _
                   ByVal astrSubDeviceType As String)
        m_strVersion = astrVersion
        m_nManufacturerId = anManufacturerId
        m_nDeviceTypeId = anDeviceTypeId
        m_strSubDeviceType = astrSubDeviceType
    End Sub

    '***************************************
    ' version getters
    '
    Public ReadOnly Property Version() As String
        Get
            Return m_strVersion
        End Get
    End Property

    Public ReadOnly Property Manufacturer() As String
        Get
            ' An ID of 0 means unset and is reported as an empty string. Example: 0 gives "", 12
            ' gives "12".
            If (m_nManufacturerId = 0) Then Return String.Empty
            Return m_nManufacturerId.ToString()
        End Get
    End Property

    Public ReadOnly Property DeviceType() As String
        Get
            If (m_nDeviceTypeId = 0) Then Return String.Empty
            Return m_nDeviceTypeId.ToString()
        End Get
    End Property

    Public ReadOnly Property SubDeviceType() As String
        Get
            If (m_strSubDeviceType Is Nothing) Then Return String.Empty
            Return m_strSubDeviceType
        End Get
    End Property

End Class


Public Class CUserLevelTable

    ' name of observer level in the database (used to define readonly parameters)
    Public Const OBSERVERLEVEL As Integer = 0                   ' this is the ID of the level of Observer

    Private m_LevelTable As CTrovisLevelTable = Nothing

    ''' <summary>
    ''' An unknown user, an empty level and a non-integer level all yield 0, the OBSERVERLEVEL.
    ''' Before Create, m_LevelTable is Nothing; the resulting exception is caught and also yields 0.
    ''' </summary>
    Public Function GetLevelID(ByVal astrUser As String) As Integer

        Dim strLevel As String = String.Empty
        Try
            ' find the user level of the user
            strLevel = m_LevelTable.GetLevelOfName(astrUser)
            If (strLevel = String.Empty) Then
                ' user not found?
                CTraceLog.TraceError("User {0} not found in the level table", astrUser)
                Return OBSERVERLEVEL
            End If

            ' and convert the user level to a number.
            ' until discussed and fixed in the database, accept integer user levels only
            Return Integer.Parse(strLevel)
        Catch exp As Exception
            CTraceLog.TraceError("Invalid user level {0} of user {1}", strLevel, astrUser)
        End Try

        Return OBSERVERLEVEL
    End Function

    ' retrieves the ID of the user level of a given user ID
    Public Function GetLevelID(ByVal aUserId As Integer) As Integer

        Dim strLevel As String = String.Empty
        Try
            strLevel = m_LevelTable.GetLevelOfUserId(aUserId)
            If (strLevel = String.Empty) Then
                ' user not found?
                CTraceLog.TraceError("User id {0} not found in level table", aUserId)
                Return OBSERVERLEVEL
            End If

            ' and convert the user level to a number.
            ' until discussed and fixed in the database, accept integer user levels only
            Return Integer.Parse(strLevel)
        Catch exp As Exception
            CTraceLog.TraceError("Invalid user level {0} of user id {1}", strLevel, aUserId)
        End Try

        Return OBSERVERLEVEL
    End Function

    ' checks whether a user can access a given parameter
    Public Function IsGranted(ByVal astrUser As String, ByVal astrAccessMask As String) As Boolean
        ' translate the user name to the level and the access mask toa muask
        Dim nLevel As Integer = GetLevelID(astrUser)
        ' Bit nLevel of the mask grants that level. A user whose lookup failed is tested against
        ' bit 0, the observer bit.
        Dim bmMask As CBitmask = CBitmask.Parse(astrAccessMask)

        ' and test the user level against the parameter mask
        Return bmMask.IsSet(nLevel)
    End Function

    ' checks whether a user can access a given parameter
    Public Function IsDenied(ByVal astrUser As String, ByVal astrAccessMask As String) As Boolean
        ' This is the exact negation of IsGranted, so lookup failures that fall back to level 0
        ' are denied unless bit 0 is set.
        Return (Not IsGranted(astrUser, astrAccessMask))        ' NEGATED!!!
    End Function

    ' checks whether a user can access a given parameter, using its ID
    Public Function IsGranted(ByVal aUserId As Integer, ByVal astrAccessMask As String) As Boolean
        ' translate the user name to the level and the access mask toa muask
        Dim nLevel As Integer = GetLevelID(aUserId)
        Dim bmMask As CBitmask = CBitmask.Parse(astrAccessMask)

        ' and test the user level against the parameter mask
        Return bmMask.IsSet(nLevel)
    End Function

    ' checks whether a user can access a given parameter, using its ID
    Public Function IsDenied(ByVal aUserId As Integer, ByVal astrAccessMask As String) As Boolean
        Return (Not IsGranted(aUserId, astrAccessMask))         ' NEGATED!!!
    End Function


    '
    Public Function Create(ByVal aDatabase As CModelDatabase) As Boolean
        m_LevelTable = New CTrovisLevelTable
        Return m_LevelTable.Open(aDatabase)
    End Function

    Public Function Parse(ByVal aParser As CTrovisDependParser) As Boolean
        ' Succeeds when ParseTable returns a non-Nothing result; the returned object itself is
        ' discarded.
        Return (Not aParser.ParseTable(m_LevelTable, "Name", False) Is Nothing)
    End Function
End Class
