' Hosts an external GUI control obtained by executing a function dependency once in Create. The
' control's update event is relayed to UpdateData(True), and language changes are pushed to the
' control followed by UpdateData(False). Close gives up the control only if the control itself
' agrees to close.
Imports ICS.Libraries.ProcessModel

Partial Public Class CExternalControl
    Private m_FunctionDepend As IFunctionDepend = Nothing
    Private WithEvents m_Control As PrivateFunctions.IExternGUIControl = Nothing
    Private m_GuiId As String

    Protected Sub New()
    End Sub

    Public Sub New(ByVal aFunctionDepend As IFunctionDepend)
        m_FunctionDepend = aFunctionDepend
    End Sub

    ''' <summary>
    ''' When the function result is not an IExternGUIControl, Create fails and keeps any earlier
    ''' control and ID. m_FunctionDepend must already be set, which the protected constructor does
    ''' not do.
    ''' </summary>
    Public Function Create(ByVal astrGuiId As String) As Boolean
        Dim objControl As Object = m_FunctionDepend.Execute()

        If (TypeOf objControl Is PrivateFunctions.IExternGUIControl) = False Then Return False
        m_GuiId = astrGuiId
        m_Control = CType(objControl, PrivateFunctions.IExternGUIControl)
        Return True
    End Function

    Public Overridable ReadOnly Property FormControl() As System.Windows.Forms.Control
        Get
            If (m_Control Is Nothing) Then Return Nothing
            Return m_Control.ExternControl
        End Get
    End Property

    Public Overridable Sub SetLanguage(ByVal astrLanguage As String)
        If (m_Control Is Nothing) Then Return
        m_Control.SetLanguage(astrLanguage)
        UpdateData(False)
    End Sub

    Public Overridable Function Close() As Boolean
        If (m_Control Is Nothing) Then Return False
        ' A refused Close keeps the control. Clearing the WithEvents field also unhooks
        ' updateDataEvent.
        If (m_Control.Close() = False) Then Return False
        m_Control = Nothing
        Return True
    End Function

    Private Sub m_Control_updateDataEvent(ByVal sender As Object, ByVal a_args As System.EventArgs) Handles m_Control.updateDataEvent
        UpdateData(True)
    End Sub
End Class
