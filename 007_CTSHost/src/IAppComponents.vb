Imports LanviTra

''' ----------------------------------------------------------------------------------
''' <summary>
'''     Flavor 1 of the "basic routine"-run methods.
''' </summary>
''' ----------------------------------------------------------------------------------
Public Interface IBasicRoutineRun1
    ''' <summary>
    ''' A routine receives accessors for the server, the current session and the parameters of
    ''' this call.
    ''' </summary>
    Function RunRoutine( _
        ByVal oServerContextAccessor As ServerContextAccessor, _
        ByVal oSessionContextAccessor As SessionContextAccessor, _
        ByVal oCallParamsAccessor As CallParamsAccessor) As Boolean
End Interface


''' ----------------------------------------------------------------------------------
''' <summary>
'''     Flavor 1 of the "basic server operation" methods.
''' </summary>
''' ----------------------------------------------------------------------------------
Public Interface IBasicServerOp1
    ''' <summary>
    ''' A server operation gets only the server accessor, so it has no session to read or write.
    ''' </summary>
    Function RunRoutine(ByVal oServerContextAccessor As ServerContextAccessor) As Boolean
End Interface


''' ----------------------------------------------------------------------------------
''' <summary>
'''     Flavor 1 of the "basic session operation" methods.
''' </summary>
''' ----------------------------------------------------------------------------------
Public Interface IBasicSessionOp1
    ''' <summary>
    ''' A session operation gets server and session accessors but no call parameters.
    ''' </summary>
    Function RunRoutine(ByVal oServerContextAccessor As ServerContextAccessor, _
                        ByVal oSessionContextAccessor As SessionContextAccessor) As Boolean
End Interface
