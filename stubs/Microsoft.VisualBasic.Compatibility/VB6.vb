' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility.dll), which is not
' to be had here. The scripts MagicCMD compiles import its namespace and call nothing in it.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Compatibility
    End Module

End Namespace
