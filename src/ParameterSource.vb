Imports ICS.Libraries.Core
Public Enum ParameterSource
    Initial = 0 'default
    ''' <summary>
    ''' Dataset and Device take the implicit values 1 and 2, following Initial.
    ''' </summary>
    Dataset
    Device
End Enum
