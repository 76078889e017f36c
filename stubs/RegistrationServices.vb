' Stand-in for System.Runtime.InteropServices.RegistrationServices, which Mono leaves
' unimplemented: it records each class that COM could create under HKEY_CLASSES_ROOT\<ProgId> in
' the registry that Mono keeps.
Public Class RegistrationServices
    Public Function RegisterAssembly(ByVal assembly As Assembly, ByVal flags As AssemblyRegistrationFlags) As Boolean
        Dim Registered As Boolean
        For Each ComType As Type In CreatableTypes(assembly)
            Using Key As RegistryKey = Registry.ClassesRoot.CreateSubKey(Marshal.GenerateProgIdForType(ComType))
                Key.SetValue("Class", ComType.FullName)
                Key.SetValue("Assembly", assembly.FullName)
                If flags And AssemblyRegistrationFlags.SetCodeBase Then Key.SetValue("CodeBase", assembly.CodeBase)
            End Using
            Registered = True
        Next
        Return Registered
    End Function

    Public Function UnregisterAssembly(ByVal assembly As Assembly) As Boolean
        Dim Unregistered As Boolean
        For Each ComType As Type In CreatableTypes(assembly)
            Registry.ClassesRoot.DeleteSubKeyTree(Marshal.GenerateProgIdForType(ComType), False)
            Unregistered = True
        Next
        Return Unregistered
    End Function

    ''' <summary>
    ''' Public classes, not abstract, with a public parameterless constructor and not hidden from COM.
    ''' </summary>
    Private Function CreatableTypes(ByVal assembly As Assembly) As IEnumerable(Of Type)
        Return assembly.GetExportedTypes().Where(Function(ComType) ComType.IsClass AndAlso Not ComType.IsAbstract _
            AndAlso ComType.GetConstructor(Type.EmptyTypes) IsNot Nothing _
            AndAlso Not ComType.GetCustomAttributes(GetType(ComVisibleAttribute), False).Any(Function(Visible) Not Visible.Value))
    End Function
End Class
