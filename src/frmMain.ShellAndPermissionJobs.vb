' Runs four repair jobs: Explorer shell, file associations, folder permissions and registry
' permissions. Each job marks the shared currentNode as checking, calls a detect-and-fix routine
' in another module with AppendLog as the logger, removes the node's progress bar, then returns a
' flag and a message. UI changes go through Invoke, so the jobs can run on a thread other than the
' UI thread. The flag is False only when an exception is caught, with its message as the text;
' problems found but left unfixed still return True.
Imports System.ServiceProcess
Imports System.Threading
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar


Partial Public Class frmMain
    Inherits Form

#Region "Enums"
    ''' <summary>
    ''' There is one tag per check, in the same order as the ten options in Module_Configuration.
    ''' </summary>
    Private Enum EnumTags
        scanrestorehealth
        scanrepairsystemfiles
        rebuildwmi
        checkdisk
        checkallvolumeshealth
        checknetwork
        checkfileassociations
        checkfolderpermissions
        checkregistrypermissions
        checkexplorershell
    End Enum
#End Region


    Private Function ScanRepairExplorerShellAndUI() As (Boolean, String)
        Try

            Invoke(Sub() UpdateNodeStatus(currentNode, strCheckingExplorerShell))

            AppendLog(strCheckingExplorerShell)

            Dim result = ExplorerFixService.DetectAndFix()

            'Log it

            For Each item In result.DetectedIssues

                ' Issues are indented by two spaces, and advisories by two spaces plus "!", so the
                ' two kinds can be told apart in the log.
                AppendLog("  " & item)

            Next

            For Each item In result.Advisories

                AppendLog("  ! " & item)

            Next

            If result.FixCount > 0 Then

                AppendLog(strFixedExplorerShellIssues)

            End If

            ' The bar is removed before the message is chosen, so every normal return leaves the
            ' node without a bar.
            Invoke(Sub() RemoveProgressBar(currentNode))

            If Not result.HasIssues Then

                'Healthy:

                Return (True, strExplorerShellHealthy)

            ElseIf result.FixCount > 0 Then

                'Repaired something (with or without advisories)

                Return (True, strFixedExplorerShellIssues)

            Else

                'Only advisories or scan errors, no actual fix was possible

                Dim totalItems As Integer = result.DetectedIssues.Count + result.Advisories.Count

                ' For example, 2 detected issues, 1 advisory and a FixCount of 0 make HasIssues
                ' true and skip the fixed branch, so strDetectedExplorerShellNoFix is formatted
                ' with 3.
                Return (True, String.Format(strDetectedExplorerShellNoFix, totalItems))

            End If

        Catch ex As Exception

            Invoke(Sub() RemoveProgressBar(currentNode))

            Return (False, ex.Message)

        End Try
    End Function

    Private Function DetectRepairFileAssociations() As (Boolean, String)

        Try

            Invoke(Sub() UpdateNodeStatus(currentNode, strCheckingFileAssociations))


            ' The tests below treat Item1 as the number of problems found and Item2 as the number
            ' fixed.
            Dim result = Module_FixFileAssociations.DetectAndFixFileAssociations(AddressOf AppendLog)

            If result.Item1 = 0 Then

                'No problems found/fixed

                Invoke(Sub() RemoveProgressBar(currentNode))

                Return (True, strFileAssociationsHealthy)

            End If

            Invoke(Sub() UpdateNodeStatus(currentNode, strRepairingFileAssociations))

            ' This keeps the repairing status on screen for two seconds after the routine has
            ' already returned. It blocks the calling thread, so on the UI thread it would freeze
            ' the form for that time.
            System.Threading.Thread.Sleep(2000)

            Invoke(Sub() RemoveProgressBar(currentNode))


            Dim returnString As String = ""

            If result.Item2 = result.Item1 Then

                returnString = String.Format(strFixedFileAssociationErrors, result.Item2)

            ElseIf result.Item2 > 0 Then

                ' A partial fix passes a ratio instead of a number: 3 fixed of 5 found puts "3/5"
                ' into strFixedFileAssociationErrors. With 0 fixed of 5, the code falls through to
                ' strDetectedFileAssociationErrors with 5.
                returnString = String.Format(strFixedFileAssociationErrors, String.Format("{0}/{1}", result.Item2, result.Item1))

            Else

                'Problems found but not fixed

                returnString = String.Format(strDetectedFileAssociationErrors, result.Item1)

            End If

            Return (True, returnString)

        Catch ex As Exception

            Invoke(Sub() RemoveProgressBar(currentNode))

            Return (False, ex.Message)

        End Try

    End Function

    Private Function DetectRepairFolderPermissions() As (Boolean, String)
        Try

            Invoke(Sub() UpdateNodeStatus(currentNode, strCheckingFolderPermissions))

            ' The second argument is a callback that switches the node to repairing status through
            ' Invoke. When it is called is decided inside Module_FixFolderPermissions.
            Dim result = Module_FixFolderPermissions.DetectAndRepairFolderPermissions(AddressOf AppendLog, Sub()

                                                                                                               Invoke(Sub() UpdateNodeStatus(currentNode, strRepairingFolderPermissions))

                                                                                                           End Sub)

            If result.Item1 = 0 Then

                'No problems found/fixed

                Invoke(Sub() RemoveProgressBar(currentNode))

                Return (True, strFolderPermissionsHealthy)

            End If

            Invoke(Sub() RemoveProgressBar(currentNode))


            Dim returnString As String = ""

            ' This uses the same found/fixed rules as the file association job, but without the
            ' two-second pause.
            If result.Item2 = result.Item1 Then

                returnString = String.Format(strFixedFolderPermissions, result.Item2)

            ElseIf result.Item2 > 0 Then

                returnString = String.Format(strFixedFolderPermissions, String.Format("{0}/{1}", result.Item2, result.Item1))

            Else

                'Problems found but not fixed

                returnString = String.Format(strDetectedFolderPermissionsErrors, result.Item1)

            End If

            Return (True, returnString)

        Catch ex As Exception


            Invoke(Sub() RemoveProgressBar(currentNode))

            Return (False, ex.Message)

        End Try
    End Function

    Private Function DetectRepairRegistryPermissions() As (Boolean, String)
        Try

            Invoke(Sub() UpdateNodeStatus(currentNode, strCheckingRegistryPermissions))

            ' This routine takes the repairing callback first and the logger second, the reverse
            ' of the folder routine's order.
            Dim result = Module_FixRegistryPermissions.DetectAndRepairRegistryPermissions(Sub()

                                                                                              Invoke(Sub() UpdateNodeStatus(currentNode, strRepairingRegistryPermissions))

                                                                                          End Sub, AddressOf AppendLog)

            If result.Item1 = 0 Then

                'No problems found/fixed

                Invoke(Sub() RemoveProgressBar(currentNode))

                Return (True, strRegistryPermissionsHealthy)

            End If

            Invoke(Sub() RemoveProgressBar(currentNode))


            Dim returnString As String = ""

            If result.Item2 = result.Item1 Then

                returnString = String.Format(strFixedRegistryPermissions, result.Item2)

            ElseIf result.Item2 > 0 Then

                returnString = String.Format(strFixedRegistryPermissions, String.Format("{0}/{1}", result.Item2, result.Item1))

            Else

                'Problems found but not fixed

                returnString = String.Format(strDetectedRegistryPermissionsErrors, result.Item1)

            End If

            Return (True, returnString)

        Catch ex As Exception

            ' The bar is removed on failure too, so a failed job leaves the node in the same state
            ' as a finished one.
            Invoke(Sub() RemoveProgressBar(currentNode))

            Return (False, ex.Message)

        End Try
    End Function

End Class
