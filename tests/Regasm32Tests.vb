''' <summary>
''' Runs regasm32.exe as a separate mono process against SimpleSocketClient.dll and then inspects
''' HKEY_CLASSES_ROOT. Each test that registers removes both ProgId keys in Finally, so a failed
''' assertion leaves no keys behind for the next test.
''' </summary>
Public Class Regasm32Tests
    Private Shared ReadOnly Folder As String = IO.Path.GetDirectoryName(New Uri(GetType(Regasm32Tests).Assembly.CodeBase).LocalPath)
    Private Shared ReadOnly Library As String = IO.Path.Combine(Folder, "SimpleSocketClient.dll")
    Private Shared ReadOnly ProgIds As String() = {"SimpleSocketClient.ClientWinsockObject", "SimpleSocketClient.ServerWinsockObject"}

    ''' <summary>Runs regasm32.exe under mono as a user would, silently.</summary>
    Private Shared Sub Regasm32(ByVal Arguments As String)
        Using Run = Process.Start("mono", """" & IO.Path.Combine(Folder, "regasm32.exe") & """ " & Arguments & " -s")
            Run.WaitForExit()
        End Using
    End Sub

    Private Shared Function CodeBase(ByVal ProgId As String) As Object
        Using Key = Registry.ClassesRoot.OpenSubKey(ProgId)
            ' Returns Nothing when the ProgId key is absent, so a missing registration fails the
            ' assertion instead of throwing.
            Return Key?.GetValue("CodeBase")
        End Using
    End Function

    Private Shared Sub RemoveKeys()
        For Each ProgId In ProgIds
            ' Passing False makes deleting a key that is already absent a no-op.
            Registry.ClassesRoot.DeleteSubKeyTree(ProgId, False)
        Next
    End Sub

    <Fact>
    Public Sub RegisterWritesEachClassWithItsCodeBase()
        Try
            Regasm32("""" & Library & """")
            For Each ProgId In ProgIds
                ' The stored CodeBase must equal the library path in file-URI form, as
                ' Uri.AbsoluteUri gives it.
                Assert.Equal(New Uri(Library).AbsoluteUri, CodeBase(ProgId))
            Next
        Finally
            RemoveKeys()
        End Try
    End Sub

    <Fact>
    Public Sub UnregisterRemovesTheKeys()
        Try
            Regasm32("""" & Library & """")
            Regasm32("-u """ & Library & """")
            For Each ProgId In ProgIds
                Assert.Null(Registry.ClassesRoot.OpenSubKey(ProgId))
            Next
        Finally
            RemoveKeys()
        End Try
    End Sub

    <Fact>
    Public Sub MissingFileWritesNothing()
        Dim Before = Registry.ClassesRoot.GetSubKeyNames()
        Regasm32("""" & IO.Path.Combine(Folder, "Missing.dll") & """")
        ' A missing file must leave the top-level key names exactly as they were, in the same
        ' order.
        Assert.Equal(Before, Registry.ClassesRoot.GetSubKeyNames())
    End Sub
End Class
