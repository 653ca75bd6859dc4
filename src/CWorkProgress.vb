' Holds progress, phase and key for a task; these members are private or protected and reachable
' only through the IWorkProgress interface.
Option Explicit On 

Public Class CWorkProgress
Implements IWorkProgress

Public Const IDLE As Integer = -1

    ''' <summary>
    ''' Starts at IDLE, so a new instance reads as idle until progress is first set.
    ''' </summary>
    Private m_Progress As Integer = IDLE
    Private m_Phase As Integer = -1
Private m_strKey As String = String.Empty
Public Sub New()
End Sub
Public Sub New(ByVal astrKey As String)
MyBase.New()
m_strKey = astrKey
End Sub
Private Property Progress() As Integer Implements IWorkProgress.Progress
Get
Return m_Progress
End Get
Set(ByVal Value As Integer)
' Values outside 0 to 100 are ignored, e.g. 150 keeps the previous value, so IDLE returns only
' through Finished or SetMessage.
If Value >= 0 AndAlso Value <= 100 Then
	m_Progress = Value
End If
End Set
    End Property

    ''' <summary>
    ''' Stores anProgress without the range check and ignores the message.
    ''' </summary>
    Protected Overridable Sub IWorkProgress_SetMessage(ByVal anProgress As Integer, ByVal astrErrorMsg As String) Implements IWorkProgress.SetMessage
        m_Progress = anProgress
    End Sub

    Private Property Phase() As Integer Implements IWorkProgress.Phase
        Get
            Return m_Phase
        End Get
        Set(ByVal Value As Integer)
            m_Phase = Value
        End Set
    End Property

    Private ReadOnly Property Key() As String Implements IWorkProgress.Key
        Get
            Return m_strKey
        End Get
    End Property

''' <summary>
''' Resets to IDLE whether or not the work succeeded.
''' </summary>
Protected Overridable Sub IWorkProgress_Finished(ByVal abSucceded As Boolean) Implements IWorkProgress.Finished
m_Progress = IDLE
    End Sub

End Class
