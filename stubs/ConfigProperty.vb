' Stand-in for DynamicProperty.ConfigProperty (an outside assembly the library names but the repository
' lacks). The library only constructs it, so it is empty.
Namespace DynamicProperty
    Public Class ConfigProperty
    End Class
End Namespace
