' Stand-in for the Word and Outlook interop assemblies: there is no Office and no COM here. Only the
' members that the library calls are here.
Namespace Microsoft.Office.Interop.Word

    Public Interface _Application
        ReadOnly Property Version As String
        Sub Quit(Optional SaveChanges As Object = Nothing, Optional OriginalFormat As Object = Nothing, Optional RouteDocument As Object = Nothing)
    End Interface

    Public Class Application
        Implements _Application

        Public ReadOnly Property Version As String = "16.0" Implements _Application.Version

        Public Sub Quit(Optional SaveChanges As Object = Nothing, Optional OriginalFormat As Object = Nothing, Optional RouteDocument As Object = Nothing) Implements _Application.Quit
        End Sub
    End Class

End Namespace

Namespace Microsoft.Office.Interop.Outlook

    Public Class Application
        Public ReadOnly Property Version As String = "16.0"

        Public Sub Quit()
        End Sub
    End Class

End Namespace
