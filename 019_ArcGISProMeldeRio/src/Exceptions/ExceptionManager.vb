Namespace Exceptions
''' <summary>Text of an error for the report: type, message and stack of the exception and of each inner one.</summary>
Public Class ExceptionManager

    Public Shared Function GetExceptionDisplayString(exception As Exception) As String
        Dim text As New Text.StringBuilder()
        Dim current = exception
        While current IsNot Nothing
            If text.Length > 0 Then text.AppendLine().AppendLine("---")
            text.AppendLine(current.GetType().FullName)
            text.AppendLine(current.Message)
            If current.StackTrace IsNot Nothing Then text.AppendLine(current.StackTrace)
            current = current.InnerException
        End While
        Return text.ToString()
    End Function

End Class
End Namespace
