' The project's own implementation of the shared logger its callers name (calc_horizonline).
Namespace Global.MN8.[Shared].Logging

    Public Class Logger
        ''' <summary>
        ''' Writes the exception, with its stack, to standard error.
        ''' </summary>
        Public Shared Sub Exception(ByVal ex As System.Exception)
            Console.Error.WriteLine(ex.ToString())
        End Sub
    End Class

End Namespace
