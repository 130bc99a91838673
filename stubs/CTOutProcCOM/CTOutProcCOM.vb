' Stand-in for the out-of-process COM servers CTOutProcCOMInst1.exe and CTOutProcCOMInst2.exe, seen
' through their interop types CTOutProcCOMInst1Lib.CTSessionComp1 and CTOutProcCOMInst2Lib.CTSessionComp2.
' Mono has no COM, so callers create these classes directly; each is CyleRia's SessionEntry fixed to
' instance Inst1 or Inst2. Inputs and request origin come as an ArrayList or an array; outputs,
' errors and warnings go back as String arrays.

Namespace CTOutProcCOM
    Public MustInherit Class SessionComp
        Private ReadOnly msInstanceName As String
        Private ReadOnly moSessionEntry As New CyleRia.SessionEntry

        Protected Sub New(ByVal sInstanceName As String)
            msInstanceName = sInstanceName
        End Sub

        Public Function ObtainSession(ByRef sSessionID As String, ByVal sAppName As String, ByRef iRejectCode As Integer) As Boolean
            Return moSessionEntry.ObtainSession(sSessionID, msInstanceName, sAppName, iRejectCode)
        End Function

        Public Function BasicRoutineCall1(ByVal sSessionID As String, ByVal sAppName As String, ByVal sRoutine As String, _
                                          ByVal oInputs As Object, ByVal oRequestOrigin As Object, _
                                          ByRef oOutputs As Object, ByRef oErrors As Object, ByRef oWarnings As Object) As Boolean
            Dim oOutputAL As ArrayList = Nothing, oErrorsAL As ArrayList = Nothing, oWarningsAL As ArrayList = Nothing
            Dim bCalled As Boolean = moSessionEntry.BasicRoutineCall1(sSessionID, msInstanceName, sAppName, sRoutine, _
                                                                      ToArrayList(oInputs), ToArrayList(oRequestOrigin), _
                                                                      oOutputAL, oErrorsAL, oWarningsAL)
            oOutputs = ToStrings(oOutputAL)
            oErrors = ToStrings(oErrorsAL)
            oWarnings = ToStrings(oWarningsAL)
            Return bCalled
        End Function

        Public Sub ReleaseSession(ByVal sSessionID As String)
            moSessionEntry.ReleaseSession(sSessionID)
        End Sub

        Private Shared Function ToArrayList(ByVal oItems As Object) As ArrayList
            If oItems Is Nothing Then Return New ArrayList
            Return New ArrayList(CType(oItems, ICollection))
        End Function

        Private Shared Function ToStrings(ByVal oItems As ArrayList) As String()
            If oItems Is Nothing Then Return New String() {}
            Dim sItems(oItems.Count - 1) As String
            For i As Integer = 0 To oItems.Count - 1
                sItems(i) = CStr(oItems(i))
            Next
            Return sItems
        End Function
    End Class
End Namespace

Namespace CTOutProcCOMInst1Lib
    Public Class CTSessionComp1
        Inherits CTOutProcCOM.SessionComp
        Public Sub New()
            MyBase.New(LanviTra.Constants.INSTANCE1)
        End Sub
    End Class
End Namespace

Namespace CTOutProcCOMInst2Lib
    Public Class CTSessionComp2
        Inherits CTOutProcCOM.SessionComp
        Public Sub New()
            MyBase.New(LanviTra.Constants.INSTANCE2)
        End Sub
    End Class
End Namespace
