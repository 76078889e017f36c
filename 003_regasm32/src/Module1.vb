' Registers or unregisters a managed assembly for COM from the command line through
' RegistrationServices. Arguments are first scanned into two flags and a file path. The path is
' then checked, and the assembly is loaded and either registered with its code base recorded or
' unregistered. The -s flag suppresses every message box.
Imports System
Imports System.Runtime.InteropServices
Imports System.Reflection

Module Module1

    Sub Main(ByVal CmdArgs() As String)

        Dim x As Integer
        Dim AssemblyFile As String
        Dim asm As Assembly
        Dim reg As RegistrationServices
        Dim silent As Boolean
        Dim unregister As Boolean

        If CmdArgs.Length > 0 Then
            ' Flags match case-insensitively, and any other argument is taken as the file, so the
            ' last one wins; "a.dll b.dll -s" uses b.dll.
            For x = 0 To UBound(CmdArgs)
                If LCase(CmdArgs(x)) = "-u" Then
                    unregister = True
                ElseIf LCase(CmdArgs(x)) = "-s" Then
                    silent = True
                Else
                    AssemblyFile = CmdArgs(x)
                End If
            Next
        End If


        ' A missing or absent path only shows a message, and the exit code stays 0.
        If AssemblyFile = "" Then
            If Not silent Then
                MsgBox("Assembly file was not specified. Syntax: [File location] [-u Unregister] [-s Silent mode]", MsgBoxStyle.Exclamation, "regasm32")
            End If
        ElseIf Dir(AssemblyFile) = String.Empty Then
            If Not silent Then
                MsgBox("Assembly file was not found in specified location (" + AssemblyFile + ")", MsgBoxStyle.Exclamation, "regasm32")
            End If
        Else
            Try
                ' LoadFile needs an absolute path, so a relative one is resolved against the
                ' current directory.
                asm = Assembly.LoadFile(System.IO.Path.GetFullPath(AssemblyFile))
                reg = New RegistrationServices
                If Not unregister Then
                    ' SetCodeBase records the file's location in the registry so that COM can
                    ' locate the assembly outside the GAC.
                    reg.RegisterAssembly(asm, AssemblyRegistrationFlags.SetCodeBase)
                    If Not silent Then
                        MsgBox("RegisterAssembly in " + AssemblyFile + " succeeded.", MsgBoxStyle.Information, "regasm32")
                    End If
                Else
                    reg.UnregisterAssembly(asm)
                    If Not silent Then
                        MsgBox("UnRegisterAssembly in " + AssemblyFile + " succeeded.", MsgBoxStyle.Information, "regasm32")
                    End If
                End If
            Catch ex As Exception
                ' A failure exits with code 1, so that scripts see it in silent mode too.
                Environment.ExitCode = 1
                If Not silent Then
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, "regasm32")
                End If
            End Try
            ' The pause runs after both success and failure, but only when the file was found.
            System.Threading.Thread.Sleep(300)
        End If
    End Sub

End Module
