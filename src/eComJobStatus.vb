''' <summary>
''' Job lifecycle states; RemoteCmd waits for Finished, then resets the job to Idle.
''' </summary>
Public Enum eComJobStatus
    Idle
    SendCmd
    WaitCmdSent
    WaitAnswer
    Finished

End Enum
