Namespace Common.Utilities

    Public NotInheritable Class Helpers

        ' The qualified name of a database object, {databaseOwner}{objectQualifier}name
        Public Shared Function DBQualify(ByVal DatabaseOwner As String, ByVal ObjectQualifier As String, ByVal Name As String) As String
            Return DatabaseOwner & ObjectQualifier & Name
        End Function

    End Class

End Namespace
