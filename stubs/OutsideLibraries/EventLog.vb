' A small stand-in for the outside library ICS.Libraries.EventLog: only the members this project uses.

Namespace ICS.Libraries.EventLog

    ''' <summary>
    ''' An event log; this project only stores and passes it on.
    ''' </summary>
    Public Interface IEventLog
    End Interface

    ''' <summary>
    ''' Writes errors and warnings to System.Diagnostics.Trace. The text is formatted only when
    ''' arguments are given, the event log may be Nothing, and no member throws.
    ''' </summary>
    Public NotInheritable Class CTraceLog

        Public Shared Sub TraceError(ByVal astrFormat As String, ByVal ParamArray aArgs() As Object)
            Write(True, astrFormat, aArgs)
        End Sub

        Public Shared Sub TraceErrorCC(ByVal aEventLog As IEventLog, ByVal astrFormat As String, ByVal ParamArray aArgs() As Object)
            Write(True, astrFormat, aArgs)
        End Sub

        Public Shared Sub TraceErrorException(ByVal aException As Exception)
            Write(True, Convert.ToString(aException), Nothing)
        End Sub

        Public Shared Sub TraceErrorExceptionCC(ByVal aEventLog As IEventLog, ByVal aException As Exception)
            Write(True, Convert.ToString(aException), Nothing)
        End Sub

        Public Shared Sub TraceWarning(ByVal astrFormat As String, ByVal ParamArray aArgs() As Object)
            Write(False, astrFormat, aArgs)
        End Sub

        Public Shared Sub TraceWarningCC(ByVal aEventLog As IEventLog, ByVal astrFormat As String, ByVal ParamArray aArgs() As Object)
            Write(False, astrFormat, aArgs)
        End Sub

        ''' <summary>
        ''' A format that does not fit its arguments is written as it is.
        ''' </summary>
        Private Shared Sub Write(ByVal abError As Boolean, ByVal astrFormat As String, ByVal aArgs() As Object)
            Dim strText As String = astrFormat
            Try
                If aArgs IsNot Nothing AndAlso aArgs.Length > 0 Then strText = String.Format(astrFormat, aArgs)
            Catch
            End Try
            Try
                If abError Then
                    Trace.TraceError(strText)
                Else
                    Trace.TraceWarning(strText)
                End If
            Catch
            End Try
        End Sub
    End Class

End Namespace
