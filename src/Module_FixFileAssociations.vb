' Checks and repairs the Windows file type associations in HKEY_CLASSES_ROOT for a fixed table of
' executable and script types. DetectAndFixFileAssociations drives the work: for each table entry
' it calls IsFileAssociationValid, and when that fails it calls FixFileAssociation, counting
' issues and repairs and reporting each one through an optional log callback. Shortcut (.lnk)
' entries take a separate path that checks and rewrites the type name and a CLSID value instead of
' a command line and icon. Each repair also removes the current user's UserChoice override for the
' extension. Explorer is restarted once at the end, and only if at least one repair succeeded.
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.AccessControl
Imports System.ServiceProcess
Imports WMPCL

Module Module_FixFileAssociations

    ' Structure to hold file type information
    Structure FileTypeDefinition
        Public FileExtension As String '文件扩展名 (e.g.EXE,COM,LNK)
        Public TypeFile As String '默认文件类型 (e.g.exefile)
        Public CommandLine As String '默认命令行 (e.g."%1" %*)
        ''' <summary>
        ''' An empty DefaultIcon means the icon is neither checked nor written.
        ''' </summary>
        Public DefaultIcon As String '默认图标路径 (e.g.%1)
        ''' <summary>
        ''' When IsLNK is set, CommandLine and DefaultIcon are ignored and the shortcut-specific
        ''' routines run instead.
        ''' </summary>
        Public IsLNK As Boolean '是否是快捷方式
    End Structure

    ' Get the list of main file type definitions
    Private Function GetFileTypeDefinitions() As List(Of FileTypeDefinition)
        ' A new list is built on every call, and its entry order sets the order of the second pass
        ' in DetectAndFixFileAssociations. TypeFile is also the class key under which
        ' shell\open\command and DefaultIcon are read and written.
        Return New List(Of FileTypeDefinition) From {
            New FileTypeDefinition With {.FileExtension = "EXE", .TypeFile = "exefile", .CommandLine = """%1"" %*", .DefaultIcon = "%1", .IsLNK = False},
            New FileTypeDefinition With {.FileExtension = "COM", .TypeFile = "comfile", .CommandLine = """%1"" %*", .DefaultIcon = "%SystemRoot%\System32\shell32.dll,2", .IsLNK = False},
            New FileTypeDefinition With {.FileExtension = "BAT", .TypeFile = "batfile", .CommandLine = """%1"" %*", .DefaultIcon = "%SystemRoot%\System32\imageres.dll,-68", .IsLNK = False},
            New FileTypeDefinition With {.FileExtension = "CMD", .TypeFile = "cmdfile", .CommandLine = """%1"" %*", .DefaultIcon = "%SystemRoot%\System32\imageres.dll,-68", .IsLNK = False},
            New FileTypeDefinition With {.FileExtension = "SCR", .TypeFile = "scrfile", .CommandLine = """%1"" /s", .DefaultIcon = "", .IsLNK = False},
            New FileTypeDefinition With {.FileExtension = "REG", .TypeFile = "regfile", .CommandLine = "regedit.exe ""%1""", .DefaultIcon = "%SystemRoot%\regedit.exe,1", .IsLNK = False},
            New FileTypeDefinition With {.FileExtension = "PIF", .TypeFile = "piffile", .CommandLine = """%1"" %*", .DefaultIcon = "", .IsLNK = False},
            New FileTypeDefinition With {.FileExtension = "MSC", .TypeFile = "mscfile", .CommandLine = "%SystemRoot%\system32\mmc.exe ""%1"" %*", .DefaultIcon = "%1", .IsLNK = False},
            New FileTypeDefinition With {.FileExtension = "LNK", .TypeFile = "lnkfile", .CommandLine = "", .DefaultIcon = "", .IsLNK = True},
            New FileTypeDefinition With {.FileExtension = "MSI", .TypeFile = "msi.package", .CommandLine = """%SystemRoot%\System32\msiexec.exe"" /i ""%1"" %*", .DefaultIcon = "%SystemRoot%\System32\msiexec.exe,0", .IsLNK = False}
        }
    End Function

    ' Check if specified file type association is valid
    ' 检查指定文件扩展名的关联是否正确
    Public Function IsFileAssociationValid(fileType As FileTypeDefinition) As Boolean
        Try
            If fileType.IsLNK Then
                ' Special handling for LNK
                Return IsLNKValid()
            End If

            ' 检查文件扩展名关联
            Dim extKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("." & fileType.FileExtension)
            ' A missing extension key counts as an issue. The check never creates keys; only the
            ' fix does.
            If extKey Is Nothing Then Return False
            ' A missing default value reads as "", so an extension with no type name counts as
            ' broken. The type name comparison ignores case, as Windows does (Msi.Package).
            Dim typeValue As String = extKey.GetValue("", "").ToString()
            If String.IsNullOrEmpty(typeValue) OrElse typeValue.ToLower() <> fileType.TypeFile.ToLower() Then
                extKey.Close()
                Return False
            End If
            extKey.Close()

            ' 检查命令行
            Dim fileActionKey As String = ""
            ' If the command key is absent, fileActionKey stays empty and the comparison below
            ' fails.
            Dim commandKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(fileType.TypeFile & "\shell\open\command")
            If commandKey IsNot Nothing Then
                ' Read unexpanded, as Mono's registry mangles "%1" when it expands; the one expansion
                ' happens here.
                fileActionKey = Environment.ExpandEnvironmentVariables(commandKey.GetValue("", "", RegistryValueOptions.DoNotExpandEnvironmentNames).ToString())
                commandKey.Close()
            End If

            ' Both sides are expanded and lowercased before comparing. For MSC, a stored
            ' "%SystemRoot%\system32\mmc.exe "%1" %*" and a stored literal Windows path both
            ' expand to the same text as the expected line, so either form passes.
            Dim commandLine As String = Environment.ExpandEnvironmentVariables(fileType.CommandLine)
            If String.IsNullOrEmpty(fileActionKey) OrElse fileActionKey.ToLower() <> commandLine.ToLower() Then Return False

            ' 检查默认图标（忽略大小写并展开环境变量）
            If Not String.IsNullOrEmpty(fileType.DefaultIcon) Then
                Dim iconKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(fileType.TypeFile & "\DefaultIcon")
                Dim iconValue As String = ""
                If iconKey IsNot Nothing Then
                    iconValue = Environment.ExpandEnvironmentVariables(iconKey.GetValue("", "").ToString())
                    iconKey.Close()
                End If

                Dim expectedIcon = Environment.ExpandEnvironmentVariables(fileType.DefaultIcon)
                ' An absent or empty icon value is tolerated. Only an icon that is present but
                ' different counts as broken.
                If Not String.IsNullOrEmpty(iconValue) Then
                    If iconValue.ToLower() <> expectedIcon.ToLower() Then Return False
                End If
            End If

            Return True

        Catch ex As Exception
            ' Any exception, such as denied registry access, reports the association as invalid,
            ' so the caller then attempts a repair.
            Return False
        End Try
    End Function

    ' Check LNK file association 检查 .lnk 文件关联是否正确
    Private Function IsLNKValid() As Boolean
        Try
            ' Check .lnk file association
            Dim extAction As String = WMPCL.OperateRegistry.REG_SZ_GetValue(Registry.ClassesRoot, ".lnk", "", "")
            If Not String.IsNullOrEmpty(extAction) Then
                ' The .lnk type name must equal lnkfile exactly, including case, unlike the
                ' case-insensitive type check used for other extensions.
                Select Case extAction
                    Case "lnkfile"
                        ' Correct
                    Case Else
                        Return False
                End Select
            Else
                Return False
            End If

            ' Check CLSID
            Dim clsidAction As String = WMPCL.OperateRegistry.REG_SZ_GetValue(Registry.ClassesRoot, "lnkfile\CLSID", "", "")
            ' The CLSID comparison ignores case, so braces with lowercase hex digits also pass.
            If String.IsNullOrEmpty(clsidAction) OrElse clsidAction.ToLower() <> "{00021401-0000-0000-C000-000000000046}".ToLower() Then
                Return False
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Fix file type association
    ' 修复指定文件扩展名的关联
    Public Function FixFileAssociation(fileType As FileTypeDefinition) As Boolean
        Try
            If fileType.IsLNK Then
                ' Special handling for LNK
                Return FixLNKAssociation()
            End If

            ' Create file extension key
            Dim extKey As RegistryKey = Registry.ClassesRoot.CreateSubKey("." & fileType.FileExtension)
            ' CreateSubKey opens the key if it exists or creates it otherwise, so an existing but
            ' wrong value is simply overwritten next.
            If extKey Is Nothing Then Return False
            extKey.SetValue("", fileType.TypeFile)
            extKey.Close()

            ' Create command line key
            Dim commandKey As RegistryKey = Registry.ClassesRoot.CreateSubKey(fileType.TypeFile & "\shell\open\command")
            If commandKey Is Nothing Then Return False
            ' The command is stored as an expandable string so the %SystemRoot% in the MSC and MSI
            ' command lines resolves at launch. The validity check reads it unexpanded and expands
            ' it itself.
            commandKey.SetValue("", fileType.CommandLine, RegistryValueKind.ExpandString)
            commandKey.Close()

            ' Create default icon key (if specified)
            If Not String.IsNullOrEmpty(fileType.DefaultIcon) Then
                Dim iconKey As RegistryKey = Registry.ClassesRoot.CreateSubKey(fileType.TypeFile & "\DefaultIcon")
                ' If the icon key cannot be created, the repair still reports success.
                If iconKey IsNot Nothing Then
                    iconKey.SetValue("", fileType.DefaultIcon)
                    iconKey.Close()
                End If
            End If

            ' Delete UserChoice (ignore if not exists)
            Try
                ' A UserChoice key under the current user's FileExts overrides the class
                ' association, so it is removed for the rewritten values to take effect. Errors in
                ' this block never make the repair fail.
                Dim userChoicePath As String = "Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\." & fileType.FileExtension
                Dim userChoiceKey As RegistryKey = Registry.CurrentUser.OpenSubKey(userChoicePath, True)
                If userChoiceKey IsNot Nothing Then
                    Try
                        ' Passing False means a missing UserChoice subkey is not an error.
                        userChoiceKey.DeleteSubKey("UserChoice", False)
                    Catch
                        ' Ignore if not exists
                    End Try
                    userChoiceKey.Close()
                End If
            Catch
                ' Ignore errors
            End Try

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Fix .lnk file association
    Private Function FixLNKAssociation() As Boolean
        ' Neither write's result is inspected, so the method returns True unless a call throws.
        Try
            ' Restore .lnk file association
            WMPCL.OperateRegistry.REG_SZ_SetValue(Registry.ClassesRoot, ".lnk", "", "lnkfile", False)

            ' Restore CLSID
            WMPCL.OperateRegistry.REG_SZ_SetValue(Registry.ClassesRoot, "lnkfile\CLSID", "", "{00021401-0000-0000-C000-000000000046}", False)

            ' Delete UserChoice (ignore if not exists)
            Try
                ' Same UserChoice cleanup as in FixFileAssociation, with the extension fixed to
                ' .lnk.
                Dim userChoicePath As String = "Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.lnk"
                Dim userChoiceKey As RegistryKey = Registry.CurrentUser.OpenSubKey(userChoicePath, True)
                If userChoiceKey IsNot Nothing Then
                    Try
                        userChoiceKey.DeleteSubKey("UserChoice", False)
                    Catch
                        ' Ignore if not exists
                    End Try
                    userChoiceKey.Close()
                End If
            Catch
                ' Ignore errors
            End Try

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Detect and fix file association issues
    ' Returns: (TotalIssues, FixedIssues, ErrorMessage)
    Public Function DetectAndFixFileAssociations(Optional onLog As Action(Of String) = Nothing) As (Integer, Integer, String)
        ' The counters are declared outside the Try so the partial counts can still be returned if
        ' an exception occurs.
        Dim totalIssues As Integer = 0
        Dim fixedIssues As Integer = 0

        Try
            ' Get all file type definitions
            Dim fileTypes As List(Of FileTypeDefinition) = GetFileTypeDefinitions()

            ' Check and fix main file types (EXE, LNK, COM)
            Dim mainTypes As String() = {"EXE", "LNK", "COM"}
            For Each ext In mainTypes
                ' If nothing matches, FirstOrDefault on a list of structures yields a default
                ' structure whose FileExtension is Nothing. VB compares Nothing as equal to "", so
                ' the next check skips it.
                Dim fileType = fileTypes.FirstOrDefault(Function(ft) ft.FileExtension = ext)
                If fileType.FileExtension <> "" Then
                    If Not IsFileAssociationValid(fileType) Then
                        totalIssues += 1
                        If onLog IsNot Nothing Then onLog($"File association issue detected: {fileType.FileExtension}")
                        ' A repair is counted as fixed on the fix routine's return value alone;
                        ' validity is not rechecked afterwards.
                        If FixFileAssociation(fileType) Then
                            fixedIssues += 1
                            If onLog IsNot Nothing Then onLog($"File association repaired: {fileType.FileExtension}")
                        Else
                            If onLog IsNot Nothing Then onLog($"File association repair failed: {fileType.FileExtension}")
                        End If
                    End If
                End If
            Next

            ' Check and fix other file types
            For Each fileType In fileTypes
                ' Because of this filter, a table entry that shares an extension with mainTypes
                ' would only be handled in the first loop.
                If Not mainTypes.Contains(fileType.FileExtension) Then
                    If Not IsFileAssociationValid(fileType) Then
                        totalIssues += 1
                        If onLog IsNot Nothing Then onLog($"File association issue detected: {fileType.FileExtension}")
                        If FixFileAssociation(fileType) Then
                            fixedIssues += 1
                            If onLog IsNot Nothing Then onLog($"File association repaired: {fileType.FileExtension}")
                        Else
                            If onLog IsNot Nothing Then onLog($"File association repair failed: {fileType.FileExtension}")
                        End If
                    End If
                End If
            Next

            ' If any fixes were made, restart Explorer
            If fixedIssues > 0 Then
                ' The restart happens once for the whole run, not once per repaired type.
                WMPCL.RefreshSettings.RestartExplorer()
            End If

            ' An empty message tells the caller the run finished without an exception. For
            ' example, with EXE and REG broken and both repaired, the result is (2, 2, "").
            Return (totalIssues, fixedIssues, "")

        Catch ex As Exception
            ' The counts reflect only the types handled before the exception.
            Return (totalIssues, fixedIssues, ex.Message)
        End Try
    End Function

End Module
