Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel

' The host's part: the concrete classes that the process component owning the model derives from
' the library's MustInherit classes. The library itself never creates them.

''' <summary>
''' A parameter of the host. Everything it does comes from CParameter.
''' </summary>
Public Class CHostParameter
    Inherits CParameter

    Public Sub New(ByVal astrName As String, ByVal aDataType As TypeCode, ByVal aGlobalData As IMirrorGlobalData)
        MyBase.New(astrName, aDataType, aGlobalData)
    End Sub
End Class

''' <summary>
''' A parameter block of the host.
''' </summary>
Public Class CHostBlock
    Inherits CBlock

    Public Sub New(ByVal aGlobalData As IMirrorGlobalData, ByVal aKey As CProcessKey)
        MyBase.New(aGlobalData, aKey)
    End Sub
End Class

''' <summary>
''' A group of the host; its items are plain group items and separators.
''' </summary>
Public Class CHostGroup
    Inherits CGroup

    Public Sub New(ByVal aGlobalData As IMirrorGlobalData)
        MyBase.New(aGlobalData)
    End Sub

    Protected Overrides Function CreateGroupItem() As CGroupItem
        Return New CGroupItem(Me)
    End Function

    Protected Overrides Function CreateSeparator(ByVal astrName As String) As CSeparator
        Return New CSeparator(astrName)
    End Function
End Class

''' <summary>
''' An order of the host. Its progress is a CWorkProgress keyed by the phase's validate type.
''' </summary>
Public Class CHostOrder
    Inherits COrder

    Public Sub New(ByVal anTagCount As Integer)
        MyBase.New(anTagCount)
    End Sub

    Protected Overrides Function CreateUnmanagedProgress() As IWorkProgress
        Return New CWorkProgress("order")
    End Function

    Protected Overrides Function GetProgressPhase(ByVal aValidateType As eValidateType) As Integer
        Return CInt(aValidateType)
    End Function

    Public Overrides Function OverrideOnValidateFailed(ByVal aParamList As CProcessTagList) As Boolean
        Return False
    End Function
End Class

''' <summary>
''' The host's environment: the program folder is the application path (where the device's
''' private-function DLL lies), messages go to the trace, and no dialog is shown.
''' </summary>
Public Class CHostEnvironment
    Inherits CAppEnvironment

    Public Sub New(ByVal astrLanguage As String, ByVal anUserLevel As Integer)
        MyBase.New(astrLanguage, anUserLevel)
    End Sub

    Public Overrides Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object
        Return aDefaultValue
    End Function

    Public Overrides Sub LogErrorMessage(ByVal a_strMessage As String)
        Trace.WriteLine(a_strMessage)
    End Sub

    Public Overrides Function ShowMessage(ByVal a_strMessage As String, ByVal a_strCaption As String, ByVal a_buttons As System.Windows.Forms.MessageBoxButtons, ByVal a_Icon As System.Windows.Forms.MessageBoxIcon, ByVal a_defaultButton As System.Windows.Forms.MessageBoxDefaultButton) As System.Windows.Forms.DialogResult
        Trace.WriteLine(a_strCaption & ": " & a_strMessage)
        Return System.Windows.Forms.DialogResult.None
    End Function

    Public Overrides ReadOnly Property PrivateDialogEnabled() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property MainAssemblyName() As String
        Get
            Return "Example"
        End Get
    End Property

    ''' <summary>
    ''' Ends with a path separator, since the library appends the DLL name to it (some hosts,
    ''' e.g. a test runner under Mono, give the base folder without one).
    ''' </summary>
    Public Overrides ReadOnly Property AppPath() As String
        Get
            Dim strPath As String = AppDomain.CurrentDomain.BaseDirectory
            If Not strPath.EndsWith(IO.Path.DirectorySeparatorChar) Then strPath &= IO.Path.DirectorySeparatorChar
            Return strPath
        End Get
    End Property
End Class
