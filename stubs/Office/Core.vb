' Stand-in for Microsoft.Office.Core (Office shared type library): the MsoTriState values that
' the library passes to PowerPoint.
Namespace Microsoft.Office.Core
    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
        msoTriStateMixed = -2
    End Enum
End Namespace
