''' <summary>
''' A clock in seconds for the timeouts of clsPiezo.SendPiezoCommand.
''' </summary>
Public Class PVStopWatch

#Region "Methods"

    ''' <summary>
    ''' Seconds from a fixed start; only differences between two readings mean anything.
    ''' </summary>
    Public Shared Function Now() As Double

        Return Stopwatch.GetTimestamp() / Stopwatch.Frequency

    End Function

#End Region

End Class
