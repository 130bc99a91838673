' Shared helpers that read and edit the program's XML configuration files, and that publish
' routine definitions to a remote server. Most methods follow the same path: build a path from the
' config or data directory, load the whole file into an XmlDocument, find the target node with
' case-insensitive name loops or XPath, change it, and save the whole file back. Failures are
' caught and returned through a ByRef sErrors string made of the current step text
' (sProcessingInfo) and the exception message. No state is kept between calls; each call reloads
' its file from disk. Upload runs BuildRoutineStringsForSync and then sends each of its three
' payloads in numbered chunks.
Imports System.Text
Imports System.IO
Imports System.Xml
Imports LanviTra
Imports CTCSUtils
Imports Microsoft.Win32
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Security.Permissions
Imports LanviTra.Common
Imports CyleRia
Imports CTSHost

''' <summary>
''' Every member is Shared and nothing is cached, so each call works on the file as it is on disk at
''' that moment. When a Boolean method leaves through Exit Function or reaches End Function without
''' a Return, Visual Basic returns False. sErrors is only assigned on failure paths and is never
''' cleared on success, so callers should pass in an empty string.
''' </summary>
Friend Class Utils
    Friend Const BASEENCRYPTSETTING As String = "EncryptedSetting"
    ''' <summary>
    ''' Target positions for RepositionTestCaseParamNode. First and Last move the chosen element to
    ''' either end of the InputParams list. UpOne and DownOne move it one element toward the start
    ''' or the end.
    ''' </summary>
    Friend Enum MovePositionEnum
        First
        UpOne
        DownOne
        Last
    End Enum

#Region "System Settings page"
    ''' <summary>
    ''' Groups the instance name, app name, outcome flag and error text of an add-application action
    ''' on the system settings page. None of the methods in this class fill it.
    ''' </summary>
    Friend Structure SysSetAddAppReturnStruct
        Dim InstanceName As String, AppName As String, SaveProcessed As Boolean, Errors As String
    End Structure
    ''' <summary>
    ''' Pairs a setting name with the default value it starts with.
    ''' </summary>
    Friend Structure InitialSettingStruct
        Dim Name As String, DefaultValue As String
    End Structure
    ''' <summary>
    ''' Returns the element names directly under the named instance element inside the first
    ''' Instances element of the given config file, in document order. Returns an empty list when
    ''' the inputs are blank, when no instance matches, or when any step throws; in the last case
    ''' sErrors holds the failed step and the message.
    ''' </summary>
    Friend Shared Function GetAppNamesFromConfig(ByVal sFilename As String, ByVal sInstanceName As String, ByRef sErrors As String) As ArrayList
        Dim oAppNames As New ArrayList, sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty
        If sFilename Is Nothing Then sFilename = String.Empty
        If sInstanceName Is Nothing Then sInstanceName = String.Empty

        ' Nulls were turned into empty strings just above, so the non-short-circuit Or cannot fail
        ' on Length. A blank argument returns before any file access.
        If sFilename.Length = 0 Or sInstanceName.Length = 0 Then
            sErrors = "Config file name and instance name cannot be blank"
            Return oAppNames
        End If

        Try
            'locate config file
            sProcessingInfo = "Determining config file path"
            ' The directory comes from Common.GetConfigFilePath, which reports problems through
            ' its ByRef string. That string is checked on the next line, and a non-empty value
            ' becomes an exception so the catch block reports it.
            Dim sConfigFilePath As String = Common.GetConfigFilePath(sErrMsgIn) & Path.DirectorySeparatorChar & sFilename
            If sErrMsgIn.Length > 0 Then Throw New Exception(sErrMsgIn)

            'load config file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument, oXMLNodeList As XmlNodeList
            ' With PreserveWhitespace off, whitespace between elements is not kept as nodes, and
            ' Save writes the document without its original formatting.
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sConfigFilePath)
            'find instances node in doc
            sProcessingInfo = "Finding Instances node in XML doc"
            ' GetElementsByTagName searches the whole document. Only the first Instances element
            ' found is used; any later ones are ignored.
            oXMLNodeList = oXMLDoc.GetElementsByTagName("Instances")
            If oXMLNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
            'find instance node and retrieve the applications nodes
            sProcessingInfo = "Reading instance/app combinations"
            Dim oXMLInstanceNode As XmlNode = oXMLNodeList(0), oXMLInstanceChildNodeList As XmlNodeList, oXMLInstanceChildNode As XmlNode
            'locate application path node based on instance name
            oXMLInstanceChildNodeList = oXMLInstanceNode.ChildNodes
            For iInstan As Integer = 0 To oXMLInstanceChildNodeList.Count - 1
                oXMLInstanceChildNode = oXMLInstanceChildNodeList(iInstan)
                If oXMLInstanceChildNode.NodeType = XmlNodeType.Element Then
                    ' Names are compared after ToUpper on both sides, so "inst1" matches an
                    ' element named "Inst1". The first match wins, because Exit For leaves the
                    ' instance loop after its apps are read.
                    If oXMLInstanceChildNode.Name.ToUpper = sInstanceName.ToUpper Then
                        'retrieve the app nodes and add to array list
                        Dim oXMLAppNodeList As XmlNodeList, oXMLAppNode As XmlNode
                        oXMLAppNodeList = oXMLInstanceChildNode.ChildNodes
                        For iNode As Integer = 0 To oXMLAppNodeList.Count - 1
                            oXMLAppNode = oXMLAppNodeList(iNode)
                            If oXMLAppNode.NodeType = XmlNodeType.Element Then
                                ' Only element children count. Comments and text under the
                                ' instance are skipped, and each app is listed by its tag name,
                                ' not by any text inside it.
                                oAppNames.Add(oXMLAppNode.Name)
                            End If
                        Next iNode
                        Exit For
                    End If
                End If
            Next iInstan
        Catch ex As Exception
            ' The list is still returned after an error. It is empty, because every throwing step
            ' comes before the first Add.
            sErrors = sProcessingInfo & "; " & ex.Message
        End Try
        Return oAppNames
    End Function
    ''' <summary>
    ''' Adds an app element under the named instance, using a child template chosen by the config
    ''' file name, and saves the file. Returns True if the app already exists or was added. Returns
    ''' False with a message on blank input or error, and returns False with no message when no
    ''' instance matches.
    ''' </summary>
    Friend Shared Function AddNewAppNameNode(ByVal sFilename As String, ByVal sInstanceName As String, ByVal sAppName As String, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty
        If sFilename Is Nothing Then sFilename = String.Empty
        If sInstanceName Is Nothing Then sInstanceName = String.Empty
        If sAppName Is Nothing Then sAppName = String.Empty

        If sFilename.Length = 0 Or sInstanceName.Length = 0 Or sAppName.Length = 0 Then
            sErrors = "Config file name, instance name, and app name cannot be blank"
            Exit Function
        End If

        Try
            'locate config file
            sProcessingInfo = "Determining config file path"
            Dim sConfigFilePath As String = Common.GetConfigFilePath(sErrMsgIn) & Path.DirectorySeparatorChar & sFilename
            If sErrMsgIn.Length > 0 Then Throw New Exception(sErrMsgIn)

            'load config file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument, oXMLNodeList As XmlNodeList
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sConfigFilePath)
            'find instances node in doc
            sProcessingInfo = "Finding Instances node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName("Instances")
            If oXMLNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
            'find instance node and retrieve the applications nodes
            sProcessingInfo = "Reading instance/app combinations"
            Dim oXMLInstanceNode As XmlNode = oXMLNodeList(0), oXMLInstanceChildNodeList As XmlNodeList, oXMLInstanceChildNode As XmlNode
            'locate application path node based on instance name
            oXMLInstanceChildNodeList = oXMLInstanceNode.ChildNodes
            For iInstan As Integer = 0 To oXMLInstanceChildNodeList.Count - 1
                oXMLInstanceChildNode = oXMLInstanceChildNodeList(iInstan)
                If oXMLInstanceChildNode.NodeType = XmlNodeType.Element Then
                    If oXMLInstanceChildNode.Name.ToUpper = sInstanceName.ToUpper Then
                        Dim bAppexists As Boolean = False
                        'retrieve the app nodes and see if requested app node exists
                        Dim oXMLAppNodeList As XmlNodeList, oXMLAppNode As XmlNode
                        oXMLAppNodeList = oXMLInstanceChildNode.ChildNodes
                        For iNode As Integer = 0 To oXMLAppNodeList.Count - 1
                            oXMLAppNode = oXMLAppNodeList(iNode)
                            ' AndAlso keeps the name test from running on non-element nodes. The
                            ' comparison ignores case, so adding "APP1" when "App1" exists counts
                            ' as already present.
                            If oXMLAppNode.NodeType = XmlNodeType.Element AndAlso oXMLAppNode.Name.ToUpper = sAppName.ToUpper Then
                                bAppexists = True
                                Exit For
                            End If
                        Next iNode
                        ' Adding is idempotent: an existing app leaves the file untouched, and the
                        ' file is not saved.
                        If bAppexists = True Then
                            Return True
                        End If

                        'create new app node
                        sProcessingInfo = "Creating new XML node to be inserted into document"
                        'create string representing new node
                        Dim sbNode As New StringBuilder
                        ' The template depends on the file name, ignoring case.
                        ' SystemSettings.config gets a fixed set of numeric and boolean defaults.
                        ' ServerSettings.config and LogicSettings.config get an empty element.
                        ' ManageEvents.config gets six empty event elements. Any other file name
                        ' throws, and the method returns False.
                        If sFilename.ToUpper = "SystemSettings.config".ToUpper Then
                            sbNode.AppendLine("<" & sAppName & ">")
                            sbNode.AppendLine("<MaxSecondsWaitInitSession>" & CStr(60) & "</MaxSecondsWaitInitSession>")
                            sbNode.AppendLine("<TargetNumRemoteProcesses>" & CStr(10) & "</TargetNumRemoteProcesses>")
                            sbNode.AppendLine("<ClientLogLevel>" & CStr(1) & "</ClientLogLevel>")
                            sbNode.AppendLine("<ServerLogLevel>" & CStr(1) & "</ServerLogLevel>")
                            sbNode.AppendLine("<ServerIdleThresh>" & CStr(1800) & "</ServerIdleThresh>")
                            sbNode.AppendLine("<ServerCallCountThresh>" & CStr(300) & "</ServerCallCountThresh>")
                            sbNode.AppendLine("<ServerRunTimeThresh>" & CStr(5400) & "</ServerRunTimeThresh>")
                            sbNode.AppendLine("<MaxSessionsPerServer>" & CStr(10) & "</MaxSessionsPerServer>")
                            sbNode.AppendLine("<SessionIdleThresh>" & CStr(1200) & "</SessionIdleThresh>")
                            sbNode.AppendLine("<ServerLogRetention>" & CStr(10) & "</ServerLogRetention>")
                            sbNode.AppendLine("<ServerDesktopInteract>false</ServerDesktopInteract>")
                            sbNode.AppendLine("</" & sAppName & ">")
                        ElseIf sFilename.ToUpper = "ServerSettings.config".ToUpper Then
                            sbNode.AppendLine("<" & sAppName & ">")
                            sbNode.AppendLine("</" & sAppName & ">")
                        ElseIf sFilename.ToUpper = "LogicSettings.config".ToUpper Then
                            sbNode.AppendLine("<" & sAppName & ">")
                            sbNode.AppendLine("</" & sAppName & ">")
                        ElseIf sFilename.ToUpper = "ManageEvents.config".ToUpper Then
                            sbNode.AppendLine("<" & sAppName & ">")
                            sbNode.AppendLine("<OnServerStart></OnServerStart>")
                            sbNode.AppendLine("<OnServerEnd></OnServerEnd>")
                            sbNode.AppendLine("<OnSessionStart></OnSessionStart>")
                            sbNode.AppendLine("<OnSessionEnd></OnSessionEnd>")
                            sbNode.AppendLine("<BeforeClientInvoke></BeforeClientInvoke>")
                            sbNode.AppendLine("<AfterClientInvoke></AfterClientInvoke>")
                            sbNode.AppendLine("</" & sAppName & ">")
                        Else
                            Throw New Exception("Config file name not recognized")
                        End If

                        'create new xml doc from string to be used as node to insert
                        sProcessingInfo = "Parsing XML for new XML node"
                        Dim oXMLDocNode As New Xml.XmlDocument
                        ' The app name is placed into the markup as raw text, so it must be a
                        ' valid XML element name. For example, "My App" contains a space, LoadXml
                        ' throws, and nothing is saved.
                        oXMLDocNode.LoadXml(sbNode.ToString)

                        sProcessingInfo = "Adding new XML node to document"
                        ' The parsed element belongs to the scratch document. ImportNode with
                        ' deep=True copies it and its children into oXMLDoc so that AppendChild
                        ' accepts it, and the new app becomes the last child of the instance.
                        oXMLInstanceChildNode.AppendChild(oXMLDoc.ImportNode(oXMLDocNode.DocumentElement, True))

                        'save config file changes
                        sProcessingInfo = "Saving changes to the XML document"
                        ' Save rewrites the whole file, so any other edits made to that file since
                        ' it was loaded at the start of this call are overwritten.
                        oXMLDoc.Save(sConfigFilePath)
                        Return True
                    End If
                End If
            Next iInstan
        Catch ex As Exception
            sErrors = "Error attempting to add new app node to config file: " _
                    & sProcessingInfo & "; " & ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Removes the app element with the given name, ignoring case, from under the named instance
    ''' and saves. Returns True when the app was removed or was already absent. Returns False with a
    ''' message on blank input or error, and False with no message when no instance matches.
    ''' </summary>
    Friend Shared Function RemoveAppNameNode(ByVal sFilename As String, ByVal sInstanceName As String, ByVal sAppName As String, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty
        If sFilename Is Nothing Then sFilename = String.Empty
        If sInstanceName Is Nothing Then sInstanceName = String.Empty
        If sAppName Is Nothing Then sAppName = String.Empty

        If sFilename.Length = 0 Or sInstanceName.Length = 0 Or sAppName.Length = 0 Then
            sErrors = "Config file name, instance name, and app name cannot be blank"
            Exit Function
        End If

        Try
            'locate config file
            sProcessingInfo = "Determining config file path"
            Dim sConfigFilePath As String = Common.GetConfigFilePath(sErrMsgIn) & Path.DirectorySeparatorChar & sFilename
            If sErrMsgIn.Length > 0 Then Throw New Exception(sErrMsgIn)

            'load config file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument, oXMLNodeList As XmlNodeList
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sConfigFilePath)
            'find instances node in doc
            sProcessingInfo = "Finding Instances node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName("Instances")
            If oXMLNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
            'find instance node and retrieve the applications nodes
            sProcessingInfo = "Reading instance/app combinations"
            Dim oXMLInstanceNode As XmlNode = oXMLNodeList(0), oXMLInstanceChildNodeList As XmlNodeList, oXMLInstanceChildNode As XmlNode
            'locate application path node based on instance name
            oXMLInstanceChildNodeList = oXMLInstanceNode.ChildNodes
            For iInstan As Integer = 0 To oXMLInstanceChildNodeList.Count - 1
                oXMLInstanceChildNode = oXMLInstanceChildNodeList(iInstan)
                If oXMLInstanceChildNode.NodeType = XmlNodeType.Element Then
                    If oXMLInstanceChildNode.Name.ToUpper = sInstanceName.ToUpper Then
                        Dim bAppexists As Boolean = False
                        'retrieve the app nodes and see if requested app node exists
                        Dim oXMLAppNodeList As XmlNodeList, oXMLAppNode As XmlNode
                        oXMLAppNodeList = oXMLInstanceChildNode.ChildNodes
                        For iNode As Integer = 0 To oXMLAppNodeList.Count - 1
                            oXMLAppNode = oXMLAppNodeList(iNode)
                            If oXMLAppNode.NodeType = XmlNodeType.Element AndAlso oXMLAppNode.Name.ToUpper = sAppName.ToUpper Then
                                bAppexists = True
                                Exit For
                            End If
                        Next iNode
                        ' Removing an app that is not there counts as success, and the file is not
                        ' saved.
                        If bAppexists = False Then
                            Return True
                        End If

                        'remove app node
                        sProcessingInfo = "Removing XML node from document"
                        ' oXMLAppNode still refers to the matching app because Exit For left the
                        ' loop on that iteration. It is a direct child of the instance, so
                        ' RemoveChild accepts it.
                        oXMLInstanceChildNode.RemoveChild(oXMLAppNode)

                        'save config file changes
                        sProcessingInfo = "Saving changes to the XML document"
                        oXMLDoc.Save(sConfigFilePath)
                        Return True
                    End If
                End If
            Next iInstan
        Catch ex As Exception
            sErrors = "Error attempting to remove app node from config file: " _
                    & sProcessingInfo & "; " & ex.Message
        End Try
    End Function
#End Region

#Region "Edit/View Settings page"
    ''' <summary>
    ''' Groups instance, app and setting names with the outcome flag and error text of an
    ''' add-setting action.
    ''' </summary>
    Friend Structure AddSettingReturnStruct
        Dim InstanceName As String, AppName As String, Setting As String, SaveProcessed As Boolean, Errors As String
    End Structure
    ''' <summary>
    ''' Lists the element names under the given app of the given instance, in document order. Blank
    ''' inputs, no matching instance or app, and errors all give an empty list; only blank input and
    ''' errors set sErrors.
    ''' </summary>
    Friend Shared Function GetSettingNamesFromConfig(ByVal sFilename As String, ByVal sInstanceName As String, ByVal sAppName As String, ByRef sErrors As String) As ArrayList
        Dim oSettingNames As New ArrayList, sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty
        If sFilename Is Nothing Then sFilename = String.Empty
        If sInstanceName Is Nothing Then sInstanceName = String.Empty
        If sAppName Is Nothing Then sAppName = String.Empty

        If sFilename.Length = 0 Or sInstanceName.Length = 0 Or sAppName.Length = 0 Then
            sErrors = "Config file name, instance name, and application name cannot be blank"
            Return oSettingNames
        End If

        Try
            'locate config file
            sProcessingInfo = "Determining config file path"
            Dim sConfigFilePath As String = Common.GetConfigFilePath(sErrMsgIn) & Path.DirectorySeparatorChar & sFilename
            If sErrMsgIn.Length > 0 Then Throw New Exception(sErrMsgIn)

            'load config file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument, oXMLNodeList As XmlNodeList
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sConfigFilePath)
            'find instances node in doc
            sProcessingInfo = "Finding Instances node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName("Instances")
            If oXMLNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
            'find instance node and retrieve the applications nodes
            sProcessingInfo = "Reading instance/app combinations"
            Dim oXMLInstanceNode As XmlNode = oXMLNodeList(0), oXMLInstanceChildNodeList As XmlNodeList, oXMLInstanceChildNode As XmlNode
            'locate application path node based on instance name
            oXMLInstanceChildNodeList = oXMLInstanceNode.ChildNodes
            For iInstan As Integer = 0 To oXMLInstanceChildNodeList.Count - 1
                oXMLInstanceChildNode = oXMLInstanceChildNodeList(iInstan)
                If oXMLInstanceChildNode.NodeType = XmlNodeType.Element Then
                    If oXMLInstanceChildNode.Name.ToUpper = sInstanceName.ToUpper Then
                        'retrieve the app node and use it to retrieve the setting node names
                        Dim oXMLAppNodeList As XmlNodeList, oXMLAppNode As XmlNode
                        oXMLAppNodeList = oXMLInstanceChildNode.ChildNodes
                        For iNode As Integer = 0 To oXMLAppNodeList.Count - 1
                            oXMLAppNode = oXMLAppNodeList(iNode)
                            ' The app loop has no Exit For. If several app elements under the
                            ' instance match the name when case is ignored, the settings of all of
                            ' them are added to the list one after another.
                            If oXMLAppNode.NodeType = XmlNodeType.Element AndAlso oXMLAppNode.Name.ToUpper = sAppName.ToUpper Then
                                Dim oXMLAppSetNodeList As XmlNodeList, oXMLAppSetNode As XmlNode
                                oXMLAppSetNodeList = oXMLAppNode.ChildNodes
                                For iSet As Integer = 0 To oXMLAppSetNodeList.Count - 1
                                    oXMLAppSetNode = oXMLAppSetNodeList(iSet)
                                    If oXMLAppSetNode.NodeType = XmlNodeType.Element Then
                                        oSettingNames.Add(oXMLAppSetNode.Name)
                                    End If
                                Next iSet
                            End If
                        Next iNode
                        Exit For
                    End If
                End If
            Next iInstan
        Catch ex As Exception
            sErrors = sProcessingInfo & "; " & ex.Message
        End Try
        Return oSettingNames
    End Function

    ''' <summary>
    ''' Adds an empty setting element under an existing app and saves. Only LogicSettings.config and
    ''' ServerSettings.config are accepted. An existing setting with the same name, ignoring case,
    ''' returns True with no change. A missing app throws and is reported; a missing instance
    ''' returns False with no message.
    ''' </summary>
    Friend Shared Function AddNewSettingNameNode(ByVal sFilename As String, ByVal sInstanceName As String, ByVal sAppName As String, ByVal sSettingName As String, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty
        If sFilename Is Nothing Then sFilename = String.Empty
        If sInstanceName Is Nothing Then sInstanceName = String.Empty
        If sAppName Is Nothing Then sAppName = String.Empty
        If sSettingName Is Nothing Then sSettingName = String.Empty

        If sFilename.Length = 0 Or sInstanceName.Length = 0 Or sAppName.Length = 0 Or sSettingName.Length = 0 Then
            sErrors = "Config file name, instance name, app name, and setting name cannot be blank"
            Exit Function
        End If

        Try
            'locate config file
            sProcessingInfo = "Determining config file path"
            Dim sConfigFilePath As String = Common.GetConfigFilePath(sErrMsgIn) & Path.DirectorySeparatorChar & sFilename
            If sErrMsgIn.Length > 0 Then Throw New Exception(sErrMsgIn)

            'load config file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument, oXMLNodeList As XmlNodeList
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sConfigFilePath)
            'find instances node in doc
            sProcessingInfo = "Finding Instances node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName("Instances")
            If oXMLNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
            'find instance node and retrieve the applications nodes
            sProcessingInfo = "Reading instance/app combinations"
            Dim oXMLInstanceNode As XmlNode = oXMLNodeList(0), oXMLInstanceChildNodeList As XmlNodeList, oXMLInstanceChildNode As XmlNode
            'locate application path node based on instance name
            oXMLInstanceChildNodeList = oXMLInstanceNode.ChildNodes
            For iInstan As Integer = 0 To oXMLInstanceChildNodeList.Count - 1
                oXMLInstanceChildNode = oXMLInstanceChildNodeList(iInstan)
                If oXMLInstanceChildNode.NodeType = XmlNodeType.Element Then
                    If oXMLInstanceChildNode.Name.ToUpper = sInstanceName.ToUpper Then
                        ' The app and setting flags start False for each matching instance, and
                        ' the loops below set them.
                        Dim oXMLAppNode As XmlNode, bAppexists As Boolean = False, bSettingexists As Boolean = False
                        'retrieve the app nodes and see if requested app node exists
                        Dim oXMLAppNodeList As XmlNodeList = oXMLInstanceChildNode.ChildNodes
                        For iNode As Integer = 0 To oXMLAppNodeList.Count - 1
                            oXMLAppNode = oXMLAppNodeList(iNode)
                            If oXMLAppNode.NodeType = XmlNodeType.Element AndAlso oXMLAppNode.Name.ToUpper = sAppName.ToUpper Then
                                bAppexists = True
                                'retrieve the app setting nodes and see if requested app setting node exists
                                Dim oXMLAppSettNode As XmlNode
                                Dim oXMLAppSetNodeList As XmlNodeList = oXMLAppNode.ChildNodes
                                For iAppSetIndex As Integer = 0 To oXMLAppSetNodeList.Count - 1
                                    oXMLAppSettNode = oXMLAppSetNodeList(iAppSetIndex)
                                    If oXMLAppSettNode.NodeType = XmlNodeType.Element AndAlso oXMLAppSettNode.Name.ToUpper = sSettingName.ToUpper Then
                                        bSettingexists = True
                                        Exit For
                                    End If
                                Next iAppSetIndex
                                ' Only the first matching app is searched. Leaving here also keeps
                                ' oXMLAppNode on that app, which the append further down relies
                                ' on.
                                Exit For
                            End If
                        Next iNode

                        ' The app check runs before the setting check. A setting cannot be added
                        ' to an app that has not been added first.
                        If bAppexists = False Then
                            Throw New Exception("Application name not found in config file - please re-add the application")
                        End If
                        If bSettingexists = True Then Return True

                        'create new setting node
                        sProcessingInfo = "Creating new XML node to be inserted into document"
                        'create string representing new node
                        Dim sbNode As New StringBuilder
                        ' Both accepted files use the same empty-element template. Any other file
                        ' name, including SystemSettings.config, throws.
                        If sFilename.ToUpper = "LogicSettings.config".ToUpper Then
                            sbNode.AppendLine("<" & sSettingName & ">")
                            sbNode.AppendLine("</" & sSettingName & ">")
                        ElseIf sFilename.ToUpper = "ServerSettings.config".ToUpper Then
                            sbNode.AppendLine("<" & sSettingName & ">")
                            sbNode.AppendLine("</" & sSettingName & ">")
                        Else
                            Throw New Exception("Config file name not recognized")
                        End If

                        'create new xml doc from string to be used as node to insert
                        sProcessingInfo = "Parsing XML for new XML node"
                        Dim oXMLDocNode As New Xml.XmlDocument
                        ' As with apps, the setting name goes into the markup as raw text and must
                        ' be a valid XML element name, or LoadXml throws.
                        oXMLDocNode.LoadXml(sbNode.ToString)

                        sProcessingInfo = "Adding new XML node to document"
                        ' The imported setting element is added as the last child of the app found
                        ' above.
                        oXMLAppNode.AppendChild(oXMLDoc.ImportNode(oXMLDocNode.DocumentElement, True))

                        'save config file changes
                        sProcessingInfo = "Saving changes to the XML document"
                        oXMLDoc.Save(sConfigFilePath)
                        Return True
                    End If
                End If
            Next iInstan
        Catch ex As Exception
            sErrors = "Error attempting to add new app node to config file: " _
                    & sProcessingInfo & "; " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Removes the named setting, ignoring case, from the named app of the named instance, and
    ''' saves. Returns True when the setting was removed or was not present under a matching app.
    ''' Returns False with no message when the instance or the app is not found, and False with a
    ''' message on blank input or error.
    ''' </summary>
    Friend Shared Function RemoveSettingNameNode(ByVal sFilename As String, ByVal sInstanceName As String, ByVal sAppName As String, ByVal sSettingName As String, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty
        If sFilename Is Nothing Then sFilename = String.Empty
        If sInstanceName Is Nothing Then sInstanceName = String.Empty
        If sAppName Is Nothing Then sAppName = String.Empty
        If sSettingName Is Nothing Then sSettingName = String.Empty

        If sFilename.Length = 0 Or sInstanceName.Length = 0 Or sAppName.Length = 0 Or sSettingName.Length = 0 Then
            sErrors = "Config file name, instance name, app name, and setting name cannot be blank"
            Exit Function
        End If

        Try
            'locate config file
            sProcessingInfo = "Determining config file path"
            Dim sConfigFilePath As String = Common.GetConfigFilePath(sErrMsgIn) & Path.DirectorySeparatorChar & sFilename
            If sErrMsgIn.Length > 0 Then Throw New Exception(sErrMsgIn)

            'load config file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument, oXMLNodeList As XmlNodeList
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sConfigFilePath)
            'find instances node in doc
            sProcessingInfo = "Finding Instances node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName("Instances")
            If oXMLNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
            'find instance node and retrieve the applications nodes
            sProcessingInfo = "Reading instance/app combinations"
            Dim oXMLInstanceNode As XmlNode = oXMLNodeList(0), oXMLInstanceChildNodeList As XmlNodeList, oXMLInstanceChildNode As XmlNode
            'locate application path node based on instance name
            oXMLInstanceChildNodeList = oXMLInstanceNode.ChildNodes
            For iInstan As Integer = 0 To oXMLInstanceChildNodeList.Count - 1
                oXMLInstanceChildNode = oXMLInstanceChildNodeList(iInstan)
                If oXMLInstanceChildNode.NodeType = XmlNodeType.Element Then
                    If oXMLInstanceChildNode.Name.ToUpper = sInstanceName.ToUpper Then
                        Dim oXMLAppNode As XmlNode, bAppexists As Boolean = False
                        'retrieve the app nodes and see if requested app node exists
                        Dim oXMLAppNodeList As XmlNodeList = oXMLInstanceChildNode.ChildNodes
                        For iNode As Integer = 0 To oXMLAppNodeList.Count - 1
                            oXMLAppNode = oXMLAppNodeList(iNode)
                            ' The first app that matches, ignoring case, decides the result. The
                            ' method returns from inside this block and does not look at later
                            ' apps with the same name.
                            If oXMLAppNode.NodeType = XmlNodeType.Element AndAlso oXMLAppNode.Name.ToUpper = sAppName.ToUpper Then
                                Dim oXMLAppSetNode As XmlNode
                                Dim oXMLAppSetNodeList As XmlNodeList = oXMLAppNode.ChildNodes
                                For iNode2 As Integer = 0 To oXMLAppSetNodeList.Count - 1
                                    oXMLAppSetNode = oXMLAppSetNodeList(iNode2)
                                    If oXMLAppSetNode.NodeType = XmlNodeType.Element AndAlso oXMLAppSetNode.Name.ToUpper = sSettingName.ToUpper Then
                                        ' In this method bAppexists records whether the setting
                                        ' was found under the app.
                                        bAppexists = True
                                        Exit For
                                    End If
                                Next iNode2

                                ' A setting that is not there counts as success, and the file is
                                ' not saved.
                                If bAppexists = False Then
                                    Return True
                                End If

                                'remove setting node
                                sProcessingInfo = "Removing XML node from document"
                                ' oXMLAppSetNode is still the matching setting because Exit For
                                ' stopped the inner loop on it.
                                oXMLAppNode.RemoveChild(oXMLAppSetNode)

                                'save config file changes
                                sProcessingInfo = "Saving changes to the XML document"
                                oXMLDoc.Save(sConfigFilePath)
                                Return True
                            End If
                        Next iNode
                        ' Reached only when the instance matched but none of its apps did. The
                        ' method then falls through to End Function and returns False with sErrors
                        ' unchanged.
                        Exit For
                    End If
                End If
            Next iInstan
        Catch ex As Exception
            sErrors = "Error attempting to remove setting node from config file: " _
                    & sProcessingInfo & "; " & ex.Message
        End Try
    End Function
#End Region

#Region "Manage Routines page"
    ''' <summary>
    ''' Removes the element with the given routine name, ignoring case, from the first Routines
    ''' element of the given file. Returns True whether or not such an element existed, and False
    ''' with a message on blank input or error.
    ''' </summary>
    Friend Shared Function RemoveRoutineNameNode(ByVal sFilename As String, ByVal sRoutineName As String, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty
        If sFilename Is Nothing Then sFilename = String.Empty
        If sRoutineName Is Nothing Then sRoutineName = String.Empty

        If sFilename.Length = 0 Or sRoutineName.Length = 0 Then
            sErrors = "Config file name and routine name cannot be blank"
            Exit Function
        End If

        Try
            'locate config file
            sProcessingInfo = "Determining config file path"
            Dim sConfigFilePath As String = Common.GetConfigFilePath(sErrMsgIn) & Path.DirectorySeparatorChar & sFilename
            If sErrMsgIn.Length > 0 Then Throw New Exception(sErrMsgIn)

            'load config file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument, oXMLNodeList As XmlNodeList
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sConfigFilePath)
            'find routine node in doc
            sProcessingInfo = "Finding Routines node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName("Routines")
            If oXMLNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
            'find routine node and retrieve the child nodes
            sProcessingInfo = "Reading instance/app combinations"
            Dim oXMLRoutinesNode As XmlNode = oXMLNodeList(0), oXMLRoutineChildNodeList As XmlNodeList, oXMLRoutineChildNode As XmlNode, bNodeFound As Boolean = False
            'locate routine node based on routine name
            oXMLRoutineChildNodeList = oXMLRoutinesNode.ChildNodes
            ' Removing the child inside the counted loop is allowed only because Exit For follows
            ' straight away. The live ChildNodes list shrinks after RemoveChild, and later indexes
            ' would shift.
            For iNode As Integer = 0 To oXMLRoutineChildNodeList.Count - 1
                oXMLRoutineChildNode = oXMLRoutineChildNodeList(iNode)
                If oXMLRoutineChildNode.NodeType = XmlNodeType.Element Then
                    If oXMLRoutineChildNode.Name.ToUpper = sRoutineName.ToUpper Then
                        oXMLRoutinesNode.RemoveChild(oXMLRoutineChildNode)
                        bNodeFound = True
                        Exit For
                    End If
                End If
            Next iNode

            ' The file is written only when something was removed, so a missing routine leaves the
            ' file and its timestamp unchanged.
            If bNodeFound = True Then
                'save config file changes
                sProcessingInfo = "Saving changes to the XML document"
                oXMLDoc.Save(sConfigFilePath)
            End If
            Return True
        Catch ex As Exception
            sErrors = "Error attempting to remove routine node from config file: " _
                    & sProcessingInfo & "; " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Removes one argument of a published routine from PublishRoutines.config. bInput selects the
    ''' InArgs collection with its InArg children, or the OutArgs collection with its OutArg
    ''' children. iArgIndex is the zero-based position among those argument elements. Returns True
    ''' after saving, and False with the step and message on error.
    ''' </summary>
    Friend Shared Function RemoveRoutineArgNode(ByVal sRoutineName As String, ByVal bInput As Boolean, ByVal iArgIndex As Integer, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty

        Try
            'build file path
            Dim sFilename As String = String.Empty
            ' The file name is fixed here; the caller does not supply it.
            Dim sConfigFilePath As String = Common.GetConfigFilePath(sFilename) & Path.DirectorySeparatorChar & "PublishRoutines.config"
            'load routine details file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument

            Dim sArgCollectionNodeName As String = String.Empty
            Dim sArgNodeName As String = String.Empty
            If bInput = True Then
                'input args node name
                sArgCollectionNodeName = "InArgs"
                sArgNodeName = "InArg"
            Else
                'output args node name
                sArgCollectionNodeName = "OutArgs"
                sArgNodeName = "OutArg"
            End If

            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sConfigFilePath)

            ' An index of -1 or below skips the removal, but the loaded document is still saved at
            ' the end.
            If iArgIndex > -1 Then
                sProcessingInfo = "Locating routine argument node"
                Dim oXMLRoutineArgCollectionNode As XmlNode, oXMLRoutineArgChildNodeList As XmlNodeList, oXMLRoutineArgNode As XmlNode, iIndex As Integer = 0
                ' The XPath step uses the routine name as given and matches case exactly, unlike
                ' the ToUpper loops used elsewhere. If the routine or its collection is missing,
                ' the result is Nothing and the next line throws, so the error is reported and
                ' nothing is saved.
                oXMLRoutineArgCollectionNode = oXMLDoc.SelectSingleNode("//Routines/" & sRoutineName & "/" & sArgCollectionNodeName)
                oXMLRoutineArgChildNodeList = oXMLRoutineArgCollectionNode.ChildNodes
                For Each oXMLRoutineArgNode In oXMLRoutineArgChildNodeList
                    ' Only elements whose trimmed name is InArg or OutArg, ignoring case, advance
                    ' the count. For example, with children InArg, comment, InArg and iArgIndex 1,
                    ' the second InArg is removed.
                    If oXMLRoutineArgNode.NodeType = XmlNodeType.Element AndAlso oXMLRoutineArgNode.Name.Trim.ToUpper = sArgNodeName.ToUpper Then
                        If iIndex = iArgIndex Then
                            ' RemoveChild changes the list being enumerated. Exit For stops the
                            ' For Each at once, so the loop does not continue over the changed
                            ' list.
                            oXMLRoutineArgCollectionNode.RemoveChild(oXMLRoutineArgNode)
                            Exit For
                        End If
                        iIndex += 1
                    End If
                Next
            End If

            'save config file changes
            sProcessingInfo = "Saving XML file"
            oXMLDoc.Save(sConfigFilePath)
            Return True
        Catch ex As Exception
            sErrors = sProcessingInfo & "; " & ex.Message
        End Try
    End Function
#End Region

#Region "Run Tests page"
    ''' <summary>
    ''' Reads the text of every element under the first TestCases element in TestRoutines.config and
    ''' returns the texts as a list. The list is sorted when it holds more than one item. Errors are
    ''' shown in a message box rather than through sErrors, and the list gathered so far, usually
    ''' empty, is returned.
    ''' </summary>
    Friend Shared Function GetTestCaseNamesFromConfig(ByRef sErrors As String) As ArrayList
        Dim sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty
        Dim oTestCasesList As New ArrayList

        Try
            'locate test routines config file
            Dim sConfigFilePath As String = Common.GetConfigFilePath(sErrMsgIn) & Path.DirectorySeparatorChar & "TestRoutines.config"
            If sErrMsgIn.Length > 0 Then Throw New Exception(sErrMsgIn)

            'load routines file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument, oXMLNodeList As XmlNodeList, oXMLNode As XmlNode
            ' Whitespace is kept in the test-case methods, so ChildNodes contains whitespace text
            ' nodes. The loops filter them out by checking NodeType.
            oXMLDoc.PreserveWhitespace = True
            oXMLDoc.Load(sConfigFilePath)
            'find testcases node in doc
            sProcessingInfo = "Finding TestCases node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName("TestCases")
            If oXMLNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
            'get the testcase nodes
            oXMLNode = oXMLNodeList(0)
            sProcessingInfo = "Looking for existing source file entries"
            Dim oXMLTCChildNodeList As XmlNodeList = oXMLNode.ChildNodes, oXMLTCChildNode As XmlNode
            For iNode As Integer = 0 To oXMLTCChildNodeList.Count - 1
                oXMLTCChildNode = oXMLTCChildNodeList(iNode)
                If oXMLTCChildNode.NodeType = XmlNodeType.Element Then
                    ' Test cases are identified by the text inside their elements, unlike apps and
                    ' settings, which are identified by element name.
                    oTestCasesList.Add(oXMLTCChildNode.InnerText)
                End If
            Next iNode

            If oTestCasesList.Count > 1 Then
                sProcessingInfo = "Sorting list of test cases"
                ' The comparer's code is not in this class. It is built with the argument False
                ' and is only used when there are at least two items to order.
                oTestCasesList.Sort(New SimpleStringComparer(False))
            End If
        Catch ex As Exception
            MessageBox.Show("Error filling Test Cases drop-down: " & sProcessingInfo & "; " & ex.Message)
        End Try
        Return oTestCasesList
    End Function
    ''' <summary>
    ''' Groups a test case name with the outcome flag and error text of an add-test-case action.
    ''' </summary>
    Friend Structure TRAddTestCaseReturnStruct
        Dim TestCaseName As String, SaveProcessed As Boolean, Errors As String
    End Structure
    ''' <summary>
    ''' Registers a test case in TestRoutines.config, if no entry with the same text exists, and
    ''' then writes a new parameter file for it under the data root. Returns True when both steps
    ''' finish, and False with the step and message when either throws.
    ''' </summary>
    Friend Shared Function AddNewTestCaseNode(ByVal sTestCaseName As String, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty
        Try
            sProcessingInfo = "Getting path to config file directory"
            'locate test routines config file
            Dim sConfigFilePath As String = Common.GetConfigFilePath(sErrMsgIn) & Path.DirectorySeparatorChar & "TestRoutines.config"
            If sErrMsgIn.Length > 0 Then Throw New Exception(sErrMsgIn)

            'load routines file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument, oXMLNodeList As XmlNodeList, oXMLNode As XmlNode
            oXMLDoc.PreserveWhitespace = True
            oXMLDoc.Load(sConfigFilePath)
            'find testcases node in doc
            sProcessingInfo = "Finding TestCases node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName("TestCases")
            If oXMLNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
            'get the testcase nodes
            oXMLNode = oXMLNodeList(0)
            sProcessingInfo = "Looking for existing test case entries"
            Dim bErr As Boolean = False, oXMLTCChildNodeList As XmlNodeList = oXMLNode.ChildNodes, oXMLTCChildNode As XmlNode
            For iNode As Integer = 0 To oXMLTCChildNodeList.Count - 1
                oXMLTCChildNode = oXMLTCChildNodeList(iNode)
                ' The stored text is trimmed and upper-cased, but the argument is only
                ' upper-cased. A stored " Alpha " therefore matches "alpha", while an argument of
                ' "alpha " matches nothing and leads to a second entry.
                If oXMLTCChildNode.NodeType = XmlNodeType.Element AndAlso oXMLTCChildNode.InnerText.Trim.ToUpper = sTestCaseName.ToUpper Then
                    bErr = True
                    Exit For
                End If
            Next iNode

            If bErr = False Then
                'create new xml doc for the testcase node to insert
                Dim oXMLDocNode As New Xml.XmlDocument
                ' The name is placed inside the element as raw markup text. A name containing
                ' markup characters such as "<" makes LoadXml throw, and the method reports it.
                oXMLDocNode.LoadXml("<TestCase>" & sTestCaseName & "</TestCase>")

                sProcessingInfo = "Adding new XML node to document"
                oXMLNode.AppendChild(oXMLDoc.ImportNode(oXMLDocNode.DocumentElement, True))
                'save changes
                sProcessingInfo = "Saving changes to the XML document"
                ' When the entry already existed, bErr is True and this save is skipped, so
                ' TestRoutines.config is left untouched.
                oXMLDoc.Save(sConfigFilePath)
            End If

            sProcessingInfo = "Getting home directory location from the registry"
            ' Data root plus separator. The parameter file goes to Development, then TestCases,
            ' then the test case name with an .xml extension.
            Dim sDataHome As String = Common.GetRootDataDirectory(sErrMsgIn) & Path.DirectorySeparatorChar

            sProcessingInfo = "Creating file to store the input parameters for the test case"
            sConfigFilePath = sDataHome & "Development" & Path.DirectorySeparatorChar & "TestCases" & Path.DirectorySeparatorChar & sTestCaseName & ".xml"
            oXMLDoc = New XmlDocument
            ' The template has one InputParam placeholder. It is written whether or not the config
            ' entry already existed, so an existing parameter file with this name is replaced by
            ' the template.
            oXMLDoc.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?><Configuration><InputParams><InputParam /></InputParams></Configuration>")
            oXMLDoc.SelectSingleNode("//Configuration/InputParams/InputParam").InnerText = "Change this input parameter"
            ' The TestCases directory must already exist, because XmlDocument.Save does not create
            ' folders. If the save fails here, the TestRoutines.config entry from above stays
            ' saved.
            oXMLDoc.Save(sConfigFilePath)
            Return True
        Catch ex As Exception
            sErrors = "Error attempting to add new test case node to config file: " _
                & sProcessingInfo & "; " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Deletes the test case's parameter file, if it exists, and then removes the first matching
    ''' TestCases entry from TestRoutines.config. Returns True whether or not either was present,
    ''' and False with a message on a blank name or an error.
    ''' </summary>
    Friend Shared Function RemoveTestCaseNode(ByVal sTestCaseName As String, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty
        If sTestCaseName Is Nothing Then sTestCaseName = String.Empty
        If sTestCaseName.Length = 0 Then
            sErrors = "Test Case name cannot be blank"
            Exit Function
        End If

        Try
            Dim sConfigFilePath As String = String.Empty
            sProcessingInfo = "Getting home directory location from the registry"
            Dim sDataHome As String = Common.GetRootDataDirectory(sErrMsgIn) & Path.DirectorySeparatorChar

            sProcessingInfo = "Deleting file holding test case input parameters"
            sConfigFilePath = sDataHome & "Development" & Path.DirectorySeparatorChar & "TestCases" & Path.DirectorySeparatorChar & sTestCaseName & ".xml"
            ' The file is deleted before the config is edited. If the config step then fails, the
            ' file is already gone while the entry remains.
            If File.Exists(sConfigFilePath) = True Then
                File.Delete(sConfigFilePath)
            End If

            sProcessingInfo = "Getting path to config file directory"
            'locate test routines config file
            sConfigFilePath = Common.GetConfigFilePath(sErrMsgIn) & Path.DirectorySeparatorChar & "TestRoutines.config"
            If sErrMsgIn.Length > 0 Then Throw New Exception(sErrMsgIn)

            'load routines file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument, oXMLNodeList As XmlNodeList, oXMLNode As XmlNode
            oXMLDoc.PreserveWhitespace = True
            oXMLDoc.Load(sConfigFilePath)
            'find testcases node in doc
            sProcessingInfo = "Finding TestCases node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName("TestCases")
            If oXMLNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
            'get the testcase nodes
            oXMLNode = oXMLNodeList(0)
            sProcessingInfo = "Looking for existing test case entries"
            Dim bErr As Boolean = False, oXMLTCChildNodeList As XmlNodeList = oXMLNode.ChildNodes, oXMLTCChildNode As XmlNode
            For iNode As Integer = 0 To oXMLTCChildNodeList.Count - 1
                oXMLTCChildNode = oXMLTCChildNodeList(iNode)
                ' The same match rule as in AddNewTestCaseNode applies: the stored text is trimmed
                ' and upper-cased, and the argument is upper-cased but not trimmed.
                If oXMLTCChildNode.NodeType = XmlNodeType.Element AndAlso oXMLTCChildNode.InnerText.Trim.ToUpper = sTestCaseName.ToUpper Then
                    bErr = True
                    ' Only the first matching entry is removed, and Exit For stops the loop before
                    ' the live list shifts.
                    oXMLNode.RemoveChild(oXMLTCChildNode)
                    Exit For
                End If
            Next iNode

            If bErr = True Then
                'save changes
                sProcessingInfo = "Saving changes to the XML document"
                oXMLDoc.Save(sConfigFilePath)
            End If
            Return True

        Catch ex As Exception
            sErrors = "Error attempting to remove test case node from config file: " _
                & sProcessingInfo & "; " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Appends a new InputParam element with the given text to the end of a test case's parameter
    ''' file and saves. A null value is stored as an empty element. Returns True on success, and
    ''' False with a message on a blank name, a missing file or an error.
    ''' </summary>
    Friend Shared Function AddNewTestCaseParamNode(ByVal sTestCaseName As String, ByVal sInputParamValue As String, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty
        Try
            If sTestCaseName Is Nothing Then sTestCaseName = String.Empty
            If sTestCaseName.Length = 0 Then
                Throw New Exception("Test Case name cannot be blank")
            End If
            If sInputParamValue Is Nothing Then sInputParamValue = String.Empty
            Dim sConfigFilePath As String = String.Empty

            sProcessingInfo = "Getting home directory location from the registry"
            Dim sDataHome As String = Common.GetRootDataDirectory(sErrMsgIn) & Path.DirectorySeparatorChar

            sConfigFilePath = sDataHome & "Development" & Path.DirectorySeparatorChar & "TestCases" & Path.DirectorySeparatorChar & sTestCaseName & ".xml"
            'load testcases file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument
            oXMLDoc.PreserveWhitespace = True
            oXMLDoc.Load(sConfigFilePath)

            sProcessingInfo = "Adding new XML node to document"
            ' XPath from the document root. The parameter file must have
            ' Configuration/InputParams, or oXMLNode is Nothing and the append below throws.
            Dim oXMLNode As XmlNode = oXMLDoc.SelectSingleNode("//Configuration/InputParams"), oXMLDocNode As XmlDocument
            'create new param node
            oXMLDocNode = New Xml.XmlDocument
            oXMLDocNode.LoadXml("<InputParam />")
            ' Setting InnerText escapes markup characters, so any value text is stored safely,
            ' unlike the names built into markup strings elsewhere.
            oXMLDocNode.SelectSingleNode("//InputParam").InnerText = sInputParamValue
            'add param node to parent's nodelist
            oXMLNode.AppendChild(oXMLDoc.ImportNode(oXMLDocNode.DocumentElement, True))
            'save changes
            oXMLDoc.Save(sConfigFilePath)
            Return True
        Catch ex As Exception
            sErrors = "Error attempting to add new input param node to config file: " _
                & sProcessingInfo & "; " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Removes the InputParam at zero-based position iIndex among the element children of
    ''' InputParams; whitespace nodes are not counted. Example: with elements A, B, C and iIndex 1,
    ''' B is removed. An index with no element returns False with a not-found message.
    ''' </summary>
    Friend Shared Function RemoveTestCaseParamNode(ByVal sTestCaseName As String, ByVal iIndex As Integer, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty
        Try
            If sTestCaseName Is Nothing Then sTestCaseName = String.Empty
            If sTestCaseName.Length = 0 Then
                Throw New Exception("Test Case name cannot be blank")
            End If
            Dim sConfigFilePath As String = String.Empty

            sProcessingInfo = "Getting home directory location from the registry"
            Dim sDataHome As String = Common.GetRootDataDirectory(sErrMsgIn) & Path.DirectorySeparatorChar

            sConfigFilePath = sDataHome & "Development" & Path.DirectorySeparatorChar & "TestCases" & Path.DirectorySeparatorChar & sTestCaseName & ".xml"
            'load testcases file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument
            oXMLDoc.PreserveWhitespace = True
            oXMLDoc.Load(sConfigFilePath)

            sProcessingInfo = "Adding new XML node to document"
            Dim oXMLNode As XmlNode = oXMLDoc.SelectSingleNode("//Configuration/InputParams"), oXMLChildNodeList As XmlNodeList
            oXMLChildNodeList = oXMLNode.ChildNodes

            Dim bErr As Boolean = False, iChildNodeCount As Integer = 0
            ' iChildNodeCount counts elements only. It is compared before it is incremented, so
            ' the first element is position 0.
            For iNode As Integer = 0 To oXMLChildNodeList.Count - 1
                If oXMLChildNodeList(iNode).NodeType = XmlNodeType.Element Then
                    If iChildNodeCount = iIndex Then
                        ' Exit For follows straight after the removal, because the live ChildNodes
                        ' list shrinks and the loop bound was fixed when the loop started.
                        oXMLNode.RemoveChild(oXMLChildNodeList(iNode))
                        bErr = True
                        Exit For
                    Else
                        iChildNodeCount += 1
                    End If
                End If
            Next
            ' A negative or too-large index ends here without saving.
            If bErr = False Then
                sErrors = "Unable to locate input param node in config file"
                Exit Function
            End If

            'save config file changes
            sProcessingInfo = "Saving changes to config file"
            oXMLDoc.Save(sConfigFilePath)
            Return True
        Catch ex As Exception
            sErrors = "Error attempting to remove input param node from config file: " _
                & sProcessingInfo & "; " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Moves the InputParam at zero-based element position iIndex within InputParams to the
    ''' position named by iPositionChange, and saves. The chosen node is taken out first, and the
    ''' remaining elements, kept in order in oNodesNotMoved, serve as anchors for putting it back.
    ''' Returns False with a message when the index matches no element.
    ''' </summary>
    Friend Shared Function RepositionTestCaseParamNode(ByVal sTestCaseName As String, _
        ByVal iIndex As Integer, ByVal iPositionChange As MovePositionEnum, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty
        Try
            If sTestCaseName Is Nothing Then sTestCaseName = String.Empty
            If sTestCaseName.Length = 0 Then
                Throw New Exception("Test Case name cannot be blank")
            End If
            Dim sConfigFilePath As String = String.Empty

            sProcessingInfo = "Getting home directory location from the registry"
            Dim sDataHome As String = Common.GetRootDataDirectory(sErrMsgIn) & Path.DirectorySeparatorChar

            sConfigFilePath = sDataHome & "Development" & Path.DirectorySeparatorChar & "TestCases" & Path.DirectorySeparatorChar & sTestCaseName & ".xml"
            'load testcases file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument
            oXMLDoc.PreserveWhitespace = True
            oXMLDoc.Load(sConfigFilePath)

            sProcessingInfo = "Finding select node in document"
            Dim oXMLNode As XmlNode = oXMLDoc.SelectSingleNode("//Configuration/InputParams"), oXMLChildNodeList As XmlNodeList
            Dim iChildNodeCount As Integer, oSelectedNode As XmlNode
            oXMLChildNodeList = oXMLNode.ChildNodes
            iChildNodeCount = oXMLChildNodeList.Count

            ' bErr means the selected node was found. oNodesNotMoved keeps every other element in
            ' document order, so its indexes shift down by one after the selected position.
            Dim bErr As Boolean = False, iCount As Integer = 0
            Dim oNodesNotMoved As New ArrayList

            'iterate through nodes to find select node - need to know position in order to swap nodes
            For iNode As Integer = 0 To iChildNodeCount - 1
                If oXMLChildNodeList(iNode).NodeType = XmlNodeType.Element Then
                    ' iCount advances for the selected element too. This keeps iCount equal to the
                    ' element position, so later elements are still compared correctly.
                    If iCount = iIndex Then
                        oSelectedNode = oXMLChildNodeList(iNode)
                        bErr = True
                    Else
                        oNodesNotMoved.Add(oXMLChildNodeList(iNode))
                    End If
                    iCount += 1
                End If
            Next

            If bErr = False Then
                sErrors = "Unable to locate input param node in config file"
                Exit Function
            End If

            sProcessingInfo = "Removing selected node from document"
            ' The node is removed before it is inserted again. The anchors in oNodesNotMoved are
            ' still in the document, so the InsertBefore and InsertAfter calls below have valid
            ' reference nodes.
            oXMLNode.RemoveChild(oSelectedNode)

            sProcessingInfo = "Inserting node in at specified position"
            ' First inserts before the first child, which may be a whitespace node; the moved
            ' element still becomes the first element. When it was the only element, it is simply
            ' appended back.
            If iPositionChange = MovePositionEnum.First Then
                If oNodesNotMoved.Count > 0 Then oXMLNode.InsertBefore(oSelectedNode, oXMLNode.FirstChild) Else oXMLNode.AppendChild(oSelectedNode)
            ElseIf iPositionChange = MovePositionEnum.Last Then
                If oNodesNotMoved.Count > 0 Then oXMLNode.InsertAfter(oSelectedNode, oXMLNode.LastChild) Else oXMLNode.AppendChild(oSelectedNode)
            ElseIf iPositionChange = MovePositionEnum.UpOne Then
                ' UpOne: oNodesNotMoved(iIndex - 1) is the element that came just before the
                ' selected one. Example: with A, B, C, D and iIndex 2 (C), the list is A, B, D and
                ' the anchor is B, giving A, C, B, D. At iIndex 0 the node goes back to the front.
                If oNodesNotMoved.Count > 0 Then
                    If iIndex >= 1 Then
                        oXMLNode.InsertBefore(oSelectedNode, CType(oNodesNotMoved(iIndex - 1), XmlNode))
                    Else
                        oXMLNode.InsertBefore(oSelectedNode, oXMLNode.FirstChild)
                    End If
                Else
                    oXMLNode.AppendChild(oSelectedNode)
                End If
            ElseIf iPositionChange = MovePositionEnum.DownOne Then
                ' DownOne: oNodesNotMoved(iIndex) is the element that came just after the selected
                ' one. Example: with A, B, C, D and iIndex 2, the list is A, B, D, the anchor is
                ' D, and the result is A, B, D, C. The last element has no follower, so it goes
                ' after the last child.
                If oNodesNotMoved.Count > 0 Then
                    If oNodesNotMoved.Count > iIndex Then
                        oXMLNode.InsertAfter(oSelectedNode, CType(oNodesNotMoved(iIndex), XmlNode))
                    Else
                        oXMLNode.InsertAfter(oSelectedNode, oXMLNode.LastChild)
                    End If
                Else
                    oXMLNode.AppendChild(oSelectedNode)
                End If
            End If

            'save config file changes
            sProcessingInfo = "Saving changes to config file"
            oXMLDoc.Save(sConfigFilePath)
            Return True
        Catch ex As Exception
            sErrors = "Error attempting to reposition input param node in config file: " _
                & sProcessingInfo & "; " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns the text of the InputParam at zero-based element position iIndex. When the index
    ''' matches nothing or an error occurs, an empty string is returned and sErrors is set. An empty
    ''' return alone therefore does not show failure; callers must check sErrors.
    ''' </summary>
    Friend Shared Function GetTestCaseParamVal(ByVal sTestCaseName As String, ByVal iIndex As Integer, ByRef sErrors As String) As String
        Dim sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty, sVal As String = String.Empty
        Try
            If sTestCaseName Is Nothing Then sTestCaseName = String.Empty
            If sTestCaseName.Length = 0 Then
                Throw New Exception("Test Case name cannot be blank")
            End If
            Dim sConfigFilePath As String = String.Empty

            sProcessingInfo = "Getting home directory location from the registry"
            Dim sDataHome As String = Common.GetRootDataDirectory(sErrMsgIn) & Path.DirectorySeparatorChar

            sConfigFilePath = sDataHome & "Development" & Path.DirectorySeparatorChar & "TestCases" & Path.DirectorySeparatorChar & sTestCaseName & ".xml"
            'load testcases file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument
            oXMLDoc.PreserveWhitespace = True
            oXMLDoc.Load(sConfigFilePath)

            sProcessingInfo = "Finding selected node in document"
            Dim oXMLNode As XmlNode = oXMLDoc.SelectSingleNode("//Configuration/InputParams"), oXMLChildNodeList As XmlNodeList
            Dim iChildNodeCount As Integer
            oXMLChildNodeList = oXMLNode.ChildNodes
            iChildNodeCount = oXMLChildNodeList.Count

            Dim bErr As Boolean = False, iCount As Integer = 0
            'iterate through nodes to find selected node
            For iNode As Integer = 0 To iChildNodeCount - 1
                ' Whitespace nodes kept by PreserveWhitespace are skipped, so iIndex counts
                ' elements only.
                If oXMLChildNodeList(iNode).NodeType = XmlNodeType.Element Then
                    If iCount = iIndex Then
                        sVal = oXMLChildNodeList(iNode).InnerText
                        bErr = True
                        Exit For
                    End If
                    iCount += 1
                End If
            Next

            If bErr = False Then
                sErrors = "Unable to locate input param node in config file"
            End If

        Catch ex As Exception
            sErrors = "Error attempting to get value of input param node in config file: " _
                & sProcessingInfo & "; " & ex.Message
        End Try
        Return sVal
    End Function
    ''' <summary>
    ''' Replaces the text of the InputParam at zero-based element position iIndex and saves. A null
    ''' value is stored as empty text. Returns True when the element was found and saved, and False
    ''' with a message when the index matches nothing or an error occurs.
    ''' </summary>
    Friend Shared Function SaveTestCaseParamVal(ByVal sTestCaseName As String, ByVal iIndex As Integer, ByVal sVal As String, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty
        Try
            If sTestCaseName Is Nothing Then sTestCaseName = String.Empty
            If sTestCaseName.Length = 0 Then
                Throw New Exception("Test Case name cannot be blank")
            End If
            If sVal Is Nothing Then sVal = String.Empty
            Dim sConfigFilePath As String = String.Empty

            sProcessingInfo = "Getting home directory location from the registry"
            Dim sDataHome As String = Common.GetRootDataDirectory(sErrMsgIn) & Path.DirectorySeparatorChar

            sConfigFilePath = sDataHome & "Development" & Path.DirectorySeparatorChar & "TestCases" & Path.DirectorySeparatorChar & sTestCaseName & ".xml"
            'load testcases file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument
            oXMLDoc.PreserveWhitespace = True
            oXMLDoc.Load(sConfigFilePath)

            sProcessingInfo = "Finding selected node in document"
            Dim oXMLNode As XmlNode = oXMLDoc.SelectSingleNode("//Configuration/InputParams"), oXMLChildNodeList As XmlNodeList
            Dim iChildNodeCount As Integer
            oXMLChildNodeList = oXMLNode.ChildNodes
            iChildNodeCount = oXMLChildNodeList.Count

            Dim bErr As Boolean = False, iCount As Integer = 0
            'iterate through nodes to find selected node
            For iNode As Integer = 0 To iChildNodeCount - 1
                If oXMLChildNodeList(iNode).NodeType = XmlNodeType.Element Then
                    If iCount = iIndex Then
                        oXMLChildNodeList(iNode).InnerText = sVal
                        bErr = True

                        'save config file changes
                        sProcessingInfo = "Saving changes to config file"
                        ' The save happens inside the loop and only on a match, so an index that
                        ' is not found never rewrites the file.
                        oXMLDoc.Save(sConfigFilePath)

                        Exit For
                    End If
                    iCount += 1
                End If
            Next

            If bErr = False Then
                sErrors = "Unable to locate input param node in config file"
                Exit Function
            End If

            Return True
        Catch ex As Exception
            sErrors = "Error attempting to change value of input param node in config file: " _
                & sProcessingInfo & "; " & ex.Message
        End Try
    End Function
#End Region

#Region "Add Source Code File page"
    ''' <summary>
    ''' Fixed list of the three interface names offered for routine source files, in a fixed order.
    ''' </summary>
    Friend Shared Function GetRoutineInterfaceNames() As ArrayList
        Dim alInterfaceNames As New ArrayList
        alInterfaceNames.Add("IBasicRoutineRun1")
        alInterfaceNames.Add("IBasicServerOp1")
        alInterfaceNames.Add("IBasicSessionOp1")
        Return alInterfaceNames
    End Function

    ''' <summary>
    ''' Tag names that user-chosen names must not take. Each entry is stored in upper case, so
    ''' callers should upper-case a candidate before looking it up.
    ''' </summary>
    Friend Shared Function GetReservedXMLTagNames() As ArrayList
        Dim oTagList As New ArrayList
        'list exception tag names here - must use upper case
        oTagList.Add("Configuration".ToUpper)
        oTagList.Add("General".ToUpper)
        oTagList.Add("Inst1".ToUpper)
        oTagList.Add("Inst2".ToUpper)
        oTagList.Add("Instances".ToUpper)
        oTagList.Add("Internal".ToUpper)

        oTagList.Add("Routine".ToUpper)
        oTagList.Add("Routines".ToUpper)
        oTagList.Add("Uncommon".ToUpper)
        oTagList.Add("DotNetVersions".ToUpper)
        oTagList.Add("PreferredDotNetVersion".ToUpper)
        oTagList.Add("SourceEntries".ToUpper)
        oTagList.Add("RoutineFileExtensions".ToUpper)
        oTagList.Add("OtherReferenceDirectories".ToUpper)
        oTagList.Add("ReferenceFileFilter".ToUpper)
        oTagList.Add("DefaultReferences".ToUpper)

        oTagList.Add("Descr".ToUpper)
        oTagList.Add("Status".ToUpper)
        oTagList.Add("Privacy".ToUpper)
        oTagList.Add("InArgs".ToUpper)
        oTagList.Add("InArg".ToUpper)
        oTagList.Add("OutArgs".ToUpper)
        oTagList.Add("OutArg".ToUpper)
        oTagList.Add("Name".ToUpper)
        oTagList.Add("Descr".ToUpper)
        Return oTagList
    End Function

    ''' <summary>
    ''' The three library file names that every new source entry references. AddNewSourceNameNode
    ''' turns each into a full path.
    ''' </summary>
    Friend Shared Function GetRequiredRoutineReferences() As ArrayList
        Dim oReferenceList As New ArrayList
        oReferenceList.Add("LanviTra.dll")
        oReferenceList.Add("CTSHost.dll")
        oReferenceList.Add("CyleRia.dll")
        Return oReferenceList
    End Function

    ''' <summary>
    ''' Groups the source file name, the source, binary and template directories, and the outcome of
    ''' an add-source action.
    ''' </summary>
    Friend Structure AddSourceFileReturnStruct
        Dim SourceFileName As String, SourceDirectory As String, BinaryDirectory As String, TemplateDirectory As String, SaveProcessed As Boolean, Errors As String
    End Structure

    ''' <summary>
    ''' Adds a source entry, with its binary file name and a reference list, under the first
    ''' SourceEntries element of the given config file, unless a child with that exact name already
    ''' exists. The reference list also takes the comma-separated DefaultReferences text from the
    ''' same file. Returns True when added or already present, and False with a message on blank
    ''' input or error.
    ''' </summary>
    Friend Shared Function AddNewSourceNameNode(ByVal sFilename As String, ByVal sSourceName As String, ByVal sBinaryName As String, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty
        If sFilename Is Nothing Then sFilename = String.Empty
        If sSourceName Is Nothing Then sSourceName = String.Empty
        If sBinaryName Is Nothing Then sBinaryName = String.Empty

        If sFilename.Length = 0 Or sSourceName.Length = 0 Or sBinaryName.Length = 0 Then
            sErrors = "Config file name, source file name and binary file name cannot be blank"
            Exit Function
        End If

        Try
            'locate config file
            sProcessingInfo = "Getting CTSIPC_HOME registry value"
            ' Required references become full paths under the data root, for example <data
            ' root>\Development\Bin\LanviTra.dll. They come before the default references in the
            ' new entry.
            Dim oXMLNode As XmlNode, sBasePath As String = Common.GetRootDataDirectory(sErrMsgIn) & Path.DirectorySeparatorChar

            sProcessingInfo = "Getting list of required references"
            Dim oReferenceList As New ArrayList, oProcessingRefList As ArrayList = GetRequiredRoutineReferences, sReference As String
            If oReferenceList IsNot Nothing Then
                For Each sReference In oProcessingRefList
                    'build path to DLLs
                    oReferenceList.Add(String.Concat(sBasePath, "Development", Path.DirectorySeparatorChar, "Bin", Path.DirectorySeparatorChar, sReference))
                Next
            End If

            sProcessingInfo = "Determining config file path"
            ' The data root was read first, but its error string is the same sErrMsgIn checked on
            ' the next line, so a problem in either call surfaces here.
            Dim sConfigFilePath As String = Common.GetConfigFilePath(sErrMsgIn) & Path.DirectorySeparatorChar & sFilename
            If sErrMsgIn.Length > 0 Then Throw New Exception(sErrMsgIn)

            'load config file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument, oXMLNodeList As XmlNodeList, sDefaultReferences As String = String.Empty
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sConfigFilePath)
            'find default references node in doc
            sProcessingInfo = "Finding DefaultReferences node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName("DefaultReferences")
            If oXMLNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
            oXMLNode = oXMLNodeList(0)
            ' Only the first DefaultReferences element is read, and its whole InnerText is taken,
            ' including any nested element text.
            sDefaultReferences = oXMLNode.InnerText

            If sDefaultReferences IsNot Nothing Then
                ' Entries are split on commas and only whitespace-only entries are dropped; kept
                ' entries are not trimmed. For example, "a.dll, b.dll,," adds "a.dll" and "
                ' b.dll", with its leading space.
                Dim sDefRefArray() As String = sDefaultReferences.Split(","c), sDefRef As String
                For Each sDefRef In sDefRefArray
                    If sDefRef.Trim.Length > 0 Then oReferenceList.Add(sDefRef)
                Next
            End If

            'find source file node in doc
            sProcessingInfo = "Finding SourceEntries node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName("SourceEntries")
            If oXMLNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
            oXMLNode = oXMLNodeList(0)
            ' SelectSingleNode with a bare name looks for a direct child with exactly that name,
            ' and case matters. "File1" and "file1" are therefore different entries here, although
            ' RemoveSourceNameNode ignores case.
            Dim oXMLInstanceNode As XmlNode = oXMLNode.SelectSingleNode(sSourceName)

            ' An existing entry is left as it is and the method still returns True; its references
            ' are not refreshed.
            If oXMLInstanceNode Is Nothing Then
                'create new source entry node
                Dim sbNode As New StringBuilder
                sProcessingInfo = "Creating new XML node to be inserted into document"
                sbNode.AppendLine("<" & sSourceName & ">")
                sbNode.AppendLine("<BinaryFile>" & sBinaryName & "</BinaryFile>")
                sbNode.AppendLine("<References>")
                For Each sReference In oReferenceList
                    ' Each reference path is written into the markup as raw text. A path
                    ' containing "&" or "<" makes the LoadXml below throw, and the method reports
                    ' it.
                    sbNode.AppendLine("<Reference>" & sReference & "</Reference>")
                Next
                sbNode.AppendLine("</References>")
                sbNode.AppendLine("</" & sSourceName & ">")

                'create new xml doc from string to be used as node to insert
                sProcessingInfo = "Parsing XML for new XML node"
                Dim oXMLDocNode As New Xml.XmlDocument
                oXMLDocNode.LoadXml(sbNode.ToString)

                sProcessingInfo = "Adding new XML node to document"
                oXMLNode.AppendChild(oXMLDoc.ImportNode(oXMLDocNode.DocumentElement, True))

                sProcessingInfo = "Saving changes to the XML document"
                oXMLDoc.Save(sConfigFilePath)
            End If
            Return True
        Catch ex As Exception
            sErrors = "Error attempting to add new source entry node to config file: " _
                    & sProcessingInfo & "; " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Removes the first child of SourceEntries whose name matches, ignoring case, and saves only
    ''' when something was removed. Returns True whether or not the entry existed, and False with a
    ''' message on blank input or error.
    ''' </summary>
    Friend Shared Function RemoveSourceNameNode(ByVal sFilename As String, ByVal sSourceName As String, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty
        If sFilename Is Nothing Then sFilename = String.Empty
        If sSourceName Is Nothing Then sSourceName = String.Empty

        If sFilename.Length = 0 Or sSourceName.Length = 0 Then
            sErrors = "Config file name and source file name cannot be blank"
            Exit Function
        End If

        Try
            'locate config file
            sProcessingInfo = "Determining config file path"
            Dim sConfigFilePath As String = Common.GetConfigFilePath(sErrMsgIn) & Path.DirectorySeparatorChar & sFilename
            If sErrMsgIn.Length > 0 Then Throw New Exception(sErrMsgIn)

            'load config file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument, oXMLNodeList As XmlNodeList
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sConfigFilePath)
            'find source entries node in doc
            sProcessingInfo = "Finding SourceEntries node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName("SourceEntries")
            If oXMLNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
            'retrieve the source entry nodes
            sProcessingInfo = "Reading instance/app combinations"
            Dim oXMLInstanceNode As XmlNode = oXMLNodeList(0), oXMLInstanceChildNodeList As XmlNodeList, oXMLInstanceChildNode As XmlNode, bNodeFound As Boolean = False
            'locate source entry node based on source name
            oXMLInstanceChildNodeList = oXMLInstanceNode.ChildNodes
            For iInstan As Integer = 0 To oXMLInstanceChildNodeList.Count - 1
                oXMLInstanceChildNode = oXMLInstanceChildNodeList(iInstan)
                If oXMLInstanceChildNode.NodeType = XmlNodeType.Element Then
                    If oXMLInstanceChildNode.Name.ToUpper = sSourceName.ToUpper Then
                        oXMLInstanceNode.RemoveChild(oXMLInstanceChildNode)
                        bNodeFound = True
                        Exit For
                    End If
                End If
            Next iInstan

            If bNodeFound = True Then
                'save config file changes
                sProcessingInfo = "Saving changes to the XML document"
                oXMLDoc.Save(sConfigFilePath)
            End If
            Return True
        Catch ex As Exception
            sErrors = "Error attempting to remove source name node from config file: " _
                    & sProcessingInfo & "; " & ex.Message
        End Try
    End Function
#End Region

#Region "Publish Routines page"
    ''' <summary>
    ''' Appends a new routine element named sPubName under the Routines element of
    ''' PublishRoutines.config. It gets the children Descr, Status, Privacy, BFile, EFile, InArgs
    ''' and OutArgs, in that order, and the file is saved. Returns True on success, and False with
    ''' the step and message on error.
    ''' </summary>
    Friend Shared Function PubRtAddNewPub(ByVal sPubName As String, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty
        Try
            Dim sConfigFilePath As String = String.Empty
            Dim sFilePath As String = Common.GetConfigFilePath(sConfigFilePath) & Path.DirectorySeparatorChar & "PublishRoutines.config"

            'load config file into XML doc object
            sProcessingInfo = "Loading XML from " & sFilePath
            Dim oXMLDoc As New XmlDocument
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sFilePath)

            'insert routine node
            sProcessingInfo = "Appending routine publication node"
            'create new routine node
            Dim oNewRtNode As XmlNode
            ' CreateElement checks the name, so an invalid XML name throws here, before the
            ' document is changed.
            oNewRtNode = oXMLDoc.CreateElement(sPubName)
            'append routine node
            oXMLDoc.SelectSingleNode("//Routines").AppendChild(oNewRtNode)

            sProcessingInfo = "Appending publication description node"
            'create new description node
            Dim oNewRtDescrNode As XmlNode
            oNewRtDescrNode = oXMLDoc.CreateElement("Descr")
            'append description node
            oXMLDoc.SelectSingleNode("//Routines/" & sPubName).AppendChild(oNewRtDescrNode)

            sProcessingInfo = "Appending publication status node"
            'create new status node
            Dim oNewRtStatusNode As XmlNode
            oNewRtStatusNode = oXMLDoc.CreateElement("Status")
            ' New routines start with the stored Status "1", Privacy "priv", and both BFile and
            ' EFile "0".
            oNewRtStatusNode.InnerText = "1"
            'append status node
            oXMLDoc.SelectSingleNode("//Routines/" & sPubName).AppendChild(oNewRtStatusNode)

            sProcessingInfo = "Appending publication privacy node"
            'create new privacy node
            Dim oNewRtPrivacyNode As XmlNode
            oNewRtPrivacyNode = oXMLDoc.CreateElement("Privacy")
            oNewRtPrivacyNode.InnerText = "priv"
            'append privacy node
            oXMLDoc.SelectSingleNode("//Routines/" & sPubName).AppendChild(oNewRtPrivacyNode)

            sProcessingInfo = "Appending publication renders file node"
            'create new renders file node
            Dim oNewRtRendersFileNode As XmlNode
            oNewRtRendersFileNode = oXMLDoc.CreateElement("BFile")
            oNewRtRendersFileNode.InnerText = "0"
            'append renders file node
            oXMLDoc.SelectSingleNode("//Routines/" & sPubName).AppendChild(oNewRtRendersFileNode)

            sProcessingInfo = "Appending publication emails file node"
            'create new emails file node
            Dim oNewRtEmailsFileNode As XmlNode
            oNewRtEmailsFileNode = oXMLDoc.CreateElement("EFile")
            oNewRtEmailsFileNode.InnerText = "0"
            'append emails file node
            oXMLDoc.SelectSingleNode("//Routines/" & sPubName).AppendChild(oNewRtEmailsFileNode)

            sProcessingInfo = "Appending publication input arguments node"
            'create new input args node
            Dim oNewRtInArgsNode As XmlNode
            oNewRtInArgsNode = oXMLDoc.CreateElement("InArgs")
            'append input args node
            oXMLDoc.SelectSingleNode("//Routines/" & sPubName).AppendChild(oNewRtInArgsNode)

            sProcessingInfo = "Appending publication output arguments node"
            'create new output args node
            Dim oNewRtOutArgsNode As XmlNode
            oNewRtOutArgsNode = oXMLDoc.CreateElement("OutArgs")
            'append output args node
            oXMLDoc.SelectSingleNode("//Routines/" & sPubName).AppendChild(oNewRtOutArgsNode)

            sProcessingInfo = "Saving XML file"
            'save config file changes
            oXMLDoc.Save(sFilePath)
            Return True
        Catch ex As Exception
            sErrors = sProcessingInfo & "; " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Removes the first routine element under Routines whose name matches, ignoring case, and
    ''' saves. Unlike RemoveRoutineNameNode, it returns True only when a routine was removed; a
    ''' routine that is not found falls through to False with sErrors unchanged.
    ''' </summary>
    Friend Shared Function RemoveRoutinePubNode(ByVal sRoutineName As String, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty, sErrMsgIn As String = String.Empty
        If sRoutineName Is Nothing Then sRoutineName = String.Empty

        If sRoutineName.Length = 0 Then
            sErrors = "Routine name cannot be blank"
            Exit Function
        End If

        Try
            'locate config file
            sProcessingInfo = "Determining config file path"
            Dim sConfigFilePath As String = Common.GetConfigFilePath(sErrMsgIn) & Path.DirectorySeparatorChar & "PublishRoutines.config"
            If sErrMsgIn.Length > 0 Then Throw New Exception(sErrMsgIn)

            'load config file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument, oXMLNodeList As XmlNodeList, oXMLChildNode As XmlNode
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sConfigFilePath)
            'find routine node in doc
            sProcessingInfo = "Finding Routines node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName("Routines")
            If oXMLNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
            'find routine node and retrieve the child nodes
            sProcessingInfo = "Reading routine nodes"
            Dim oXMLRoutinesNode As XmlNode = oXMLNodeList(0), oXMLChildNodeList As XmlNodeList
            'locate child node based on routine name
            oXMLChildNodeList = oXMLRoutinesNode.ChildNodes
            For iNode As Integer = 0 To oXMLChildNodeList.Count - 1
                oXMLChildNode = oXMLChildNodeList(iNode)
                ' The save and the return happen inside the loop, so the live child list is never
                ' read again after RemoveChild.
                If oXMLChildNode.NodeType = XmlNodeType.Element AndAlso oXMLChildNode.Name.ToUpper = sRoutineName.ToUpper Then
                    oXMLRoutinesNode.RemoveChild(oXMLChildNode)
                    'save config file changes
                    sProcessingInfo = "Saving changes to the XML document"
                    oXMLDoc.Save(sConfigFilePath)
                    Return True
                End If
            Next iNode
        Catch ex As Exception
            sErrors = "Error attempting to remove routine node from config file: " _
                    & sProcessingInfo & "; " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Appends one InArg or OutArg element, chosen by bInput, with a Name child holding sArgName
    ''' and an empty Descr child. It goes to the end of the routine's InArgs or OutArgs collection,
    ''' and the file is saved. The new argument's zero-based index is the number of argument
    ''' elements that were there before.
    ''' </summary>
    Friend Shared Function PubRtAddNewArg(ByVal sPubName As String, ByVal sArgName As String, ByVal bInput As Boolean, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty
        Try
            Dim sConfigFilePath As String = String.Empty
            Dim sFilePath As String = Common.GetConfigFilePath(sConfigFilePath) & Path.DirectorySeparatorChar & "PublishRoutines.config"

            'load config file into XML doc object
            sProcessingInfo = "Loading XML from " & sFilePath
            Dim oXMLDoc As New XmlDocument

            Dim sArgCollectionNodeName As String = String.Empty
            Dim sArgNodeName As String = String.Empty
            If bInput = True Then
                'input args node name
                sArgCollectionNodeName = "InArgs"
                sArgNodeName = "InArg"
            Else
                'output args node name
                sArgCollectionNodeName = "OutArgs"
                sArgNodeName = "OutArg"
            End If

            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sFilePath)

            'create arg node
            sProcessingInfo = "Creating routine argument node"
            Dim oNewRtArgNode As XmlNode
            oNewRtArgNode = oXMLDoc.CreateElement(sArgNodeName)

            sProcessingInfo = "Appending arg name node"
            'create new name node
            Dim oNewRtArgNameNode As XmlNode
            oNewRtArgNameNode = oXMLDoc.CreateElement("Name")
            ' Set as InnerText, so the argument name is escaped and may contain any characters.
            oNewRtArgNameNode.InnerText = sArgName
            'append name node
            oNewRtArgNode.AppendChild(oNewRtArgNameNode)

            sProcessingInfo = "Appending arg description node"
            'create new description node
            Dim oNewRtArgDescrNode As XmlNode
            oNewRtArgDescrNode = oXMLDoc.CreateElement("Descr")
            'append description node
            oNewRtArgNode.AppendChild(oNewRtArgDescrNode)

            ' The XPath uses sPubName exactly as given. If the routine or collection is missing,
            ' SelectSingleNode returns Nothing, the append throws, and nothing is saved.
            sProcessingInfo = "Appending routine argument node"
            'append arg node
            oXMLDoc.SelectSingleNode("//Routines/" & sPubName & "/" & sArgCollectionNodeName).AppendChild(oNewRtArgNode)

            sProcessingInfo = "Saving XML file"
            'save config file changes
            oXMLDoc.Save(sFilePath)

            Return True
        Catch ex As Exception
            sErrors = sProcessingInfo & "; " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Replaces the whole InArgs or OutArgs collection of a routine with one argument element per
    ''' list entry, in list order, and saves. An empty list leaves an empty collection element.
    ''' </summary>
    Friend Shared Function PubRtReplaceArgs(ByVal sPubName As String, ByVal oArgList As List(Of Common.PublishedArgStruct), ByVal bInput As Boolean, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty
        Try
            Dim sConfigFilePath As String = String.Empty
            Dim sFilePath As String = Common.GetConfigFilePath(sConfigFilePath) & Path.DirectorySeparatorChar & "PublishRoutines.config"

            'load config file into XML doc object
            sProcessingInfo = "Loading XML from " & sFilePath
            Dim oXMLDoc As New XmlDocument

            Dim sArgCollectionNodeName As String = String.Empty
            Dim sArgNodeName As String = String.Empty
            If bInput = True Then
                'input args node name
                sArgCollectionNodeName = "InArgs"
                sArgNodeName = "InArg"
            Else
                'output args node name
                sArgCollectionNodeName = "OutArgs"
                sArgNodeName = "OutArg"
            End If

            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sFilePath)

            sProcessingInfo = "Identifying and removing routine argument collection node"
            Dim oArgCollectionNode As XmlNode = oXMLDoc.SelectSingleNode("//Routines/" & sPubName & "/" & sArgCollectionNodeName)
            ' The collection is removed rather than emptied one child at a time, so no live child
            ' list has to be walked while it changes.
            oXMLDoc.SelectSingleNode("//Routines/" & sPubName).RemoveChild(oArgCollectionNode)

            sProcessingInfo = "Re-appending routine argument collection node"
            ' The new collection is appended, so it becomes the routine's last child. Replacing
            ' InArgs, for example, moves it after OutArgs.
            oArgCollectionNode = oXMLDoc.CreateElement(sArgCollectionNodeName)
            oXMLDoc.SelectSingleNode("//Routines/" & sPubName).AppendChild(oArgCollectionNode)

            Dim oNewRtArgNameNode As XmlNode, oNewRtArgDescrNode As XmlNode, oNewRtArgNode As XmlNode
            ' Each entry becomes an InArg or OutArg element with Name and then Descr. The
            ' collection is looked up again on every pass, so it must be the first element with
            ' that path.
            For Each oArg As Common.PublishedArgStruct In oArgList
                sProcessingInfo = "Appending routine argument node"
                'create new name node
                oNewRtArgNameNode = oXMLDoc.CreateElement("Name")
                oNewRtArgNameNode.InnerText = oArg.Name
                'create new description node
                oNewRtArgDescrNode = oXMLDoc.CreateElement("Descr")
                oNewRtArgDescrNode.InnerText = oArg.Description
                'create arg node
                oNewRtArgNode = oXMLDoc.CreateElement(sArgNodeName)
                oNewRtArgNode.AppendChild(oNewRtArgNameNode)
                oNewRtArgNode.AppendChild(oNewRtArgDescrNode)
                oXMLDoc.SelectSingleNode("//Routines/" & sPubName & "/" & sArgCollectionNodeName).AppendChild(oNewRtArgNode)
            Next

            sProcessingInfo = "Saving XML file"
            'save config file changes
            oXMLDoc.Save(sFilePath)

            Return True
        Catch ex As Exception
            sErrors = sProcessingInfo & "; " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Saves a routine's editable fields and, when asked, one argument's Name and Descr to
    ''' PublishRoutines.config. bArgOnly skips the routine fields, and an iArgIndex of -1 or below
    ''' skips the argument. The file is saved in every successful case, even when both parts are
    ''' skipped.
    ''' </summary>
    Friend Shared Function PubRtSaveDetails(ByVal oRoutineStruct As Common.PublishedRoutineStruct, ByVal oArgStruct As Common.PublishedArgStruct, ByVal bInput As Boolean, ByVal iArgIndex As Integer, ByVal bArgOnly As Boolean, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty
        Try
            'build file path
            Dim sErrMsgIn As String = String.Empty
            Dim sConfigFilePath As String = Common.GetConfigFilePath(sErrMsgIn) & Path.DirectorySeparatorChar & "PublishRoutines.config"
            'load routine details file into XML doc object
            sProcessingInfo = "Loading XML from " & sConfigFilePath
            Dim oXMLDoc As New XmlDocument

            Dim sArgCollectionNodeName As String = String.Empty
            Dim sArgNodeName As String = String.Empty
            If bInput = True Then
                'input args node name
                sArgCollectionNodeName = "InArgs"
                sArgNodeName = "InArg"
            Else
                'output args node name
                sArgCollectionNodeName = "OutArgs"
                sArgNodeName = "OutArg"
            End If

            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sConfigFilePath)

            If bArgOnly = False Then
                'Set values for routine attributes
                sProcessingInfo = "Setting editable routine attribute node values"
                ' The routine's Descr, Status and Privacy elements must already exist. A missing
                ' element gives Nothing here, the write throws, and nothing is saved.
                oXMLDoc.SelectSingleNode("//Routines/" & oRoutineStruct.Name & "/Descr").InnerText = oRoutineStruct.Description
                oXMLDoc.SelectSingleNode("//Routines/" & oRoutineStruct.Name & "/Status").InnerText = oRoutineStruct.Status
                oXMLDoc.SelectSingleNode("//Routines/" & oRoutineStruct.Name & "/Privacy").InnerText = oRoutineStruct.Privacy
                ' BFile and EFile are never both "1". RendersFile takes priority, so a routine
                ' with both flags True is saved as BFile "1" and EFile "0".
                If oRoutineStruct.RendersFile = True Then
                    oXMLDoc.SelectSingleNode("//Routines/" & oRoutineStruct.Name & "/BFile").InnerText = "1"
                    oXMLDoc.SelectSingleNode("//Routines/" & oRoutineStruct.Name & "/EFile").InnerText = "0"
                ElseIf oRoutineStruct.EmailsFile = True Then
                    oXMLDoc.SelectSingleNode("//Routines/" & oRoutineStruct.Name & "/BFile").InnerText = "0"
                    oXMLDoc.SelectSingleNode("//Routines/" & oRoutineStruct.Name & "/EFile").InnerText = "1"
                Else
                    oXMLDoc.SelectSingleNode("//Routines/" & oRoutineStruct.Name & "/BFile").InnerText = "0"
                    oXMLDoc.SelectSingleNode("//Routines/" & oRoutineStruct.Name & "/EFile").InnerText = "0"
                End If
            End If

            If iArgIndex > -1 Then
                sProcessingInfo = "Setting routine argument attribute node values"
                Dim oRoutineArgNodeList As XmlNodeList, oRoutineArgNode As XmlNode
                Dim oRoutineArgChildNodeList As XmlNodeList, oRoutineArgChildNode As XmlNode, iIndex As Integer = 0
                ' The argument is found by counting InArg or OutArg elements, ignoring case,
                ' exactly as in RemoveRoutineArgNode, so the same index names the same argument in
                ' both methods.
                oRoutineArgNodeList = oXMLDoc.SelectSingleNode("//Routines/" & oRoutineStruct.Name & "/" & sArgCollectionNodeName).ChildNodes
                For Each oRoutineArgNode In oRoutineArgNodeList
                    If oRoutineArgNode.NodeType = XmlNodeType.Element AndAlso oRoutineArgNode.Name.Trim.ToUpper = sArgNodeName.ToUpper Then
                        If iIndex = iArgIndex Then
                            oRoutineArgChildNodeList = oRoutineArgNode.ChildNodes
                            For Each oRoutineArgChildNode In oRoutineArgChildNodeList
                                If oRoutineArgChildNode.NodeType = XmlNodeType.Element Then
                                    ' Only Name and Descr children are updated. Other children of
                                    ' the argument element are left unchanged, and a missing Name
                                    ' or Descr is not created.
                                    If oRoutineArgChildNode.Name.Trim.ToUpper = "Name".ToUpper Then
                                        oRoutineArgChildNode.InnerText = oArgStruct.Name
                                    ElseIf oRoutineArgChildNode.Name.Trim.ToUpper = "Descr".ToUpper Then
                                        oRoutineArgChildNode.InnerText = oArgStruct.Description
                                    End If
                                End If
                            Next
                            Exit For
                        End If
                        iIndex += 1
                    End If
                Next
            End If

            'save config file changes
            sProcessingInfo = "Saving XML file"
            oXMLDoc.Save(sConfigFilePath)

            Return True
        Catch ex As Exception
            sErrors = sProcessingInfo & "; " & ex.Message
        End Try
    End Function
#End Region

#Region "SendInstructions to Message Peer"
    ''' <summary>
    ''' Uploads the enabled published routines to the server as three payloads: private, shared and
    ''' public. Each payload is split into numbered chunks, and each chunk is posted in a small XML
    ''' envelope. Any failed post or any reply that is not "true" stops the upload at once, leaving
    ''' later chunks and payloads unsent. Returns True only after every chunk of all three payloads
    ''' has been accepted.
    ''' </summary>
    Friend Shared Function SyncRoutinesWithServer(ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty, bSuccess As Boolean, iChunksToSend As Integer, iChunkSize As Integer, iChunkIterator As Integer, iChunkStartPos As Integer

        Try
            Dim sErrMsgIn As String = String.Empty, sPayLoad As String = String.Empty, sRealm As String = String.Empty, sPubPayLoad As String = String.Empty
            Dim oMsgPeerSecureSettings As New Common.MsgPeerSecureSettingsStruct
            Dim oMsgSettings As New Common.MsgPeerSettingsStruct, sThisPayLoadVal As String = String.Empty, sUploadSubString As String = String.Empty, sPayLoadPL As String = String.Empty
            Dim sURL As String = String.Empty, sMsg As String = String.Empty
            Dim oXMLDocSend As New XmlDocument, oXMLDocRecv As New XmlDocument, sRetVal As String = String.Empty
            Dim oProxy As New WebProxy

            sProcessingInfo = "Assembling routine details for sync with server"
            ' The three payload strings are built first, from the current file contents. If
            ' building fails, no network call is made.
            If BuildRoutineStringsForSync(sPayLoad, sRealm, sPubPayLoad, sErrMsgIn) = False Then Throw New Exception(sErrMsgIn)

            'retrieve message peer settings from creds file
            sProcessingInfo = "Loading secure Message Peer settings from XML file"
            If FileCryptUtil.GetDecryptedMsgPeerSettings(oMsgPeerSecureSettings, sErrMsgIn) = False Then Throw New Exception(sErrMsgIn)

            'retrieve Message Peer settings from config file
            sProcessingInfo = "Loading Message Peer settings from XML file"
            ' After this, the URL is the base URL, the org code, the machine code and the sync
            ' page, joined with "/". The secure values come from the encrypted settings loaded
            ' above, the others from the config settings.
            If Common.GetMsgPeerConfigSettings(oMsgSettings, sErrMsgIn) = False Then Throw New Exception(sErrMsgIn)

            'load URL into string
            sURL = oMsgSettings.BaseURL & "/" & oMsgPeerSecureSettings.OrgCode & "/" & oMsgPeerSecureSettings.MachineCode & "/" & oMsgSettings.RoutineSyncPage
            ' The chunk size comes from configuration as text and is converted to Integer. A value
            ' that is not a number throws here, before anything is sent.
            iChunkSize = Convert.ToInt32(oMsgSettings.UploadChunkSize)

            ' The three passes run in a fixed order with the level labels "priv", "shared" and
            ' "pub". Each label goes into the PLvl element, so the server can tell the payloads
            ' apart.
            For iPLIterator As Integer = 0 To 2
                'determine number of chunks required for payload
                sProcessingInfo = "Preparing upload payload"
                If iPLIterator = 0 Then
                    sThisPayLoadVal = sPayLoad
                    sPayLoadPL = "priv"
                ElseIf iPLIterator = 1 Then
                    sThisPayLoadVal = sRealm
                    sPayLoadPL = "shared"
                ElseIf iPLIterator = 2 Then
                    sThisPayLoadVal = sPubPayLoad
                    sPayLoadPL = "pub"
                End If

                ' The payload length is divided by the chunk size and rounded up. For example, a
                ' length of 2500 with a chunk size of 1000 gives 3 chunks covering 0-999,
                ' 1000-1999 and 2000-2499. An empty payload gives 0 chunks, so nothing is posted
                ' for that level.
                iChunksToSend = Math.Ceiling(sThisPayLoadVal.Length / iChunkSize)
                iChunkIterator = 1
                iChunkStartPos = 0

                'iterate through number of chunks to send, upload each chunk individually
                While iChunkIterator <= iChunksToSend
                    ' The last chunk takes everything left from the start position, so it may be
                    ' shorter than the chunk size. The start position only moves forward after
                    ' full chunks.
                    If iChunkIterator = iChunksToSend Then
                        'for last chunk, just take everything from start position to end
                        sUploadSubString = sThisPayLoadVal.Substring(iChunkStartPos, sThisPayLoadVal.Length - iChunkStartPos)
                    Else
                        'retrieve payload substring
                        sUploadSubString = sThisPayLoadVal.Substring(iChunkStartPos, iChunkSize)
                        'increment chunk start position
                        iChunkStartPos += iChunkSize
                    End If

                    'build xml doc to be uploaded to server
                    oXMLDocSend = New XmlDocument
                    ' Each chunk travels as Contents with its level, its chunk number counting
                    ' from 1, and the total chunk count. Setting InnerText escapes the XML payload
                    ' text inside Contents.
                    oXMLDocSend.LoadXml("<Rout><Contents /><PLvl /><ChunkNum /><TotalChunks /></Rout>")
                    oXMLDocSend.SelectSingleNode("//Rout/Contents").InnerText = sUploadSubString
                    oXMLDocSend.SelectSingleNode("//Rout/PLvl").InnerText = sPayLoadPL
                    oXMLDocSend.SelectSingleNode("//Rout/ChunkNum").InnerText = CStr(iChunkIterator)
                    oXMLDocSend.SelectSingleNode("//Rout/TotalChunks").InnerText = CStr(iChunksToSend)

                    'issue web request
                    sProcessingInfo = "Uploading updated routine definitions to server"
                    sMsg = String.Empty : sRetVal = String.Empty
                    ' When the settings ask for a proxy, it is built again from the same settings
                    ' before every post. The error result of this call is not checked here.
                    If oMsgPeerSecureSettings.UseProxy = True Then Common.GetNetworkProxyFromStruct(oMsgPeerSecureSettings, oProxy, sErrMsgIn)
                    ' Common.DoPost receives the URL, the credentials, 30000, the envelope XML,
                    ' the proxy choice and the proxy. It fills sMsg with the response text, and a
                    ' False return becomes an exception carrying its error text.
                    If Not Common.DoPost(sURL, oMsgPeerSecureSettings.UserName, oMsgPeerSecureSettings.Password, 30000, oXMLDocSend.OuterXml, _
                                             oMsgPeerSecureSettings.UseProxy, oProxy, sMsg, bSuccess, sErrMsgIn) Then Throw New Exception(sErrMsgIn)

                    'check return
                    Try
                        ' Any parse failure or missing AcRoutRet/Ret node is swallowed here and
                        ' leaves sRetVal empty. The check below then turns it into the generic
                        ' retry message.
                        oXMLDocRecv = New XmlDocument
                        oXMLDocRecv.LoadXml(sMsg)
                        sRetVal = oXMLDocRecv.SelectSingleNode("//AcRoutRet/Ret").InnerText
                    Catch ex As Exception
                    End Try
                    ' Only the exact lower-case text "true" counts as accepted, so "True" or an
                    ' empty reply stops the upload.
                    If sRetVal <> "true" Then
                        Throw New Exception("Unexpected error:  please try your request again later")
                    End If

                    iChunkIterator += 1
                End While
            Next

            Return True
        Catch ex As Exception
            sErrors = sProcessingInfo & "; " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Builds three XML strings of enabled published routines from the published routine details:
    ''' private holds every enabled routine, shared holds Shared and Public ones, and public holds
    ''' only Public ones. Each string begins with the same fixed prefix. Returns True on success,
    ''' and False with the step and message on error.
    ''' </summary>
    Friend Shared Function BuildRoutineStringsForSync(ByRef sPrivXMLStr As String, ByRef sSharedXMLStr As String, ByRef sPubXMLStr As String, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty
        Try
            Dim sErrMsgIn As String = String.Empty
            Dim oUploadXMLPriv As New XmlDocument, oUploadXMLShar As New XmlDocument
            Dim oUploadXMLPub As New XmlDocument, oPubRouts As New List(Of Common.PublishedRoutineStruct)
            sPrivXMLStr = String.Empty : sSharedXMLStr = String.Empty : sPubXMLStr = String.Empty

            'load published routine details into list
            sProcessingInfo = "Reading set of published routines from config file"
            ' The routines are read through Common.GetAllPublishedRoutineDetails and then sorted
            ' with PublishedRoutineStructComparer, so every payload lists routines in the same
            ' order.
            If Common.GetAllPublishedRoutineDetails(oPubRouts, sErrMsgIn) = False Then Throw New Exception(sErrMsgIn)

            'sort list before building the XML
            If oPubRouts.Count > 1 Then oPubRouts.Sort(New PublishedRoutineStructComparer())

            oUploadXMLPriv.LoadXml("<routines></routines>")
            oUploadXMLShar.LoadXml("<routines></routines>")
            oUploadXMLPub.LoadXml("<routines></routines>")

            For Each oPubRtStruct As Common.PublishedRoutineStruct In oPubRouts
                ' Status and Privacy are compared exactly and with case, against "Enabled" and
                ' against "Public", "Shared" or "Private". A routine with any other value is left
                ' out of all three payloads.
                If oPubRtStruct.Status = "Enabled" Then
                    sProcessingInfo = "Appending routine details to XML for sync with server"
                    ' A Public routine is added to all three documents. Each call creates its own
                    ' elements in the target document, so no node is shared between documents.
                    If oPubRtStruct.Privacy = "Public" Then
                        If AppendPublishedRoutineNodeForSync(oUploadXMLPriv, oPubRtStruct, sErrMsgIn) = False Then Throw New Exception(sErrMsgIn)
                        If AppendPublishedRoutineNodeForSync(oUploadXMLShar, oPubRtStruct, sErrMsgIn) = False Then Throw New Exception(sErrMsgIn)
                        If AppendPublishedRoutineNodeForSync(oUploadXMLPub, oPubRtStruct, sErrMsgIn) = False Then Throw New Exception(sErrMsgIn)
                    ElseIf oPubRtStruct.Privacy = "Shared" Then
                        If AppendPublishedRoutineNodeForSync(oUploadXMLPriv, oPubRtStruct, sErrMsgIn) = False Then Throw New Exception(sErrMsgIn)
                        If AppendPublishedRoutineNodeForSync(oUploadXMLShar, oPubRtStruct, sErrMsgIn) = False Then Throw New Exception(sErrMsgIn)
                    ElseIf oPubRtStruct.Privacy = "Private" Then
                        If AppendPublishedRoutineNodeForSync(oUploadXMLPriv, oPubRtStruct, sErrMsgIn) = False Then Throw New Exception(sErrMsgIn)
                    End If
                End If
            Next
            ' The same fixed prefix is put before each serialized document. The prefix is part of
            ' the string that SyncRoutinesWithServer splits into chunks.
            sPrivXMLStr = ";<?php exit;?>" & oUploadXMLPriv.OuterXml
            sSharedXMLStr = ";<?php exit;?>" & oUploadXMLShar.OuterXml
            sPubXMLStr = ";<?php exit;?>" & oUploadXMLPub.OuterXml

            Return True
        Catch ex As Exception
            sErrors = sProcessingInfo & "; " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Builds one routine element, with routinename and routinedesc, then one inarg per input
    ''' argument and one outarg per output argument, each holding a name and a description. It
    ''' appends the element to the document's routines element. Arguments keep the order of the
    ''' struct's lists.
    ''' </summary>
    Private Shared Function AppendPublishedRoutineNodeForSync(ByRef oXMLDoc As XmlDocument, ByVal oPubRtStruct As Common.PublishedRoutineStruct, ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty
        Try
            sProcessingInfo = "Creating routine node"
            Dim oXMLNewNodeRout As XmlNode = oXMLDoc.CreateElement("routine")

            sProcessingInfo = "Appending routine name node"
            Dim oXMLNewNodeRoutName As XmlNode = oXMLDoc.CreateElement("routinename")
            oXMLNewNodeRoutName.InnerText = oPubRtStruct.Name
            oXMLNewNodeRout.AppendChild(oXMLNewNodeRoutName)

            sProcessingInfo = "Appending routine description node"
            Dim oXMLNewNodeRoutDesc As XmlNode = oXMLDoc.CreateElement("routinedesc")
            oXMLNewNodeRoutDesc.InnerText = oPubRtStruct.Description
            oXMLNewNodeRout.AppendChild(oXMLNewNodeRoutDesc)

            For Each oArgStruct As Common.PublishedArgStruct In oPubRtStruct.InArgs
                sProcessingInfo = "Creating routine input argument node"
                Dim oXMLNewNodeInArg As XmlNode = oXMLDoc.CreateElement("inarg")

                sProcessingInfo = "Appending routine input argument name node"
                Dim oXMLNewNodeInArgName As XmlNode = oXMLDoc.CreateElement("inargname")
                oXMLNewNodeInArgName.InnerText = oArgStruct.Name
                oXMLNewNodeInArg.AppendChild(oXMLNewNodeInArgName)

                sProcessingInfo = "Appending routine input argument description node"
                Dim oXMLNewNodeInArgDesc As XmlNode = oXMLDoc.CreateElement("inargdesc")
                oXMLNewNodeInArgDesc.InnerText = oArgStruct.Description
                oXMLNewNodeInArg.AppendChild(oXMLNewNodeInArgDesc)

                sProcessingInfo = "Appending routine input argument node to parent node"
                oXMLNewNodeRout.AppendChild(oXMLNewNodeInArg)
            Next

            For Each oArgStruct As Common.PublishedArgStruct In oPubRtStruct.OutArgs
                sProcessingInfo = "Creating routine output argument node"
                Dim oXMLNewNodeOutArg As XmlNode = oXMLDoc.CreateElement("outarg")

                sProcessingInfo = "Appending routine output argument name node"
                Dim oXMLNewNodeOutArgName As XmlNode = oXMLDoc.CreateElement("outargname")
                oXMLNewNodeOutArgName.InnerText = oArgStruct.Name
                oXMLNewNodeOutArg.AppendChild(oXMLNewNodeOutArgName)

                sProcessingInfo = "Appending routine output argument description node"
                Dim oXMLNewNodeOutArgDesc As XmlNode = oXMLDoc.CreateElement("outargdesc")
                oXMLNewNodeOutArgDesc.InnerText = oArgStruct.Description
                oXMLNewNodeOutArg.AppendChild(oXMLNewNodeOutArgDesc)

                sProcessingInfo = "Appending routine output argument node to parent node"
                oXMLNewNodeRout.AppendChild(oXMLNewNodeOutArg)
            Next

            sProcessingInfo = "Appending routine node to parent node"
            ' The document must have a routines element, as BuildRoutineStringsForSync creates;
            ' otherwise SelectSingleNode returns Nothing and the append throws.
            oXMLDoc.SelectSingleNode("//routines").AppendChild(oXMLNewNodeRout)

            Return True
        Catch ex As Exception
            sErrors = sProcessingInfo & "; " & ex.Message
        End Try
    End Function
#End Region

#Region "Manage Servers page"
    ''' <summary>
    ''' Returns the global setting named ServerShutDownToken through Common.GetGlobalConfigSetting.
    ''' Any error text that call writes is passed straight to the caller's sErrors.
    ''' </summary>
    Friend Shared Function GetServerShutdownToken(ByRef sErrors As String) As String
        Dim sToken As String = String.Empty

        sToken = Common.GetGlobalConfigSetting("ServerShutDownToken", sErrors)
        Return sToken
    End Function
#End Region

    ''' <summary>
    ''' Registers a scheduled task with the Windows schtasks tool that runs the home directory's
    ''' Bin\CTLogonStart.exe at user logon, then starts the desktop-interaction process at once.
    ''' Returns True only if the task creation exits with code 0 and the process starts.
    ''' </summary>
    Friend Shared Function CreateDsktpInteractSchedJob(ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty

        Try
            Dim oProcInfo As ProcessStartInfo, oProcess As Process, sErrMsg As String = String.Empty, sCTSIPCHome As String = String.Empty
            Dim sWinDir As String = String.Empty, sScheduledTaskExe As String = String.Empty, sCTLogonStartExe As String = String.Empty
            Dim sReturn As String = String.Empty

            oProcInfo = New ProcessStartInfo

            '1.  Retrieve the windows directory so we can retrieve the full path to the schedule task manager executable ("Schtasks.exe")
            sProcessingInfo = "Getting windows directory"
            ' The windir environment variable locates System32, where Schtasks.exe is expected. A
            ' missing or empty value throws before any process starts.
            sWinDir = Environment.GetEnvironmentVariable("windir")
            If sWinDir Is Nothing Then sWinDir = String.Empty
            If sWinDir.Length = 0 Then
                Throw New Exception("Unable to read environmental variable")
            End If
            If sWinDir.EndsWith(Path.DirectorySeparatorChar) = False Then sWinDir = sWinDir & Path.DirectorySeparatorChar
            sScheduledTaskExe = sWinDir & "System32" & Path.DirectorySeparatorChar & "Schtasks.exe"

            '2.  Identify the full path to CTLogonStart.exe
            sProcessingInfo = "Getting Obvezo Home directory"
            ' An empty home directory is treated as failure, and the error text from
            ' Common.GetCTSIPCHome becomes the exception message.
            sCTSIPCHome = Common.GetCTSIPCHome(sErrMsg)
            If sCTSIPCHome.Length = 0 Then
                Throw New Exception(sErrMsg)
            End If
            If sCTSIPCHome.EndsWith(Path.DirectorySeparatorChar) = False Then sCTSIPCHome = sCTSIPCHome & Path.DirectorySeparatorChar
            sCTLogonStartExe = sCTSIPCHome & "Bin" & Path.DirectorySeparatorChar & "CTLogonStart.exe"

            '3.  Use the Schedule Task Manager ("Schtasks.exe") to create scheduled task
            sProcessingInfo = "Creating process to create scheduled task"
            oProcInfo.CreateNoWindow = True
            oProcInfo.UseShellExecute = False
            oProcInfo.FileName = sScheduledTaskExe
            ' The task name and the executable path are wrapped in quotes, so paths with spaces
            ' stay one argument. /sc ONLOGON makes schtasks run the task at each logon.
            oProcInfo.Arguments = "/create /tn ""Start Obvezo CTDsktpInteract"" /tr """ & sCTLogonStartExe & """ /sc ONLOGON"
            oProcInfo.RedirectStandardOutput = True
            oProcess = Process.Start(oProcInfo)
            oProcess.WaitForExit()
            ' The output is read only after the process exits. On a non-zero exit code, that
            ' output becomes the error text.
            sReturn = oProcess.StandardOutput.ReadToEnd
            If oProcess.ExitCode <> 0 Then Throw New Exception(sReturn)

            '4.  Start CTDsktpInteract.exe
            sProcessingInfo = "Starting CTDsktpInteract process"
            ' The process is started now as well, so it runs in the current session without
            ' waiting for the next logon.
            If StartDsktpInteractProcess(sErrMsg) = False Then Throw New Exception(sErrMsg)

            Return True
        Catch ex As Exception
            sErrors = sProcessingInfo & "; " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Runs schtasks with /query for the fixed task name and reports whether the name appears in
    ''' the captured standard output. Returns False when it does not appear, with sErrors unchanged,
    ''' and also returns False with a message when a step throws.
    ''' </summary>
    Friend Shared Function DsktpInteractSchedJobExists(ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty

        Try
            Dim oProcInfo As ProcessStartInfo, oProcess As Process, sErrMsg As String = String.Empty
            Dim sWinDir As String = String.Empty, sScheduledTaskExe As String = String.Empty
            Dim sReturn As String = String.Empty

            oProcInfo = New ProcessStartInfo

            '1.  Retrieve the windows directory so we can retrieve the full path to the schedule task manager executable ("Schtasks.exe")
            sProcessingInfo = "Getting windows directory"
            sWinDir = Environment.GetEnvironmentVariable("windir")
            If sWinDir Is Nothing Then sWinDir = String.Empty
            If sWinDir.Length = 0 Then
                Throw New Exception("Unable to read environmental variable")
            End If
            If sWinDir.EndsWith(Path.DirectorySeparatorChar) = False Then sWinDir = sWinDir & Path.DirectorySeparatorChar
            sScheduledTaskExe = sWinDir & "System32" & Path.DirectorySeparatorChar & "Schtasks.exe"

            '2.  Use the Schedule Task Manager ("Schtasks.exe") to query the scheduled task
            sProcessingInfo = "Creating process to list scheduled tasks"
            oProcInfo.CreateNoWindow = True
            oProcInfo.UseShellExecute = False
            oProcInfo.FileName = sScheduledTaskExe
            oProcInfo.RedirectStandardOutput = True
            oProcInfo.Arguments = "/query /tn ""Start Obvezo CTDsktpInteract"""
            oProcess = Process.Start(oProcInfo)
            oProcess.WaitForExit()
            ' The exit code is not checked. The decision rests only on whether the task name
            ' appears in the captured standard output.
            sReturn = oProcess.StandardOutput.ReadToEnd

            '3.  check returned string to see if task exists
            If sReturn.IndexOf("Start Obvezo CTDsktpInteract") > -1 Then
                Return True
            End If
        Catch ex As Exception
            sErrors = sProcessingInfo & "; " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Starts the home directory's Bin\CTDsktpInteract.exe with no window and no output capture,
    ''' then returns True without waiting for it or checking that it keeps running. Returns False
    ''' with a message when the home directory is empty or the start throws.
    ''' </summary>
    Friend Shared Function StartDsktpInteractProcess(ByRef sErrors As String) As Boolean
        Dim sProcessingInfo As String = String.Empty

        Try
            Dim oProcInfo As New ProcessStartInfo, oProcess As Process, sErrMsg As String = String.Empty, sCTSIPCHome As String = String.Empty

            '1.  Identify the home directory
            sProcessingInfo = "Getting Obvezo Home directory"
            sCTSIPCHome = Common.GetCTSIPCHome(sErrMsg)
            If sCTSIPCHome.Length = 0 Then
                Throw New Exception(sErrMsg)
            End If
            If sCTSIPCHome.EndsWith(Path.DirectorySeparatorChar) = False Then sCTSIPCHome = sCTSIPCHome & Path.DirectorySeparatorChar

            '2.  Start CTDsktpInteract.exe
            sProcessingInfo = "Starting CTDsktpInteract process"
            oProcInfo = New ProcessStartInfo
            oProcInfo.CreateNoWindow = True
            oProcInfo.UseShellExecute = False
            oProcInfo.FileName = sCTSIPCHome & "Bin" & Path.DirectorySeparatorChar & "CTDsktpInteract.exe"
            oProcInfo.RedirectStandardOutput = False
            ' Process.Start returns as soon as the process is launched, so this method does not
            ' block on it.
            oProcess = Process.Start(oProcInfo)

            Return True
        Catch ex As Exception
            sErrors = sProcessingInfo & "; " & ex.Message
        End Try
    End Function

End Class
