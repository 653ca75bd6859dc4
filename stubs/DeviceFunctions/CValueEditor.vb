' A small stand-in for a device's private-function DLL: the editor control that its CreateEditor
' function returns.
Imports System.Globalization
Imports MIDETRA.DTM.PrivateFunctions

Namespace DeviceFunctions

    ''' <summary>
    ''' A text box that edits one argument value. When the user changes the text it raises
    ''' updateDataEvent; the next ExchangeData then writes the text into aArgs(0). Otherwise
    ''' ExchangeData shows the value of aArgs(0).
    ''' </summary>
    Public Class CValueEditor
        Implements IExternGUIControl

        Private WithEvents m_TextBox As New System.Windows.Forms.TextBox
        Private m_bChanged As Boolean = False
        Private m_bShowing As Boolean = False

        Public Event updateDataEvent As System.EventHandler Implements IExternGUIControl.updateDataEvent

        Public Sub New(ByVal aValue As Object)
            ShowValue(aValue)
        End Sub

        Public ReadOnly Property ExternControl() As System.Windows.Forms.Control Implements IExternGUIControl.ExternControl
            Get
                Return m_TextBox
            End Get
        End Property

        ''' <summary>
        ''' The editor shows only the value, which is language independent, so nothing changes.
        ''' </summary>
        Public Sub SetLanguage(ByVal astrLanguage As String) Implements IExternGUIControl.SetLanguage
        End Sub

        Public Function Close() As Boolean Implements IExternGUIControl.Close
            m_TextBox.Dispose()
            Return True
        End Function

        Public Sub ExchangeData(ByVal aArgs() As IFunctionArgument, ByVal aEnv As IAppEnvironment) Implements IExternGUIControl.ExchangeData
            If m_bChanged Then
                aArgs(0).Value = m_TextBox.Text
                m_bChanged = False
            Else
                ShowValue(aArgs(0).Value)
            End If
        End Sub

        ''' <summary>
        ''' Sets the text without counting it as a change of the user.
        ''' </summary>
        Private Sub ShowValue(ByVal aValue As Object)
            m_bShowing = True
            m_TextBox.Text = Convert.ToString(aValue, CultureInfo.InvariantCulture)
            m_bShowing = False
        End Sub

        Private Sub m_TextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_TextBox.TextChanged
            If m_bShowing Then Return
            m_bChanged = True
            RaiseEvent updateDataEvent(Me, System.EventArgs.Empty)
        End Sub
    End Class

End Namespace
