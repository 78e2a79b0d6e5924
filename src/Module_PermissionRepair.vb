''' <summary>
''' The detect-then-repair pass that the folder and registry permission jobs share.
''' </summary>
Module Module_PermissionRepair

    ''' <summary>
    ''' Finds the items that are not accessible and repairs each, logging every one found and
    ''' repaired under its kind and name. repairing is called once, before the first repair, when
    ''' anything was found. Item1 is the number found, Item2 the number repaired.
    ''' </summary>
    Friend Function DetectAndRepair(names As IEnumerable(Of String), kind As String, isAccessible As Func(Of String, Boolean), repair As Func(Of String, Boolean), log As Action(Of String), repairing As Action) As (Integer, Integer)
        Dim found = names.Where(Function(name) Not isAccessible(name)).ToList()
        For Each name In found
            log?.Invoke($"{kind} permission issue detected: {name}")
        Next
        If found.Count = 0 Then Return (0, 0)

        repairing?.Invoke()
        Dim repaired = 0
        For Each name In found
            If repair(name) Then
                repaired += 1
                log?.Invoke($"{kind} permission repaired: {name}")
            Else
                log?.Invoke($"{kind} permission repair failed: {name}")
            End If
        Next
        Return (found.Count, repaired)
    End Function

End Module
