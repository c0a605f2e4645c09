Imports System

''' <summary>
''' Shared fields are one setting for the whole process: assigning one changes it for every
''' X1HTTPReply. Instance fields start as Nothing or False in each new value, such as the one ZGATE
''' creates.
''' </summary>
Public Structure X1HTTPReply
    ''' <summary>
    ''' Each path fragment, "/keepalive", "/online" and "/batch", is paired with its own Boolean
    ''' flag.
    ''' </summary>
    Public Shared keepalivematchstring As String = "/keepalive"
    Public Shared keepalivereply As Boolean = True
    Public Shared onlinematchstring As String = "/online"
    Public Shared onlinereply As Boolean = False
    Public Shared batchmatchstring As String = "/batch"
    Public Shared batchreply As Boolean = True

    Public Shared ack As Boolean = True
    Public Shared closesocket As Boolean = True
    Public Shared delayreply As Boolean = False

    Public synctime As Boolean
    Public syncdate As Boolean
    Public keepaliveextra As String
    Public command As String
    Public ipKeepalive As String
    Public batchextra As String
    ''' <summary>
    ''' These tag names are shared strings. Changing one changes it for every reply built in the
    ''' process.
    ''' </summary>
    Public Shared tag_trnsc As String = "trsn"
    Public Shared tag_date As String = "date"
    Public Shared tag_time As String = "time"
    Public Shared tag_mac As String = "mac"
    Public Shared tag_id As String = "id"
    Public Shared tag_fileok As String = "file"
    Public Shared tag_commandok As String = "cmd"
    Public Shared tag_ip As String = "ip"
    Public Shared tag_hash As String = "hash"
    Public reply As String
    Public saveonterminal As Boolean
    Public onscreentimeout As String
    Public beep As String
    Public relay1 As String
    Public remoteRelay As String
    Public onlineextra As String
    Public pin As String
    Public pinAlert As String
End Structure
