Imports DevComponents
Imports DevComponents.AdvTree
Imports System.Security.AccessControl
Imports DevComponents.DotNetBar
Imports Microsoft.Win32
Imports WMPCL
Imports System.Security.Principal
Imports System.ServiceProcess

Partial Public Class frmMain
    Inherits Form


End Class
