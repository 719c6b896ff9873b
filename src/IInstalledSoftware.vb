' Installed-software details held in six read-write Strings; SystemComponent is text, not a
' Boolean.
Imports System

Public Interface IInstalledSoftware
    Property DisplayName As String
    Property InstallLocation As String
    Property UninstallString As String
    Property Version As String
    Property ParentKey As String
    Property SystemComponent As String

End Interface
