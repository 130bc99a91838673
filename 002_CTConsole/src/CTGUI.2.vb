Option Strict Off
Option Explicit On

Imports LanviTra
Imports CTCSUtils
Imports CTSHost

Imports Microsoft.Win32


Partial Class CTGUI
    Inherits System.Windows.Forms.Form

#Region "Method Runner tab"

#End Region

#Region "Events tab"
#End Region

#Region "Assembly Builder tab"
#End Region

#Region "System Configuration tab"
#End Region

#Region "Server Statistics tab"

#End Region

End Class
