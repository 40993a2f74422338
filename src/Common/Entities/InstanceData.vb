Namespace Common.Entities

    ' One record: its fields as XML, and its state
    Public Class InstanceData

        ''' <summary>
        ''' Only XML and XModId are fixed here, as read-only properties; the state properties keep
        ''' their defaults (False, 0, Date.MinValue) until a caller sets them, for example after
        ''' reading a row.
        ''' </summary>
        Public Sub New(ByVal XML As String, ByVal XModId As Integer)
            Me.XML = XML
            Me.XModId = XModId
        End Sub

        Public ReadOnly Property XML As String
        Public ReadOnly Property XModId As Integer
        Public Property Approved As Boolean
        Public Property DateAdded As Date
        Public Property DateModified As Date
        Public Property AddUser As Integer
        Public Property UpdateUser As Integer
        Public Property DisplayDate As Date
        Public Property ExpiryDate As Date

    End Class

End Namespace
