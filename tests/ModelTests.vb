Imports Example
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
Imports eContext = MIDETRA.DTM.Model.DataModel.CParameter.eControlingContext

''' <summary>
''' Parameter state letters and view properties, orders and communication references, groups,
''' transaction ids and parameter lists, on the sample model that the host part builds.
''' </summary>
Public Class ModelTests
    ''' <summary>
    ''' These are short names for the transfer directions passed to BuildLoadList and ResponseLoad.
    ''' </summary>
    Private Const UP As CGroup.eTransDirection = CGroup.eTransDirection.otUpload
    Private Const DOWN As CGroup.eTransDirection = CGroup.eTransDirection.otDownload

    ''' <summary>
    ''' The host's order, its protected members opened.
    ''' </summary>
    Private Class COpenOrder
        Inherits CHostOrder

        ''' <summary>
        ''' This class opens the host order's protected members. In these tests an order built with
        ''' count n accepts n + 1 tags: 0 takes one, 1 takes two and 2 takes three.
        ''' </summary>
        Public Sub New(ByVal anTagCount As Integer, ByVal abRead As Boolean, ByVal abWrite As Boolean)
            MyBase.New(anTagCount)
            IsRead = abRead
            IsWrite = abWrite
        End Sub

        ''' <summary>
        ''' AddTag fails when no slot is left or when the tag has an invalid trans id.
        ''' </summary>
        Public Function Add(ByVal aTag As CProcessTag) As Boolean
            Return AddTag(aTag)
        End Function

        Public Sub Unpack(ByVal aTransArgs() As Object)
            UnpackTransArgs(aTransArgs)
        End Sub

        ''' <summary>
        ''' Marks the order as sync-registered. ConfirmOrder accepts an order that neither reads nor
        ''' writes only once this is set.
        ''' </summary>
        Public Sub SetSync()
            IsSyncRegistered = True
        End Sub

        ''' <summary>
        ''' Records an error code for the tag at the given slot index, so a test can then check how
        ''' OrderCompleted treats that slot.
        ''' </summary>
        Public Sub Fail(ByVal anPos As Integer, ByVal aErrorCode As CProcessTagErrorCode)
            SetErrorCode(anPos, aErrorCode)
        End Sub
    End Class

    Private Shared Function Names(ByVal aList As CProcessTagList) As String
        ' For an empty list the array bound is -1, so the array is empty and Join returns an empty
        ' string. The names keep the list's order, so a single string comparison checks both
        ' membership and order.
        Dim astrNames(aList.Count - 1) As String
        For n As Integer = 0 To aList.Count - 1
            astrNames(n) = aList(n).Name
        Next
        Return String.Join(" ", astrNames)
    End Function

    ' J9 parameter state letters, view and argument properties

    <Fact>
    Public Sub SampleParametersAndGroupItemsFollowStateLettersAndMasks()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aVersion As CParameter = aHost.GetParameter("P_FWVER")  ' State RSV
        ' The V and S letters make the parameter a check-version status parameter.
        ' IsStateSet("VS") is True even though the letters are stored in another order, and the
        ' missing W denies writing.
        Assert.True(aVersion.IsStatus AndAlso aVersion.IsCheckVersion AndAlso aVersion.IsStateSet("VS"))
        Assert.False(aVersion.IsJob OrElse aVersion.IsAction OrElse aVersion.IsWriteable)
        Dim aReset As CParameter = aHost.GetParameter("P_RESET")  ' State WAX
        ' The A and X letters make P_RESET an executable action. It is writeable without being
        ' readable.
        Assert.True(aReset.IsAction AndAlso aReset.IsExecutable AndAlso aReset.IsWriteable)
        Assert.False(DirectCast(aReset, IGroupItemProperties).IsReadable)
        Dim aLimit As CParameter = aHost.GetParameter("P_LIMIT")  ' State RWN, locked by P_MODE Auto
        ' The N letter makes P_LIMIT non-persistent, and P_MODE's Auto value locks it.
        Assert.True(aLimit.IsNonPersistent AndAlso aLimit.IsLocked)
        ' The items' masks grant level 2; the parameter's State or lock decides.
        Assert.False(aHost.GetGroup("4").GetItem("30").IsReadable(2))
        Assert.True(aHost.GetGroup("4").GetItem("30").IsWriteable(2))
        Assert.True(aHost.GetGroup("2").GetItem("12").IsLocked(2))
    End Sub

    <Fact>
    Public Sub TriStateOverridesStateLetterAndNoRecordSetsNoLetter()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aLoose As New CHostParameter("P_LOOSE", TypeCode.Double, aHost)
        ' A parameter created without a record has no State letters. Only the empty query
        ' succeeds, and every right is False.
        Assert.True(aLoose.IsStateSet(String.Empty))
        Assert.False(aLoose.IsStateSet("R") OrElse aLoose.IsReadable OrElse aLoose.IsWriteable OrElse aLoose.IsNonPersistent)
        ' The change takes effect only after the modified properties are assigned back to the
        ' parameter, as the next lines do.
        Dim aLooseProps As CArgProperties = aLoose.ArgProperties
        aLooseProps.NonPersistent = True
        aLoose.ArgProperties = aLooseProps
        Assert.True(aLoose.IsNonPersistent)
        Dim aTemp As CParameter = aHost.GetParameter("P_TEMP")  ' State RW
        ' IsStateSet needs every queried letter, and RW lacks S.
        Assert.False(aTemp.IsStateSet("RWS"))
        ' SetEnabled sets an override by name that takes precedence over the State letter.
        ' Disabling READ makes P_TEMP unreadable, yet IsStateSet("WR") still sees the letters
        ' unchanged.
        aTemp.SetEnabled("READ", False)
        aTemp.SetEnabled("NONPERSISTENT", True)
        Assert.False(aTemp.IsReadable)
        Assert.True(aTemp.IsNonPersistent AndAlso aTemp.IsStateSet("WR"))
        Dim aAlarms As CParameter = aHost.GetParameter("P_ALARMS")  ' State RS
        ' A WRITE override makes P_ALARMS writeable although its State has no W.
        aAlarms.SetEnabled("WRITE", True)
        Assert.True(aAlarms.IsWriteable)
    End Sub

    <Fact>
    Public Sub ModifiedAndInvalidFallBackToTagStateAndOrderErrorCode()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aTemp As CParameter = aHost.GetParameter("P_TEMP")  ' Range 0..100
        Assert.False(aTemp.IsModified OrElse aTemp.IsInvalid)
        ' 150 lies outside the range 0..100. SetValueModified returns True and marks the parameter
        ' modified, invalid and invalid-modified.
        Assert.True(aTemp.SetValueModified(New CProcessValue(150.0)))
        Assert.True(aTemp.IsModified AndAlso aTemp.IsInvalidModified AndAlso aTemp.IsInvalid)
        ' Both overrides turn off what the tag state reports.
        aTemp.SetEnabled("MODIFIED", False)
        aTemp.SetEnabled("INVALID", False)
        Assert.False(aTemp.IsModified OrElse aTemp.IsInvalid)
        Dim aOrder As New COpenOrder(0, True, False)
        Assert.True(aOrder.Add(aTemp))
        ' After the failed read slot completes, P_TEMP is invalid despite the earlier INVALID
        ' override. It is not invalid-modified, because the error comes from the order and not
        ' from an edited value.
        aOrder.Fail(0, CProcessTagErrorCode.DeviceError)
        aTemp.OrderCompleted(aOrder, 0)
        Assert.True(aTemp.IsInvalid)
        Assert.False(aTemp.IsInvalidModified)
    End Sub

    <Fact>
    Public Sub ArgPropertiesRoundTripAgainstStateLetterAndTagState()
        Dim aTemp As CParameter = CSampleModel.Build().GetParameter("P_TEMP")  ' State RW, unchanged
        Dim aProps As CArgProperties = aTemp.ArgProperties
        Assert.True(aProps.Visible AndAlso aProps.Readable AndAlso aProps.Writeable)
        Assert.False(aProps.Locked OrElse aProps.NonPersistent OrElse aProps.Modified OrElse aProps.Invalid)
        ' Readable, Locked and Modified written through the properties read back unchanged.
        ' Writeable still comes from the W letter.
        aProps.Readable = False
        aProps.Locked = True
        aProps.Modified = True
        aTemp.ArgProperties = aProps
        Dim aBack As CArgProperties = aTemp.ArgProperties
        Assert.False(aBack.Readable)
        Assert.True(aBack.Locked AndAlso aBack.Modified AndAlso aBack.Writeable)
        ' A flag equal to the tag state sets no override, so the tag state decides again.
        aBack.Modified = False
        aTemp.ArgProperties = aBack
        aTemp.SetValueModified(New CProcessValue(30.0))
        Assert.True(aTemp.IsModified)
    End Sub

    <Fact>
    Public Sub SeparatorKeepsOnlyVisibleAndGroupItemsCombineMaskAndAccessor()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aGroup As CHostGroup = aHost.GetGroup("2")
        Dim aSeparator As CSeparator = aGroup.IGIAGetSeparator("10")
        Dim aProps As New CArgProperties
        aProps.Visible = False
        aProps.Locked = True
        ' A separator keeps only Visible from assigned properties, so Locked is dropped and the
        ' hidden separator reports nothing locked.
        aSeparator.ArgProperties = aProps
        Assert.False(aSeparator.IsVisible OrElse aSeparator.IsLocked OrElse aSeparator.ArgProperties.Locked)
        Dim aItem As CGroupItem = aGroup.GetItem("10")
        ' Item "10" is the separator's own item. While the separator is hidden, the item is
        ' neither visible, executable nor locked, yet it stays readable and writeable at level 2.
        Assert.False(aItem.IsVisible(2) OrElse aItem.IsExecutable(2) OrElse aItem.IsLocked(2))
        Assert.True(aItem.IsWriteable(2) AndAlso aItem.IsReadable(2))
        Dim aTempItem As CGroupItem = aGroup.GetItem("11")  ' WRITE mask 6
        ' Level 0 is refused by the mask. At level 2 the mask passes, so P_TEMP's WRITE and LOCKED
        ' overrides decide the item's rights.
        Assert.False(aTempItem.IsWriteable(0))
        aHost.GetParameter("P_TEMP").SetEnabled("WRITE", False)
        aHost.GetParameter("P_TEMP").SetEnabled("LOCKED", True)
        Assert.False(aTempItem.IsWriteable(2))
        Assert.True(aTempItem.IsLocked(2) AndAlso aTempItem.IsExecutable(2))
    End Sub

    ' J10 orders and communication references

    <Fact>
    Public Sub OrderTakesParameterWithComRefsWhoseKeysJoin()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aBlock As CBlock = DirectCast(aHost.Blocks.GetBlock(New CProcessKey("PRMS")), CBlock)
        Dim aTemp As CParameter = aHost.GetParameter("P_TEMP")
        ' Each key is looked up in the block, and P_NONE is absent, so 2 references are added. The
        ' server key joins the found keys with commas in the order given, and CCommDepend shows
        ' the same text.
        Assert.Equal(2, aBlock.AddComRefParams(aTemp, New String() {"P_LIMIT", "P_NONE", "P_MODE"}))
        Assert.Equal("P_LIMIT,P_MODE", aTemp.ResolveServerKey())
        Assert.Equal("P_LIMIT,P_MODE", New CCommDepend(aTemp).Value.ToString())
        Dim aOrder As New COpenOrder(2, True, False)
        ' Adding P_TEMP also adds its two referenced parameters, filling all three slots. The
        ' P_MODE slot reads "1", and P_TAG then finds no room.
        Assert.True(aOrder.Add(aTemp))
        Assert.Equal(3, aOrder.Count)
        Assert.Equal("1", aOrder.ReadProcessValue(aHost.GetParameter("P_MODE")).ToString())
        Assert.False(aOrder.Add(aHost.GetParameter("P_TAG")))
        aBlock.ClearComRefParam()
        ' Clearing the references returns the server key to the parameter's own name.
        Assert.Equal("P_TEMP", aTemp.ResolveServerKey())
    End Sub

    <Fact>
    Public Sub PackedTransArgsUnpackIntoValidationActionAndProgress()
        Dim aOrder As New COpenOrder(1, False, True)
        ' PackTransArgs bundles the validate type, two flags and an optional progress into an
        ' object array that Unpack restores. voWrite yields aaWriteDevice with confirmation. The
        ' second argument becomes IsComplete, and without a given progress the order supplies one
        ' whose Phase is the validate type.
        aOrder.Unpack(COrder.PackTransArgs(COrder.eValidateType.voWrite, False, True, Nothing))
        Assert.Equal(COrder.eValidateType.voWrite, aOrder.ValidateType)
        Assert.Equal(CCallContext.eAction.aaWriteDevice, aOrder.CurrentAction)
        Assert.True(aOrder.IsPrivateFunc AndAlso aOrder.MustConfirm)
        Assert.False(aOrder.IsComplete)
        Assert.Equal(CInt(COrder.eValidateType.voWrite), aOrder.Progress.Phase)
        ' voNone turns confirmation off and leaves the action aaUnkown.
        aOrder.Unpack(COrder.PackTransArgs(COrder.eValidateType.voNone, False, True, Nothing))
        Assert.False(aOrder.MustConfirm)
        Assert.Equal(CCallContext.eAction.aaUnkown, aOrder.CurrentAction)
        Dim aProgress As IWorkProgress = New CWorkProgress("mine")
        ' A supplied progress object is kept as is, and its Phase is set to the validate type.
        aOrder.Unpack(COrder.PackTransArgs(COrder.eValidateType.voRead, True, False, aProgress))
        Assert.Same(aProgress, aOrder.Progress)
        Assert.Equal(CInt(COrder.eValidateType.voRead), aProgress.Phase)
        Assert.True(aOrder.IsComplete AndAlso aOrder.MustConfirm)
    End Sub

    <Fact>
    Public Sub OrderSlotsAreFoundByTransIdAndWrittenAsClones()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aTemp As CParameter = aHost.GetParameter("P_TEMP")
        Dim aLimit As CParameter = aHost.GetParameter("P_LIMIT")
        Dim aMode As CParameter = aHost.GetParameter("P_MODE")
        Dim aOrder As New COpenOrder(1, False, True)  ' 2 slots
        Assert.False(aOrder.Add(New CHostParameter("P_LOOSE", TypeCode.Double, aHost)))  ' invalid trans id
        Assert.True(aOrder.Add(aTemp) AndAlso aOrder.Add(aLimit))
        Assert.False(aOrder.Add(aMode))
        Dim aValue As New CProcessValue(42.0)
        ' A write for a tag outside the order is ignored, so reading it gives an empty value. The
        ' stored value is a clone, not the caller's object.
        aOrder.WriteProcessValue(aLimit, aValue)
        aOrder.WriteProcessValue(aMode, aValue)
        Assert.Equal("42", aOrder.ReadProcessValue(aLimit).ToString())
        Assert.NotSame(aValue, aOrder.ReadProcessValue(aLimit))
        Assert.True(aOrder.ReadProcessValue(aMode).IsEmpty)
        ' After P_TEMP is removed, P_LIMIT's value is still found by its trans id even though the
        ' slots shift.
        Assert.True(aOrder.RemoveTag(aTemp))
        Assert.Equal(1, aOrder.Count)
        Assert.Equal("42", aOrder.ReadProcessValue(aLimit).ToString())
    End Sub

    <Fact>
    Public Sub ParameterConfirmsCompletesAndRespondsToOrders()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aTemp As CParameter = aHost.GetParameter("P_TEMP")
        Assert.True(aTemp.ConfirmOrder(New COpenOrder(0, True, False), 0))  ' no PreRead
        ' A parameter without a record cannot confirm even a read order.
        Assert.False(New CHostParameter("P_LOOSE", TypeCode.Double, aHost).ConfirmOrder(New COpenOrder(0, True, False), 0))
        Dim aNone As New COpenOrder(1, False, False)
        ' An order that neither reads nor writes is refused until it is sync-registered.
        Assert.False(aTemp.ConfirmOrder(aNone, 0))
        aNone.SetSync()
        Assert.True(aTemp.ConfirmOrder(aNone, 0))
        ' PreWrite =IsPositive(STRUCT_CHECK) checks P_TEMP and P_LIMIT.
        Dim aWrite As New COpenOrder(0, False, True)
        aHost.GetParameter("P_LIMIT").SetValue(New CProcessValue(50.0), False)
        Assert.True(aTemp.ConfirmOrder(aWrite, 0))
        aTemp.SetValue(New CProcessValue(-5.0), False)
        ' Setting P_TEMP to -5 makes the PreWrite check fail, so the write order is refused.
        Assert.False(aTemp.ConfirmOrder(aWrite, 0))
        ' Only a successful, non-optional slot makes the device the source.
        Dim aRead As New COpenOrder(2, True, False)
        Dim aParams() As CParameter = {aTemp, aHost.GetParameter("P_ALARMS"), aHost.GetParameter("P_MODE")}
        For n As Integer = 0 To 2
            Assert.True(aRead.Add(aParams(n)))
        Next
        aRead.Fail(1, CProcessTagErrorCode.CommunicationError)
        ' Slot 1 carries a communication error and slot 2 is optional, so both parameters stay at
        ' Initial; only slot 0 switches to Device.
        aRead.SetOptionalValue(2)
        For n As Integer = 0 To 2
            aParams(n).OrderCompleted(aRead, n)
        Next
        Assert.Equal(ParameterSource.Device, aTemp.ParameterSource)
        Assert.Equal(ParameterSource.Initial, aParams(1).ParameterSource)
        Assert.Equal(ParameterSource.Initial, aParams(2).ParameterSource)
        ' Neither read nor write: no post-function; only a status parameter gets an error.
        Dim aVersion As CParameter = aHost.GetParameter("P_FWVER")  ' State RSV
        Assert.True(aNone.Add(aTemp) AndAlso aNone.Add(aVersion))
        ' With neither read nor write, ResponseOrder leaves P_TEMP without an error but fails the
        ' status parameter P_FWVER.
        aTemp.ResponseOrder(aNone, 0)
        aVersion.ResponseOrder(aNone, 1)
        Assert.False(aTemp.ErrorCode.IsFailed)
        Assert.True(aVersion.ErrorCode.IsFailed)
    End Sub

    ' J11 groups

    <Fact>
    Public Sub RootLoadListsFollowTheOrderKeysOfTheTree()
        Dim aRoot As CHostGroup = CSampleModel.Build().GetGroup("1")
        ' Upload lists follow the order keys, so P_LIMIT comes before P_TEMP. Status parameters
        ' appear only on upload, and P_EDITOR and P_RESET only on download. The validate list
        ' holds just the status parameters.
        Assert.Equal("P_LIMIT P_TEMP P_ALARMS P_FWVER P_MODE P_ENABLE P_CODE P_TAG", Names(aRoot.BuildLoadList(UP, True, False)))
        Assert.Equal("P_TEMP P_LIMIT P_MODE P_ENABLE P_CODE P_TAG P_EDITOR P_RESET", Names(aRoot.BuildLoadList(DOWN, True, False)))
        Assert.Equal("P_ALARMS P_FWVER", Names(aRoot.BuildValidateList()))
        ' With the child flag False, the root contributes nothing because it has no parameters of
        ' its own.
        Assert.Equal(0, aRoot.BuildLoadList(UP, False, False).Count)
    End Sub

    <Fact>
    Public Sub GroupRightsFollowLevelMasksStateAndChildren()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aRoot As CHostGroup = aHost.GetGroup("1")
        Dim aMeasure As CHostGroup = aHost.GetGroup("2")
        Dim aService As CHostGroup = aHost.GetGroup("4")  ' State W, masks 4
        ' The root's rights at level 2 exist only when its children are included.
        Assert.False(aRoot.IsReadable(2, False) OrElse aRoot.IsWriteable(2, False))
        Assert.True(aRoot.IsReadable(2, True) AndAlso aRoot.IsWriteable(2, True))
        ' The service group's W letter and masks give level 2 write and visibility. They deny
        ' reading, printing and writing at level 1.
        Assert.False(aService.IsReadable(2, True) OrElse aService.IsWriteable(1) OrElse aService.IsPrintable(2))
        Assert.True(aService.IsWriteable(2, False) AndAlso aService.IsVisible(2))
        Assert.False(aMeasure.IsWriteable(0) OrElse aHost.GetGroup("3").IsExpanded(2))
        Assert.True(aMeasure.IsExpanded(2) AndAlso aMeasure.IsPrintable(2))
        ' Directory rights include the State letters, tree rights do not.
        Dim aDir As New CArgProperties
        Dim aTree As New CArgProperties
        ' GetArgProperties fills the directory and tree properties for one level. The W-only State
        ' makes the directory unreadable, while the tree stays readable.
        aService.GetArgProperties(aDir, aTree, 2)
        Assert.False(aDir.Readable)
        Assert.True(aTree.Readable AndAlso aDir.Writeable)
        aDir.Visible = False
        ' With the tree properties given as Nothing, only the directory properties are written,
        ' and Visible False hides the group.
        aService.SetArgProperties(aDir, Nothing, True)
        Assert.False(aService.IsVisible(2))
    End Sub

    <Fact>
    Public Sub LoadListIsEmptyWithoutReadRightFailedPreReadOrDuplicateKey()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aRoot As CHostGroup = aHost.GetGroup("1")
        Dim aMeasure As CHostGroup = aHost.GetGroup("2")  ' PreRead =IsPositive(&P_TEMP)
        ' Group 4 has no read right, so its upload list is empty.
        Assert.Equal(0, aHost.GetGroup("4").BuildLoadList(UP, True, False).Count)
        ' The letter filter "S" restricts the root's upload list to status parameters.
        Assert.Equal("P_ALARMS P_FWVER", Names(aRoot.BuildLoadList(UP, True, "S", False)))
        aHost.GetParameter("P_TEMP").SetValue(New CProcessValue(-5.0), False)
        ' With P_TEMP at -5, a True third argument runs the group's PreRead, which fails and
        ' empties the list. The two-argument overload behaves the same way.
        Assert.Equal(4, aMeasure.BuildLoadList(UP, False, False).Count)
        Assert.Equal(0, aMeasure.BuildLoadList(UP, False, True).Count)
        Assert.Equal(0, aMeasure.BuildLoadList(UP, False).Count)
        ' The root runs only its own PreRead, so the failing child check does not cut its eight
        ' parameters.
        Assert.Equal(8, aRoot.BuildLoadList(UP, True, True).Count)  ' children run no PreRead
        ' Adding the group again makes its order keys appear twice. The load list and the validate
        ' list then refuse entirely and return empty.
        aRoot.AddChild(aMeasure)  ' its order keys occur twice
        Assert.Equal(0, aRoot.BuildLoadList(UP, True, False).Count)
        Assert.Equal(0, aRoot.BuildValidateList().Count)
    End Sub

    <Fact>
    Public Sub ValidateListRefusesASecondCheckVersionParameter()
        ' Build replaces the first fragment with the second, giving P_ALARMS the V letter. Group 2
        ' then holds two check-version parameters, so its validate list is empty.
        Dim aHost As CHostModel = CSampleModel.Build("<State>RS</State>", "<State>RSV</State>")  ' P_ALARMS
        Assert.Equal(0, aHost.GetGroup("2").BuildValidateList().Count)
    End Sub

    <Fact>
    Public Sub UpdateStateOrsVisibleParameterAndChildStates()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aRoot As CHostGroup = aHost.GetGroup("1")
        Dim aMeasure As CHostGroup = aHost.GetGroup("2")
        aHost.GetParameter("P_TEMP").SetValueModified(New CProcessValue(30.0))
        ' UpdateState propagates P_TEMP's modified state up to the measure group and the root, and
        ' leaves group 3 untouched.
        aRoot.UpdateState(False)
        Assert.True(aRoot.IsModified AndAlso aMeasure.IsModified)
        Assert.False(aRoot.IsInvalid OrElse aHost.GetGroup("3").IsModified)
        ' P_MODE's value 5 lies outside its range, which invalidates group 3 and the root but not
        ' the measure group.
        aHost.GetParameter("P_MODE").SetValue(New CProcessValue(5), False)  ' Range 0..2
        aRoot.UpdateState(False)
        Assert.True(aRoot.IsInvalid AndAlso aHost.GetGroup("3").IsInvalid)
        Assert.False(aMeasure.IsInvalid)
        aMeasure.GetItem("11").SetEnabled("VISIBLE", False)
        ' With P_TEMP's item hidden, UpdateState(False) skips it. UpdateState(True) counts hidden
        ' items again.
        aMeasure.UpdateState(False)
        Assert.False(aMeasure.IsModified)
        aMeasure.UpdateState(True)
        Assert.True(aMeasure.IsModified)
        ' Over a block without tags, the group's parameter items add nothing.
        Dim aDesc As New CTrovisGroupDesc(aHost.ModelDatabase)
        Assert.True(aDesc.Open("2"))
        Dim aPool As New CProcessBlockList
        aPool.Add(New CHostBlock(aHost, New CProcessKey("PRMS")))
        Dim aBare As New CHostGroup(aHost)
        ' The pool's PRMS block has no tags, so the created group's parameter items find no
        ' parameters to report as modified.
        aBare.Create(aDesc, aPool)
        aBare.UpdateState(True)
        Assert.False(aBare.IsModified)
    End Sub

    <Fact>
    Public Sub AGroupWithoutRecordCallsNothingAndIsNoControl()
        Dim aGroup As New CHostGroup(CSampleModel.Build())
        ' A group without a record has no PreEdit to run, so DoPreEdit returns True. The
        ' non-public IsControl, read through reflection, is False.
        Assert.True(aGroup.DoPreEdit())
        Dim aIsControl As Reflection.PropertyInfo = GetType(CGroup).GetProperty("IsControl", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Assert.False(CBool(aIsControl.GetValue(aGroup, Nothing)))
    End Sub

    <Fact>
    Public Sub ResponseLoadRunsThePostFunctionOfTheDirectionInChildren()
        ' Build replaces D_SERVICE's PostWrite with an assignment of P_TEMP into P_LIMIT; &amp; is
        ' the XML escape for &.
        Dim aHost As CHostModel = CSampleModel.Build("<PostWrite>=IsPositive\(&amp;P_TEMP\)</PostWrite>", _
                                                     "<PostWrite>=Assign(&amp;P_LIMIT,&amp;P_TEMP)</PostWrite>")  ' D_SERVICE
        Dim aRoot As CHostGroup = aHost.GetGroup("1")
        Dim aLimit As CParameter = aHost.GetParameter("P_LIMIT")
        ' Download without children and upload with children do not reach that function, so
        ' P_LIMIT stays empty. Download with children copies P_TEMP's 20.
        aRoot.ResponseLoad(DOWN, False)
        aRoot.ResponseLoad(UP, True)
        Assert.True(aLimit.Value.IsEmpty)
        aRoot.ResponseLoad(DOWN, True)
        Assert.Equal("20", aLimit.Value.ToString())
    End Sub

    <Fact>
    Public Sub SeparatedItemsRunToTheNextSeparator()
        Dim aGroup As CHostGroup = CSampleModel.Build().GetGroup("2")  ' 10 S, 11, 12, 13 S, 15, 14
        ' A separator's items run up to the next separator in the group's item order, which is why
        ' "15" comes before "14". A key that is not a separator gives no items.
        Assert.Equal(New String() {"11", "12"}, Array.ConvertAll(aGroup.GetSeparatedItems("10"), Function(aItem) aItem.Key))
        Assert.Equal(New String() {"15", "14"}, Array.ConvertAll(aGroup.GetSeparatedItems("13"), Function(aItem) aItem.Key))
        Assert.Empty(aGroup.GetSeparatedItems("11"))
    End Sub

    ' J12 transaction ids

    <Fact>
    Public Sub ModelParametersHoldValidTransIdsKeyedByTheirNames()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aTransId As IProcessTransId = aHost.GetParameter("P_TEMP").TransId
        Assert.True(aTransId.IsValid)
        ' ToString joins the mirror id and the server key with a dot. Two parameters never share
        ' an id.
        Assert.Equal(aTransId.MirrorId.ToString() & ".P_TEMP", aTransId.ToString())
        Assert.False(aTransId.IsEqual(aHost.GetParameter("P_LIMIT").TransId))
    End Sub

    <Fact>
    Public Sub TransIdIsValidOnlyWithMirrorIdAndServerKey()
        ' Create hands out increasing mirror ids, but the id stays invalid until a server key is
        ' set.
        Dim aNew As CSDCTransId = CSDCTransId.Create()
        Assert.False(aNew.IsValid)
        Assert.True(CSDCTransId.Create().MirrorId > aNew.MirrorId)
        aNew.ServerKey = "K1"
        Assert.True(aNew.IsValid)
        ' A clone keeps the server key and compares equal.
        Dim aClone As IProcessTransId = aNew.Clone()
        Assert.True(aClone.IsValid AndAlso aClone.IsEqual(aNew))
        Assert.Equal("K1", aClone.ServerKey)
        ' The constructor taking an IProcessTransId does not carry the server key over.
        Assert.Equal(String.Empty, New CSDCTransId(DirectCast(aNew, IProcessTransId)).ServerKey)
        Dim aFromKey As CSDCTransId = CSDCTransId.CreateFromServerKey("K2")
        ' CreateFromServerKey leaves the mirror id at cInvalid, so the id is invalid even though
        ' it has a key.
        Assert.False(aFromKey.IsValid)
        Assert.Equal(CProcessTransId.cInvalid.ToString() & ".K2", aFromKey.ToString())
    End Sub

    ' J16 parameter lists

    <Fact>
    Public Sub ControlingParamsCollectTheParametersOfFunctionArguments()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aList As New CControlingParamList(aHost.Blocks)
        ' P_RESET PreEdit =IsPositive(&P_MODE) and the group's View =CreateEditor(&P_TAG)
        Assert.Equal(2, aHost.GetGroup("4").BuildControlingParams(aList, eContext.ccDataModel))
        ' ParamNames lists the collected parameters of one block by name.
        Assert.Equal(New String() {"P_MODE", "P_TAG"}, aList.ParamNames("PRMS"))
        ' P_TEMP: PreEdit and PostEdit give P_TEMP, P_LIMIT; PreWrite adds no new one.
        aList = New CControlingParamList(aHost.Blocks)
        Assert.Equal(2, aHost.GetParameter("P_TEMP").BuildControlingParams(aList, eContext.ccComplete))
        ' Only group 3 has edit functions: PreEdit (P_MODE), PostEdit (P_LIMIT, P_TEMP).
        Assert.Equal(3, aHost.GetGroup("1").BuildControling(New CControlingParamList(aHost.Blocks), True, eContext.ccDataModel))
        ' With the second argument False, the root collects no controlling parameters at all.
        Assert.Equal(0, aHost.GetGroup("1").BuildControling(New CControlingParamList(aHost.Blocks), False, eContext.ccDataModel))
        ' CreateKey joins the context's numeric value, the trigger and the group name with colons.
        Assert.Equal("2:T1:G", CControlingParamList.CreateKey(eContext.ccCommunication, "G", New CProcessTrigger("T1")))
    End Sub

    <Fact>
    Public Sub BlockParamListHoldsEachBlockAndParameterOnce()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aList As New CControlingParamList(aHost.Blocks)
        Dim aMainBlock As CBlock = DirectCast(aHost.Blocks.GetBlock(New CProcessKey("_MAINPARAMTABLE")), CBlock)
        Assert.True(aList.Add(aHost.GetParameter("P_TEMP")))
        ' A parameter is added only once. Parameters of the main table block, and block keys that
        ' are empty or unknown to the list, are refused.
        Assert.False(aList.Add(aHost.GetParameter("P_TEMP")))
        Assert.False(aList.Add(aMainBlock, aHost.GetParameter("P_LIMIT")))
        Assert.False(aList.Add(String.Empty, "P_NONE"))
        Assert.True(aList.Add("PRMS", "P_LIMIT"))
        ' Count counts blocks, not parameters: both parameters sit in PRMS, so it is 1.
        Assert.Equal(1, aList.Count)
        ' Find returns the block index and the parameter index, and -1 for both when nothing
        ' matches.
        Assert.Equal(New Integer() {0, 1}, aList.Find("PRMS", "P_LIMIT"))
        Assert.Equal(New Integer() {-1, -1}, aList.Find("X", "P_TEMP"))
        ' Null and invalid depends reference no parameters, so adding their parameters adds none.
        Assert.Equal(0, aList.AddParams(CNullDepend.Exemplar) + aList.AddParams(CInvalidDepend.Exemplar))
        ' Removing the last parameter of a block also removes the block, which brings Count back
        ' to 0.
        Assert.True(aList.Remove("PRMS", "P_TEMP") AndAlso aList.Remove("PRMS", "P_LIMIT"))
        Assert.Equal(0, aList.Count)
    End Sub
End Class
