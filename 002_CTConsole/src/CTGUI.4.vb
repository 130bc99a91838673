Option Explicit On
Option Strict On
#Region " Imports "

Imports System.Web.Security.FormsAuthentication
Imports System.Web.HttpUtility
Imports Microsoft.JScript
Imports System.Security.AccessControl
Imports System.Net.Mail


#End Region

#Region "GUI"
Partial Public Class CTGUI
    Inherits System.Windows.Forms.Form

#Region " Class Level Declarations "


    'Instance of the MainAddKeyContPermissions dialog.
    Private WithEvents moMainAddKeyContPermissions As MainAddKeyContPermissions
    'Instance of the MainSetRunAs dialog. 
    Private WithEvents moMainSetRunAs As MainSetRunAs
    'Instance of the MainAddUserToGroups dialog. 
    Private WithEvents moMainAddUserToGroups As MainAddUserToGroups
    'Instance of the MainEnterUnlockCode dialog. 
    Private WithEvents moMainEnterUnlockCode As MainEnterUnlockCode
    'Instance of the About dialog.
    Private WithEvents moAbout As About
    'Instance of the SysSetAddApp dialog. 
    Private WithEvents moSysSetAddApp As SysSetAddApp
    'Instance of the ServerSetAddSetting dialog.
    Private WithEvents moServerSetAddSetting As ServerSetAddSetting
    'Instance of the LogicSetAddSetting dialog. 
    Private WithEvents moLogicSetAddSetting As LogicSetAddSetting
    'Instance of the ARAddSourceFile dialog. 
    Private WithEvents moARAddSourceFile As ARAddSourceFile
    'Instance of the TRAddTestCase dialog.
    Private WithEvents moTRAddTestCase As TRAddTestCase
#End Region

End Class
#End Region
