' Exposes ten on/off options, one per repair check, as properties backed by DWORD values in the
' current user's registry hive. No copy is kept in memory. Every getter reads through
' WMPCL.OperateRegistry, and every setter writes through it at once, so the next read anywhere in
' the program sees a new value. All properties share the key path in configKeyName, and each uses
' its own property name as the registry value name.
Imports Microsoft.Win32

Module Module_Configuration

    ''' <summary>
    ''' This is read once, when the module is first used, from the assembly's title metadata.
    ''' </summary>
    Public appTitle As String = My.Application.Info.Title
    ''' <summary>
    ''' Every property below reads this field at call time to find its key. Reassigning it, which is
    ''' possible because it is a public field and not a constant, moves all ten options to another
    ''' key.
    ''' </summary>
    Public configKeyName As String = WMPCL.SoftwareInfo.SubProgramRegistryConfigKey

    ''' <summary>
    ''' The value name string must stay as it was when users saved their settings. Renaming it makes
    ''' the getter look up a different value and ignore what is already stored.
    ''' </summary>
    Public Property ScanRestoreHealth As Boolean
        Get
            ' Each getter passes True, False as its last two arguments, and each setter passes
            ' value, False, False. All ten options are therefore read and written in the same way,
            ' so any change to these arguments should be made to all of them together.
            Return WMPCL.OperateRegistry.REG_DWORD_Boolean_GetValue(Registry.CurrentUser, configKeyName, "ScanRestoreHealth", True, False)
        End Get
        Set(value As Boolean)
            WMPCL.OperateRegistry.REG_DWORD_Boolean_SetValue(Registry.CurrentUser, configKeyName, "ScanRestoreHealth", value, False, False)
        End Set
    End Property

    Public Property FindFixCorruptFiles As Boolean
        Get
            Return WMPCL.OperateRegistry.REG_DWORD_Boolean_GetValue(Registry.CurrentUser, configKeyName, "FindFixCorruptFiles", True, False)
        End Get
        Set(value As Boolean)
            WMPCL.OperateRegistry.REG_DWORD_Boolean_SetValue(Registry.CurrentUser, configKeyName, "FindFixCorruptFiles", value, False, False)
        End Set
    End Property

    Public Property RebuildWmiRepository As Boolean
        Get
            Return WMPCL.OperateRegistry.REG_DWORD_Boolean_GetValue(Registry.CurrentUser, configKeyName, "RebuildWmiRepository", True, False)
        End Get
        Set(value As Boolean)
            WMPCL.OperateRegistry.REG_DWORD_Boolean_SetValue(Registry.CurrentUser, configKeyName, "RebuildWmiRepository", value, False, False)
        End Set
    End Property

    Public Property CheckDiskForErrors As Boolean
        Get
            Return WMPCL.OperateRegistry.REG_DWORD_Boolean_GetValue(Registry.CurrentUser, configKeyName, "CheckDiskForErrors", True, False)
        End Get
        Set(value As Boolean)
            WMPCL.OperateRegistry.REG_DWORD_Boolean_SetValue(Registry.CurrentUser, configKeyName, "CheckDiskForErrors", value, False, False)
        End Set
    End Property

    Public Property CheckAllVolumesHealth As Boolean
        Get
            Return WMPCL.OperateRegistry.REG_DWORD_Boolean_GetValue(Registry.CurrentUser, configKeyName, "CheckAllVolumesHealth", True, False)
        End Get
        Set(value As Boolean)
            WMPCL.OperateRegistry.REG_DWORD_Boolean_SetValue(Registry.CurrentUser, configKeyName, "CheckAllVolumesHealth", value, False, False)
        End Set
    End Property

    Public Property CheckNetwork As Boolean
        Get
            Return WMPCL.OperateRegistry.REG_DWORD_Boolean_GetValue(Registry.CurrentUser, configKeyName, "CheckNetwork", True, False)
        End Get
        Set(value As Boolean)
            WMPCL.OperateRegistry.REG_DWORD_Boolean_SetValue(Registry.CurrentUser, configKeyName, "CheckNetwork", value, False, False)
        End Set
    End Property

    Public Property CheckFileAssociations As Boolean
        Get
            Return WMPCL.OperateRegistry.REG_DWORD_Boolean_GetValue(Registry.CurrentUser, configKeyName, "CheckFileAssociations", True, False)
        End Get
        Set(value As Boolean)
            WMPCL.OperateRegistry.REG_DWORD_Boolean_SetValue(Registry.CurrentUser, configKeyName, "CheckFileAssociations", value, False, False)
        End Set
    End Property

    Public Property CheckFolderPermissions As Boolean
        Get
            Return WMPCL.OperateRegistry.REG_DWORD_Boolean_GetValue(Registry.CurrentUser, configKeyName, "CheckFolderPermissions", True, False)
        End Get
        Set(value As Boolean)
            WMPCL.OperateRegistry.REG_DWORD_Boolean_SetValue(Registry.CurrentUser, configKeyName, "CheckFolderPermissions", value, False, False)
        End Set
    End Property

    Public Property CheckRegistryPermissions As Boolean
        Get
            Return WMPCL.OperateRegistry.REG_DWORD_Boolean_GetValue(Registry.CurrentUser, configKeyName, "CheckRegistryPermissions", True, False)
        End Get
        Set(value As Boolean)
            WMPCL.OperateRegistry.REG_DWORD_Boolean_SetValue(Registry.CurrentUser, configKeyName, "CheckRegistryPermissions", value, False, False)
        End Set
    End Property

    ''' <summary>
    ''' This is the last of the ten options. A new option needs its own property with a new value
    ''' name, following the same getter and setter pattern.
    ''' </summary>
    Public Property CheckExplorerShell As Boolean
        Get
            Return WMPCL.OperateRegistry.REG_DWORD_Boolean_GetValue(Registry.CurrentUser, configKeyName, "CheckExplorerShell", True, False)
        End Get
        Set(value As Boolean)
            WMPCL.OperateRegistry.REG_DWORD_Boolean_SetValue(Registry.CurrentUser, configKeyName, "CheckExplorerShell", value, False, False)
        End Set
    End Property

End Module
