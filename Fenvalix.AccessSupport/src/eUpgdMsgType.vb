''' <summary>
''' Tags upgrade messages as begin, end, error, log or progress, numbered from 1, so 0 matches no
''' member.
''' </summary>
Public Enum eUpgdMsgType
    upgdBegin = 1
    upgdEnd = 2
    upgdError = 3
    upgdLog = 4
    upgdProgress = 5
End Enum
