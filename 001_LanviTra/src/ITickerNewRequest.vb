Option Explicit On 

Imports System
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports VelsaRio.Util


''' <summary>
''' Implemented by request handlers. The handler reads inputs from the TickerNewReqStruct and writes
''' outputs, errors and warnings back onto the same object.
''' </summary>
Public Interface ITickerNewRequest

    Function OnNewRequest(ByVal oTickerReqStruct As TickerNewReqStruct) As Boolean

End Interface

''' <summary>
''' Carries one request to a handler. The peer settings given at construction are kept only so
''' EmailNotifySelf can send mail.
''' </summary>
Public Class TickerNewReqStruct
    Private moInputAL As ArrayList
    Private moOutputAL As ArrayList
    Private msErrorText As String
    Private msWarningText As String
    Private msRoutineName As String
    Private msPrivacyLevel As String
    Private msRequestUser As String
    Private msRequestSource As String
    Private msRequestDestination As String
    Private moMsgPeerSettingsStruct As Common.MsgPeerSettingsStruct
    Private moMsgPeerSecureSettingsStruct As Common.MsgPeerSecureSettingsStruct
    Private moLogUtil As LogUtil = LogUtil.Instance()

    Public Sub New(ByVal oMsgPeerSettingsStruct As Common.MsgPeerSettingsStruct, _
                   ByVal oMsgPeerSecureSettingsStruct As Common.MsgPeerSecureSettingsStruct)

        ' ServerCertificateValidationCallback is a Shared property of ServicePointManager, so each
        ' new instance replaces the callback for every HTTPS request in the AppDomain, not just
        ' this object's. The last instance constructed wins.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = _
            New RemoteCertificateValidationCallback(AddressOf ValidateCertificate)

        moMsgPeerSettingsStruct = oMsgPeerSettingsStruct
        moMsgPeerSecureSettingsStruct = oMsgPeerSecureSettingsStruct
    End Sub


    Public Property [RoutineName]() As String
        Get
            Return msRoutineName
        End Get
        Set(ByVal value As String)
            msRoutineName = value
        End Set
    End Property

    Public Property [PrivacyLevel]() As String
        Get
            Return msPrivacyLevel
        End Get
        Set(ByVal value As String)
            msPrivacyLevel = value
        End Set
    End Property

    Public Property [RequestUser]() As String
        Get
            Return msRequestUser
        End Get
        Set(ByVal value As String)
            msRequestUser = value
        End Set
    End Property

    Public Property [RequestSource]() As String
        Get
            Return msRequestSource
        End Get
        Set(ByVal value As String)
            msRequestSource = value
        End Set
    End Property

    Public Property [RequestDestination]() As String
        Get
            Return msRequestDestination
        End Get
        Set(ByVal value As String)
            msRequestDestination = value
        End Set
    End Property

    Public Property InputAL() As ArrayList
        Get
            ' Created on first read, so callers can Add without a null check. This getter never
            ' returns Nothing.
            If moInputAL Is Nothing Then _
                moInputAL = New ArrayList()
            Return moInputAL
        End Get
        Set(ByVal value As ArrayList)
            ' Assigning Nothing stores an empty list, which keeps the getter's non-Nothing rule.
            If value Is Nothing Then value = New ArrayList()
            moInputAL = value
        End Set
    End Property 'InputAL

    Public Property [OutputAL]() As ArrayList
        Get
            ' Lazily created like InputAL, so this getter never returns Nothing.
            If moOutputAL Is Nothing Then _
                moOutputAL = New ArrayList()
            Return moOutputAL
        End Get
        Set(ByVal value As ArrayList)
            If value Is Nothing Then value = New ArrayList()
            moOutputAL = value
        End Set
    End Property 'OutputAL

    Public Property [ErrorText]() As String
        Get
            Return msErrorText
        End Get
        Set(ByVal value As String)
            msErrorText = value
        End Set
    End Property 'ErrorText

    Public Property [WarningText]() As String
        Get
            Return msWarningText
        End Get
        Set(ByVal value As String)
            msWarningText = value
        End Set
    End Property   'WarningText

    ''' <summary>
    ''' Failures are logged and never thrown, whether reported by Common.EmailNotifySelf or raised
    ''' as an exception. Callers cannot rely on an exception to detect a failed send.
    ''' </summary>
    Public Function EmailNotifySelf(ByVal sSubject As String, ByVal sMsgBody As String) As Boolean
        Dim sErrorMsg As String

        Try

            sErrorMsg = String.Empty
            If Not Common.EmailNotifySelf(moMsgPeerSettingsStruct, moMsgPeerSecureSettingsStruct, sSubject, sMsgBody, sErrorMsg) Then
                moLogUtil.LogOutput(1, 5, "Error in EmailNotifySelf: " & sErrorMsg)
            Else
                EmailNotifySelf = True
            End If

        Catch ex As Exception
            moLogUtil.LogOutput(1, 5, "Error in EmailNotifySelf: " & ex.Message)
        End Try

    End Function

    Private Function ValidateCertificate(ByVal sender As Object, _
                 ByVal certificate As X509Certificate, _
                 ByVal chain As X509Chain, _
                 ByVal sslPolicyErrors As SslPolicyErrors) As Boolean

        ' Accepts a server certificate only when the chain, name and availability checks all
        ' passed. Any SslPolicyErrors flag makes the handshake fail.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function 'ValidateCertificate

End Class

''' <summary>
''' These are bit flags, so values are combined with Or. An example is ASPECT Or ORIGSIZE =
''' &amp;H44, as passed and returned through GetLocation's pdwFlags.
''' </summary>
Public Enum IEIFLAG
    ASYNC = &H1
    CACHE = &H2
    ASPECT = &H4
    OFFLINE = &H8
    GLEAM = &H10
    SCREEN = &H20
    ORIGSIZE = &H40
    NOSTAMP = &H80
    NOBORDER = &H100
    QUALITY = &H200
End Enum

''' <summary>
''' Sequential layout keeps cx before cy as two 32-bit fields, matching the native structure passed
''' ByRef to GetLocation.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> _
Public Structure SIZE
    Public cx As Integer
    Public cy As Integer
End Structure

''' <summary>
''' Result of a web service call. Each array property returns a zero-length array instead of
''' Nothing, so callers can use Length or For Each directly.
''' </summary>
Public Class WSJSBasicCall1RetStruct
    Private msOutputArgs() As String
    Private msErrors() As String
    Private msWarnings() As String
    Private mbReturnValue As Boolean
    Private msReplacedSessionID As String

    Public Property ReplacedSessionID() As String
        Get
            ' Never returns Nothing. An unset or Nothing value reads back as String.Empty.
            If msReplacedSessionID Is Nothing Then msReplacedSessionID = String.Empty
            Return msReplacedSessionID
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            msReplacedSessionID = Value
        End Set
    End Property

    Public Property ReturnValue() As Boolean
        Get
            Return mbReturnValue
        End Get
        Set(ByVal Value As Boolean)
            mbReturnValue = Value
        End Set
    End Property

    Public Property OutputArgs() As String()
        Get
            If msOutputArgs Is Nothing Then
                Dim ToReturn As New ArrayList
                ' ToArray on an empty ArrayList gives a String array of length 0. The array is
                ' cached so later reads return the same instance.
                msOutputArgs = CType(ToReturn.ToArray(GetType(String)), String())
            End If
            Return msOutputArgs
        End Get
        Set(ByVal Value As String())
            ' A Nothing assignment is stored as an empty array, so the getter's non-Nothing rule
            ' also holds after a set.
            If Value Is Nothing Then
                Dim ToReturn As New ArrayList
                Value = CType(ToReturn.ToArray(GetType(String)), String())
            End If
            msOutputArgs = Value
        End Set
    End Property

    Public Property Errors() As String()
        Get
            If msErrors Is Nothing Then
                Dim ToReturn As New ArrayList
                msErrors = CType(ToReturn.ToArray(GetType(String)), String())
            End If
            Return msErrors
        End Get
        Set(ByVal Value As String())
            If Value Is Nothing Then
                Dim ToReturn As New ArrayList
                Value = CType(ToReturn.ToArray(GetType(String)), String())
            End If
            msErrors = Value
        End Set
    End Property

    Public Property Warnings() As String()
        Get
            If msWarnings Is Nothing Then
                Dim ToReturn As New ArrayList
                msWarnings = CType(ToReturn.ToArray(GetType(String)), String())
            End If
            Return msWarnings
        End Get
        Set(ByVal Value As String())
            If Value Is Nothing Then
                Dim ToReturn As New ArrayList
                Value = CType(ToReturn.ToArray(GetType(String)), String())
            End If
            msWarnings = Value
        End Set
    End Property
End Class

''' <summary>
''' Outcome of a session request. ReturnValue defaults to False and RejectCode to 0 until set.
''' </summary>
Public Class WSJSSessionReturnStruct
    Private msSessionID As String
    Private miRejectCode As Integer
    Private mbReturnValue As Boolean

    Public Property ReturnValue() As Boolean
        Get
            Return mbReturnValue
        End Get
        Set(ByVal Value As Boolean)
            mbReturnValue = Value
        End Set
    End Property

    Public Property SessionID() As String
        Get
            ' Never returns Nothing. Both an unset value and an assigned Nothing read back as
            ' String.Empty.
            If msSessionID Is Nothing Then msSessionID = String.Empty
            Return msSessionID
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            msSessionID = Value
        End Set
    End Property

    Public Property RejectCode() As Integer
        Get
            Return miRejectCode
        End Get
        Set(ByVal Value As Integer)
            miRejectCode = Value
        End Set
    End Property
End Class


' Structures from the WINDOWS.H file
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
Public Structure STRRET_CSTR
    ''' <summary>
    ''' This field sits at offset 0. The three fields below overlay the same bytes at
    ''' offset 4, right after this 4-byte type tag.
    ''' </summary>
    <System.Runtime.InteropServices.FieldOffset(0)> _
    Public uType As Integer                 ' One of the STRRET values

    ''' <summary>
    ''' pOleStr, uOffset and strName form a native union. Only the member selected by uType holds
    ''' meaningful data, and reading another one reinterprets the same bytes.
    ''' </summary>
    <System.Runtime.InteropServices.FieldOffset(4)> _
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> _
    Public pOleStr As String          ' must be freed by caller of GetDisplayNameOf

    <System.Runtime.InteropServices.FieldOffset(4)> _
    Public uOffset As Integer                   ' Offset into SHITEMID

    ''' <summary>
    ''' The inline buffer is a fixed 520 bytes. Changing SizeConst changes the structure size the
    ''' native side writes into.
    ''' </summary>
    <System.Runtime.InteropServices.FieldOffset(4), _
     System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=520)> _
    Public strName() As Byte
End Structure

<System.Runtime.InteropServices.ComImport(), _
System.Runtime.InteropServices.Guid("BB2E617C-0920-11d1-9A0B-00C04FC2D6C1"), _
System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IExtractImage
    ''' <summary>
    ''' COM calls through this interface go by vtable slot, not by name. Members must stay in this
    ''' order and none may be inserted.
    ''' </summary>
    Sub GetLocation(ByVal pszPathBuffer As IntPtr, ByVal cch As Integer, ByRef pdwPriority As Integer, ByRef prgSize As SIZE, ByVal dwRecClrDepth As Integer, ByRef pdwFlags As Integer)
    Sub Extract(ByRef phBmpThumbnail As IntPtr)
End Interface

''' <summary>
''' Member order here must match the native vtable exactly. Reordering or removing a method shifts
''' every call after it to the wrong slot.
''' </summary>
<System.Runtime.InteropServices.ComImportAttribute(), _
System.Runtime.InteropServices.Guid("000214E6-0000-0000-C000-000000000046")> _
  <System.Runtime.InteropServices.InterfaceType( _
       System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
  Public Interface IShellFolder
    'Translates a file object's or folder's display name into an item identifier list.
    'Return value: error code, if any
    Sub ParseDisplayName(ByVal hWnd As IntPtr, ByVal pbc As IntPtr, ByVal pszDisplayName As String, ByRef pchEaten As Integer, ByRef ppidl As IntPtr, ByRef pdwAttributes As Integer)
    'Allows a client to determine the contents of a folder by creating an item identifier enumeration object and returning its IEnumIDList interface.
    'Return value: error code, if any
    Sub EnumObjects(ByVal hwndOwner As IntPtr, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> ByVal grfFlags As Integer, <System.Runtime.InteropServices.Out()> _
     ByRef ppenumIDList As IntPtr)
    'Retrieves an IShellFolder object for a subfolder.
    'Return value: error code, if any
    Sub BindToObject(ByVal pidl As IntPtr, ByVal pbcReserved As IntPtr, ByRef riid As System.Guid, ByRef ppvOut As IShellFolder)
    'Requests a pointer to an object's storage interface. 
    'Return value: error code, if any
    Sub BindToStorage(ByVal pidl As IntPtr, ByVal pbcReserved As IntPtr, ByRef riid As System.Guid, <System.Runtime.InteropServices.Out()> ByVal ppvObj As IntPtr)
    'Determines the relative order of two file objects or folders, given their item identifier lists. 
    'Return value: If this method is successful, the CODE field of the HRESULT contains one of the following values (the code can be retrived using the helper function GetHResultCode): 
    '    Negative A negative return value indicates that the first item should precede the second (pidl1 < pidl2).  
    '    Positive A positive return value indicates that the first item should follow the second (pidl1 > pidl2).  
    '    Zero A return value of zero indicates that the two items are the same (pidl1 = pidl2). 
    <System.Runtime.InteropServices.PreserveSig()> Function CompareIDs(ByVal lParam As IntPtr, ByVal pidl1 As IntPtr, ByVal pidl2 As IntPtr) As Integer
    'Requests an object that can be used to obtain information about or interact with a folder object.
    'Return value: error code, if any
    Sub CreateViewObject(ByVal hwndOwner As IntPtr, ByRef riid As System.Guid, ByVal ppvOut As Object)
    'Retrieves the attributes of one or more file objects or subfolders. 
    'Return value: error code, if any
    Sub GetAttributesOf(ByVal cidl As Integer, ByVal apidl As IntPtr, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> ByRef rgfInOut As Integer)
    'Retrieves an OLE interface that can be used to carry out actions on the specified file objects or folders.
    'Return value: error code, if any
    Sub GetUIObjectOf(ByVal hwndOwner As IntPtr, ByVal cidl As Integer, ByRef apidl As IntPtr, ByRef riid As System.Guid, <System.Runtime.InteropServices.Out> ByVal prgfInOut As Integer, <System.Runtime.InteropServices.Out(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IUnknown)> ByRef ppvOut As Object)
    'Retrieves the display name for the specified file object or subfolder. 
    'Return value: error code, if any
    Sub GetDisplayNameOf(ByVal pidl As IntPtr, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> ByVal uFlags As Integer, ByRef lpName As STRRET_CSTR)
    'Sets the display name of a file object or subfolder, changing the item identifier in the process.
    'Return value: error code, if any
    Sub SetNameOf(ByVal hwndOwner As IntPtr, ByVal pidl As IntPtr, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal lpszName As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> ByVal uFlags As Integer, ByRef ppidlOut As IntPtr)
  End Interface
