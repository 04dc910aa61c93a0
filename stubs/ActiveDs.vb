' Stand-in for the ActiveDs COM interop assembly (Windows' ADSI type library), which no package
' registry serves. It declares only the ADSI interfaces and members that the library calls; the
' directory's own objects implement them (DirectoryEntry.NativeObject), so nothing here has a body.
Namespace ActiveDs

    Public Interface IADs
        Function [Get](ByVal bstrName As String) As Object
        Sub Put(ByVal bstrName As String, ByVal vProp As Object)
        Sub SetInfo()
    End Interface

    Public Interface IADsSecurityDescriptor
        Property DiscretionaryAcl As Object
    End Interface

    Public Interface IADsAccessControlList
        Inherits IEnumerable
    End Interface

    Public Interface IADsAccessControlEntry
        Property ObjectType As String
        Property Trustee As String
        Property AceType As Integer
    End Interface

End Namespace
