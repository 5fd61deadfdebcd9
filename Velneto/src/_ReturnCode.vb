''' <summary>
''' Result codes that oTerminal sets itself, before anything is sent.
''' </summary>
Public Enum _ReturnCode
    ''' <summary>An input that the class refuses; the same -9 as every other input check.</summary>
    _ERR_INPUT_ERROR = -9
End Enum
