Partial Public Class CExternalControl
    ''' <summary>
    ''' Runs the control's data exchange as the function's update, with the GUI id as the client.
    ''' The control knows itself whether the user changed its value (abFromControl True, after
    ''' updateDataEvent): then it writes the value into the argument, and detaching the arguments
    ''' hands it to the parameter; otherwise (False, after a language change) it shows the
    ''' argument's value. Does nothing without a control or a function.
    ''' </summary>
    Protected Overridable Sub UpdateData(ByVal abFromControl As Boolean)
        If m_Control Is Nothing OrElse m_FunctionDepend Is Nothing Then Return
        m_FunctionDepend.Update(AddressOf m_Control.ExchangeData, m_GuiId)
    End Sub
End Class
