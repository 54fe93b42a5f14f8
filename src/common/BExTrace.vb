Namespace Global.com.sap.bi.et.common

    ''' <summary>
    ''' Trace lines of the application; TrcApp decides how much is written.
    ''' </summary>
    Public Class BExTrace

        Public Shared ReadOnly TrcApp As New TraceSwitch("WADServices", "Trace level of the WAD services")

        Public Shared Sub Write(ByVal iText As String)
            ' TraceInfo is true only when the switch stands at Info or Verbose.
            Trace.WriteLineIf(TrcApp.TraceInfo, iText)
        End Sub

        Public Shared Sub WriteLineNumber(ByVal iText As String, ByVal iLevel As TraceLevel)
            ' TraceLevel rises from Off to Verbose, so a Warning line is written when the switch
            ' is at Warning, Info or Verbose.
            Trace.WriteLineIf(TrcApp.Level >= iLevel, iText)
        End Sub

        Public Shared Sub WriteLineFATAL(ByVal iMsg As String, ByVal iText As String)
            ' The switch is ignored, so FATAL lines appear even at Off.
            Trace.WriteLine("FATAL: " & iMsg & iText)
        End Sub

    End Class

End Namespace
