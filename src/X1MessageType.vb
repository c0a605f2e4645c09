Imports System

Public Delegate Sub UpdateInterfaceDelegate(ByVal type As X1MessageType)

''' <summary>
''' The values run from 0 to 3 in declared order, with Online as 0 and Unknown as 3.
''' </summary>
Public Enum X1MessageType
    Online
    Batch
    KeepAlive
    Unknown
End Enum
