' Declares shell32's SHGetDesktopFolder, which returns the desktop's IShellFolder through ppshf.
Imports System.Runtime.InteropServices
Public Class ShellInterop

    Public Declare Auto Function SHGetDesktopFolder Lib "shell32.dll" (<Out()> ByRef ppshf As IShellFolder) As Int32

End Class
