''' <summary>
''' Writes messages to the Windows Application event log under a fixed source, creating the source
''' when missing and ignoring any failure.
''' </summary>
Module ModGeneral

    Function EventLogWriter(ByVal Message As String, ByVal Type As EventLogEntryType)
        Try
            If Not EventLog.SourceExists("PhoneServiceRouter") Then
                EventLog.CreateEventSource("PhoneServiceRouter", "Application")
            End If
            EventLog.WriteEntry("PhoneServiceRouter", Message, Type)
        Catch ex As Exception

        End Try
    End Function

End Module
