' Stand-in for the Scripting COM library (Microsoft Scripting Runtime), which Mono cannot load:
' only the types RunQuery declares; nothing calls a member of them.
Namespace Scripting
    Public Interface FileSystemObject
    End Interface

    Public Class FileSystemObjectClass
        Implements FileSystemObject
    End Class

    Public Interface TextStream
    End Interface
End Namespace
