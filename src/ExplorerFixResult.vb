''' <summary>
''' Holds the results of a check as three string lists (detected issues, applied fixes, advisories)
''' and a restart flag that defaults to False. Callers add entries through the getters, since only
''' the list references are fixed. HasIssues is True when either detected issues or advisories has
''' an entry, so applied fixes alone never count. FixCount always equals the applied-fixes count.
''' </summary>
Public Class ExplorerFixResult
    Private ReadOnly _DetectedIssues As New List(Of String)
    Private ReadOnly _AppliedFixes As New List(Of String)
    Private ReadOnly _Advisories As New List(Of String)
    Private _NeedsExplorerRestart As Boolean

    Public ReadOnly Property DetectedIssues As List(Of String)
        Get
            Return _DetectedIssues
        End Get
    End Property

    Public ReadOnly Property AppliedFixes As List(Of String)
        Get
            Return _AppliedFixes
        End Get
    End Property

    Public ReadOnly Property Advisories As List(Of String)
        Get
            Return _Advisories
        End Get
    End Property

    Public ReadOnly Property HasIssues As Boolean
        Get
            Return DetectedIssues.Count > 0 OrElse Advisories.Count > 0
        End Get
    End Property

    Public ReadOnly Property FixCount As Integer
        Get
            Return AppliedFixes.Count
        End Get
    End Property

    Public Property NeedsExplorerRestart As Boolean
        Get
            Return _NeedsExplorerRestart
        End Get
        Set(value As Boolean)
            _NeedsExplorerRestart = value
        End Set
    End Property
End Class
