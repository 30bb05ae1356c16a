''' <summary>
''' Contract for a device reached through a clComInterface: a caller assigns Log and ComInterface,
''' Identify returns answer or error text through ByRef strings, and UpdateStatus refreshes Status.
''' The mLog delegate carries a numeric level and a message.
''' </summary>
Public Delegate Sub mLog(Level As Integer, Message As String)

Public Interface IesDevice
    WriteOnly Property Log As mLog
    Property ComInterface As clComInterface
    Property GlobalIndex As Integer
    Property GroupIndex As Integer
    Property DisplayGridLocation As Point

    Property HasCommunicationError As Boolean
    ReadOnly Property Status As tStatus
    Property Selected As Boolean
    ReadOnly Property Name As String
    ReadOnly Property Serial As String
    ReadOnly Property Model As String
    WriteOnly Property ConfigFromXml As String

    Sub Identify(ByRef Answer As String, ByRef errs As String)
    Sub Identify(Timeout As Integer, ByRef Answer As String, ByRef errs As String)
    Sub UpdateStatus()
    Sub ClearFunctionBits()

End Interface
