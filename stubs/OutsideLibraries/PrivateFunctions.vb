' A small stand-in for the outside library MIDETRA.DTM.PrivateFunctions: only the members this
' project uses.

Namespace MIDETRA.DTM.PrivateFunctions

    ''' <summary>
    ''' The host environment that a private function sees.
    ''' </summary>
    Public Interface IAppEnvironment
        Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object
        Sub LogErrorMessage(ByVal a_strMessage As String)
        Function ShowMessage(ByVal a_strMessage As String, ByVal a_strCaption As String, ByVal a_buttons As System.Windows.Forms.MessageBoxButtons, ByVal a_Icon As System.Windows.Forms.MessageBoxIcon, ByVal a_defaultButton As System.Windows.Forms.MessageBoxDefaultButton) As System.Windows.Forms.DialogResult
        ReadOnly Property PrivateDialogEnabled() As Boolean
        ReadOnly Property MainAssemblyName() As String
        ReadOnly Property AppPath() As String
        ReadOnly Property EventLog() As ICS.Libraries.EventLog.IEventLog
        ReadOnly Property Communication() As ICommunication
        ReadOnly Property ApplicationRemoteControl() As IApplicationRemoteControl
        ReadOnly Property CurrentAction() As TCurrentAction
        ReadOnly Property Language() As String
        ReadOnly Property OperationPhase() As TOperationPhase
        ReadOnly Property UserLevel() As Integer
        ReadOnly Property SystemTag() As String
        ReadOnly Property VersionInformationName() As String
        Function GetObjectFromToken(ByVal a_strToken As String) As Object
    End Interface

    Public Interface ICommunication
    End Interface

    Public Interface IApplicationRemoteControl
    End Interface

    ''' <summary>
    ''' A control that an Object-returning private function gives to the host.
    ''' </summary>
    Public Interface IExternGUIControl
        ReadOnly Property ExternControl() As System.Windows.Forms.Control
        Sub SetLanguage(ByVal astrLanguage As String)
        ''' <summary>
        ''' False when the control refuses to close.
        ''' </summary>
        Function Close() As Boolean
        ''' <summary>
        ''' Writes the control's value into aArgs(0).Value when the user changed it since the last
        ''' exchange (the control raised updateDataEvent); otherwise shows aArgs(0).Value.
        ''' </summary>
        Sub ExchangeData(ByVal aArgs() As IFunctionArgument, ByVal aEnv As IAppEnvironment)
        ''' <summary>
        ''' Raised when the user has changed data in the control.
        ''' </summary>
        Event updateDataEvent As System.EventHandler
    End Interface

    ''' <summary>
    ''' An argument that a private function reads or writes.
    ''' </summary>
    Public Interface IFunctionArgument
        ReadOnly Property ID() As String
        ReadOnly Property Name() As String
        Property Value() As Object
        Property ParameterFlags() As TParameterFlags
        Property DirectoryFlags() As TDirectoryFlags
        Property TreeItemFlags() As TTreeItemFlags
        Property SeparatorFlags() As TSeparatorFlags
        Property IconIndex() As Integer
        Function GetObjectFromToken(ByVal a_strToken As String) As Object
    End Interface

    Public Enum TCurrentAction
        ACTION_UNDEFINED = 0
        efNoCall = 1
        efSetParam = 2
        efReadDevice = 3
        efWriteDevice = 4
        efInitBlk = 5
        efCheckBlk = 6
    End Enum

    Public Enum TOperationPhase
        PHASE_UNDEFINED = 0
    End Enum

    <Flags()> Public Enum TParameterFlags
        efParamVisible = &H1
        efParamLocked = &H2
        efParamReadable = &H4
        efParamWriteable = &H8
        efParamInvalid = &H10
        efParamModified = &H20
        efParamNonPersistent = &H40
    End Enum

    <Flags()> Public Enum TDirectoryFlags
        efDirVisible = &H1
        efDirLocked = &H2
        efDirReadable = &H4
        efDirWriteable = &H8
        efDirIndividual = &H10
    End Enum

    <Flags()> Public Enum TTreeItemFlags
        efTreeItemVisible = &H1
        efTreeItemLocked = &H2
        efTreeItemReadable = &H4
        efTreeItemWriteable = &H8
    End Enum

    <Flags()> Public Enum TSeparatorFlags
        efSeparatorVisible = &H1
    End Enum

End Namespace
