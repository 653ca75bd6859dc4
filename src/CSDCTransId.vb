' Extends the base transaction id with a server key, and IsValid needs both a valid base mirror id
' and a non-empty key. Create draws the next mirror id from the shared m_MaxMirrorId counter and
' falls back to the invalid mirror id when that one is not valid. CreateFromServerKey pairs a key
' with the invalid mirror id.
Option Explicit On 
Option Strict On

Public Class CSDCTransId
	Inherits ICS.Libraries.ProcessModel.CProcessTransId

	Private m_strServerKey As String = String.Empty

	Public Sub New(ByVal anMirrorId As Integer)
		MyBase.new(anMirrorId)
	End Sub
	''' <summary>
	''' Copies only the mirror id; any server key of aTransId is not taken over.
	''' </summary>
	Public Sub New(ByVal aTransId As ICS.Libraries.ProcessModel.IProcessTransId)
		MyBase.new(aTransId.MirrorId)
	End Sub
	''' <summary>
	''' Copies the server key as well, which Clone relies on.
	''' </summary>
	Protected Sub New(ByVal aTransId As CSDCTransId)
		MyBase.New(aTransId)
		m_strServerKey = aTransId.m_strServerKey
	End Sub
	Public Shared Function Create() As CSDCTransId
		m_MaxMirrorId += 1
		Dim apTransId As New CSDCTransId(m_MaxMirrorId)
		If apTransId.IsMirrorValid Then
			Return apTransId
		Else
			Return New CSDCTransId(cInvalid.MirrorId)
		End If
	End Function
	Public Shared Function CreateFromServerKey(ByVal astrServerkey As String) As CSDCTransId
		Dim apTransId As New CSDCTransId(cInvalid.MirrorId)
		apTransId.ServerKey = astrServerkey
		Return apTransId
	End Function
	Public Overrides Property ServerKey() As String
		Get
			Return m_strServerKey
		End Get
		Set(ByVal Value As String)
			m_strServerKey = Value
		End Set
	End Property
	Private ReadOnly Property IsMirrorValid() As Boolean
		Get
			Return MyBase.IsValid
		End Get
	End Property
	Public Overrides ReadOnly Property IsValid() As Boolean
		Get
			If MyBase.IsValid = False OrElse m_strServerKey = String.Empty Then
				Return False
			Else
				Return True
			End If
		End Get
	End Property
	Public Overrides Function Clone() As ICS.Libraries.ProcessModel.IProcessTransId
		Return New CSDCTransId(Me)
	End Function
	Public Overrides Function ToString() As String
		Return MyBase.ToString & "." & m_strServerKey
	End Function
End Class
