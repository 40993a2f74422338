Namespace Exceptions

    ' A search that does not fit the database's search parameter
    Public Class SearchParameterOverflow
        Inherits Exception

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

    End Class

End Namespace
