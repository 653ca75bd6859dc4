Imports System.Text.RegularExpressions
Imports Example
Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' Opens a fresh copy of the example's sample model database (version 1.0, German, user level 2)
''' and builds the model through the example's host part.
''' </summary>
Public Class CSampleModel
    Public Shared Function Folder() As String
        Dim strFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(strFolder)
        For Each strFile As String In IO.Directory.GetFiles(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
            IO.File.Copy(strFile, IO.Path.Combine(strFolder, IO.Path.GetFileName(strFile)))
        Next
        Return strFolder & IO.Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' Each (pattern, replacement) pair changes the copy's model file before it is opened.
    ''' </summary>
    Public Shared Function Open(ByVal ParamArray astrPatterns() As String) As CHostModel
        Dim strFolder As String = Folder()
        Dim strFile As String = IO.Path.Combine(strFolder, "Device.xml")
        Dim strText As String = IO.File.ReadAllText(strFile)
        For nPos As Integer = 0 To astrPatterns.Length - 1 Step 2
            Assert.Matches(astrPatterns(nPos), strText)
            strText = Regex.Replace(strText, astrPatterns(nPos), astrPatterns(nPos + 1))
        Next
        IO.File.WriteAllText(strFile, strText)
        Dim aHost As New CHostModel
        Assert.True(aHost.Open(strFolder, "Device.xml", New CVersionDesc("1.0", 12, 5, String.Empty), _
                               New CDictionaryDesc("Device", "App", 1031), "deu", 2))
        Return aHost
    End Function

    Public Shared Function Build(ByVal ParamArray astrPatterns() As String) As CHostModel
        Dim aHost As CHostModel = Open(astrPatterns)
        Assert.True(aHost.Build())
        Return aHost
    End Function

    ''' <summary>
    ''' What the library traces while the action runs.
    ''' </summary>
    Public Shared Function Traced(ByVal aAction As Action) As String
        Dim aWriter As New IO.StringWriter
        Dim aListener As New TextWriterTraceListener(aWriter)
        Trace.Listeners.Add(aListener)
        Try
            aAction()
        Finally
            aListener.Flush()
            Trace.Listeners.Remove(aListener)
        End Try
        Return aWriter.ToString()
    End Function
End Class
