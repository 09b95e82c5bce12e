Namespace DataExchange

    ''' <summary>
    ''' Entry types of the session log file, as levels passed to SessionLog.Write.
    ''' </summary>
    Friend Class LogFile
        Friend Enum EnumLogEntryType
            lfl_Debug = 5
        End Enum
    End Class

    Friend Module DataExchangeFunctions

        ''' <summary>
        ''' A stored number read back; 0 when the text is not a whole number.
        ''' </summary>
        Friend Function StringToLong(s_Value As String) As Long
            Dim l_Value As Long = 0
            Long.TryParse(s_Value, l_Value)
            Return l_Value
        End Function

    End Module

End Namespace
