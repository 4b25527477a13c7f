''' <summary>
''' Holds the log name constant shared inside the assembly.
''' </summary>
Friend Module Utility

    Public Const APP_LOG_NAME As String = "visPOSLoyaltyMgr"

End Module
