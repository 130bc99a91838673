Imports System.Xml
Imports System.IO
Imports LanviTra.Common
Imports System.Diagnostics.EventLog
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net.Mail
Imports CTMsgWorker.Constants
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.Xml
Imports System.Threading

''' <summary>
''' Shared names, limits and defaults. Each XPath below must match the element names in the matching
''' base XML string or tag constant, so change them together.
''' </summary>
Public Class Constants

    ''' <summary>
    ''' Length ceiling of 13,000,000 for whatever the callers measure with it; MAXFILELENGTHFORTXMN
    ''' sits 1,000,000 below it, so changing this value alone changes that margin.
    ''' </summary>
    Public Const MAXTXMNLENGTH As Integer = 13000000  'STRLEN
    ''' <summary>
    ''' Leaves 1,000,000 below MAXTXMNLENGTH; 12,000,000 / 13,000,000 is about 0.92.
    ''' </summary>
    Public Const MAXFILELENGTHFORTXMN As Integer = 12000000   '.85 * MAXTXMLLENGTH 
    ''' <summary>
    ''' A registry path with backslash separators and no hive prefix, so the hive is chosen by
    ''' whichever code opens it; CTMPHOMEREGKEY is a separate plain name with no path in it.
    ''' </summary>
    Public Const CTMPREGKEY As String = "SOFTWARE\Obvezo\MsgPeerForPHP"
    Public Const CTMPHOMEREGKEY As String = "CTMPPHP_HOME"
    Public Const SVCIDSCRIPTNAME As String = "SetServiceIdentity.vbs"
    Public Const MSGPEERCONFIG As String = "MsgPeerService.Config"
    ''' <summary>
    ''' Bare element names rather than XPath expressions, unlike the constants ending in XPATH
    ''' further down; any caller that searches with them has to build the path or lookup itself.
    ''' </summary>
    Public Const XMLWEBSITESTAG As String = "WebSites"
    Public Const XMLBASEURLTAG As String = "BaseURL"
    Public Const XMLLOGLEVELTAG As String = "LogLevel"
    Public Const XMLREQPULLTIMEOUTTAG As String = "ReqPullTimeout"
    Public Const XMLRESPPUSHTIMEOUTTAG As String = "RespPushTimeout"
    Public Const XMLUSERNAMETAG As String = "Username"
    Public Const XMLPASSWORDTAG As String = "Password"
    Public Const XMLALERTEMAILTAG As String = "AlertEmail"
    Public Const XMLPEERRETENTIONTAG As String = "PeerFileRetentionDays"
    Public Const XMLLOCALRETENTIONTAG As String = "LocalFileRetentionDays"
    Public Const XMLOUTERMSGTAG As String = "msg"
    ''' <summary>
    ''' "aeskey" and "aesiv" reappear as the last segment of ENCRYPTEDKEYXPATH and ENCRYPTEDIVXPATH,
    ''' so renaming either tag means editing the matching path as well.
    ''' </summary>
    Public Const XMLAESKEYTAG As String = "aeskey"
    Public Const XMLAESIVTAG As String = "aesiv"
    Public Const XMLENCRYPTSTRTAG As String = "encryptstr"
    ''' <summary>
    ''' Each subdirectory name is a single segment with no separator, so it is joined onto a base
    ''' directory by the caller; most "_chunk" names reuse the stem of a name just above them, such
    ''' as "req" and "req_chunk".
    ''' </summary>
    Public Const OUTQUEUESUBDIR As String = "outq"
    Public Const INQUEUESUBDIR As String = "inq"
    Public Const REQSUBDIR As String = "req"
    Public Const REQCHUNKSUBDIR As String = "req_chunk"
    Public Const CHATSUBDIR As String = "chat"
    Public Const CHATCHUNKSUBDIR As String = "chat_chunk"
    Public Const REQPRIVSUBDIR As String = "new_priv"
    Public Const REQPRIVCHUNKSUBDIR As String = "new_priv_chunk"
    Public Const REQPUBSUBDIR As String = "new_pub"
    Public Const REQPUBCHUNKSUBDIR As String = "new_pub_chunk"
    Public Const REQSHAREDSUBDIR As String = "new_shared"
    Public Const REQSHAREDCHUNKSUBDIR As String = "new_shared_chunk"
    Public Const REQACKSUBDIR As String = "reqack"
    Public Const REQTIMEOUTSUBDIR As String = "reqtimeout"
    Public Const REQDUPSUBDIR As String = "reqdup"
    Public Const LOGSUBDIR As String = "log"
    Public Const MSGPEERLOGSUBDIR As String = "msgpeerlog"
    Public Const BINSUBDIR As String = "bin"
    ''' <summary>
    ''' The template starts with empty Acks and Timeout children, and the two paths that follow
    ''' select exactly those; on this template each path matches one node, and the leading "//" lets
    ''' AckMsg sit at any depth.
    ''' </summary>
    Public Const BASEREQACKXML As String = "<AckMsg><Acks /><Timeout /></AckMsg>"
    Public Const REQACKXMLACKXPATH As String = "//AckMsg/Acks"
    Public Const REQACKXMLTIMEOUTXPATH As String = "//AckMsg/Timeout"
    Public Const DELIM1 As String = "|"
    Public Const RETREQPAGE As String = "CTRetrieveRequests2.php"
    Public Const REQXMLACKACKXPATH As String = "//ReqRet/AckAcks"
    Public Const REQXMLNEWREQXPATH As String = "//ReqRet/NewRequests"
    Public Const REQXMLERRSXPATH As String = "//ReqRet/Errs"
    ''' <summary>
    ''' NewReq, DName, FName and Content are bare tag names, not paths, unlike the three ReqRet
    ''' paths above them.
    ''' </summary>
    Public Const REQXMLNEWREQTAG As String = "NewReq"
    Public Const REQXMLDNAMETAG As String = "DName"
    Public Const REQXMLFNAMETAG As String = "FName"
    Public Const REQXMLCONTENTTAG As String = "Content"
    ''' <summary>
    ''' Every path here starts with "//Req/", so each one matches the named child of a Req element
    ''' anywhere in the document; when several Req elements exist, a single-node lookup returns the
    ''' first in document order.
    ''' </summary>
    Public Const REQXMLREQIDXPATH As String = "//Req/ReqID"
    Public Const REQXMLSTATELESSXPATH As String = "//Req/Stateless"
    Public Const REQXMLSESSIONIDXPATH As String = "//Req/SessionID"
    Public Const REQXMLINSTXPATH As String = "//Req/Inst"
    Public Const REQXMLAPPXPATH As String = "//Req/App"
    Public Const REQXMLROUTINEXPATH As String = "//Req/Rtn"
    Public Const REQXMLINARGSXPATH As String = "//Req/InArgs"
    Public Const REQXMLCONVIDXPATH As String = "//Req/ConvID"
    Public Const REQXMLPINXPATH As String = "//Req/PIN"
    Public Const REQXMLCBDIRXPATH As String = "//Req/CBDir"
    Public Const REQXMLSOURCEXPATH As String = "//Req/Source"
    Public Const REQXMLDESTXPATH As String = "//Req/Dest"
    Public Const REQXMLRUSERXPATH As String = "//Req/RUser"
    Public Const REQXMLINARGTAG As String = "InArg"
    ''' <summary>
    ''' Each extension includes its leading dot, so it is appended straight onto a base name: "abc"
    ''' &amp; XMLFILEEXT gives "abc.xml".
    ''' </summary>
    Public Const XMLFILEEXT As String = ".xml"
    Public Const TXTFILEEXT As String = ".txt"
    Public Const DATFILEEXT As String = ".dat"
    Public Const TMPFILEEXT As String = ".tmp"
    Public Const REQACKSFORMFIELDNAME As String = "acks"
    Public Const PUSHRESPPAGE As String = "CTAcceptResponse2.php"
    Public Const RESPTEXTFORMFIELDNAME As String = "resp"
    ''' <summary>
    ''' RESPXMLRETTAG holds "Ret", the same text as the last segment of PUSHINSTFILERETXPATH and
    ''' POSTRESPRETXPATH, so renaming the Ret element means editing all three.
    ''' </summary>
    Public Const PUSHINSTFILERETXPATH As String = "//RetStruct/Ret"
    Public Const PUSHINSTFILEERRSXPATH As String = "//RetStruct/Errs"
    Public Const POSTRESPRETXPATH As String = "//AcRespRet/Ret"
    Public Const POSTRESPERRSXPATH As String = "//AcRespRet/Errs"
    ''' <summary>
    ''' Built from XMLOUTERMSGTAG and XMLENCRYPTSTRTAG; renaming either tag also needs this path and
    ''' the two below changed.
    ''' </summary>
    Public Const ENCRYPTEDSTRXPATH As String = "//msg/encryptstr"
    Public Const ENCRYPTEDKEYXPATH As String = "//msg/aeskey"
    Public Const ENCRYPTEDIVXPATH As String = "//msg/aesiv"
    ''' <summary>
    ''' PLvl also appears under Resp in RESPPRIVACYXPATH, so the same element name is looked up in
    ''' two differently rooted documents.
    ''' </summary>
    Public Const MSGPLVLXPATH As String = "//msg/PLvl"
    ''' <summary>
    ''' These ten paths follow the ten empty children of BASERESPOUTERENVELOPE one to one and in the
    ''' same order; adding an element to that template needs a matching path here.
    ''' </summary>
    Public Const RESPCONTENTSXPATH As String = "//Resp/Contents"
    Public Const RESPPRIVACYXPATH As String = "//Resp/PLvl"
    Public Const RESPREQIDXPATH As String = "//Resp/ReqID"
    Public Const RESPCHUNKNUMXPATH As String = "//Resp/ChunkNum"
    Public Const RESPTOTCHUNKSXPATH As String = "//Resp/TotalChunks"
    Public Const RESPCBDIRXPATH As String = "//Resp/CBDir"
    Public Const RESPCBCONTENTSXPATH As String = "//Resp/CBContents"
    Public Const RESPEFILEXPATH As String = "//Resp/EFile"
    Public Const RESPKEYSTRXPATH As String = "//Resp/KeyStr"
    Public Const RESPIVSTRXPATH As String = "//Resp/IVStr"
    ''' <summary>
    ''' Identical text to OUTBOUNDCHATOUTERENVELOPE, but they are separate constants, so editing one
    ''' does not change the other.
    ''' </summary>
    Public Const BASERESPOUTERENVELOPE As String = "<Resp><Contents /><PLvl /><ReqID /><ChunkNum /><TotalChunks /><CBDir /><CBContents /><EFile /><KeyStr /><IVStr /></Resp>"
    ''' <summary>
    ''' No XPath constant in this class points at any of the four empty elements of this Chat
    ''' template.
    ''' </summary>
    Public Const OUTBOUNDCHATINNERENVELOPE As String = "<Chat><ConvID /><Txt /><FileName /><Responder /></Chat>"
    Public Const OUTBOUNDCHATOUTERENVELOPE As String = "<Resp><Contents /><PLvl /><ReqID /><ChunkNum /><TotalChunks /><CBDir /><CBContents /><EFile /><KeyStr /><IVStr /></Resp>"
    Public Const RESPSUBDIR As String = "resp"
    Public Const RESPCHUNKSUBDIR As String = "resp_chunk"
    Public Const REQARCHSUBDIR As String = "reqarch"
    Public Const REQERRSUBDIR As String = "reqerr"
    Public Const RESPARCHSUBDIR As String = "resparch"
    Public Const RESPTIMEOUTSUBDIR As String = "resptimeout"
    Public Const RESPXMLRETTAG As String = "Ret"
    ''' <summary>
    ''' Counted in hours, while the two constants after it are in seconds; 24 hours is 86,400
    ''' seconds when compared with them.
    ''' </summary>
    Public Const MAXREQPROCESSHOURS As Integer = 24
    ''' <summary>
    ''' Units are seconds; 3600 = 60 * 60.
    ''' </summary>
    Public Const MAXCLOCKDRIFTSECONDS As Integer = 3600  '1 hour
    ''' <summary>
    ''' Same 3600-second value as MAXCLOCKDRIFTSECONDS, but a separate constant, so either can
    ''' change without the other.
    ''' </summary>
    Public Const REQTIMEOUTGRACEPERIODSECONDS As Integer = 3600    '1 hour
    ''' <summary>
    ''' Units are milliseconds.
    ''' </summary>
    Public Const SLEEPMILLSBETWEENFAILEDRESPPOSTS As Integer = 4000    '4 seconds
    Public Const WRITERESPFILETIMEOUTSECS As Integer = 60
    ''' <summary>
    ''' 600 seconds is ten times WRITERESPFILETIMEOUTSECS and leaves room for 150 pauses of
    ''' SLEEPMILLSBETWEENFAILEDRESPPOSTS at 4 seconds each.
    ''' </summary>
    Public Const POSTRESPMETHODDURATIONSECS As Integer = 600    '10 minutes (they should never get there in any case)
    Public Const ASSUMEDCOMMERRMSG As String = "The response processing has appeared to have suffered a communications error"
    ''' <summary>
    ''' Milliseconds: 6 * 60 * 60 * 1000 = 21,600,000.
    ''' </summary>
    Public Const LOCALPURGEJOBSLEEPINTERVAL As Integer = 21600000   '6 hours
    ''' <summary>
    ''' Whole days; 5 days is 120 hours, five times MAXREQPROCESSHOURS.
    ''' </summary>
    Public Const DEFAULTPEERRETDAYS As Integer = 5
    Public Const DEFAULTLOCALRETDAYS As Integer = 5
    ''' <summary>
    ''' Seconds, like DEFAULTRESPPUSHTIMEOUT.
    ''' </summary>
    Public Const DEFAULTREQPULLTIMEOUT As Integer = 60  '1 minute 
    Public Const DEFAULTRESPPUSHTIMEOUT As Integer = 60 '1 minute
    Public Const DEFAULTBASEURL As String = "http://localhost"
    Public Const DEFAULTCONFIGUNAME As String = "obvezo"
    Public Const DEFAULTCONFIGPWD As String = "DEFAULT_CONFIG_PASSWORD"
    Public Const LOCALPHPCONFIGDIR As String = "PeerConfig"
    Public Const BASEREMOTEFILESDIR As String = "BaseRemoteFiles"
    Public Const MPCONFIGFILENAME As String = "CTMPConfig.php"
    Public Const PEEREMAILSETTINGNAME As String = "adminmailrecip"
    Public Const PEERUSERNAMESETTINGNAME As String = "username"
    Public Const PEERPASSWORDSETTINGNAME As String = "password"
    Public Const PEERINSTALLPAGE As String = "CTInstall.php"
    ''' <summary>
    ''' The header template has one empty FileName child, which FILEHDRFILENAMEXPATH selects.
    ''' </summary>
    Public Const BASEINSTALLFILEHDRXML As String = "<FileHdr><FileName /></FileHdr>"
    Public Const FILEHDRFILENAMEXPATH As String = "//FileHdr/FileName"
    Public Const FILEHDRLENGTH As Integer = 255
    Public Const INSTALLVALFILENAME As String = "VALIDATION"
    ''' <summary>
    ''' Alternatives are separated by "|", the same character as DELIM1, so no entry may itself
    ''' contain "|".
    ''' </summary>
    Public Const WEBTIMEDOUTMSGS As String = "timed out|time out|timeout|timed-out|timeout|underlying connection|name could not be resolved"
    ''' <summary>
    ''' Seconds, like the other timeout constants here; 20 seconds is one third of
    ''' DEFAULTREQPULLTIMEOUT.
    ''' </summary>
    Public Const MINREQRETRTIMEOUTSECONDS As Integer = 20
    ''' <summary>
    ''' A whole-number percentage, not a fraction.
    ''' </summary>
    Public Const REQRETRTIMEOUTALLOTMENT As Integer = 15 '15 % max
    ''' <summary>
    ''' Its single member is pinned to 15001 with an explicit Integer base, so that number stays
    ''' fixed even if members are added before it.
    ''' </summary>
    Public Enum MessageProcessingErrors As Integer
        AssumedCommErr = 15001
    End Enum
End Class
