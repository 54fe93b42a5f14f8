Namespace Global.com.sap.bi.et.common.appl

    ''' <summary>
    ''' Application log. Every call only writes a line through System.Diagnostics.Trace: nothing
    ''' here throws, stops or opens a dialog, since many normal paths call Fail and Assert(False, ...).
    ''' </summary>
    Public Class Log

        Public Enum Level
            Info
            Warning
            [Error]
        End Enum

        ''' <summary>
        ''' Both channels write the same way and differ only in the name before each line.
        ''' </summary>
        Public Shared ReadOnly Debug As New Channel("DEBUG")
        Public Shared ReadOnly Trace As New Channel("TRACE")

        Public Shared Sub Push(ByVal iMsg As String)
            Push(Level.Info, iMsg, Nothing)
        End Sub

        Public Shared Sub Push(ByVal iLevel As Level, ByVal iMsg As String, ByVal iObj As Object)
            ' The level name in upper case leads the line, e.g. Warning gives "WARNING: text".
            Write(iLevel.ToString.ToUpper, iMsg, iObj)
        End Sub

        Private Shared Sub Write(ByVal iKind As String, ByVal iMsg As String, ByVal iDetail As Object)
            Dim lLine As String = iKind & ": " & iMsg
            ' The detail is added in parentheses only when its text is not empty, e.g.
            ' Push(Level.Error, "x", 5) writes "ERROR: x (5)".
            If iDetail IsNot Nothing AndAlso iDetail.ToString <> String.Empty Then
                lLine = lLine & " (" & iDetail.ToString & ")"
            End If
            System.Diagnostics.Trace.WriteLine(lLine)
        End Sub

        Public Class Channel
            Private ReadOnly mName As String

            Friend Sub New(ByVal iName As String)
                mName = iName
            End Sub

            Public Sub Assert(ByVal iCondition As Boolean, ByVal iMsg As String, Optional ByVal iDetail As String = Nothing)
                ' A true condition writes nothing; a false one on Debug writes "DEBUG ASSERT: msg
                ' (detail)".
                If Not iCondition Then Write(mName & " ASSERT", iMsg, iDetail)
            End Sub

            Public Sub Fail(ByVal iMsg As String, ByVal iDetail As String)
                Write(mName & " FAIL", iMsg, iDetail)
            End Sub

            Public Sub Exception(ByVal iMsg As String, ByVal iEx As System.Exception)
                ' The detail is the exception's ToString, so type, message and stack trace are in
                ' the line.
                Write(mName & " EXCEPTION", iMsg, iEx)
            End Sub

            Public Sub Exception(ByVal iEx As System.Exception, ByVal iMsg As String)
                ' Same as the other overload with its arguments swapped.
                Write(mName & " EXCEPTION", iMsg, iEx)
            End Sub
        End Class

    End Class

End Namespace
