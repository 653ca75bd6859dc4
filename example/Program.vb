Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' Opens the sample model database in the language given on the command line (deu or eng),
''' builds the model and prints what the library computes from it.
''' </summary>
Module Program
    ''' <summary>
    ''' Returns 1 when the model cannot be opened or built, and 0 otherwise.
    ''' </summary>
    Function Main(ByVal astrArgs() As String) As Integer
        Dim strLanguage As String = "deu"
        ' The first argument is used as given, with no check against deu or eng.
        If astrArgs.Length > 0 Then strLanguage = astrArgs(0)
        ' The data folder beside the executable, with the trailing separator that Open requires.
        Dim strFolder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data") & IO.Path.DirectorySeparatorChar

        Dim aHost As New CHostModel
        ' OrElse makes Build run only after Open succeeded; either failure gives the same message.
        If Not aHost.Open(strFolder, "Device.xml", New CVersionDesc("1.0", 12, 5, String.Empty), _
                          New CDictionaryDesc("Device", "App", 1031), strLanguage, 2) OrElse Not aHost.Build() Then
            Console.WriteLine("The model database could not be opened.")
            Return 1
        End If

        Console.WriteLine("Parameters:")
        Dim aBlock As CProcessBlock = aHost.Blocks.GetBlock(New CProcessKey(aHost.ModelDatabase.SingletonBlockName))
        For nTag As Integer = 0 To aBlock.Tags.Count - 1
            ' Each tag of this block was added by BuildBlocks as a CHostParameter, so the cast
            ' holds.
            Dim aParameter As CParameter = DirectCast(aBlock.Tags(nTag), CParameter)
            Console.WriteLine("  {0} '{1}' = {2} {3} [{4}], default {5}", aParameter.Name, aParameter.Label, _
                              aParameter.GetClassDisplayValue(), aParameter.Unit, aParameter.Range, aParameter.DefaultValue)
        Next

        Console.WriteLine("Groups:")
        For Each aRoot As CHostGroup In aHost.Roots
            PrintGroup(aRoot, 1)
            Dim aLoadList As CProcessTagList = aRoot.BuildLoadList(CGroup.eTransDirection.otUpload, True, False)
            Console.Write("Upload list of {0}:", aRoot.Name)
            For nTag As Integer = 0 To aLoadList.Count - 1
                Console.Write(" {0}", aLoadList(nTag).Name)
            Next
            Console.WriteLine()
        Next

        Dim aFunction As New CPrivateFunction
        ' The function is parsed against the host's parser with a Double return type.
        aFunction.Parse(aHost.Parser, "Max", String.Empty, TypeCode.Double)
        Dim aTemperature As CParameter = aHost.GetParameter("P_TEMP")
        ' The first argument is the parameter itself and the second a constant 10.0.
        Dim aArgs() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument = _
            {New CParamArgument(aTemperature), New CValueArgument(New CProcessValue(10.0))}
        Console.WriteLine("Max(P_TEMP = {0}, 10) = {1}", aTemperature.Value, aFunction.Execute(aArgs, aHost.Environment))

        Dim strOther As String = "eng"
        ' Any language other than "eng", e.g. "fra", makes the other one "eng".
        If strLanguage = "eng" Then strOther = "deu"
        ' Switches the shared language table, so the label is read again after the switch.
        aHost.ModelDatabase.OpenLanguage(strOther)
        Console.WriteLine("Label of P_TEMP in {0}: {1}", strOther, aHost.GetParameter("P_TEMP").Label)
        Return 0
    End Function

    Private Sub PrintGroup(ByVal aGroup As CGroup, ByVal anDepth As Integer)
        ' Indents two spaces per level, so roots (depth 1) get two and their children four.
        Console.WriteLine("{0}{1} '{2}' visible: {3}", New String(" "c, 2 * anDepth), aGroup.Id, aGroup.Name, aGroup.IsVisible(2))
        For nChild As Integer = 0 To aGroup.ChildCount - 1
            PrintGroup(DirectCast(aGroup.GetChild(nChild), CGroup), anDepth + 1)
        Next
    End Sub
End Module
