Imports LanviTra
Imports System.Xml

''' <summary>
''' Server-wide state that routines reach through ServerContextAccessor, one per server process:
''' the instance and app it serves (CT_Instance and CT_APPName), that instance/app's logic settings
''' (LogicSettings.config) and decrypted server settings (ServerSettings.config) keyed by upper-cased
''' name, items kept between calls, and the named object pools. A pool is an ArrayList of
''' PooledObjectEntry; a free entry is named "&lt;FREEn&gt;", an assigned one by its session id.
''' </summary>
Friend Class ServerContext
    Private Shared moInstance As ServerContext
    Private Shared ReadOnly moInstanceLock As New Object

    Friend ReadOnly msFREEPOOLEDOBJ As String = "FREE"
    Friend ReadOnly InstanceName As String
    Friend ReadOnly AppName As String
    Friend ReadOnly LogicSettings As New Hashtable
    Friend ReadOnly ServerSettings As New Hashtable
    Friend ReadOnly Items As New Hashtable
    Friend ReadOnly PooledObjects As New Hashtable

    Friend Class PooledObjectEntry
        Public EntryName As String
        Public EntryValue As Object
    End Class

    Public Shared ReadOnly Property Instance() As ServerContext
        Get
            SyncLock moInstanceLock
                If moInstance Is Nothing Then moInstance = New ServerContext
                Return moInstance
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' A settings file that is missing or unreadable is logged and leaves its table empty.
    ''' </summary>
    Private Sub New()
        InstanceName = If(Environment.GetEnvironmentVariable("CT_Instance", EnvironmentVariableTarget.Process), String.Empty)
        AppName = If(Environment.GetEnvironmentVariable("CT_APPName", EnvironmentVariableTarget.Process), String.Empty)
        Dim sErrors As String = String.Empty
        Dim sConfigPath As String = Common.GetConfigFilePath(sErrors) & IO.Path.DirectorySeparatorChar
        Try
            Dim oXmlDoc As New XmlDocument
            oXmlDoc.XmlResolver = Nothing
            oXmlDoc.Load(sConfigPath & "LogicSettings.config")
            Dim oAppNode As XmlNode = FindChild(FindChild(oXmlDoc.GetElementsByTagName("Instances")(0), InstanceName), AppName)
            If oAppNode IsNot Nothing Then
                For Each oSetting As XmlNode In oAppNode.ChildNodes
                    If oSetting.NodeType = XmlNodeType.Element Then LogicSettings(oSetting.Name.ToUpper) = oSetting.InnerText.Trim
                Next
            End If
        Catch ex As Exception
            LogUtil.Instance.LogOutput(Constants.LogLevel.Errors, Constants.LogOpType.ServerOperation, "Error reading logic settings: " & sErrors & "; " & ex.Message)
        End Try
        If Not ServerSettingDecryptUtil.GetDecryptedSettings(sConfigPath & "ServerSettings.config", InstanceName, AppName, ServerSettings, sErrors) Then
            LogUtil.Instance.LogOutput(Constants.LogLevel.Errors, Constants.LogOpType.ServerOperation, "Error reading server settings: " & sErrors)
        End If
    End Sub

    ''' <summary>
    ''' The first child element of oParent named sName, ignoring case; Nothing when there is none.
    ''' </summary>
    Private Shared Function FindChild(ByVal oParent As XmlNode, ByVal sName As String) As XmlNode
        If oParent Is Nothing Then Return Nothing
        For Each oChild As XmlNode In oParent.ChildNodes
            If oChild.NodeType = XmlNodeType.Element AndAlso oChild.Name.ToUpper = sName.ToUpper Then Return oChild
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Gives the session the first free entry of the pool. False when every entry is taken.
    ''' </summary>
    Friend Function AssignPooledObject(ByVal sPoolName As String, ByVal sSessionID As String, ByRef sMsg As String) As Boolean
        SyncLock PooledObjects
            For Each oEntry As PooledObjectEntry In CType(PooledObjects(sPoolName), ArrayList)
                If oEntry.EntryName.StartsWith("<" & msFREEPOOLEDOBJ) Then
                    oEntry.EntryName = sSessionID.ToUpper
                    Return True
                End If
            Next
        End SyncLock
        sMsg = "No free object left in pool " & sPoolName & " for session " & sSessionID
        Return False
    End Function

    ''' <summary>
    ''' Marks the session's entry of the pool free again; a session holding none has nothing to free.
    ''' </summary>
    Friend Function FreePooledObject(ByVal sPoolName As String, ByVal sSessionID As String, ByRef sMsg As String) As Boolean
        SyncLock PooledObjects
            Dim oPool As ArrayList = CType(PooledObjects(sPoolName), ArrayList)
            For iPtr As Integer = 0 To oPool.Count - 1
                If CType(oPool(iPtr), PooledObjectEntry).EntryName = sSessionID.ToUpper Then
                    CType(oPool(iPtr), PooledObjectEntry).EntryName = "<" & msFREEPOOLEDOBJ & iPtr & ">"
                End If
            Next
        End SyncLock
        Return True
    End Function
End Class
