Option Strict Off
Option Explicit On

Imports LanviTra
Imports CTSHost
Imports CTCSUtils

Partial Public Class CTGUI
    Inherits System.Windows.Forms.Form

End Class
