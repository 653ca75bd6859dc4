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

    Public Shared Function Open() As CHostModel
        Dim aHost As New CHostModel
        Assert.True(aHost.Open(Folder(), "Device.xml", New CVersionDesc("1.0", 12, 5, String.Empty), _
                               New CDictionaryDesc("Device", "App", 1031), "deu", 2))
        Return aHost
    End Function

    Public Shared Function Build() As CHostModel
        Dim aHost As CHostModel = Open()
        Assert.True(aHost.Build())
        Return aHost
    End Function
End Class
